' Report object for customer groups. Its group ids and inactive flag are kept as CSLA-managed
' properties. GetReport creates an instance through the shared base factory. SourceList fills the
' group selection. GetReportData then sends both values to the [rpt].[CustomerGroups] stored
' procedure and returns what LoadDataSet builds from the result.
Imports System.Drawing.Design
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Reporting

Namespace Reporting.Debtors

    <Serializable()> _
    Public Class CustomerGroupsReportPlatform

        Inherits ReportingBusinessBase(Of CustomerGroupsReportPlatform)

        ''' <summary>
        ''' Gets or sets the CustomerGroupId for the Customer Group for the Report.
        ''' </summary>
        Public Property CustomerGroupId() As String
            Get
                Return GetProperty(_CustomerGroupIdProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_CustomerGroupIdProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' The lambda lets CSLA take the registered name from the property itself. Unlike
        ''' IncludeInactive, CustomerGroupId carries no ReportParameter attribute, so its value
        ''' comes from code such as the SourceList setter.
        ''' </summary>
        Private Shared ReadOnly _CustomerGroupIdProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.CustomerGroupId)

        ''' <summary>
        ''' Gets or sets the IncludeInactive for the Report.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 1)> _
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Registered the same way as the group id. The ReportParameter attribute above describes
        ''' the check box editor and the Filtering category used to present this flag.
        ''' </summary>
        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)

        Public Overrides WriteOnly Property SourceList() As String
            Set(ByVal Value As String)
                Me.CustomerGroupId = Value
            End Set
        End Property

        ''' <summary>
        ''' Uses the generic base factory with the report title "Customer Groups" and the caller's
        ''' template. No filter values are set here.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As CustomerGroupsReportPlatform

            Return ReportingBusinessBase(Of CustomerGroupsReportPlatform).GetObject("Customer Groups", defaultTemplate)

        End Function

        Public Overrides Function GetReportData() As DataSet

            ' Both Using blocks dispose the command and then the connection manager, even though
            ' the method returns from inside them.
            Using ccm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateReportCommand(ccm.Connection, "[rpt].[CustomerGroups]")
                    ' The id list goes in as a table parameter, while the inactive flag is passed
                    ' as a plain scalar value.
                    cmd.Parameters.AddTableParameter("@CustomerGroupId", CustomerGroupId)
                    cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)

                    ' LoadDataSet receives the command together with the names Company,
                    ' CustomerGroup and AccountsTable, in that order.
                    Return LoadDataSet(cmd, "Company", "CustomerGroup", "AccountsTable")
                End Using
            End Using

        End Function

        Public Sub New()

        End Sub

    End Class

End Namespace
