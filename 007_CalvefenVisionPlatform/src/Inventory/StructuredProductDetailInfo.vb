' Provides a read-only view of a structured product from [ic].[StructuredProduct], fetched either
' by id or by code, where a scalar lookup first turns the code into an id. DataPortal_Fetch fills
' the scalar values and keeps the sort code and group ids in plain fields. The sort code, group,
' product list, unit-of-measure list and price list are each queried the first time their property
' is read, then cached in the managed field. Locations work differently: the property gives an
' empty list until GetStructuredProductLocations loads a filtered list, which then replaces it.
' IsValid tells whether the id query found a row.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory
    <Serializable()> _
    Public NotInheritable Class StructuredProductDetailInfo
        Inherits CalvefenReadOnlyBase(Of StructuredProductDetailInfo)

#Region "Business Properties and Methods"
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalesTaxCodeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesTaxCodeId)
        Public ReadOnly Property SalesTaxCodeId As Integer
            Get
                Return GetProperty(_SalesTaxCodeIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _PurchaseTaxCodeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PurchaseTaxCodeId)
        Public ReadOnly Property PurchaseTaxCodeId As Integer
            Get
                Return GetProperty(_PurchaseTaxCodeIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Besides being exposed, this value is passed as an argument to the locations query in
        ''' GetStructuredProductLocations.
        ''' </summary>
        Private Shared ReadOnly _IsDiminishingStockProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsDiminishingStock)
        Public ReadOnly Property IsDiminishingStock As Boolean
            Get
                Return GetProperty(_IsDiminishingStockProperty)
            End Get
        End Property

        ''' <summary>
        ''' Only DataPortal_Fetch sets this, and only when it finds a row. A GetObject(code) call
        ''' with an unknown code ends with False here.
        ''' </summary>
        Private _isValid As Boolean = False
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _isValid
            End Get
        End Property

        ''' <summary>
        ''' Holds the id read in DataPortal_Fetch, which the SortCode getter uses as its lookup key.
        ''' It is neither exposed nor part of the managed field set.
        ''' </summary>
        Private _SortCodeId As Integer
        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of Platform.Common.SortCodeDetailInfo) = RegisterProperty(Of Platform.Common.SortCodeDetailInfo)(Function(c) c.SortCode)
        Public ReadOnly Property SortCode As Platform.Common.SortCodeDetailInfo
            Get
                ' FieldExists stays false until LoadProperty runs for this field, so the lookup
                ' happens once per instance and later reads return the cached object. If no row
                ' was found, _SortCodeId is still 0 and the lookup runs with 0.
                If Not FieldManager.FieldExists(_SortCodeProperty) Then
                    LoadProperty(_SortCodeProperty, SortCodeDetailInfo.GetObject(_SortCodeId))
                End If
                Return GetProperty(_SortCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the ProductGroupId column. It serves as the key for the lazy Group lookup
        ''' below.
        ''' </summary>
        Private _GroupId As Integer
        Private Shared ReadOnly _GroupProperty As PropertyInfo(Of ProductGroupDetailInfo) = RegisterProperty(Of ProductGroupDetailInfo)(Function(c) c.Group)
        Public ReadOnly Property Group As ProductGroupDetailInfo
            Get
                If Not FieldManager.FieldExists(_GroupProperty) Then
                    LoadProperty(_GroupProperty, ProductGroupDetailInfo.GetObject(_GroupId))
                End If
                Return GetProperty(_GroupProperty)
            End Get
        End Property

        Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)
        Public ReadOnly Property ExtendedDescription As String
            Get
                Return GetProperty(_ExtendedDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)
        Public ReadOnly Property Remarks As String
            Get
                Return GetProperty(_RemarksProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductStructureIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductStructureId)
        Public ReadOnly Property ProductStructureId As Integer
            Get
                Return GetProperty(_ProductStructureIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _StructuredProductProductsProperty As PropertyInfo(Of ProductLookupInfoList) = RegisterProperty(Of ProductLookupInfoList)(Function(c) c.StructuredProductProducts)
        Public ReadOnly Property StructuredProductProducts As ProductLookupInfoList
            Get
                ' The lookup is keyed on this object's Id. Reading it on an object whose fetch
                ' found no row therefore queries with Id 0.
                If Not FieldManager.FieldExists(_StructuredProductProductsProperty) Then
                    LoadProperty(_StructuredProductProductsProperty, ProductLookupInfoList.GetStructuredProductProductList(Id))
                End If
                Return GetProperty(_StructuredProductProductsProperty)
            End Get
        End Property

        Private Shared ReadOnly _StructuredProductLocationsProperty As PropertyInfo(Of StructuredProductLocationDetailInfoList) = RegisterProperty(Of StructuredProductLocationDetailInfoList)(Function(c) c.StructuredProductLocations)
        Public ReadOnly Property StructuredProductLocations As StructuredProductLocationDetailInfoList
            Get
                ' No query happens here. Until GetStructuredProductLocations runs, the first read
                ' stores a new empty list, and later reads keep returning that same empty list.
                If Not FieldManager.FieldExists(_StructuredProductLocationsProperty) Then
                    LoadProperty(_StructuredProductLocationsProperty, New StructuredProductLocationDetailInfoList)
                End If
                Return GetProperty(_StructuredProductLocationsProperty)
            End Get
        End Property

        Private Shared ReadOnly _StructuredProductUnitOfMeasuresProperty As PropertyInfo(Of StructuredProductUnitOfMeasureDetailInfoList) = RegisterProperty(Of StructuredProductUnitOfMeasureDetailInfoList)(Function(c) c.StructuredProductUnitOfMeasures)
        Public ReadOnly Property StructuredProductUnitOfMeasures As StructuredProductUnitOfMeasureDetailInfoList
            Get
                If Not FieldManager.FieldExists(_StructuredProductUnitOfMeasuresProperty) Then
                    ' Loaded once per instance, keyed on Id, using the same FieldExists pattern as
                    ' the other lazy properties.
                    LoadProperty(_StructuredProductUnitOfMeasuresProperty, StructuredProductUnitOfMeasureDetailInfoList.GetList(Id))
                End If
                Return GetProperty(_StructuredProductUnitOfMeasuresProperty)
            End Get
        End Property

        Private Shared ReadOnly _StructuredProductPricesProperty As PropertyInfo(Of StructuredProductPriceDetailInfoList) = RegisterProperty(Of StructuredProductPriceDetailInfoList)(Function(c) c.StructuredProductPrices)
        Public ReadOnly Property StructuredProductPrices As StructuredProductPriceDetailInfoList
            Get
                If Not FieldManager.FieldExists(_StructuredProductPricesProperty) Then
                    ' After the first read, this instance keeps returning the cached list, so
                    ' later changes in the database are not seen.
                    LoadProperty(_StructuredProductPricesProperty, StructuredProductPriceDetailInfoList.GetList(Id))
                End If
                Return GetProperty(_StructuredProductPricesProperty)
            End Get
        End Property

        ''' <summary>
        ''' This queries on every call with no FieldExists check and overwrites the cached
        ''' locations. Afterwards, the StructuredProductLocations property returns the list for the
        ''' last UnitOfMeasureId passed. Example: calling with 3 and then reading the property gives
        ''' the unit-3 list.
        ''' </summary>
        Public Function GetStructuredProductLocations(UnitOfMeasureId As Integer) As StructuredProductLocationDetailInfoList
            LoadProperty(_StructuredProductLocationsProperty, StructuredProductLocationDetailInfoList.GetList(Id, UnitOfMeasureId, IsDiminishingStock))
            Return GetProperty(_StructuredProductLocationsProperty)
        End Function


#End Region

#Region "Properties"

#End Region

#Region "Constructors"

        ''' <summary>
        ''' The constructor is private; the data portal creates the instance before DataPortal_Fetch
        ''' runs.
        ''' </summary>
        Private Sub New()
        End Sub
#End Region

#Region "Factory Methods"
        Public Shared Function GetObject(Id As Integer) As StructuredProductDetailInfo
            Return DataPortal.Fetch(Of StructuredProductDetailInfo)(New SingleCriteria(Of StructuredProductDetailInfo, Integer)(Id))
        End Function

        Public Shared Function GetObject(code As String) As StructuredProductDetailInfo
            ' ScalarCommand returns Integer?, and an empty result becomes 0 through
            ' GetValueOrDefault. That 0 is then fetched by id like any other value, so callers
            ' check IsValid rather than testing for Nothing.
            Return GetObject(ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @code", "StructuredProductId", "[ic].[StructuredProduct]", "Code"), "@code", code).GetValueOrDefault(0))
        End Function

#End Region

#Region "Data Access"

        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of StructuredProductDetailInfo, Integer))
            Using rcm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = rcm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * 
                                FROM {0} 
                               WHERE {1} = @StructuredProductId", "[ic].[StructuredProduct]", "StructuredProductId")
                    ' The id is bound as a parameter, while the table and column names are fixed
                    ' literals formatted into the text.
                    cmd.Parameters.AddWithValue("@StructuredProductId", criteria.Value)
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With edr
                            ' Only the first row is read. If none comes back, every field and
                            ' property keeps its default, including the two key fields used by the
                            ' lazy getters.
                            If .Read Then
                                _isValid = True
                                ' These ids are kept as plain fields rather than loaded objects,
                                ' so the sort code and group are queried only if their properties
                                ' are read.
                                _SortCodeId = .GetInteger("SortCodeId")
                                _GroupId = .GetInteger("ProductGroupId")

                                LoadProperty(_IdProperty, .GetInteger("StructuredProductId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                LoadProperty(_SalesTaxCodeIdProperty, .GetInteger("SalesTaxCodeId"))
                                ' The column is named PurchasesTaxCodeId, with an extra s, and
                                ' maps to the PurchaseTaxCodeId property. Renaming either side
                                ' must keep this mapping intact.
                                LoadProperty(_PurchaseTaxCodeIdProperty, .GetInteger("PurchasesTaxCodeId"))
                                LoadProperty(_RemarksProperty, .GetString("Remarks"))
                                LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
                                LoadProperty(_ProductStructureIdProperty, .GetInteger("ProductStructureId"))
                                ' This flag is loaded with the rest and later passed to the
                                ' locations query, so it must be present before
                                ' GetStructuredProductLocations is called.
                                LoadProperty(_IsDiminishingStockProperty, .GetBoolean("IsDiminishingStock"))
                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class ' End Class StructuredProductDetailInfo
End Namespace ' End Namespace Calvefen.Vision.Platform.Inventory 
