' Read-only CSLA child list of one supplier's delivery methods, loaded with a single parameterised
' SQL query. The query joins the supplier's delivery method rows to the delivery method table.
' GetList passes the id through the data portal to Child_Fetch, which turns each row into a
' SupplierDeliveryMethodInfo.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Namespace Creditors

    <Serializable()> _
    Public NotInheritable Class SupplierDeliveryMethodInfoList : Inherits CalvefenReadOnlyListBase(Of SupplierDeliveryMethodInfoList, SupplierDeliveryMethodInfo)

#Region " Contructor "
        Public Sub New()
            ' required for serializaiton
        End Sub
#End Region

#Region " Shared Factory Method "

        ''' <summary>
        ''' The value passed in is used by Child_Fetch as the SupplierId filter.
        ''' </summary>
        Friend Shared Function GetList(ByVal CustomerId As Integer) As SupplierDeliveryMethodInfoList
            Return DataPortal.FetchChild(Of SupplierDeliveryMethodInfoList)(CustomerId)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal SupplierId As Integer)
            ' The list is unlocked and change events are muted only while rows are added, so no
            ' ListChanged event is raised per item.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' String.Format inserts only fixed column and table names; the supplier id
                    ' travels separately as the @SupplierId parameter.
                    cmd.CommandText = String.Format("Select SDM.*, 
                                     DM.{0}, DM.{1}, DM.{2}
                                FROM {3} SDM
                          INNER JOIN {4} DM ON 
                                     DM.{5} = SDM.{6}
                               WHERE SDM.{7} = @SupplierId",
                                                    "Code", "Description", "CutOffTime", "[cr].[SupplierDeliveryMethod]", "[cm].[DeliveryMethod]", "DeliveryMethodId", "DeliveryMethodId", "SupplierId")
                    cmd.Parameters.AddWithValue("@SupplierId", SupplierId)
                    Using reader As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While reader.Read
                            Me.Add(SupplierDeliveryMethodInfo.GetObject(reader))
                        End While
                    End Using
                End Using
            End Using

            ' Restores read-only state and events once every row has been added.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
