' Builds the data set for the meter billing report by passing one transaction id to the
' [rpt].[MeterBilling] stored procedure and loading what it returns under five table names.
' GetReport is the entry point: it passes the "Meter Billing" report name and the default template
' to the inherited GetObject. Callers then set TransactionId before GetReportData runs. Both
' values live in CSLA managed properties that are registered once per class.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Reflection

Namespace Reporting.Service

    <Serializable()>
    Public Class MeterBillingReportPlatform
        Inherits ReportingBusinessBase(Of MeterBillingReportPlatform)
        Implements ITransactionReporting

#Region " Business Methods "

        ''' <summary>
        ''' Registered statically so CSLA keeps the value in its per-instance field store; an id
        ''' that is never set reads as 0, and 0 is then what the procedure receives.
        ''' </summary>
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(d) d.TransactionId)
        ''' <summary>
        ''' Declares the id as a filtering parameter entered in a text box, with SourceProperty
        ''' pointing back at TransactionId.
        ''' </summary>
        <ReportParameter("System.Windows.Forms.TextBox", ParameterControlCategory.Filtering, 0, SourceProperty:="TransactionId")>
        Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
            Set(value As Integer)
                SetProperty(_TransactionIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(d) d.TransactionType)
        Public Property TransactionType() As TransactionType Implements ITransactionReporting.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
            Set(value As TransactionType)
                SetProperty(_TransactionTypeProperty, value)
            End Set
        End Property

        Public Sub New()

            ' Runs the CSLA validation rules as soon as the object exists, so broken-rule state is
            ' current before any property is assigned.
            ValidationRules.CheckRules()

        End Sub

#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' Returns selected <see cref="MeterBillingReportPlatform"/> object.
        ''' </summary>
        ''' <param name="defaultTemplate">Default template name. Can be empty or nothing.</param>
        ''' <returns>Newly created object.</returns>
        Public Shared Function GetReport(defaultTemplate As String) As MeterBillingReportPlatform
            Return GetObject("Meter Billing", defaultTemplate)
        End Function

#End Region

#Region " Data Access "

        Public Overrides Function GetReportData() As DataSet
            ' Return sits inside both Using blocks, so the command and the connection manager are
            ' disposed only after LoadDataSet has finished with them.
            Using connMgr As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ConnectionManager.CreateReportCommand(connMgr.Connection, "[rpt].[MeterBilling]")
                    ' The current TransactionId is sent as the billing id, so it must be set
                    ' before this method is called.
                    cmd.Parameters.AddWithValue("@MeterBillingId", TransactionId)
                    ' LoadDataSet is given the command and five table names: company, billing
                    ' header, billing lines, then the service item and meter tables.
                    Return LoadDataSet(cmd, {"Company", "MeterBilling", "MeterBillingLine", "ServiceItemTable", "MeterTable"})
                End Using
            End Using
        End Function

#End Region

    End Class

End Namespace
