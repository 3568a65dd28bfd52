' Builds the data set for the Asset Conditions report from the [rpt].[AssetConditions] stored
' procedure on the Platform company connection. The report's criteria are held in two registered
' properties. AssetConditionId is filled by the host through the write-only SourceList override.
' IncludeInactive is shown to the user as a filtering check box. GetReport obtains the instance
' through the base class's GetObject. GetReportData later copies both criteria into command
' parameters and loads the result tables.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Database
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.FixedAssets
<Serializable()> _
Public Class AssetConditionsReportPlatform
    Inherits ReportingBusinessBase(Of AssetConditionsReportPlatform)

#Region "Business Properties"

    Private Shared ReadOnly _AssetConditionIdProperty As PropertyInfo(Of String) = RegisterProperty(GetType(AssetConditionsReportPlatform), New PropertyInfo(Of String)("AssetConditionId"))
    Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
#End Region

#Region "Criteria Properties"

    Public Property AssetConditionId() As String
        Get
            Return GetProperty(_AssetConditionIdProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(_AssetConditionIdProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' This attribute marks the flag as a check-box parameter in the Filtering category.
    ''' AssetConditionId has no such attribute, so its value only arrives through SourceList.
    ''' </summary>
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 0, "")> _
    Public Property IncludeInactive() As Boolean
        Get
            Return GetProperty(_IncludeInactiveProperty)
        End Get
        Set(ByVal Value As Boolean)
            SetProperty(_IncludeInactiveProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' The host can only write this property. Any string it passes becomes AssetConditionId, which
    ''' replaces the previous value.
    ''' </summary>
    Public Overrides WriteOnly Property SourceList() As String
        Set(ByVal value As String)
            AssetConditionId = value
        End Set
    End Property

#End Region


#Region " Methods "

    Public Shared Function GetReport(defaultTemplate As String) As AssetConditionsReportPlatform
        Return GetObject("Asset Conditions", defaultTemplate)
    End Function

    Public Overrides Function GetReportData() As DataSet
        Dim insuranceNote As New InsuranceNote()
        Dim fixedAssetReminder As New FixedAssetReminder()
        Dim insuranceReminder As New InsuranceReminder()

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[AssetConditions]")

                cmd.Parameters.AddTableParameter("@AssetConditionId", AssetConditionId)
                cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)

                ' Returning inside both Using blocks means LoadDataSet finishes reading before the
                ' command and the connection manager are disposed. Company and AssetConditions are
                ' the table names handed to LoadDataSet with the command.
                Return LoadDataSet(cmd, New String() {"Company", "AssetConditions"})
            End Using
        End Using
    End Function

#End Region

End Class
End Namespace
