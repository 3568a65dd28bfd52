' Loads the ordered components of one assembly as a read-only child list, one item per row of a
' text query. GetList passes the id through the data portal to Child_Fetch, which unlocks the
' list, adds the items and locks it again.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory.Enquiry

    <Serializable()>
    Public Class AssemblyComponentInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of AssemblyComponentInfoList, AssemblyComponentInfo)

#Region " Constructors "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Shared Methods "

        Friend Shared Function GetList(ByVal AssemblyId As Integer) As AssemblyComponentInfoList
            Return DataPortal.FetchChild(Of AssemblyComponentInfoList)(AssemblyId)
        End Function

#End Region

#Region " Child Data Access "

        ''' <summary>
        ''' Reached only through GetList via FetchChild. An id with no matching assembly, or an
        ''' assembly whose CanManufacture is false, returns no rows and leaves the list empty.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal AssemblyId As Integer)
            ' Add is refused while the list is read-only, so the list is opened for the fill and
            ' list change events are muted until all rows are in.
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using cnn As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cnn.Connection.CreateCommand
                    With cmd
                        .CommandType = CommandType.Text
                        ' Only fixed names fill the placeholders, giving SELECT AC.* FROM
                        ' [ic].[AssemblyComponent] AC INNER JOIN [ic].[Assembly] A ON A.AssemblyId
                        ' = AC.AssemblyId WHERE A.AssemblyId = @AssemblyId AND A.CanManufacture =
                        ' @TrueValue ORDER BY SortOrder ASC.
                        .CommandText = String.Format("SELECT AC.* " & vbCrLf & _
                                                    "FROM {0} AC" & vbCrLf & _
                                                    "INNER JOIN {1} A ON A.{2} = AC.{3}" & vbCrLf & _
                                                    "WHERE A.{4} = @AssemblyId AND A.{5} = @TrueValue" & vbCrLf & _
                                                    "ORDER BY {6} ASC", _
                                                    "[ic].[AssemblyComponent]", "[ic].[Assembly]", "AssemblyId", "AssemblyId", "AssemblyId", "CanManufacture", "SortOrder")
                        .Parameters.AddWithValue("@AssemblyId", AssemblyId)
                        .Parameters.AddWithValue("@TrueValue", True)
                        Using edr As New ExtendedSafeDataReader(.ExecuteReader)
                            While (edr.Read())
                                Me.Add(AssemblyComponentInfo.GetObject(edr))
                            End While
                        End Using
                    End With
                End Using
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
