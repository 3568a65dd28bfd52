' A read-only list of ProductLookupInfo rows that carries a CacheRepository named "Product" and
' tells its base class to use a cached dictionary. It has three load paths. The parameterless
' fetch loads all products. The date criteria loads only products modified on or after a given
' time. The nested Criteria loads either a product's active alternates, ordered by priority, or
' the member products of a structured product, ordered by code. Every path opens the list,
' suppresses change events, reads each row into a ProductLookupInfo, and then locks the list
' again.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Core.Cache
Namespace Inventory

    <Serializable()> _
    Public NotInheritable Class ProductLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of ProductLookupInfoList, ProductLookupInfo)


#Region "Comment"
        ' Have defined cache properties for this list, because it used for selectors...

#End Region

        ''' <summary>
        ''' Set in the constructor, so each instance has its own repository, and CacheProperities
        ''' exposes it.
        ''' </summary>
        Private _CacheProperties As CacheRepository

        Friend Overrides ReadOnly Property CacheProperities As CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property
        ''' <summary>
        ''' Always returns True, which opts this list into the base class's cached-dictionary
        ''' handling.
        ''' </summary>
        Protected Overrides ReadOnly Property UseCachedDictionary As Boolean
            Get
                Return True
            End Get
        End Property

#Region " Factory Methods "

        Private Sub New()
            _CacheProperties = New CacheRepository("Product", Nothing)
        End Sub


        ''' <summary>
        ''' Returns the active alternates of the given product, in the order of the alternate link's
        ''' Priority.
        ''' </summary>
        Public Shared Function GetAlternateProductList(ByVal ProductId As Integer) As ProductLookupInfoList
            Return DataPortal.Fetch(Of ProductLookupInfoList)(New Criteria(ProductId, Criteria.ProductType.AlternateProduct))
        End Function

        ''' <summary>
        ''' Returns every product whose StructuredProductId equals the argument, sorted by Code,
        ''' with inactive ones included.
        ''' </summary>
        Public Shared Function GetStructuredProductProductList(ByVal StructuredProductId As Integer) As ProductLookupInfoList
            Return DataPortal.Fetch(Of ProductLookupInfoList)(New Criteria(StructuredProductId, Criteria.ProductType.StructuredProductProduct))
        End Function

#End Region

#Region " Data Access "
        ''' <summary>
        ''' With no criteria, this passes a null date on, so the date filter is skipped and every
        ''' product row is loaded.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of ProductLookupInfoList, Nullable(Of DateTime))(Nothing))
        End Sub

        ''' <summary>
        ''' A full or incremental load of products into the list, depending on whether the criteria
        ''' carries a date.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ProductLookupInfoList, Nullable(Of DateTime)))


            IsReadOnly = False
            RaiseListChangedEvents = False

            Using mgr = ConnectionManager.GetCompanyManager(
                ConnectionManager.ConnectionType.Platform)

                Using cmd = mgr.Connection.CreateCommand

                    With cmd

                        .CommandType = CommandType.Text

                        .CommandText = String.Format("SELECT {0},{1},{2},{3},{4},
                            {5},{6},{7},{8},{9},
                            {10}
                            FROM {11}",
                        "ProductId",
                        "Code",
                        "Description",
                        "IsActive",
                        "IsDiminishingStock",
                        "AllowSales",
                        "AllowPurchases",
                        "AllowJobs",
                        "AllowService",
                        "AllowInventory",
                        "IsGiftCard",
                        "[ic].[Product]")

                        ' Given a timestamp T, only rows whose LastModifiedOn is at or after T are
                        ' returned. Without a value, no WHERE clause is added and every product is
                        ' returned.
                        If criteria.Value.HasValue Then
                            .CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                            .Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                        End If

                        ' Order  
                        .CommandText &= String.Format(" ORDER BY {0} ASC", "Code")

                        Using dr = New ExtendedSafeDataReader(.ExecuteReader)

                            While dr.Read
                                Add(ProductLookupInfo.GetObject(dr))
                            End While

                        End Using
                    End With
                End Using
            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

        ''' <summary>
        ''' Loads either alternates or structured-product members, depending on ProdType. It uses
        ''' the same open, read and relock steps as the other fetch paths.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

            IsReadOnly = False
            RaiseListChangedEvents = False

            Using mgr = ConnectionManager.GetCompanyManager(
                ConnectionManager.ConnectionType.Platform)

                Using cmd = mgr.Connection.CreateCommand

                    With cmd
                        .CommandType = CommandType.Text


                        ' A ProdType other than these two values leaves no command text set before
                        ' ExecuteReader runs.
                        Select Case criteria.ProdType

                            Case Criteria.ProductType.AlternateProduct
                                ' Joins the alternate link table to Product on AlternateProductId,
                                ' so the rows returned describe the alternates rather than the
                                ' source product. PA.ProductId is what filters by the source
                                ' product.
                                .CommandText = String.Format("SELECT P.{0}, 
                                         P.{1},
                                         P.{2}, 
                                         P.{3},
                                         P.{4},
                                         P.{5},
                                         P.{6}, 
                                         P.{7}, 
                                         P.{8},
                                         P.{9},
                                         P.{10}
                                    FROM {11} PA
                              INNER JOIN {12} P
                                      ON PA.{13} = P.{14}
                                   WHERE PA.{15} = @ProductId 
                                     AND P.IsActive = @IsActive
                                ORDER BY PA.{16}",
                                                            "ProductId",
                                                            "Code",
                                                            "Description",
                                                            "IsActive",
                                                            "IsDiminishingStock",
                                                            "AllowSales",
                                                            "AllowPurchases",
                                                            "AllowJobs",
                                                            "AllowService",
                                                            "AllowInventory",
                                                            "IsGiftCard",
                                                            "[ic].[ProductAlternate]",
                                                            "[ic].[Product]",
                                                            "AlternateProductId",
                                                            "ProductId",
                                                            "ProductId",
                                                            "Priority")

                                .Parameters.AddWithValue("@ProductId", criteria.Id)
                                ' The value is compared with P.IsActive, so inactive alternate
                                ' products are left out even when a link to them exists.
                                .Parameters.AddWithValue("@IsActive", 1)
                                ' 1 - means True

                            Case Criteria.ProductType.StructuredProductProduct
                                ' Unlike the alternate query, this one has no IsActive filter, so
                                ' inactive members of the structured product are returned too.
                                .CommandText = String.Format("SELECT {0},
                                         {1},
                                         {2},
                                         {3},
                                         {4},
                                         {5},
                                         {6}, 
                                         {7}, 
                                         {8},
                                         {9},
                                         {10}
                                    FROM {11} 
                                   WHERE {12} = @StructuredProductId
                                ORDER BY {13}",
                                                            "ProductId",
                                                            "Code",
                                                            "Description",
                                                            "IsActive",
                                                            "IsDiminishingStock",
                                                            "AllowSales",
                                                            "AllowPurchases",
                                                            "AllowJobs",
                                                            "AllowService",
                                                            "AllowInventory",
                                                            "IsGiftCard",
                                                            "[ic].[Product]",
                                                            "StructuredProductId",
                                                            "Code")
                                .Parameters.AddWithValue("@StructuredProductId", criteria.Id)


                        End Select

                        Using dr = New ExtendedSafeDataReader(.ExecuteReader)

                            While dr.Read
                                Add(ProductLookupInfo.GetObject(dr))
                            End While

                        End Using

                    End With
                End Using
            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

        ''' <summary>
        ''' Serializable because it travels through the data portal, which picks the
        ''' DataPortal_Fetch overload that takes a Criteria.
        ''' </summary>
        <Serializable()>
        Friend Class Criteria

            ''' <summary>
            ''' The two values choose between the query branches in the Criteria fetch and decide
            ''' how Id is used in that query.
            ''' </summary>
            Public Enum ProductType
                AlternateProduct = 1
                StructuredProductProduct = 2
            End Enum

            Public Sub New(Id As Integer, type As ProductType)
                Me.Id = Id
                Me.ProdType = type
            End Sub

            ' This property is polymorphic, can be AlternateId or StructuredProductId
            Public Property Id As Integer
            Public Property ProdType As ProductType
        End Class

    End Class

End Namespace
