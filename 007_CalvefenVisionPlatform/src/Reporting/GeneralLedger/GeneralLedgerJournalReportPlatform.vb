' Builds the data for a report on one general ledger journal. GetReport asks the generic reporting
' base for an instance under the name "General Ledger Journal" with the supplied template. The
' caller then sets TransactionId, and TransactionType if needed, through the ITransactionReporting
' contract. GetReportData passes only TransactionId to the report stored procedure. It names the
' result tables Company, Journal, JournalLine and AccountExpanded for LoadDataSet, so templates
' that bind to those names depend on this list.
Imports Csla
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations


Namespace Reporting.GeneralLedger
    <Serializable()> _
   Public Class GeneralLedgerJournalReportPlatform
        Inherits ReportingBusinessBase(Of GeneralLedgerJournalReportPlatform)
        Implements ITransactionReporting

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Registered with the CSLA property system so GetProperty and SetProperty keep the value
        ''' in the managed field store. It is the one value GetReportData sends to the database.
        ''' </summary>
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = _
               RegisterProperty(Of Integer)(Function(d) d.TransactionId)

        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = _
             RegisterProperty(Of TransactionType)(Function(d) d.TransactionType)

        Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TransactionIdProperty, value)
            End Set
        End Property

        Public Property TransactionType() As TransactionType Implements ITransactionReporting.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
            Set(ByVal value As TransactionType)
                SetProperty(_TransactionTypeProperty, value)
            End Set
        End Property

#End Region

#End Region

#Region " Validation "

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private, so code outside the class cannot call New and must go through GetReport.
        ''' </summary>
        Private Sub New()

        End Sub

        Public Shared Function GetReport(ByVal defaultTemplate As String) As GeneralLedgerJournalReportPlatform

            ' The report name passed here is fixed for this class, and the caller supplies only
            ' the template.
            Return ReportingBusinessBase(Of GeneralLedgerJournalReportPlatform).GetObject("General Ledger Journal", _
                                                                                          defaultTemplate)

        End Function
#End Region

#Region " Data Access "

        Public Overrides Function GetReportData() As DataSet

            ' The connection manager and the command are both disposed when the method returns,
            ' which is after LoadDataSet has finished reading the results.
            Using Manager As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)


                Using Cmd As SqlClient.SqlCommand = ConnectionManager.CreateReportCommand(Manager.Connection, "[rpt].[GeneralLedgerJournal]")
                    ' No range check is made, so an id of zero or one that was never set reaches
                    ' the procedure as it is.
                    Cmd.Parameters.AddWithValue("@GeneralLedgerJournalId", TransactionId)

                    Return LoadDataSet(Cmd, "Company", "Journal", "JournalLine", "AccountExpanded")
                End Using
            End Using
        End Function


#End Region

    End Class
End Namespace
