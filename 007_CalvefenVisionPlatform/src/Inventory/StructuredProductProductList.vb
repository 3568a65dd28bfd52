' Holds the products of a structured product, one for each combination of active structures across
' its segments. Fetching loads the stored rows from [ic].[Product] and then generates any
' combination not yet stored, matching them by an order-independent set of structure ids. Creating
' from a structure detail generates every combination from scratch. List-changed events are
' switched off during bulk loading and generation, and the duplicate-code checker is rebuilt
' afterwards, because code checks report no duplicates while events are off.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory
    <Serializable()>
    Public NotInheritable Class StructuredProductProductList
        Inherits CalvefenBusinessListBase(Of StructuredProductProductList, StructuredProductProduct)

#Region " Business Methods and child specific properties "

        ''' <summary>
        ''' Returns Nothing when the parent is not a StructuredProduct.
        ''' </summary>
        Friend ReadOnly Property RootParent() As StructuredProduct
            Get
                Return TryCast(Me.Parent, StructuredProduct)
            End Get
        End Property
        Friend ReadOnly Property AllProducts() As ProductLookupInfoList
            Get
                ' Loaded on first access and then reused; InvalidateAllProducts refreshes this
                ' same instance rather than replacing it.
                If Me._AllProducts Is Nothing Then Me._AllProducts = CalvefenReadOnlyListBase(Of ProductLookupInfoList, ProductLookupInfo).GetList()

                Return Me._AllProducts
            End Get
        End Property
#End Region

#Region "Validation"
        Private _AllProducts As ProductLookupInfoList = Nothing

        ''' <summary>
        ''' Excluded from serialization, so after deserialization it is Nothing and InitUniqueCodes
        ''' rebuilds it on the next check.
        ''' </summary>
        <NonSerialized()>
        Private _UniqueCodes As Validation.NoDuplicateItems(Of String, StructuredProductProduct)
        Private Sub InitUniqueCodes(forceReset As Boolean)
            If _UniqueCodes Is Nothing Then
                ' Checks Code uniqueness against [ic].[Product], keyed by ProductId, and rechecks
                ' the Code rule on affected items; a new checker always gets a full reset so it
                ' starts from the current items.
                _UniqueCodes = New NoDuplicateItems(Of String, StructuredProductProduct)(Me, "[ic].[Product]", "ProductId", Function(obj) obj.Id, "Code", Function(obj) obj.Code, Sub(obj) obj.CheckRules(StructuredProductProduct._CodeProperty))
                forceReset = True
            End If

            If (forceReset) Then
                _UniqueCodes.ResetAll()
            End If
        End Sub

        Friend Function IsCodeDuplicate(item As StructuredProductProduct) As Boolean
            ' During bulk loading or generation every item would otherwise be checked one by one,
            ' so checks return False until the caller resets the checker.
            If RaiseListChangedEvents = False Then Return False

            InitUniqueCodes(False)
            Return _UniqueCodes.IsDuplicate(item)
        End Function
        Friend Sub InvalidateAllProducts()
            AllProducts.RefreshList()
        End Sub

#End Region

#Region "Product Generation"

        ''' <summary>
        ''' A products structure can be regenerated and merged, or set up from scratch
        ''' The normal case will be regenerate and merge, so the new structures are wired to existing configuration
        '''   Most configuration is kept on the product level. Pricing (Calculation code, Multipliers) Packaging, Codes
        '''   Only detail level froms a structure and is different based on the parents choises. Essentially additional
        '''   multipliers for that level only
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub GenerateProductDetails(Parent As StructuredProduct, GenerateNotCreatedOnly As Boolean)
            ' The lookup is refreshed before any item regenerates, so each item sees current
            ' products; items then run in parallel over a snapshot copy of the list, so the item
            ' method must tolerate concurrent calls.
            InvalidateAllProducts()
            RaiseListChangedEvents = False
            Me.ToList().AsParallel.ForAll(Sub(obj) obj.GenerateProductDetails(Parent, GenerateNotCreatedOnly))
            RaiseListChangedEvents = True

            'Reset unique codes
            InitUniqueCodes(True)
        End Sub

#End Region

#Region "Fetch"

        ''' <summary>
        ''' Identifies a product by the ids of its structures, sorted so order does not matter:
        ''' structures with ids 7 and 3 give [3, 7] in either order and compare equal.
        ''' </summary>
        Private Class StructureKey
            Public Sub New(keys As IEnumerable(Of StructureInfo))
                Dim keyList As New List(Of Integer)

                For Each keyValue As StructureInfo In keys
                    keyList.Add(keyValue.Id)
                Next

                keyList.Sort()
                _keys = keyList.ToArray
            End Sub

            Private _keys As Integer()

            Public Overrides Function Equals(obj As Object) As Boolean
                If Me Is obj Then Return True

                Dim ob As Integer() = DirectCast(obj, StructureKey)._keys

                If _keys.Count() <> ob.Count() Then Return False

                For index As Integer = 0 To _keys.Count - 1
                    If _keys(index) <> ob(index) Then
                        Return False
                    End If
                Next

                Return True
            End Function

            Public Overrides Function GetHashCode() As Integer
                Dim hash As Integer = 17

                For index As Integer = 0 To _keys.Count - 1
                    Dim v = _keys(index)

                    ' Rotates the hash left by 4 bits and XORs in the id; starting from 17 with
                    ' key [3], this gives 272 Xor 3 = 275.
                    hash = (hash << 4) Or (hash >> (32 - 4)) Xor v
                Next

                Return hash
            End Function

        End Class
#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' Private, so instances come only through the factory methods and the data portal.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods

        End Sub

        Friend Shared Function GetList(ByVal structuredProduct As StructuredProduct) As StructuredProductProductList
            ' Runs Child_Fetch, which loads stored products and adds the missing combinations.
            Return DataPortal.FetchChild(Of StructuredProductProductList)(structuredProduct)
        End Function

        Friend Shared Function NewList() As StructuredProductProductList
            Return DataPortal.CreateChild(Of StructuredProductProductList)()
        End Function

        Friend Shared Function GenerateList(ProductStructureDetail As ProductStructureDetailInfo) As StructuredProductProductList
            ' Runs the Child_Create overload that generates all combinations for the given detail.
            Return DataPortal.CreateChild(Of StructuredProductProductList)(ProductStructureDetail)
        End Function

        Private Overloads Sub Child_Create()
            MyBase.Child_Create()
        End Sub
        Private Overloads Sub Child_Create(ProductStructureDetail As ProductStructureDetailInfo)
            Me.RaiseListChangedEvents = False
            GenerateProducts(ProductStructureDetail)
            Me.RaiseListChangedEvents = True

            'Reset unique codes
            InitUniqueCodes(True)


            MyBase.Child_Create()
        End Sub
        ''' <summary>
        ''' Depth-first over the segments: each level copies the chosen structures so far and adds
        ''' one active structure. At the last segment it adds a product for the whole combination
        ''' unless its key is in existing. For example, segments with 2 and 3 active structures
        ''' yield 6 products; an inactive structure drops every combination that includes it.
        ''' </summary>
        Private Sub GenerateProducts(ProductStructureDetail As ProductStructureDetailInfo, Optional existing As ISet(Of StructureKey) = Nothing, Optional Structures As List(Of StructureInfo) = Nothing, Optional Level As Integer = 0)
            For Each [structure] As StructureInfo In ProductStructureDetail.Segments(Level).Structures
                If [structure].IsActive Then
                    Dim stack As New List(Of StructureInfo)
                    If Not Structures Is Nothing Then
                        stack.AddRange(Structures)
                    End If
                    stack.Add([structure])

                    If Level < ProductStructureDetail.Segments.Count - 1 Then
                        GenerateProducts(ProductStructureDetail, existing, stack, Level + 1)
                    Else
                        If existing Is Nothing OrElse Not existing.Contains(New StructureKey(stack)) Then
                            ' The add is done while holding a lock on the list itself.
                            SyncLock Me
                                Me.Add(StructuredProductProduct.NewObject(stack.AsReadOnly))
                            End SyncLock
                        End If
                    End If
                End If
            Next
        End Sub

        Private Sub Child_Fetch(ByVal structuredProduct As StructuredProduct)
            Me.RaiseListChangedEvents = False


            ' Keys of stored products, so generation skips combinations that already exist in the
            ' database.
            Dim exitingData = New HashSet(Of StructureKey)
            Using ctx = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' Selects every column of the products belonging to this structured product,
                    ' passing its id as a parameter.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @StructuredProductId", "[ic].[Product]", "StructuredProductId")
                    cmd.Parameters.AddWithValue("@StructuredProductId", structuredProduct.Id)

                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read()
                            Dim obj As StructuredProductProduct = StructuredProductProduct.GetObject(dr)
                            exitingData.Add(New StructureKey(obj.Structures))
                            Me.Add(obj)
                        Loop
                        ' Generation runs once all rows have been read, so the existing set is
                        ' complete.
                        GenerateProducts(structuredProduct.ProductStructureDetail, exitingData)
                    End Using
                End Using
            End Using

            ' Events come back on only after loading and generation, and the code checker is then
            ' reset over the full list.
            Me.RaiseListChangedEvents = True

            'Reset unique codes
            InitUniqueCodes(True)
        End Sub


#End Region

    End Class
End Namespace
