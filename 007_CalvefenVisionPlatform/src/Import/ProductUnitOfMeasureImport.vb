' Represents one product and unit-of-measure pairing during import, with the sell and purchase
' flags as the editable values. GetUnitOfMeasure fetches the stored row for the pair, or creates a
' new object with a fresh Id when none exists, and remembers whether new pairs are allowed. Three
' validation rules on the unit of measure are rechecked when the product changes. They query the
' database to require an existing pair when new ones are barred, a base unit matching the
' product's default unit, and whole units for serial-tracked products.
Imports Csla
Imports Calvefen.Vision.Platform.Inventory

Namespace Import

  <Serializable()>
  Public Class ProductUnitOfMeasureImport
    Inherits ImportBusinessBase(Of ProductUnitOfMeasureImport)

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _AllowNewProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowNew)
    ''' <summary>
    ''' Loaded from the fetch criteria and read by CheckProductUnitOfMeasureExists.
    ''' </summary>
    Private ReadOnly Property AllowNew As Boolean
      Get
        Return GetProperty(_AllowNewProperty)
      End Get
    End Property

    ''' <summary>
    ''' Holds a product Id despite its name: it is loaded from the ProductId column and compared
    ''' with ProductId in the rules.
    ''' </summary>
    Private Shared ReadOnly _ProductProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductCode)
    <ImportProperty("ProductId", "Calvefen.Vision.WinUI.Controls.RepositoryItemProductLookUpEdit")>
    <RequiredForNew()> <RequiredForUpdate()> <Validation.Required()>
    Public Property ProductCode As Integer
      Get
        Return GetProperty(_ProductProperty)
      End Get
      Set(value As Integer)
        SetProperty(_ProductProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasure)
    <ImportProperty("UnitOfMeasureId", "Calvefen.Vision.WinUI.Controls.RepositoryItemUnitOfMeasureLookUpEdit")>
    <RequiredForNew()> <RequiredForUpdate()> <Validation.Required()>
    Public Property UnitOfMeasure As Integer
      Get
        Return GetProperty(_UnitOfMeasureProperty)
      End Get
      Set(value As Integer)
        SetProperty(_UnitOfMeasureProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _CanSellProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanSell)
    <ImportProperty("CanSell")>
    Public Property CanSell As Boolean
      Get
        Return GetProperty(_CanSellProperty)
      End Get
      Set(value As Boolean)
        SetProperty(_CanSellProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _CanPurchaseProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanPurchase)
    <ImportProperty("CanPurchase")>
    Public Property CanPurchase As Boolean
      Get
        Return GetProperty(_CanPurchaseProperty)
      End Get
      Set(value As Boolean)
        SetProperty(_CanPurchaseProperty, value)
      End Set
    End Property


    ''' <summary>
    ''' Product and unit of measure identify the row and are loaded only through LoadProperty, so
    ''' writes to them are refused; all other properties defer to the base.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      If propertyName.Equals(_ProductProperty.Name) OrElse
         propertyName.Equals(_UnitOfMeasureProperty.Name) Then
        Return False
      Else
        Return MyBase.CanWriteProperty(propertyName)
      End If
    End Function

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ' All three rules attach to UnitOfMeasure with the same priority, 10.
      ValidationRules.AddRule(Of ProductUnitOfMeasureImport)(AddressOf CheckProductUnitOfMeasureExists, _UnitOfMeasureProperty, 10)
      ValidationRules.AddRule(Of ProductUnitOfMeasureImport)(AddressOf CheckProductUnitOfMeasureUsesBaseUnitOfMeasure, _UnitOfMeasureProperty, 10)
      ValidationRules.AddRule(Of ProductUnitOfMeasureImport)(AddressOf CheckUnitOfMeasureValid, _UnitOfMeasureProperty, 10)
      ' Changing ProductCode re-runs the unit-of-measure rules.
      ValidationRules.AddDependentProperty(_ProductProperty, _UnitOfMeasureProperty)
    End Sub

    Public Shared Function CheckUnitOfMeasureValid(target As ProductUnitOfMeasureImport, e As Csla.Validation.RuleArgs) As Boolean
      ' Fails only when both Ids are positive, the product is serial tracked and NumberOfUnits is
      ' fractional. For example, 2.5 has Ceiling 3 and Floor 2 and fails, while 2.0 passes. The
      ' unit of measure is loaded twice for this check.
      If target.ProductCode > 0 AndAlso target.UnitOfMeasure > 0 AndAlso _
         Core.CalvefenGeneralBusinessBase(Of Product).GetObject(target.ProductCode).IsSerialTracked AndAlso
         Math.Ceiling(Core.CalvefenGeneralBusinessBase(Of Inventory.UnitOfMeasure).GetObject(target.UnitOfMeasure).NumberOfUnits) <> Math.Floor(Core.CalvefenGeneralBusinessBase(Of Inventory.UnitOfMeasure).GetObject(target.UnitOfMeasure).NumberOfUnits) Then
        e.Description = "This product Is serial tracked you can include only whole unit Of measures."
        Return False
      End If

      Return True
    End Function

    Public Shared Function CheckProductUnitOfMeasureExists(target As ProductUnitOfMeasureImport, e As Csla.Validation.RuleArgs) As Boolean
      ' Applies only when new pairs are barred and both Ids are positive; the pair must then match
      ' exactly one ProductUnitOfMeasure row. Otherwise the rule passes.
      If Not target.AllowNew AndAlso target.ProductCode > 0 AndAlso target.UnitOfMeasure > 0 Then
        ' The description is set up front and only matters when the count is not 1.
        e.Description = "New product UnitOfMeasure combination not allowed"
        Dim count As Integer = Core.Data.ScalarCommand.Execute(Of Integer)(String.Format("SELECT COUNT(1) FROM {0} WHERE {1} = @ProductId AND {2} = @UnitOfMeasureId", "[ic].[ProductUnitOfMeasure]", "ProductId", "UnitOfMeasureId"),
                                                                                        New Dictionary(Of String, Object) From {{"@ProductId", target.ProductCode},
                                                                                                                                {"@UnitOfMeasureId", target.UnitOfMeasure}})
        Return count = 1
      End If
      Return True
    End Function

    Public Shared Function CheckProductUnitOfMeasureUsesBaseUnitOfMeasure(target As ProductUnitOfMeasureImport, e As Csla.Validation.RuleArgs) As Boolean
      ' Runs for every pair, whatever AllowNew or the Id values are.
      e.Description = "Unit Of Measure must have the a base Unit of Measure the same as the default Unit of Measure for the product"
      ' Because AND binds tighter than OR, this counts a unit with the given Id whose base unit is
      ' the product's default unit, or a unit with no base unit and the given Id. The rule passes
      ' only when exactly one row matches.
      Dim count As Integer = Core.Data.ScalarCommand.Execute(Of Integer)(String.Format("SELECT COUNT(1)  
                                                                                         FROM {0} UOM
                                                                                         WHERE UOM.{1} IN
                                                                                                ( SELECT POM.{2} 
                                                                                                  FROM {3} POM
                                                                                                  WHERE POM.{4}= {5}
                                                                                                  AND POM.{6} = 1)
                                                                                         AND UOM.{7} = {8}
                                                                                         OR (UOM.{9}  IS NULL
                                                                                                 AND {10} =  {11} )",
                                                                                       "[ic].[UnitOfMeasure]", "BaseUnitOfMeasureId", "UnitOfMeasureId", "[ic].[ProductUnitOfMeasure]", "ProductId",
                                                                                                                                                                          "@ProductId", "IsDefault",
                                                                                                                                                                          "UnitOfMeasureId", "@UnitOfMeasureId",
                                                                                                                                                                          "BaseUnitOfMeasureId", "UnitOfMeasureId",
                                                                                                                                                                          "@UnitOfMeasureId"),
                                                                                        New Dictionary(Of String, Object) From {{"@ProductId", target.ProductCode},
                                                                                                                                {"@UnitOfMeasureId", target.UnitOfMeasure}})
      Return count = 1
    End Function

#Region " Factory Methods "

    Public Shared Function GetUnitOfMeasure(ProductId As Integer, UnitOfMeasureId As Integer, AllowNew As Boolean) As ProductUnitOfMeasureImport
      ' AllowNew travels inside the criteria into the fetched object.
      Return DataPortal.Fetch(Of ProductUnitOfMeasureImport)(New ProductUnitOfMeasureImportcriteria(ProductId, UnitOfMeasureId, AllowNew))
    End Function

    Private Overloads Sub DataPortal_Fetch(criteria As ProductUnitOfMeasureImportcriteria)
      ' Loaded first so it is in place before either branch runs rules.
      LoadProperty(_AllowNewProperty, criteria.AllowNew)
      Using cm = Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cmd = cm.Connection.CreateCommand()
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ProductId AND {2} = @UnitOfMeasureId", "[ic].[ProductUnitOfMeasure]", "ProductId", "UnitOfMeasureId")
          cmd.Parameters.AddWithValue("@ProductId", criteria.Product)
          cmd.Parameters.AddWithValue("@UnitOfMeasureId", criteria.UnitOfMeasure)
          Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
            ' With no stored row for the pair, a new object is built from the criteria and its
            ' rules are checked at once.
            If Not dr.Read Then
              DataPortal_Create(criteria)
              CheckRules()
            Else
              With dr
                LoadProperty(_IdProperty, .GetInteger("ProductUnitOfMeasureId"))
                LoadProperty(_ProductProperty, dr.GetInteger("ProductId"))
                LoadProperty(_UnitOfMeasureProperty, dr.GetInteger("UnitOfMeasureId"))
                LoadProperty(_CanSellProperty, .GetBoolean("CanSell"))
                LoadProperty(_CanPurchaseProperty, .GetBoolean("CanPurchase"))
              End With
            End If
          End Using
        End Using
      End Using
      ' Rules run again on both paths, so a fetched existing row is validated too.
      ValidationRules.CheckRules()
    End Sub

    Private Overloads Sub DataPortal_Create(criteria As ProductUnitOfMeasureImportcriteria)
      ' A new object takes its Id from GetNextId, not from the database.
      LoadProperty(_IdProperty, GetNextId)
      LoadProperty(_ProductProperty, criteria.Product)
      LoadProperty(_UnitOfMeasureProperty, criteria.UnitOfMeasure)
      MyBase.DataPortal_Create()
      ' Marked new after the base create so the object is treated as an insert.
      MarkNew()
    End Sub

    <Serializable()>
    Private Class ProductUnitOfMeasureImportcriteria

      Public ReadOnly Property Product As Integer
        Get
          Return _Product
        End Get
      End Property
      Dim _Product As Integer

      Public ReadOnly Property UnitOfMeasure As Integer
        Get
          Return _UnitOfMeasure
        End Get
      End Property
      Dim _UnitOfMeasure As Integer

      Public ReadOnly Property AllowNew As Boolean
        Get
          Return _AllowNew
        End Get
      End Property
      Dim _AllowNew As Boolean

      Public Sub New(Product As Integer, UnitOfMeasure As Integer, AllowNew As Boolean)
        Me._Product = Product
        Me._UnitOfMeasure = UnitOfMeasure
        Me._AllowNew = AllowNew
      End Sub

    End Class
#End Region

  End Class


End Namespace
