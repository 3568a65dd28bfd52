' Represents an inventory line on a service action template. The Account property holds the
' product id, and Location and UnitOfMeasure hold ids that are resolved through the shared detail
' cache. Validation checks the product first, then checks that the location and unit of measure
' belong to that product. Dependent-property links recheck quantity and the other fields when the
' product, location or unit changes. When the product changes, a rule fills in the description, a
' default service location and a default unit, and those new values then go through the location
' and unit checks. Creation goes through data-portal child factories that stamp the line type as
' IC.
Imports Csla
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Service

<Serializable()> _
Public NotInheritable Class ICServiceActionTemplateLine
    Inherits ServiceActionTemplateLine
    Implements IProductDetail

#Region " Business Properties & Methods "

    ''' <inheritdoc />
    Public ReadOnly Property ProductDetails As ProductDetailInfo Implements IProductDetail.ProductDetails
        Get
            ' Keyed by Account, which holds the product id on this line, so reading this again
            ' after Account changes returns the new product's details.
            Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Account)
        End Get
    End Property

    Public ReadOnly Property LocationDetails As LocationDetailInfo
        Get
            Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Location)
        End Get
    End Property

    Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
        Get
            Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
        End Get
    End Property

    ''' <summary>
    ''' Returns the Unit of Measure Factor for the selected product unit of measure
    ''' </summary>
    ''' <value>
    ''' The UoM factor of the selected unit of measure for the product
    ''' </value>
    Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
        Get
            ' The factor comes from the product's own unit-of-measure list for the selected unit,
            ' not from the general unit details.
            Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
        End Get
    End Property

#End Region

#Region " Business Rules "

    ''' <inheritdoc />
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        Select Case propertyName
            ' Location and unit of measure are always writable; cost and unit cost are writable
            ' only when the current product allows unit cost edits, so switching products can lock
            ' or unlock them.
            Case _LocationProperty.Name, _UnitOfMeasureProperty.Name
                Return True
            Case _CostProperty.Name, _UnitCostProperty.Name
                Return ProductDetails.AllowUnitCostEdit
            Case Else
                Return MyBase.CanWriteProperty(propertyName)
        End Select
    End Function


    ''' <inheritdoc />
    Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
        MyBase.OnChildChanged(e)
    End Sub

    ''' <inheritdoc />
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ' Product validation runs at priority 0; the location, unit and default-filling rules run
        ' at priority 1, after it.
        Me.ValidationRules.AddRule(AddressOf CommonRules.ValidProduct, _AccountProperty, 0)
        Me.ValidationRules.AddRule(Of ICServiceActionTemplateLine)(AddressOf IsValidLocation, _
                                                                 _LocationProperty, 1)
        Me.ValidationRules.AddRule(Of ICServiceActionTemplateLine)(AddressOf IsValidUoM, _
                                                                 _UnitOfMeasureProperty, 1)
        Me.ValidationRules.AddRule(Of ICServiceActionTemplateLine)(AddressOf UpdateProductRelatedProperties, _
                                                                 _AccountProperty, 1)
        ' Each link reruns the second property's rules when the first is checked: a new product
        ' revalidates location, quantity and unit, and a new location or unit revalidates
        ' quantity.
        Me.ValidationRules.AddDependentProperty(_AccountProperty, _LocationProperty)
        Me.ValidationRules.AddDependentProperty(_AccountProperty, _QuantityProperty)
        Me.ValidationRules.AddDependentProperty(_AccountProperty, _UnitOfMeasureProperty)
        Me.ValidationRules.AddDependentProperty(_LocationProperty, _QuantityProperty)
        Me.ValidationRules.AddDependentProperty(_UnitOfMeasureProperty, _QuantityProperty)
    End Sub

    Private Shared Function IsValidAccount(ByVal target As ICServiceActionTemplateLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Return CommonRules.ValidProduct(target, e)
    End Function

    Private Shared Function IsValidLocation(ByVal target As ICServiceActionTemplateLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' Three increasingly strict checks, each with its own message: the location exists, the
        ' product has it, and that product location allows service. Example: a real location that
        ' the product has but with AllowService off fails only the third check.
        If Not target.LocationDetails.IsValid Then
            e.Description = "A valid location must be selected"
            Return False
        End If
        If Not target.ProductDetails.ProductLocations.Any(Function(obj) obj.Id = target.Location) Then
            e.Description = "A valid location used by the product must be selected"
            Return False
        End If
        If Not target.ProductDetails.ProductLocations.Any(Function(obj) obj.Id = target.Location AndAlso obj.AllowService) Then
            e.Description = "A valid location that can be stocked by the product must be selected"
            Return False
        End If

        Return True
    End Function

    Private Shared Function IsValidUoM(ByVal target As ICServiceActionTemplateLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
        If Not target.UnitOfMeasureDetails.IsValid Then
            e.Description = "A valid unit of measure must be selected"
            Return False
        End If
        ' A unit that exists but is not in the product's list fails here, for example a valid unit
        ' that belongs only to another product.
        If Not target.ProductDetails.ProductUnitOfMeasures.Any(Function(obj) obj.Id = target.UnitOfMeasure) Then
            e.Description = "A valid unit of measure used by the product must be selected"
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Updates properties relating to the inventory product
    ''' </summary>
    ''' <param name="target">Object</param>
    ''' <param name="e">Argument</param>
    ''' <returns>True</returns>
    Private Shared Function UpdateProductRelatedProperties(target As ICServiceActionTemplateLine, e As Csla.Validation.RuleArgs) As Boolean

        ' Any RuleState other than Undefined turns this rule into a successful no-op.
        If (target.RuleState <> Csla.ApplicationContext.RuleContextModes.Undefined) Then
            Return True
        End If
        ' Defaults are applied only when the product field is dirty, so an unchanged product keeps
        ' the current location and unit.
        If target.FieldManager.IsFieldDirty(_AccountProperty) Then
            target.Description = target.ProductDetails.Description
            ' The default location is the service-enabled product location with the lowest Code;
            ' if there is none, Location is set to 0.
            Dim productLocation = target.ProductDetails.ProductLocations _
                                                .OrderBy(Function(obj) obj.Code) _
                                                .FirstOrDefault(Function(obj) obj.AllowService)
            target.Location = If(productLocation Is Nothing, 0, productLocation.Id)
            ' The preferred unit is the first base unit that can be sold or bought; failing that,
            ' the last unit that can be sold or bought; failing both, 0. Example: units Each
            ' (base, neither sold nor bought) and Box (bought) give Box.
            Dim uom = target.ProductDetails.ProductUnitOfMeasures _
                                                .FirstOrDefault(Function(obj) (obj.CanSell OrElse obj.CanBuy) AndAlso obj.Base)
            If uom Is Nothing Then uom = target.ProductDetails.ProductUnitOfMeasures.LastOrDefault(Function(obj) (obj.CanSell OrElse obj.CanBuy))

            target.UnitOfMeasure = If(uom Is Nothing, 0, uom.Id)
        End If

        Return True
    End Function

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Private constructor to restrict direct instantiation
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

#End Region

#Region " Factory Methods "

    Protected Friend Overloads Shared Function NewObject() As ICServiceActionTemplateLine
        Return DataPortal.CreateChild(Of ICServiceActionTemplateLine)()
    End Function

    Protected Friend Overloads Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader) As ICServiceActionTemplateLine
        Return DataPortal.FetchChild(Of ICServiceActionTemplateLine)(edr)
    End Function

    Protected Friend Overloads Shared Function GetObject(ByVal source As ServiceActionTemplateLine) As ICServiceActionTemplateLine
        ' A missing source gives a new blank IC line instead of a copy.
        If source Is Nothing Then Return DataPortal.CreateChild(Of ICServiceActionTemplateLine)()
        Return DataPortal.CreateChild(Of ICServiceActionTemplateLine)(source)
    End Function

#End Region

#Region " Data Access "

    Protected Overloads Sub Child_Create()
        ' LoadProperty stamps the IC line type without authorization or rule checks, before the
        ' base creation logic runs.
        LoadProperty(_LineTypeProperty, ServiceLineType.IC)
        MyBase.Child_Create()
    End Sub

    Protected Overloads Sub Child_Create(source As ServiceActionTemplateLine)
        LoadProperty(_LineTypeProperty, ServiceLineType.IC)
        MyBase.Child_Create(source)
    End Sub

    Public Shadows Sub Child_Insert(ByVal parent As ServiceActionTemplate)
        ' Insert and update share one routine; the data portal calls these methods by name with
        ' the parent template.
        OnInsertUpdate(parent)
    End Sub

    Public Shadows Sub Child_Update(ByVal parent As ServiceActionTemplate)
        OnInsertUpdate(parent)
    End Sub

    Public Shadows Sub Child_DeleteSelf(ByVal parent As ServiceActionTemplate)
        OnDeleteSelf(parent)
    End Sub

#End Region

End Class
End Namespace
