' Supplies the data for a single customer journal report. A caller obtains an instance through
' GetReport and sets TransactionId, either directly or through the ITransactionReporting
' interface. GetReportData then runs the journal stored procedure for that one transaction. The id
' is read at query time, so it must be set before GetReportData is called.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Reporting.Framework

Namespace Reporting.Debtors

    <Serializable()> Public Class CustomerJournalReportPlatform : Inherits ReportingBusinessBase(Of CustomerJournalReportPlatform)
        Implements ITransactionReporting

#Region " Business Methods & Properties "

        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(d) d.TransactionId)
        Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_TransactionIdProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(d) d.TransactionType)
        Public Property TransactionType() As TransactionType Implements ITransactionReporting.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
            Set(ByVal Value As TransactionType)
                SetProperty(_TransactionTypeProperty, Value)
            End Set
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private so that code outside the class cannot construct the report directly; instances
        ''' come through GetReport.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Passes the fixed report name "Customer Journal" and the caller's template on to the
        ''' inherited GetObject, and returns whatever instance that produces.
        ''' </summary>
        Public Shared Function GetReport(ByVal defualtTemplate As String) As CustomerJournalReportPlatform
            Return GetObject("Customer Journal", defualtTemplate)
        End Function

#End Region

#Region " Report Data "

        ''' <summary>
        ''' Retrieves the Report DataSet
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            ' The two nested Using blocks dispose the command first and then the manager, even
            ' though Return leaves from inside them, so the data set is fully loaded before the
            ' connection is released.
            Using Manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = ConnectionManager.CreateReportCommand(Manager.Connection, "[rpt].[CustomerJournal]")
                    ' The journal is selected by TransactionId alone, sent under the procedure's
                    ' parameter name @CustomerJournalId; an id that was never set goes through as
                    ' 0.
                    command.Parameters.AddWithValue("@CustomerJournalId", TransactionId)
                    ' LoadDataSet receives these six table names together with the command, so the
                    ' list must stay in step with what the procedure returns and what the
                    ' templates bind to.
                    Return LoadDataSet(command, New String() {"Company", "Journal", "JournalLine",
                                                              "CustomerTable", "AnalysisTable", "AccountTable"})
                End Using
            End Using
        End Function

#End Region

    End Class

End Namespace
