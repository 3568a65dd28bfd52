' Builds a read-only list of product group summaries from [ic].[ProductGroup], with one
' ProductGroupInfo child per row. The parameterless fetch delegates to the dated overload with no
' date, which reads every row; a date limits the query to rows modified on or after it.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace Inventory

    <Serializable()> _
    Public Class ProductGroupInfoList : Inherits CalvefenReadOnlyListBase(Of ProductGroupInfoList, ProductGroupInfo)

#Region " Constructors "

        Private Sub New()

        End Sub

#End Region

#Region " Factory Methods "

#End Region

#Region " Data Access "
        ''' <summary>
        ''' Retrieves all <see cref="ProductGroupInfo">ProductGroupInfo</see>
        ''' objects from the database.
        ''' </summary>
        ''' <remarks></remarks>
        Private Overloads Sub DataPortal_Fetch()

            ' Passing Nothing as the date makes the overload leave out the WHERE clause, so all
            ' groups are returned.
            Me.DataPortal_Fetch(New SingleCriteria(Of ProductGroupInfoList, Date?)(Nothing))

        End Sub

        ''' <summary>
        ''' Retrieves all <see cref="ProductGroupInfo">ProductGroupInfo</see>
        ''' objects from the database.
        ''' </summary>
        ''' <remarks></remarks>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ProductGroupInfoList, Date?))

            ' The list is unlocked and its change notifications suspended while rows are added;
            ' both are restored after the reader is closed.
            Me.IsReadOnly = False

            Me.RaiseListChangedEvents = False

            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = mgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text

                    cmd.CommandText = String.Format("SELECT {0},{1},{2},{3} FROM {4} ", "ProductGroupId", "Code", "Description", "IsActive", "[ic].[ProductGroup]")
                    If criteria.Value.HasValue Then
                        ' For example, a criteria date equal to the last retrieval returns only
                        ' groups whose LastModifiedOn is at or after that moment, so a caller can
                        ' fetch just the changes.
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(ProductGroupInfo.GetObject(dr))
                        End While
                    End Using
                End Using

            End Using

            Me.IsReadOnly = True

            Me.RaiseListChangedEvents = True
        End Sub
#End Region

    End Class

End Namespace
