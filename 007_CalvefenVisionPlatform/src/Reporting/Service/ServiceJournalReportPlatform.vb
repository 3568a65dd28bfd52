' Builds the data set for the service journal report by sending one journal id to the
' [rpt].[ServiceJournal] stored procedure and loading four named tables. GetReport passes "Service
' Journal" and the default template to the inherited GetObject. The constructor is private, so
' instances come only through that factory path. TransactionId must be assigned before
' GetReportData runs. Unlike the meter transaction reports, no validation rules are run at
' construction.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Reflection

Namespace Reporting.Service

    <Serializable()>
    Public Class ServiceJournalReportPlatform
        Inherits ReportingBusinessBase(Of ServiceJournalReportPlatform)
        Implements ITransactionReporting

#Region " Business Methods "

        ''' <summary>
        ''' CSLA property registration; an unset id is read back as 0.
        ''' </summary>
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(d) d.TransactionId)
        ''' <summary>
        ''' Offers the journal id as a text-box filtering parameter tied to TransactionId through
        ''' SourceProperty.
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
        ''' <summary>
        ''' Holds the ITransactionReporting type value next to the id; the data query does not send
        ''' it.
        ''' </summary>
        Public Property TransactionType() As TransactionType Implements ITransactionReporting.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
            Set(value As TransactionType)
                SetProperty(_TransactionTypeProperty, value)
            End Set
        End Property

#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' Returns selected <see cref="ServiceJournalReportPlatform"/> object.
        ''' </summary>
        ''' <param name="defaultTemplate">Default template name. Can be empty or nothing.</param>
        ''' <returns>Newly created object.</returns>
        Public Shared Function GetReport(defaultTemplate As String) As ServiceJournalReportPlatform
            Return GetObject("Service Journal", defaultTemplate)
        End Function

        ''' <summary>
        ''' Being private, this constructor cannot be reached through New from outside the class,
        ''' and it does nothing besides create the object.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub
#End Region

#Region " Data Access "

        Public Overrides Function GetReportData() As DataSet
            ' Both Using blocks wrap the Return, so the command and connection manager stay open
            ' until the data set is filled.
            Using connMgr As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ConnectionManager.CreateReportCommand(connMgr.Connection, "[rpt].[ServiceJournal]")
                    ' The id is sent under the name @ServiceJournalId.
                    cmd.Parameters.AddWithValue("@ServiceJournalId", TransactionId)
                    ' Loads the company, journal header, journal lines and service table result
                    ' sets under these four names.
                    Return LoadDataSet(cmd, {"Company", "Journal", "JournalLine", "ServiceTable"})
                End Using
            End Using
        End Function
#End Region

    End Class

End Namespace
