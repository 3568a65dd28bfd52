' Loads product groups from [ic].[ProductGroup] into a read-only list of ProductGroupLookupInfo
' items. The parameterless fetch passes a null date on to the criteria fetch. That fetch builds a
' one-line SELECT and appends a LastModifiedOn filter only when a date is present. It then adds
' one child per reader row and locks the list again at the end.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Csla


Namespace Reporting.Inventory
    <Serializable()> _
    Public NotInheritable Class ProductGroupLookupInfoList
        Inherits Platform.Core.CalvefenReadOnlyListBase(Of ProductGroupLookupInfoList, ProductGroupLookupInfo)
#Region " Constructors "

        Private Sub New()

        End Sub


#End Region

#Region " Data Access "

        ''' <summary>
        ''' Load the list with data
        ''' </summary>
        Private Sub DataPortal_Fetch()

            ' No date means no filter, so every product group, active or not, is loaded.
            DataPortal_Fetch(New SingleCriteria(Of ProductGroupLookupInfoList, Date?)(Nothing))

        End Sub

        ''' <summary>
        ''' Load the list with data filtered by last retrieval date
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ProductGroupLookupInfoList, Date?))

            ' note that when loading a list or an editable child list,
            ' the IsReadOnly property must be set to False
            IsReadOnly = False

            Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} FROM {4}", "ProductGroupId", "Code", "Description", "IsActive", "[ic].[ProductGroup]")

                    ' A date gives "SELECT ... FROM [ic].[ProductGroup] WHERE LastModifiedOn >=
                    ' @LastRetrievalDate", with the criteria date as the parameter value.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            ' Each row becomes one child in the server's returned order; the query
                            ' has no ORDER BY.
                            Add(ProductGroupLookupInfo.GetObject(edr))
                        End While
                    End Using

                End Using
            End Using
            IsReadOnly = True

        End Sub

#End Region

    End Class

End Namespace
