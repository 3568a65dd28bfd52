' Loads the deposits of one bank account, newest first, into a read-only list. GetList runs
' Child_Fetch, which queries [cb].[BankDeposit] and turns each reader row into a BankDepositInfo
' through its GetObject.
Namespace Reporting.Cashbook
    <Serializable()>
    Public Class BankDepositInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of BankDepositInfoList, BankDepositInfo)

        Private Sub New()

        End Sub

        Public Shared Function GetList(bankId As Integer) As BankDepositInfoList
            Return Csla.DataPortal.FetchChild(Of BankDepositInfoList)(bankId)
        End Function

        Private Sub Child_Fetch(bankId As Integer)
            ' The list is made editable and change notifications are muted while rows are added
            ' one by one. Both are restored once the reader is closed, so callers get a read-only
            ' list and no per-row events. An account with no deposits yields an empty list.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using mgr = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using command = mgr.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @BankAccountId ORDER BY {2} DESC", "[cb].[BankDeposit]", "BankAccountId", "PostedDate")
                    command.Parameters.AddWithValue("@BankAccountId", bankId)
                    Using dr As New Core.Data.ExtendedSafeDataReader(command.ExecuteReader)
                        While dr.Read
                            Me.Add(BankDepositInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

    End Class
End Namespace
