' Collects a fixed asset group selection and an include-inactive flag and runs
' [rpt].[FixedAssetGroups] with them, returning the results as a DataSet. The group selection
' arrives through SourceList or the FixedAssetGroupId property and is sent as a table parameter.
' Instances come from GetReport, which goes through the base GetObject.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.FixedAssets
    <Serializable()> _
    Public Class FixedAssetGroupsReportPlatform
        Inherits ReportingBusinessBase(Of FixedAssetGroupsReportPlatform)

#Region " Properties "

        Private Shared ReadOnly _FixedAssetGroupIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FixedAssetGroupId)
        ''' <summary>
        ''' Carries no ReportParameter attribute, unlike IncludeInactive; SourceList writes it.
        ''' </summary>
        Public Property FixedAssetGroupId() As String
            Get
                Return GetProperty(_FixedAssetGroupIdProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_FixedAssetGroupIdProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 7)> _
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_IncludeInactiveProperty, Value)
            End Set
        End Property

#End Region

#Region " Overrides "

        Public Overrides WriteOnly Property SourceList() As String
            Set(ByVal value As String)
                FixedAssetGroupId = value
            End Set
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Runs every registered rule once at creation. No defaults are loaded, so IncludeInactive
        ''' starts False.
        ''' </summary>
        Public Sub New()
            ValidationRules.CheckRules()
        End Sub

#End Region

#Region " Factory "

        Public Shared Function GetReport(ByVal defaultTemplate As String) As FixedAssetGroupsReportPlatform
            Return GetObject("Fixed Asset Groups", defaultTemplate)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Sends the group list as a table parameter and the flag through AddWithValue, then passes
        ''' three table names, Company, FixedAssetGroups and AccountsTable, to LoadDataSet. The
        ''' Using blocks dispose the command and the manager on return or on error.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = ConnectionManager.CreateReportCommand(manager.Connection, "[rpt].[FixedAssetGroups]")
                    command.Parameters.AddTableParameter("@GroupId", Me.FixedAssetGroupId)
                    command.Parameters.AddWithValue("@IncludeInactive", Me.IncludeInactive)

                    Return LoadDataSet(command, "Company", "FixedAssetGroups", "AccountsTable")
                End Using
            End Using
        End Function

#End Region


    End Class

End Namespace
