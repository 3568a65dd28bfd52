' Loads the archived statements for a StatementArchive's customer within its start and end dates
' by running a stored procedure and wrapping each row as a StatementInfo.
Imports Csla

Namespace Debtors.Enquiry
<Serializable()>
Public Class StatementInfoList
    Inherits Calvefen.Vision.Platform.Core.CalvefenReadOnlyListBase(Of StatementInfoList, StatementInfo)

#Region " Factory Methods "

    Private Sub New()
        ' require use of factory method
    End Sub

    Friend Shared Function GetList(ByVal parent As StatementArchive) As Debtors.Enquiry.StatementInfoList

        Return DataPortal.FetchChild(Of StatementInfoList)(parent)

    End Function

#End Region

#Region " Data Access "

#Region " Fetch "

    ''' <summary>
    ''' Reads the parent's Id, StartDate and EndDate when it runs, so the parent's date rule must
    ''' already have filled them.
    ''' </summary>
    Private Sub Child_Fetch(ByVal parent As StatementArchive)

        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False

        Using CN = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)

            Using cm As SqlClient.SqlCommand = CN.Connection.CreateCommand

                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "[dr].[getCustomerStatementArchive]"
                ' The parent's Id is sent as the customer id, and its two dates bound the archive
                ' query.
                cm.Parameters.AddWithValue("@CustomerId", parent.Id)
                cm.Parameters.AddWithValue("@StartDate", parent.StartDate)
                cm.Parameters.AddWithValue("@EndDate", parent.EndDate)

                Using edr As New Calvefen.Vision.Platform.Core.Data.ExtendedSafeDataReader(cm.ExecuteReader)
                    Do While edr.Read
                        Me.Add(StatementInfo.GetObject(edr))
                    Loop


                End Using

            End Using

        End Using

        ' The list is locked and notifications are restored only after every row has been added
        ' and the database objects have been disposed.
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

#End Region


#End Region

End Class
End Namespace
