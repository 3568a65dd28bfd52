' Read-only list of component lines. It is filled either for a given assembly id or for a
' product's current manufacturable assembly, or created empty by NewList. The two public fetch
' factories differ only in the criteria's first type argument, which the CSLA data portal uses to
' pick the matching DataPortal_Fetch overload. Each fetch unlocks the list, mutes change events,
' turns every result row into a child through AssemblyComponentDetailInfo.GetObject, and then
' locks the list again. Both queries outer-join the component product's current manufacturable
' assembly, so each child also receives that assembly's estimated cost, lead time and on-the-fly
' flag.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Inventory
<Serializable()> _
Public Class AssemblyComponentDetailInfoList
    Inherits CalvefenReadOnlyListBase(Of AssemblyComponentDetailInfoList, AssemblyComponentDetailInfo)

#Region " Constructors "

    Private Sub New()
        ' force use of factory methods
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Kept private so that callers can only load the list through the id-based factories below.
    ''' </summary>
    Private Shared Function GetList() As AssemblyComponentDetailInfoList
        Return Nothing
    End Function

    Private Shared Sub GetListAsync(ByVal callback As EventHandler(Of DataPortalResult(Of AssemblyComponentDetailInfoList)))
        Throw New NotImplementedException("The object does not allow the use of the method")
    End Sub

    Public Shared Function GetList(ByVal AssemblyId As Integer) As AssemblyComponentDetailInfoList
        ' Criteria typed on AssemblyComponentDetailInfo routes to the fetch that filters by
        ' AssemblyId.
        Return DataPortal.Fetch(Of AssemblyComponentDetailInfoList)(New SingleCriteria(Of AssemblyComponentDetailInfo, Integer)(AssemblyId))
    End Function

    Public Shared Function GetListByProduct(ByVal ProductId As Integer) As AssemblyComponentDetailInfoList
        ' Criteria typed on Object routes to the product fetch;
        ' AssemblyComponentDetailInfo.Components calls this with the component's product id.
        Return DataPortal.Fetch(Of AssemblyComponentDetailInfoList)(New SingleCriteria(Of Object, Integer)(ProductId))
    End Function

    Public Shared Function NewList() As AssemblyComponentDetailInfoList
        ' Returns an empty list without touching the database; it is used for components whose
        ' product is not an assembly.
        Return New AssemblyComponentDetailInfoList
    End Function

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of AssemblyComponentDetailInfo, Integer))
        ' The list must be unlocked before children can be added, and events are muted so that no
        ' ListChanged fires for each added row.
        IsReadOnly = False
        RaiseListChangedEvents = False
        Using connMgr As Csla.Data.ConnectionManager(Of System.Data.SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = connMgr.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                ' Returns every component of the given assembly. The joined A row is the component
                ' product's assembly that is both current and manufacturable, and its columns are
                ' null when no such assembly exists.
                cmd.CommandText = String.Format("SELECT SA.*, A.{0}, A.{1}, A.{2} " & vbCrLf & _
                                                "FROM {3} AS SA " & vbCrLf & _
                                                "LEFT OUTER JOIN {4} AS A ON A.{5} = SA.{6} AND A.{7}=@TrueValue AND A.{8} = @TrueValue" & vbCrLf & _
                                                "WHERE SA.{9} = @AssemblyId", _
                                                "EstimatedCost", _
                                                "LeadTime", _
                                                "CanManufactureOnTheFly", _
                                                "[ic].[AssemblyComponent]", _
                                                "[ic].[Assembly]", _
                                                "ProductId", _
                                                "ProductId", _
                                                "CurrentVersion", _
                                                "CanManufacture", _
                                                "AssemblyId")
                cmd.Parameters.AddWithValue("@AssemblyId", criteria.Value)
                ' One boolean parameter serves every flag test in the query.
                cmd.Parameters.AddWithValue("@TrueValue", True)

                Using edr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    While edr.Read()
                        Me.Add(AssemblyComponentDetailInfo.GetObject(edr))
                    End While
                End Using
            End Using
        End Using
        ' Relocked and events restored only after all rows have been added.
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Object, Integer))
        IsReadOnly = False
        RaiseListChangedEvents = False
        Using connMgr As Csla.Data.ConnectionManager(Of System.Data.SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = connMgr.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                ' The inner join to A2 limits rows to components of the product's assemblies that
                ' are current and manufacturable, so a product without such an assembly yields an
                ' empty list. The A join adds nested assembly data as in the other fetch.
                cmd.CommandText = String.Format("SELECT SA.*, A.{0}, A.{1}, A.{2} " & vbCrLf & _
                                                "FROM {3} AS SA " & vbCrLf & _
                                                "LEFT OUTER JOIN {4} AS A ON A.{5} = SA.{6} AND A.{7} = @TrueValue AND A.{8} = @TrueValue  " & vbCrLf & _
                                                "INNER JOIN {9} AS A2 ON A2.{10} = SA.{11}" & vbCrLf & _
                                                "WHERE A2.{12} = @ProductId AND A2.{13} = @TrueValue AND A2.{14} = @TrueValue", _
                                                "EstimatedCost", _
                                                "LeadTime", _
                                                "CanManufactureOnTheFly", _
                                                "[ic].[AssemblyComponent]", _
                                                "[ic].[Assembly]", _
                                                "ProductId", _
                                                "ProductId", _
                                                "CurrentVersion", _
                                                "CanManufacture", _
                                                "[ic].[Assembly]", _
                                                "AssemblyId", _
                                                "AssemblyId", _
                                                "ProductId", _
                                                "CurrentVersion", _
                                                "CanManufacture")
                cmd.Parameters.AddWithValue("@ProductId", criteria.Value)
                cmd.Parameters.AddWithValue("@TrueValue", True)

                Using edr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    While edr.Read()
                        ' Each row becomes a child through FetchChild, which reads its columns
                        ' from the reader's current position.
                        Me.Add(AssemblyComponentDetailInfo.GetObject(edr))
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
