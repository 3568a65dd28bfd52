' Builds a read-only list of cashbook lines for one account between two dates, loaded through the
' CSLA data portal. GetList wraps its arguments in the private criteria class and calls
' DataPortal.Fetch, which routes to DataPortal_Fetch. That method runs a stored procedure, sending
' the account id under a parameter name chosen by ledger type, and adds one CashbookLineInfo per
' returned row. The list is made writable for loading and locked again once the reader is done.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Common.Enquiry
    ''' <remarks>
    ''' Criteria: Calvefen.Vision.Platform.Common.Enquiry.CashbookLineInfoList.CashbookTransactionViewCriteria
    ''' </remarks>
    <Serializable()> _
    Public Class CashbookLineInfoList
        Inherits CalvefenReadOnlyListBase(Of CashbookLineInfoList, CashbookLineInfo)

        ''' <summary>
        ''' Private, so instances are created only by the data portal through GetList.
        ''' </summary>
        Private Sub New()
        End Sub

#Region " Factory Methods "

        Friend Shared Function GetList(ByVal accountId As Integer, startDate As Date, endDate As Date, ByVal ledgerType As LedgerType) As CashbookLineInfoList
            ' The criteria constructor takes the dates first and the account id third, unlike this
            ' method's own argument order.
            Return DataPortal.Fetch(Of CashbookLineInfoList)(New CashbookTransactionViewCriteria(startDate, endDate, accountId, ledgerType))
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As CashbookTransactionViewCriteria)

            ' Adding items requires the list to be writable, and change notifications are
            ' suppressed while it fills; both settings are restored after the reader finishes.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = cm.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[cm].[getCashBookHistoryLines]"

                    command.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    command.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    ' Only one id parameter is sent, named by ledger; for example CreditorLedger
                    ' with account 42 sends @SupplierId = 42, and a ledger type outside these four
                    ' cases sends no id.
                    Select Case criteria.LedgerType
                        Case LedgerType.CreditorLedger
                            command.Parameters.AddWithValue("@SupplierId", criteria.AccountId)
                        Case LedgerType.DebtorLedger
                            command.Parameters.AddWithValue("@CustomerId", criteria.AccountId)
                        Case LedgerType.GeneralLedger
                            command.Parameters.AddWithValue("@AccountId", criteria.AccountId)
                        Case LedgerType.JobLedger
                            command.Parameters.AddWithValue("@JobId", criteria.AccountId)

                    End Select


                    ' Each row becomes one CashbookLineInfo, kept in the order the procedure
                    ' returns them.
                    Using edr = New ExtendedSafeDataReader(command.ExecuteReader)
                        While edr.Read
                            Add(CashbookLineInfo.GetObject(edr))
                        End While
                    End Using

                End Using
            End Using

            ' Locks the list so callers cannot add or remove lines.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

#Region " Critiera "
        ''' <summary>
        ''' Serializable so it can travel through the data portal; its values are set once in the
        ''' constructor and are only read afterwards.
        ''' </summary>
        <Serializable()> _
        Private Class CashbookTransactionViewCriteria
            Inherits CriteriaBase

            Private _startDate As Date
            Private _endDate As Date
            Private _accountId As Integer
            Private _LedgerType As LedgerType

            Public ReadOnly Property StartDate() As Date
                Get
                    Return _startDate
                End Get
            End Property

            Public ReadOnly Property EndDate() As Date
                Get
                    Return _endDate
                End Get
            End Property

            Public ReadOnly Property AccountId() As Integer
                Get
                    Return _accountId
                End Get
            End Property

            Public ReadOnly Property LedgerType() As LedgerType
                Get
                    Return _LedgerType
                End Get
            End Property


            Public Sub New(ByVal startDate As Date, endDate As Date, ByVal accountId As Integer, ByVal ledgerType As LedgerType)
                _startDate = startDate
                _endDate = endDate
                _accountId = accountId
                _LedgerType = ledgerType
            End Sub

        End Class

#End Region

    End Class
End Namespace
