' Collects the products generated for one structured product. Child_Fetch first resolves the
' product structure detail through the structured product. It then reads every [ic].[Product] row
' carrying that StructuredProductId and turns each into a StructuredProductProductInfo, unlocking
' the list only while adding. GenerateProductDetails refreshes the cached product lookup, then has
' every item rebuild its own code and descriptions in parallel while list change notifications are
' suppressed.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Security
Imports System.Collections.ObjectModel

Namespace Inventory.Enquiry

    <Serializable()> _
    Public NotInheritable Class StructuredProductProductInfoList
        Inherits CalvefenReadOnlyListBase(Of StructuredProductProductInfoList, StructuredProductProductInfo)

#Region " Business Properties & Methods "

        ''' <summary>
        ''' Child_Fetch sets this from the structured product's ProductStructureId.
        ''' </summary>
        Private Property _ProductStructureDetailInfo As ProductStructureDetailInfo
        Public ReadOnly Property ProductStructureDetail As ProductStructureDetailInfo
            Get
                Return Me._ProductStructureDetailInfo
            End Get
        End Property

        ' Needed to handle collection generation
        Private _AllProducts As ProductLookupInfoList = Nothing
        ''' <summary>
        ''' The lookup list is loaded on first access and reused by later calls.
        ''' </summary>
        Friend ReadOnly Property AllProducts As ProductLookupInfoList
            Get
                If _AllProducts Is Nothing Then
                    _AllProducts = ProductLookupInfoList.GetList()
                End If
                Return _AllProducts
            End Get
        End Property

        ''' <summary>
        ''' If nothing was cached yet, reading AllProducts loads the list first and RefreshList then
        ''' runs on it.
        ''' </summary>
        Friend Sub InvalidateAllProducts()
            AllProducts.RefreshList()
        End Sub

        ''' <summary>
        ''' ForAll runs the items in parallel with no set order, and each item writes only its own
        ''' properties. An exception thrown by any item surfaces as an AggregateException.
        ''' </summary>
        Friend Sub GenerateProductDetails(ByVal Parent As StructuredProduct, ByVal GenerateNotCreatedOnly As Boolean)

            Me.InvalidateAllProducts()

            Me.RaiseListChangedEvents = False
            ' ToList takes a snapshot, so the parallel query does not enumerate the live
            ' collection.
            Me.ToList.AsParallel.ForAll(
                Sub(obj)
                    obj.GenerateProductDetails(Parent, GenerateNotCreatedOnly)
                End Sub
            )
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

#Region " Child Data Access "

        Private Sub New()


        End Sub

        ''' <summary>
        ''' The data portal routes the id to Child_Fetch(Integer).
        ''' </summary>
        Friend Shared Function GetList(ByVal structuredProductId As Integer) As StructuredProductProductInfoList

            Return DataPortal.FetchChild(Of StructuredProductProductInfoList)(structuredProductId)

        End Function

        Friend Shared Function NewList() As StructuredProductProductInfoList

            Return DataPortal.CreateChild(Of StructuredProductProductInfoList)()

        End Function

        Friend Shared Function GenerateList(ProductStructureDetail As ProductStructureDetailInfo) As StructuredProductProductInfoList
            Return DataPortal.CreateChild(Of StructuredProductProductInfoList)(ProductStructureDetail)
        End Function

        Private Sub Child_Fetch(ByVal structuredProductId As Integer)

            ' The list is unlocked so Add can run, and it is locked again once all rows are added.
            MyBase.IsReadOnly = False


            ' Fetch Structure Detail
            Me._ProductStructureDetailInfo = ProductStructureDetailInfo.GetObject(StructuredProductDetailInfo.GetObject(structuredProductId).ProductStructureId)

            Me.RaiseListChangedEvents = False

            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using Command As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    Command.CommandType = CommandType.Text
                    ' Only the fixed table and column names are formatted into the text; the id
                    ' goes in as a SQL parameter.
                    Command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @StructuredProductId", "[ic].[Product]", "StructuredProductId")
                    Command.Parameters.AddWithValue("@StructuredProductId", structuredProductId)

                    Using dr = New ExtendedSafeDataReader(Command.ExecuteReader)

                        ' Each row becomes one item; when no rows match, the list stays empty.
                        Do While dr.Read
                            Me.Add(StructuredProductProductInfo.GetObject(dr))
                        Loop

                    End Using

                End Using
            End Using

            Me.RaiseListChangedEvents = True

            MyBase.IsReadOnly = True


        End Sub

#End Region

    End Class

End Namespace
