' Holds one read-only row of the product price export view and loads a list of those rows from the
' platform database. ProductPriceExportInfoList.DataPortal_Fetch runs a query over
' [ic].[ProductPriceExport] and, for each reader row, calls ProductPriceExportInfo.GetObject.
' GetObject passes the row through the CSLA data portal to Child_Fetch, which copies each column
' into a registered managed property. The public properties only read those stored values back, so
' an item does not change after loading. The list is unlocked while rows are added and locked
' again afterwards.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Export

  <Serializable()>
  Public Class ProductPriceExportInfo
    Inherits CalvefenReadOnlyBase(Of ProductPriceExportInfo)

#Region "  Business Methods  "

    Public Overrides ReadOnly Property Id As Integer
      Get
        ' Backed by the ProductPriceId column rather than a column named Id, and overrides the
        ' identifier declared on the base class.
        Return ReadProperty(_IdProperty)
      End Get
    End Property

    ' Product Code
    Public ReadOnly Property ProductCode As String
      Get
        Return ReadProperty(_ProductCodeProperty)
      End Get
    End Property

    ' Product Description
    Public ReadOnly Property ProductDescription As String
      Get
        Return ReadProperty(_ProductDescriptionProperty)
      End Get
    End Property

    ' PriceScale Code
    Public ReadOnly Property PriceScaleCode As String
      Get
        Return ReadProperty(_PriceScaleCodeProperty)
      End Get
    End Property

    ' PriceScale Description
    Public ReadOnly Property PriceScaleDescription As String
      Get
        Return ReadProperty(_PriceScaleDescriptionProperty)
      End Get
    End Property

    ' Price
    Public ReadOnly Property Price As Decimal
      Get
        Return ReadProperty(_PriceProperty)
      End Get
    End Property

    ' Currency Code
    Public ReadOnly Property CurrencyCode As String
      Get
        Return ReadProperty(_CurrencyCodeProperty)
      End Get
    End Property

    ' Currency Description
    Public ReadOnly Property CurrencyDescription As String
      Get
        Return ReadProperty(_CurrencyDescriptionProperty)
      End Get
    End Property

    ' IsActive
    Public ReadOnly Property IsActive As Boolean
      Get
        Return ReadProperty(_IsActiveProperty)
      End Get
    End Property

    ' SortCode
    Public ReadOnly Property SortCode As String
      Get
        Return ReadProperty(_SortCodeProperty)
      End Get
    End Property

    ' SortCodeDescription
    Public ReadOnly Property SortCodeDescription As String
      Get
        Return ReadProperty(_SortCodeDescriptionProperty)
      End Get
    End Property

    ' GroupCode
    Public ReadOnly Property GroupCode As String
      Get
        Return ReadProperty(_GroupCodeProperty)
      End Get
    End Property

    ' GroupDescription
    Public ReadOnly Property GroupDescription As String
      Get
        Return ReadProperty(_GroupDescriptionProperty)
      End Get
    End Property

    ' LastCost
    Public ReadOnly Property LastCost As Decimal
      Get
        Return ReadProperty(_LastCostProperty)
      End Get
    End Property

    ' Standard Cost
    Public ReadOnly Property StandardCost As Decimal
      Get
        Return ReadProperty(_StandardCostProperty)
      End Get
    End Property

    ' TaxCode
    Public ReadOnly Property TaxCode As String
      Get
        ' Uses GetProperty rather than ReadProperty, so any read-authorization rules registered
        ' for this property apply before the value is returned; TaxCodeDescription does the same.
        Return GetProperty(_TaxCodeProperty)
      End Get
    End Property

    ' TaxCodeDescription
    Public ReadOnly Property TaxCodeDescription As String
      Get
        Return GetProperty(_TaxCodeDescriptionProperty)
      End Get
    End Property

    ' UseMarkupPercentage
    Public ReadOnly Property UseMarkupPercentage As Boolean
      Get
        Return ReadProperty(_UseMarkupPercentageProperty)
      End Get
    End Property

    ' UseMarkupRange
    Public ReadOnly Property UseMarkupRange As Boolean
      Get
        Return ReadProperty(_UseMarkupRangeProperty)
      End Get
    End Property

    ' MarkupPercentage
    Public ReadOnly Property MarkupPercentage As Decimal?
      Get
        ' Nothing when the view row holds a database null, since Child_Fetch reads this column as
        ' a nullable decimal; the minimum and maximum markup percentages behave the same way.
        Return ReadProperty(_MarkupPercentageProperty)
      End Get
    End Property

    ' MinimumMarkupPercentage
    Public ReadOnly Property MinimumMarkupPercentage As Decimal?
      Get
        Return ReadProperty(_MinimumMarkupPercentageProperty)
      End Get
    End Property

    ' MaximumMarkupPercentage
    Public ReadOnly Property MaximumMarkupPercentage As Decimal?
      Get
        Return ReadProperty(_MaximumMarkupPercentageProperty)
      End Get
    End Property

    ' Markup Costing Method
    Public ReadOnly Property MarkupCostingMethod As String
      Get
        Return ReadProperty(_MarkupCostingMethodProperty)
      End Get
    End Property

#End Region

#Region "  Factory Methods  "

    ''' <summary>
    ''' Friend, so only code in this assembly, such as the list's fetch, creates items. The reader
    ''' must already be positioned on a row by Read, because FetchChild hands it straight to
    ''' Child_Fetch.
    ''' </summary>
    Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As ProductPriceExportInfo
      Return Csla.DataPortal.FetchChild(Of ProductPriceExportInfo)(dr)
    End Function

#End Region

#Region "  Data Access  "

    ''' <summary>
    ''' Reached through the data portal from GetObject, not called directly. LoadProperty sets
    ''' values without running rules, which is how the read-only properties get filled. Each column
    ''' name here must be present in the view's result, because the list's query selects all
    ''' columns.
    ''' </summary>
    Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
      With edr
        LoadProperty(_IdProperty, .GetInteger("ProductPriceId"))
        LoadProperty(_ProductCodeProperty, .GetString("ProductCode"))
        LoadProperty(_ProductDescriptionProperty, .GetString("ProductDescription"))
        LoadProperty(_PriceScaleCodeProperty, .GetString("PriceScaleCode"))
        LoadProperty(_PriceScaleDescriptionProperty, .GetString("PriceScaleDescription"))
        LoadProperty(_PriceProperty, .GetDecimal("Price"))
        LoadProperty(_CurrencyCodeProperty, .GetString("CurrencyCode"))
        LoadProperty(_CurrencyDescriptionProperty, .GetString("CurrencyDescription"))
        LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
        LoadProperty(_SortCodeProperty, .GetString("SortCode"))
        LoadProperty(_SortCodeDescriptionProperty, .GetString("SortCodeDescription"))
        ' The group properties come from columns prefixed with Product, so here the property names
        ' and the column names differ.
        LoadProperty(_GroupCodeProperty, .GetString("ProductGroupCode"))
        LoadProperty(_GroupDescriptionProperty, .GetString("ProductGroupDescription"))
        LoadProperty(_LastCostProperty, .GetDecimal("LastCost"))
        LoadProperty(_StandardCostProperty, .GetDecimal("StandardCost"))
        LoadProperty(_TaxCodeProperty, .GetString("TaxCode"))
        LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
        LoadProperty(_UseMarkupPercentageProperty, .GetBoolean("UseMarkupPercentage"))
        LoadProperty(_UseMarkupRangeProperty, .GetBoolean("UseMarkupRange"))
        ' Nullable reads keep a database null as Nothing instead of turning it into zero, so an
        ' absent markup can be told apart from a 0 percent markup.
        LoadProperty(_MarkupPercentageProperty, .GetNullableDecimal("MarkupPercentage"))
        LoadProperty(_MinimumMarkupPercentageProperty, .GetNullableDecimal("MinimumMarkupPercentage"))
        LoadProperty(_MaximumMarkupPercentageProperty, .GetNullableDecimal("MaximumMarkupPercentage"))
        LoadProperty(_MarkupCostingMethodProperty, .GetString("MarkupCostingMethod"))
      End With
    End Sub

#End Region

#Region "  PropertyInfo  "

    ''' <summary>
    ''' Each shared field registers one managed property. The lambda names the public property it
    ''' backs, and the field is the key that LoadProperty, ReadProperty and GetProperty use. The
    ''' registered type must match the property's type, for example Decimal? for the three markup
    ''' percentage fields.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _ProductCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductCode)
    Private Shared ReadOnly _ProductDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductDescription)
    Private Shared ReadOnly _PriceScaleCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PriceScaleCode)
    Private Shared ReadOnly _PriceScaleDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PriceScaleDescription)
    Private Shared ReadOnly _PriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Price)
    Private Shared ReadOnly _CurrencyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CurrencyCode)
    Private Shared ReadOnly _CurrencyDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CurrencyDescription)
    Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
    Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCode)
    Private Shared ReadOnly _SortCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodeDescription)
    Private Shared ReadOnly _GroupCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupCode)
    Private Shared ReadOnly _GroupDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupDescription)
    Private Shared ReadOnly _LastCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LastCost)
    Private Shared ReadOnly _StandardCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.StandardCost)
    Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCode)
    Private Shared ReadOnly _TaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeDescription)
    Private Shared ReadOnly _UseMarkupPercentageProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseMarkupPercentage)
    Private Shared ReadOnly _UseMarkupRangeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseMarkupRange)
    Private Shared ReadOnly _MarkupPercentageProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.MarkupPercentage)
    Private Shared ReadOnly _MinimumMarkupPercentageProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.MinimumMarkupPercentage)
    Private Shared ReadOnly _MaximumMarkupPercentageProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.MaximumMarkupPercentage)
    Private Shared ReadOnly _MarkupCostingMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.MarkupCostingMethod)

#End Region

  End Class

  ''' <summary>
  ''' Read-only collection of export rows, filled in a single pass from the view in product and
  ''' price scale order.
  ''' </summary>
  <Serializable()>
  Public Class ProductPriceExportInfoList
    Inherits CalvefenReadOnlyListBase(Of ProductPriceExportInfoList, ProductPriceExportInfo)

    ''' <summary>
    ''' Private, so the list can only be built through the data portal, which calls
    ''' DataPortal_Fetch.
    ''' </summary>
    Private Sub New()
      ' Require use of factory methods
    End Sub

    Private Sub DataPortal_Fetch()
      ' The list is read-only to callers, so the lock is lifted only while rows are added.
      ' List-changed events are muted so bound code is not notified once per row.
      IsReadOnly = False
      RaiseListChangedEvents = False

      ' Opens a connection to the platform database. The Using blocks close the reader, command
      ' and connection even when the query throws.
      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = cm.Connection.CreateCommand

          cmd.CommandType = CommandType.Text
          ' The table and column names are fixed text rather than caller input. Rows come back
          ' ordered by product code, then by price scale code. ASC is written only on the second
          ' key, but the first key also sorts ascending by default, so product A with scales 1 and
          ' 2 comes before product B.
          cmd.CommandText = String.Format("SELECT * from {0} ORDER BY {1} , {2} ASC",
                                          "[ic].[ProductPriceExport]", "ProductCode", "PriceScaleCode")

          Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
            While edr.Read
              ' Adds one item per reader row, so an empty view leaves the list empty.
              Add(ProductPriceExportInfo.GetObject(edr))
            End While
          End Using

        End Using
      End Using

      ' Restores the lock and the events only after every row has been added.
      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

  End Class

End Namespace
