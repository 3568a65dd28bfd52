' Loads the print templates for one transaction type as a read-only list. GetList wraps the type
' in a SingleCriteria and calls DataPortal.Fetch, which routes to DataPortal_Fetch. That method
' runs a stored procedure and turns each result row into a TransactionTemplateInfo through its
' GetObject.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Security

Namespace Common.Transaction.Printing

    ''' <summary>
    ''' Represents a list of transaction print templates.
    ''' </summary>
    ''' <remarks>
    ''' Inherits from <see cref="CalvefenReadOnlyListBase(Of TransactionTemplateInfoList, TransactionTemplateInfo)"></see>.  Contains a 
    ''' list of <see cref="TransactionTemplateInfo"></see> objects.
    ''' </remarks>
    <Serializable()> _
    Public Class TransactionTemplateInfoList

        Inherits CalvefenReadOnlyListBase(Of TransactionTemplateInfoList, TransactionTemplateInfo)

#Region " Business Methods "

#End Region

#Region " Constructors "

        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

        Public Shared Function GetList(transactiontype As TransactionType) As TransactionTemplateInfoList
            Return DataPortal.Fetch(Of TransactionTemplateInfoList)(New SingleCriteria(Of TransactionTemplateInfoList, TransactionType)(transactiontype))
        End Function

        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of TransactionTemplateInfoList, TransactionType))
            ' The list is unlocked so that Add works, and list-changed notifications are muted
            ' while rows load; both are restored once the reader has been consumed.
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using cn = DirectCast(ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform),
                                  ConnectionManager(Of SqlClient.SqlConnection))
                Using cm = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[cm].[getTransactionTemplate]"
                    cm.Parameters.AddWithValue("@TransactionTypeId", Convert.ToInt32(CInt(criteria.Value)))
                    ' The current principal's user id is sent along with the type, so the
                    ' procedure's result can depend on who is signed in.
                    cm.Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)
                    Using sdr As New ExtendedSafeDataReader(cm.ExecuteReader)
                        While sdr.Read
                            ' GetObject reads the reader's current row, so it must be called
                            ' inside the Read loop.
                            Add(TransactionTemplateInfo.GetObject(sdr))
                        End While
                    End Using
                End Using
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
