' Holds one read-only product-at-location row for export and binds that row type to the export
' framework. A row is built when GetObject hands an open reader to DataPortal.FetchChild, which
' creates the object through the parameterless constructor and then calls Child_Fetch. Child_Fetch
' copies each named column of the reader's current row into a registered property. The public
' properties then read those values back unchanged. ProductLocationExport joins the row type with
' its list type, names its import counterpart, and decides whether the current user may view it.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Import
Imports Calvefen.Vision.Platform.Security
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data


Namespace Export

	''' <summary>
	''' Flat snapshot of a product at a stock location, with its group, sort code and location
	''' settings; nothing here writes values back or validates them.
	''' </summary>
	Public Class ProductLocationExportInfo
		Inherits CalvefenReadOnlyBase(Of ProductLocationExportInfo)

#Region " Business Properties and Methods "

#Region " Properties "

		''' <summary>
		''' Overrides the base identity with the ProductLocationId column, so identity is per
		''' product-location row rather than per product.
		''' </summary>
		Public Overrides ReadOnly Property Id() As Integer
			Get
				Return ReadProperty(_IdProperty)
			End Get
		End Property

		Public ReadOnly Property ProductCode() As String
			Get
				Return ReadProperty(_ProductCodeProperty)
			End Get
		End Property

		Public ReadOnly Property ProductDescription() As String
			Get
				Return ReadProperty(_ProductDescriptionProperty)
			End Get
		End Property

		''' <summary>
		''' Backed by _LocationCodeProperty, which is loaded from the LocationCode column, so this
		''' returns a code and not the description.
		''' </summary>
		Public ReadOnly Property Location() As String
			Get
				Return ReadProperty(_LocationCodeProperty)
			End Get
		End Property

		Public ReadOnly Property LocationDescription() As String
			Get
				Return ReadProperty(_LocationDescriptionProperty)
			End Get
		End Property

		Public ReadOnly Property BinNo() As String
			Get
				Return ReadProperty(_BinNoProperty)
			End Get
		End Property

		Public ReadOnly Property ReorderLevel() As Decimal
			Get
				Return ReadProperty(_ReorderLevelProperty)
			End Get
		End Property

		Public ReadOnly Property MaximumLevel() As Decimal
			Get
				Return ReadProperty(_MaximumLevelProperty)
			End Get
		End Property

		Public ReadOnly Property DaysToDeliver() As Decimal
			Get
				Return ReadProperty(_DaysToDeliverProperty)
			End Get
		End Property

		Public ReadOnly Property AllowSales() As Boolean
			Get
				Return ReadProperty(_AllowSalesProperty)
			End Get
		End Property

		Public ReadOnly Property AllowPurchases() As Boolean
			Get
				Return ReadProperty(_AllowPurchasesProperty)
			End Get
		End Property

		Public ReadOnly Property AllowJobs() As Boolean
			Get
				Return ReadProperty(_AllowJobsProperty)
			End Get
		End Property

		Public ReadOnly Property AllowService() As Boolean
			Get
				Return ReadProperty(_AllowServiceProperty)
			End Get
		End Property

		Public ReadOnly Property AllowInventory() As Boolean
			Get
				Return ReadProperty(_AllowInventoryProperty)
			End Get
		End Property

		''' <summary>
		''' Also a code, loaded from the AlternatePurchaseLocationCode column; its description comes
		''' separately through AlternatePurchaseLocationDescription.
		''' </summary>
		Public ReadOnly Property AlternatePurchaseLocation() As String
			Get
				Return ReadProperty(_AlternatePurchaseLocationProperty)
			End Get
		End Property

		Public ReadOnly Property AlternatePurchaseLocationDescription() As String
			Get
				Return ReadProperty(_AlternatePurchaseLocationDescriptionProperty)
			End Get
		End Property

		''' <summary>
		''' This getter and the next four use CSLA's GetProperty, which applies the type's read
		''' authorization rules, while the other getters use ReadProperty, which skips them; a user
		''' denied read access can see these five differently from the rest.
		''' </summary>
		Public ReadOnly Property ProductGroupCode As String
			Get
				Return GetProperty(_ProductGroupCodeProperty)
			End Get
		End Property

		Public ReadOnly Property ProductGroupDescription As String
			Get
				Return GetProperty(_ProductGroupDescriptionProperty)
			End Get
		End Property

		Public ReadOnly Property SortCode As String
			Get
				Return GetProperty(_SortCodeProperty)
			End Get
		End Property

		Public ReadOnly Property SortCodeDescription As String
			Get
				Return GetProperty(_SortCodeDescriptionProperty)
			End Get
		End Property

		Public ReadOnly Property IsDiminishingStock() As Boolean
			Get
				Return GetProperty(_IsDiminishingStockProperty)
			End Get
		End Property

		Public ReadOnly Property LastPurchaseCost() As Decimal
			Get
				Return ReadProperty(_LastPurchaseCostProperty)
			End Get
		End Property

#End Region

#End Region

#Region " Factory Methods "

		''' <summary>
		''' The data portal needs this parameterless constructor to create the instance before
		''' Child_Fetch runs.
		''' </summary>
		Public Sub New()

		End Sub

		''' <summary>
		''' Expects a reader already positioned on a row; Child_Fetch reads only that current row
		''' and never calls Read, so the caller owns looping and disposal.
		''' </summary>
		Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProductLocationExportInfo

			Return DataPortal.FetchChild(Of ProductLocationExportInfo)(dr)

		End Function

#End Region

#Region " Data Access - Fetch "

		''' <summary>
		''' CSLA finds this private method by reflection from its name and parameter type, so
		''' renaming it or changing the parameter stops rows loading. The column names are the
		''' contract with whatever query feeds the reader; a column renamed on either side no longer
		''' matches.
		''' </summary>
		Private Overloads Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
			With edr
				LoadProperty(_IdProperty, .GetInteger("ProductLocationId"))
				LoadProperty(_ProductCodeProperty, .GetString("ProductCode"))
				LoadProperty(_ProductDescriptionProperty, .GetString("ProductDescription"))
				LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
				LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))
				LoadProperty(_BinNoProperty, .GetString("BinNo"))
				LoadProperty(_ReorderLevelProperty, .GetDecimal("ReorderLevel"))
				LoadProperty(_MaximumLevelProperty, .GetDecimal("MaximumLevel"))
				LoadProperty(_DaysToDeliverProperty, .GetDecimal("DaysToDeliver"))
				LoadProperty(_AllowSalesProperty, .GetBoolean("AllowSales"))
				LoadProperty(_AllowPurchasesProperty, .GetBoolean("AllowPurchases"))
				LoadProperty(_AllowJobsProperty, .GetBoolean("AllowJobs"))
				LoadProperty(_AllowServiceProperty, .GetBoolean("AllowService"))
				LoadProperty(_AllowInventoryProperty, .GetBoolean("AllowInventory"))
				LoadProperty(_AlternatePurchaseLocationProperty, .GetString("AlternatePurchaseLocationCode"))
				LoadProperty(_AlternatePurchaseLocationDescriptionProperty, .GetString("AlternatePurchaseLocationDescription"))
				LoadProperty(_ProductGroupCodeProperty, .GetString("ProductGroupCode"))
				LoadProperty(_ProductGroupDescriptionProperty, .GetString("ProductGroupDescription"))
				LoadProperty(_IsDiminishingStockProperty, .GetBoolean("IsDiminishingStock"))
				LoadProperty(_SortCodeProperty, .GetString("SortCode"))
				LoadProperty(_SortCodeDescriptionProperty, .GetString("SortCodeDescription"))
				LoadProperty(_LastPurchaseCostProperty, .GetDecimal("LastPurchaseCost"))
			End With
		End Sub

#End Region

#Region " Property Registration "

		''' <summary>
		''' Each registration takes its property name from the lambda's member, so a field's name
		''' need not match; _LocationCodeProperty, for example, registers as Location. Being Shared,
		''' these run once per type, not once per row.
		''' </summary>
		Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
		  RegisterProperty(Of Integer)(Function(c) c.Id)


		Private Shared ReadOnly _ProductCodeProperty As PropertyInfo(Of String) = _
		  RegisterProperty(Of String)(Function(c) c.ProductCode)

		Private Shared ReadOnly _ProductDescriptionProperty As PropertyInfo(Of String) = _
		  RegisterProperty(Of String)(Function(c) c.ProductDescription)

		Private Shared ReadOnly _LocationCodeProperty As PropertyInfo(Of String) = _
		  RegisterProperty(Of String)(Function(c) c.Location)

		Private Shared ReadOnly _LocationDescriptionProperty As PropertyInfo(Of String) = _
		  RegisterProperty(Of String)(Function(c) c.LocationDescription)

		Private Shared ReadOnly _BinNoProperty As PropertyInfo(Of String) = _
		  RegisterProperty(Of String)(Function(c) c.BinNo)

		Private Shared ReadOnly _ReorderLevelProperty As PropertyInfo(Of Decimal) = _
		  RegisterProperty(Of Decimal)(Function(c) c.ReorderLevel)

		Private Shared ReadOnly _MaximumLevelProperty As PropertyInfo(Of Decimal) = _
		  RegisterProperty(Of Decimal)(Function(c) c.MaximumLevel)

		Private Shared ReadOnly _DaysToDeliverProperty As PropertyInfo(Of Decimal) = _
		  RegisterProperty(Of Decimal)(Function(c) c.DaysToDeliver)

		Private Shared ReadOnly _AllowSalesProperty As PropertyInfo(Of Boolean) = _
		  RegisterProperty(Of Boolean)(Function(c) c.AllowSales)

		Private Shared ReadOnly _AllowPurchasesProperty As PropertyInfo(Of Boolean) = _
		  RegisterProperty(Of Boolean)(Function(c) c.AllowPurchases)

		Private Shared ReadOnly _AllowJobsProperty As PropertyInfo(Of Boolean) = _
		  RegisterProperty(Of Boolean)(Function(c) c.AllowJobs)

		Private Shared ReadOnly _AllowServiceProperty As PropertyInfo(Of Boolean) = _
		  RegisterProperty(Of Boolean)(Function(c) c.AllowService)

		Private Shared ReadOnly _AllowInventoryProperty As PropertyInfo(Of Boolean) = _
		  RegisterProperty(Of Boolean)(Function(c) c.AllowInventory)

		Private Shared ReadOnly _AlternatePurchaseLocationProperty As PropertyInfo(Of String) = _
		  RegisterProperty(Of String)(Function(c) c.AlternatePurchaseLocation)

		Private Shared ReadOnly _AlternatePurchaseLocationDescriptionProperty As PropertyInfo(Of String) = _
		  RegisterProperty(Of String)(Function(c) c.AlternatePurchaseLocationDescription)

		Private Shared ReadOnly _ProductGroupCodeProperty As PropertyInfo(Of String) = _
		  RegisterProperty(Of String)(Function(c) c.ProductGroupCode)

		Private Shared ReadOnly _ProductGroupDescriptionProperty As PropertyInfo(Of String) = _
		  RegisterProperty(Of String)(Function(c) c.ProductGroupDescription)

		Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of String) = _
		  RegisterProperty(Of String)(Function(c) c.SortCode)

		Private Shared ReadOnly _SortCodeDescriptionProperty As PropertyInfo(Of String) = _
		  RegisterProperty(Of String)(Function(c) c.SortCodeDescription)

		Private Shared ReadOnly _IsDiminishingStockProperty As PropertyInfo(Of Boolean) = _
			  RegisterProperty(Of Boolean)(Function(c) c.IsDiminishingStock)

		Private Shared ReadOnly _LastPurchaseCostProperty As PropertyInfo(Of Decimal) = _
		  RegisterProperty(Of Decimal)(Function(c) c.LastPurchaseCost)

#End Region

	End Class
	''' <summary>
	''' Supplies only the import counterpart and the view check; the row and list types in the
	''' generic arguments drive everything else through the export base.
	''' </summary>
	Public Class ProductLocationExport
		Inherits CalvefenExportBase(Of ProductLocationExportInfoList, ProductLocationExportInfo)

		''' <summary>
		''' Returns a new import object on every read, so no state is shared between callers.
		''' </summary>
		Public Overrides ReadOnly Property ImportClass() As Import.ImportBase
			Get
				Return New ProductLocationImportBase
			End Get
		End Property

		''' <summary>
		''' Checks permission on ProductExport's full type name rather than this type's, so any user
		''' allowed the product export can view this one.
		''' </summary>
		Public Overrides ReadOnly Property CanAccessView() As Boolean
			Get
				Return Principal.CurrentPrincipal.CanAccessObject(GetType(ProductExport).FullName)
			End Get
		End Property

	End Class
End Namespace
