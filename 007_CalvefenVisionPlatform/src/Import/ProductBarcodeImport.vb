' Represents one imported product barcode as a CSLA business object, keyed by product id and
' barcode text. GetBarcode sends a private criteria object through the data portal to
' DataPortal_Fetch. DataPortal_Fetch reads the matching [ic].[ProductBarcode] row, or falls back
' to DataPortal_Create when none exists. ProductCode and Barcode are locked against writing. The
' optional Location and UnitOfMeasure each have a rule that queries the database to confirm the
' value is assigned to the product.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports System.Data.SqlClient.SqlException
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports System.Data.SqlClient

Namespace Import
	Public Class ProductBarcodeImport
		Inherits ImportBusinessBase(Of ProductBarcodeImport)

#Region " Business Methods "

#Region " Properties and Methods "

    ''' <summary>
    ''' Id is read-only to callers. It is filled from the ProductBarcodeId column on fetch, or from
    ''' GetNextId on create.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
	Public Overrides ReadOnly Property Id() As Integer
		Get
            Return GetProperty(_IdProperty)
		End Get
    End Property

    ''' <summary>
    ''' Holds the flag passed to GetBarcode. DataPortal_Fetch loads it first, so it is set on both
    ''' the fetched and the created path.
    ''' </summary>
    Private Shared ReadOnly _AllowNewProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowNew)
    Private ReadOnly Property AllowNew() As Boolean
        Get
            Return GetProperty(_AllowNewProperty)
        End Get
    End Property

    ''' <summary>
    ''' Registered for ProductCode. Both lookup rules use it to scope their query to this product.
    ''' </summary>
    Private Shared ReadOnly _ProductCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductCode)
    ''' <summary>
    ''' Gets and sets the Product.
    ''' </summary>
    ''' <value>The value to assign to the Product.</value>
    <Required()>
    <ImportProperty("ProductId", "Calvefen.Vision.WinUI.Controls.RepositoryItemProductLookUpEdit")>
    <RequiredForUpdate()>
    <RequiredForNew()>
    Public Property ProductCode() As Integer
		Get
            Return GetProperty(_ProductCodeProperty)
		End Get
		Set(ByVal value As Integer)
            SetProperty(_ProductCodeProperty, value)
		End Set
	End Property

    ''' <summary>
    ''' Barcode is required, limited to 50 characters by its StringLength attribute, and forms the
    ''' row key together with ProductCode.
    ''' </summary>
    Private Shared ReadOnly _BarcodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Barcode)
    <Required()>
    <ImportProperty("Barcode")>
	<RequiredForUpdate()>
    <RequiredForNew()>
    <StringLength(50)>
	Public Property Barcode() As String
		Get
            Return GetProperty(_BarcodeProperty)
		End Get
		Set(ByVal value As String)
            SetProperty(_BarcodeProperty, value)
		End Set
	End Property

    ''' <summary>
    ''' Location is optional. A value of 0 means unset and passes IsValidLocation without a query.
    ''' </summary>
    Private Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Location)
    ''' <summary>
    ''' Gets and sets the Location.
    ''' </summary>
    ''' <value>The value to assign to the Location.</value>
    <ImportProperty("LocationId", "Calvefen.Vision.WinUI.Controls.RepositoryItemLocationLookUpEdit")>
    Public Property Location() As Integer
		Get
            Return GetProperty(_LocationProperty)
		End Get
		Set(ByVal value As Integer)
            SetProperty(_LocationProperty, value)
		End Set
	End Property

    ''' <summary>
    ''' UnitOfMeasure is optional in the same way. A value of 0 passes IsValidUnitOfMeasure without
    ''' a query.
    ''' </summary>
    Private Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasure)
    ''' <summary>
    ''' Gets and sets the UnitOfMeasure.
    ''' </summary>
    ''' <value>The value to assign to the UnitOfMeasure.</value>
    <ImportProperty("UnitOfMeasureId", "Calvefen.Vision.WinUI.Controls.RepositoryItemUnitOfMeasureLookUpEdit")>
    Public Property UnitOfMeasure() As Integer
		Get
            Return GetProperty(_UnitOfMeasureProperty)
		End Get
		Set(ByVal value As Integer)
            SetProperty(_UnitOfMeasureProperty, value)
		End Set
    End Property

    ''' <summary>
    ''' Blocks writes to ProductCode and Barcode, the pair that fetch or create fixed. Other
    ''' property names are decided by the base class.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
        If propertyName.Equals(_ProductCodeProperty.Name) = True OrElse propertyName.Equals(_BarcodeProperty.Name) = True Then
            Return False
        Else
            Return MyBase.CanWriteProperty(propertyName)
        End If
    End Function

#End Region

	Protected Overrides Sub AddBusinessRules()

		MyBase.AddBusinessRules()

        ' Both lookup rules run at priority 5, each attached to the property it checks.
        ValidationRules.AddRule(Of ProductBarcodeImport)(AddressOf IsValidLocation, _LocationProperty, 5)
        ValidationRules.AddRule(Of ProductBarcodeImport)(AddressOf IsValidUnitOfMeasure, _UnitOfMeasureProperty, 5)
    End Sub

    ''' <summary>
    ''' Passes at once when Location is 0. Otherwise it counts [ic].[ProductLocation] rows that pair
    ''' this location with the product, and passes only if the count is above zero. For example,
    ''' Location 12 and ProductCode 40 produce WHERE PL.LocationId = 12 AND PL.ProductId = 40, and a
    ''' count of 0 fails the rule with the message below.
    ''' </summary>
    Private Shared Function IsValidLocation(ByVal target As ProductBarcodeImport, ByVal e As Csla.Validation.RuleArgs) As Boolean
        If target.Location = 0 OrElse IsNothing(target.Location) = True Then
            Return True
        End If

        e.Description = "Location must be assigned to the product"
        ' The table and column names are literals. The location and product ids are formatted into
        ' the query text as integers, so each non-zero location costs one scalar query per check.
        Return ScalarCommand.Execute(Of Integer)(String.Format("SELECT COUNT(1) 
																								FROM {0} PL
																								WHERE PL.{1} = {2}
																								AND PL.{3} = {4}",
           "[ic].[ProductLocation]",
           "LocationId",
           target.Location,
           "ProductId",
           target.ProductCode)) > 0
    End Function
    ''' <summary>
    ''' Mirrors IsValidLocation against [ic].[ProductUnitOfMeasure]. A unit of 0 passes, and any
    ''' other unit passes only if a row links it to the product.
    ''' </summary>
    Private Shared Function IsValidUnitOfMeasure(ByVal target As ProductBarcodeImport, ByVal e As Csla.Validation.RuleArgs) As Boolean
        If target.UnitOfMeasure = 0 OrElse IsNothing(target.UnitOfMeasure) = True Then
            Return True
        End If
        e.Description = "Unit of Measure must be assigned to the product"
        Return ScalarCommand.Execute(Of Integer)(String.Format("SELECT COUNT(1)  
																								FROM {0} PUOM
																								WHERE PUOM.{1} = {2}
																								AND PUOM.{3} = {4}",
           "[ic].[ProductUnitOfMeasure]",
           "UnitOfMeasureId",
           target.UnitOfMeasure,
           "ProductId",
           target.ProductCode)) > 0
    End Function


#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Always yields an object. It is the stored barcode row when one matches, or a new object
    ''' holding the given product and barcode.
    ''' </summary>
    Public Shared Function GetBarcode(ByVal ProductId As Integer, ByVal Barcode As String, AllowNew As Boolean) As ProductBarcodeImport
        Return DataPortal.Fetch(Of ProductBarcodeImport)(New ProductBarcodeImportcriteria(ProductId, Barcode, AllowNew))
    End Function
    <Serializable()>
    Private Class ProductBarcodeImportcriteria
        Private _Product As Integer
        Private _Barcode As String
        Private _AllowNew As Boolean

        Public ReadOnly Property Product() As Integer
            Get
                Return _Product
            End Get
        End Property

        Public ReadOnly Property Barcode() As String
            Get
                Return _Barcode
            End Get
        End Property

        Public ReadOnly Property AllowNew() As Boolean
            Get
                Return _AllowNew
            End Get
        End Property

        Public Sub New(ByVal Product As Integer, ByVal Barcode As String, ByVal AllowNew As Boolean)
            _Product = Product
            _Barcode = Barcode
            _AllowNew = AllowNew
        End Sub
    End Class

    ''' <summary>
    ''' Looks up the barcode for the product. When there is no match, it creates a new object
    ''' instead, so the caller always gets a populated result.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As ProductBarcodeImportcriteria)
        LoadProperty(_AllowNewProperty, criteria.AllowNew)
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = ctx.Connection.CreateCommand()
                cmd.CommandType = CommandType.Text
                ' Both sides are cast to VARBINARY(255), so the barcode is compared byte for byte
                ' rather than through the column's collation. Differences such as letter case
                ' therefore count as a mismatch.
                cmd.CommandText = String.Format("SELECT * FROM {0} 
															WHERE {1} = @ProductId 
															AND CAST({2} AS VARBINARY(255)) = CAST( @Barcode AS VARBINARY(255))",
							 "[ic].[ProductBarcode]",
							 "ProductId",
							 "Barcode")

                cmd.Parameters.AddWithValue("@ProductId", criteria.Product)
                cmd.Parameters.AddWithValue("@Barcode", criteria.Barcode)

                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                    ' When no row matches, the object is created from the criteria and checked at
                    ' once, so rule results are available on return. Return skips the column
                    ' loads.
                    If (Not dr.Read) Then
                        DataPortal_Create(criteria)
                        CheckRules()
                        Return
                    End If

                    With dr
                        LoadProperty(_IdProperty, .GetInteger("ProductBarcodeId"))
                        LoadProperty(_ProductCodeProperty, dr.GetInteger("ProductId"))
                        LoadProperty(_BarcodeProperty, dr.GetString("Barcode"))
                        LoadProperty(_UnitOfMeasureProperty, dr.GetInteger("UnitOfMeasureId"))
                        LoadProperty(_LocationProperty, dr.GetInteger("LocationId"))
                    End With
                End Using
            End Using
        End Using

	End Sub

    ''' <summary>
    ''' Sets a fresh Id plus the product and barcode from the criteria. Location and UnitOfMeasure
    ''' stay 0, which both lookup rules accept. MarkNew runs after the base create so the object
    ''' ends up flagged as new.
    ''' </summary>
    Private Overloads Sub DataPortal_Create(ByVal criteria As ProductBarcodeImportcriteria)
        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_ProductCodeProperty, criteria.Product)
        LoadProperty(_BarcodeProperty, criteria.Barcode)

        MyBase.DataPortal_Create()
        Me.MarkNew()

    End Sub

#End Region

End Class
End Namespace
