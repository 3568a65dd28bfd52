' Holds one read-only row of the product-customer export, keyed by an integer id. It carries
' product and customer codes with their descriptions, the customer's own code for the product, a
' unit of measure and free-text notes. The owning list's fetch hands each reader row to GetObject.
' GetObject routes through the CSLA data portal to Child_Fetch, which loads each property from a
' named column. Two columns feed properties with different names.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports ADL = Calvefen.Vision.Platform.Core.Data

Namespace Export
	Public Class ProductCustomerExportInfo
		Inherits CalvefenReadOnlyBase(Of ProductCustomerExportInfo)

#Region " Properties & Methods "

		Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
		Public Overrides ReadOnly Property Id() As Integer
			Get
				Return ReadProperty(_IdProperty)
			End Get
		End Property

		Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
		''' <summary>
		''' Returns the Id as text, so id 7 gives "7". The customer's own code for the product is
		''' held in CustomerProductCode instead.
		''' </summary>
		Public ReadOnly Property Code() As String
			Get
				Return Id.ToString
			End Get
		End Property

		Private Shared ReadOnly _ProductCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductCode)
		Public ReadOnly Property ProductCode() As String
			Get
				Return ReadProperty(_ProductCodeProperty)
			End Get
		End Property

		Private Shared ReadOnly _ProductDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductDescription)
		Public ReadOnly Property ProductDescription() As String
			Get
				Return ReadProperty(_ProductDescriptionProperty)
			End Get
		End Property

		Private Shared ReadOnly _CustomerCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerCode)
		Public ReadOnly Property CustomerCode() As String
			Get
				Return ReadProperty(_CustomerCodeProperty)
			End Get
		End Property

		Private Shared ReadOnly _CustomerDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerDescription)
		Public ReadOnly Property CustomerDescription() As String
			Get
				Return ReadProperty(_CustomerDescriptionProperty)
			End Get
		End Property

		Private Shared ReadOnly _CustomerProductCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerProductCode)
		Public ReadOnly Property CustomerProductCode() As String
			Get
				Return ReadProperty(_CustomerProductCodeProperty)
			End Get
		End Property

		Private Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureCode)
		Public ReadOnly Property UnitOfMeasureCode() As String
			Get
				Return ReadProperty(_UnitOfMeasureCodeProperty)
			End Get
		End Property

		Private Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureDescription)
		Public ReadOnly Property UnitOfMeasureDescription() As String
			Get
				Return ReadProperty(_UnitOfMeasureDescriptionProperty)
			End Get
		End Property

		Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
		Public ReadOnly Property Notes() As String
			Get
				' Unlike the other getters, this one uses GetProperty, which in CSLA applies
				' read-authorization rules before returning the value.
				Return GetProperty(_NotesProperty)
			End Get
		End Property

#End Region

		Public Sub New()
			' use factory methods and do not use direct creation.

		End Sub

#Region " Data Access & Factory Methods "

		''' <summary>
		''' The list's fetch calls this once per row. The reader must already sit on the row to
		''' load, and it is not advanced here.
		''' </summary>
		Friend Shared Function GetObject(ByVal dr As ADL.ExtendedSafeDataReader) As ProductCustomerExportInfo
			Return DataPortal.FetchChild(Of ProductCustomerExportInfo)(dr)
		End Function

		''' <summary>
		''' The data portal reaches this through FetchChild. Every column named here must exist in
		''' the view's result set.
		''' </summary>
		Private Sub Child_Fetch(ByVal edr As ADL.ExtendedSafeDataReader)
			With edr
				' The ProductCustomerId column becomes Id, which Code then shows as text.
				LoadProperty(_IdProperty, .GetInteger("ProductCustomerId"))
				LoadProperty(_ProductCodeProperty, .GetString("ProductCode"))
				LoadProperty(_ProductDescriptionProperty, .GetString("ProductDescription"))
				LoadProperty(_CustomerCodeProperty, .GetString("CustomerCode"))
				' The view's CustomerName column fills CustomerDescription.
				LoadProperty(_CustomerDescriptionProperty, .GetString("CustomerName"))
				' The view's Code column is the customer's code for the product and fills
				' CustomerProductCode, not this object's Code property.
				LoadProperty(_CustomerProductCodeProperty, .GetString("Code"))
				LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
				LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
				LoadProperty(_NotesProperty, .GetString("Notes"))
			End With

		End Sub

#End Region


	End Class


End Namespace
