#Region " Imports "

Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory

#End Region

Namespace Debtors.Transaction

#Region "Sales Line Source From object"

  ''' <summary>
  ''' Sales Inventory Secondary Source Detail object which holds secondary Inventory items were marked and required to be secondarily
  ''' for any line item which holds a Source From Product
  ''' </summary>
  ''' <remarks></remarks>
  <Serializable()> _
  Public NotInheritable Class SalesLineSourceProductFrom : Inherits CalvefenGeneralBusinessBase(Of SalesLineSourceProductFrom)
      Implements IICTransactionLine

#Region " Shared Properties "

    ''' <summary>
    ''' Product is loaded only by Child_Fetch and Child_Create and has no setter.
    ''' </summary>
    Private Shared ReadOnly _ProductProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.Product)

    Protected Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.Location)

    Private Shared ReadOnly _ProductUnitOfMeasureProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.ProductUnitOfMeasure)

    Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = _
    RegisterProperty(Of Decimal)(Function(c) c.Quantity)

    Private Shared ReadOnly _SourceFromQuantityProperty As PropertyInfo(Of Decimal) = _
    RegisterProperty(Of Decimal)(Function(c) c.SourceFromQuantity)

    Private Shared ReadOnly _MethodChoiceProperty As PropertyInfo(Of Enumerations.SourceFromProductChoice) = _
    RegisterProperty(Of Enumerations.SourceFromProductChoice)(Function(c) c.MethodChoice)

    Protected Shared ReadOnly _SourceFromLocationProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.SourceFromLocation)

#End Region

#Region " Properties "


    Public ReadOnly Property Line As Transaction.ISalesTransactionLine
      Get
        ' Nothing when the parent is not a sales transaction line, as for a detached copy.
        Return TryCast(Me.Parent, ISalesTransactionLine)
      End Get
    End Property

    ''' <summary>
    ''' Shared by both inventory postings as their line reference.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
      Get
        ' always something greater than zero
        ' even though as a collection it is assigned the value of the one item 
        ' held within the object list
        Return 1
      End Get
    End Property

    Public ReadOnly Property Product As Integer
      Get
        Return GetProperty(_ProductProperty)
      End Get
    End Property

    Public ReadOnly Property ProductDetails As Inventory.ProductDetailInfo
      Get
        Return DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(Me.Product)
      End Get
    End Property

    Public ReadOnly Property ProductCode As String
      Get
        Return Me.ProductDetails.Code
      End Get
    End Property

    Public ReadOnly Property ProductDescription As String
      Get
        Return Me.ProductDetails.Description
      End Get
    End Property

    Public ReadOnly Property ProductBaseUnitOfMeasure As Integer
      Get
        Return Me.ProductDetails.ProductUnitOfMeasures.BaseUOM.Id
      End Get
    End Property

    Public ReadOnly Property ProductBaseUnitOfMeasureDescription As String
      Get
        Return String.Format("{0} ({1})", Me.ProductDetails.ProductUnitOfMeasures.BaseUOM.Code, Me.ProductDetails.ProductUnitOfMeasures.BaseUOM.Description)
      End Get
    End Property

    Public ReadOnly Property StockOnHand() As Decimal
      Get
        Return Me.ProductDetails.GetStockOnHand(Me.Location)
      End Get
    End Property

    Public ReadOnly Property StockAvailable() As Decimal
      Get
        Return Me.ProductDetails.GetStockAvailable(Me.Location)
      End Get
    End Property

    Public ReadOnly Property StockFree() As Decimal
      Get
        Return Me.ProductDetails.GetStockFree(Me.Location)
      End Get
    End Property

    <Required()> _
    Public Property Location As Integer
      Get
        Return GetProperty(_LocationProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_LocationProperty, value)
        ' Location is shadowed on the parent line, so both stay the same.
        If Not Me.Line Is Nothing Then Me.Line.Location = value
      End Set
    End Property

    Public ReadOnly Property LocationDetails As Inventory.LocationDetailInfo
      Get
        Return DetailInfoCache.GetCache.GetObject(Of Inventory.LocationDetailInfo)(Me.Location)
      End Get
    End Property

    Public Property ProductUnitOfMeasure As Integer
      Get
        Return GetProperty(_ProductUnitOfMeasureProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_ProductUnitOfMeasureProperty, value)
        ' The unit of measure is shadowed on the parent line as UnitOfMeasure.
        If Not Me.Line Is Nothing Then Me.Line.UnitOfMeasure = value
      End Set
    End Property

    Public ReadOnly Property ProductUnitOfMeasureFactor() As Decimal
      Get
        Return Me.ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.ProductUnitOfMeasure)
      End Get
    End Property

    Public ReadOnly Property BaseQuantity() As Decimal
      Get
        ' Converts to base units, rounded to 4 places. For example, 2.5 at a factor of 12 gives
        ' 30.
        Return Decimal.Round(Me.Quantity * Me.ProductUnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
      End Get
    End Property

    <PositiveRange()> _
    Public Property Quantity() As Decimal
      Get
        Return GetProperty(_QuantityProperty)
      End Get
      Set(ByVal value As Decimal)
        ' Quantities are held to 4 decimal places, rounding midpoints away from zero.
        SetProperty(_QuantityProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
        ' The line's QuantityDeliver follows this quantity.
        If Not Me.Line Is Nothing Then Me.Line.QuantityDeliver = Me.Quantity
      End Set
    End Property

    Public ReadOnly Property SourceFromProduct() As Integer
      Get
        Return Me.ProductDetails.SourceFromProduct
      End Get
    End Property

    Public ReadOnly Property SourceFromProductDetails As Inventory.ProductDetailInfo
      Get
        Return DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(Me.SourceFromProduct)
      End Get
    End Property

    Public ReadOnly Property SourceFromProductCode As String
      Get
        Return Me.SourceFromProductDetails.Code
      End Get
    End Property

    Public ReadOnly Property SourceFromProductDescription As String
      Get
        Return Me.SourceFromProductDetails.Description
      End Get
    End Property

    Public ReadOnly Property SourceFromProductBaseUnitOfMeasure As Integer
      Get
        Return Me.SourceFromProductDetails.ProductUnitOfMeasures.BaseUOM.Id
      End Get
    End Property

    Public ReadOnly Property SourceFromProductBaseUnitOfMeasureDescription As String
      Get
        Return String.Format("{0} ({1})", Me.SourceFromProductDetails.ProductUnitOfMeasures.BaseUOM.Code, Me.SourceFromProductDetails.ProductUnitOfMeasures.BaseUOM.Description)
      End Get
    End Property

    Public ReadOnly Property SourceFromStockAvailable As Decimal
      Get
        Return Me.SourceFromProductDetails.GetStockAvailable(SourceFromLocation)
      End Get
    End Property

    Public ReadOnly Property SourceFromStockOnHand As Decimal
      Get
        Return Me.SourceFromProductDetails.GetStockOnHand(SourceFromLocation)
      End Get
    End Property

    Public ReadOnly Property SourceFromStockFree As Decimal
      Get
        Return Me.SourceFromProductDetails.GetStockFree(SourceFromLocation)
      End Get
    End Property

    Public ReadOnly Property SourceFromProductRatio() As Decimal
      Get
        ' An unset ratio reads as 0.
        Return ProductDetails.SourceFromProductRatio.GetValueOrDefault
      End Get
    End Property

    Public ReadOnly Property SourceFromProductRatioDescription() As String
      Get
        ' Shows up to 8 decimals, e.g. 12.5 shows as "12.5 to 1 ratio".
        Return String.Format("{0:0.########} to 1 ratio", Me.SourceFromProductRatio)
      End Get
    End Property

    <PositiveRange()> _
    Public Property SourceFromQuantity() As Decimal
      Get
        Return GetProperty(_SourceFromQuantityProperty)
      End Get
      Set(ByVal value As Decimal)
        ' Held to 4 decimal places, like Quantity.
        SetProperty(_SourceFromQuantityProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
      End Set
    End Property

    Public Property MethodChoice() As SourceFromProductChoice
      Get
        Return GetProperty(_MethodChoiceProperty)
      End Get
      Set(ByVal value As SourceFromProductChoice)
        SetProperty(_MethodChoiceProperty, value)
      End Set
    End Property

    Public ReadOnly Property RatioMethod() As SourceFromProductRatioMethod
      Get
        Return ProductDetails.SourceFromProductRatioMethod
      End Get
    End Property

    Public Property SourceFromLocation() As Integer
      Get
        Return GetProperty(_SourceFromLocationProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_SourceFromLocationProperty, value)
      End Set
    End Property

    Public ReadOnly Property SourceFromLocationDetails() As LocationDetailInfo
      Get
        Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Me.SourceFromLocation)
      End Get
    End Property

    ''' <summary>
    ''' Filled only while InventoryPosting is read, and 0 before then.
    ''' </summary>
    Friend ReadOnly Property ProductStockValue() As Decimal
      Get
        Return _ProductStockValue
      End Get
    End Property

    ''' <summary>
    ''' Filled only while InventoryPosting is read, and 0 before then.
    ''' </summary>
    Friend ReadOnly Property SourceFromProductStockValue() As Decimal
      Get
        Return _SourceFromProductStockValue
      End Get
    End Property


#End Region

#Region " Variables "

    Dim _ProductStockValue As Decimal = 0
    Dim _SourceFromProductStockValue As Decimal = 0

#End Region

#Region " Business Methods "

    Private canWriteLocationAndUOM As Boolean = True

    Private Function CanWriteLineProperty(ByVal propertyName As String) As Boolean
      ' all the line properties shadow some property on the source
      ' so with the exception of the quantity.... these have to all
      ' be the same
      If propertyName.Equals("Quantity") Then
        Return CanWriteLine("QuantityDeliver")
      ElseIf propertyName.Equals("Location") Then
        Return CanWriteLine("Location") AndAlso Me.canWriteLocationAndUOM
      ElseIf propertyName.Equals("ProductUnitOfMeasure") Then
        Return CanWriteLine("UnitOfMeasure") AndAlso Me.canWriteLocationAndUOM
      End If
      Return False
    End Function

    Private Function CanWriteLine(ByVal propertyName As String) As Boolean
      ' we know the line... so we can delegate to it if it cares enough
      ' also know that the line has to have a transaction above it... we can't 
      ' change the header object as it is unknown and takes no part in verifying any
      ' information saved on the database... until it can be used as a third level 
      ' check of relationships then those changes have to come at the header level instead
      If Me.Line Is Nothing Then
        Return True
      ElseIf TypeOf Me.Line Is ICSalesDeliveryLine Then
        Return CType(Me.Line, ICSalesDeliveryLine).CanWriteProperty(propertyName)
      ElseIf TypeOf Me.Line Is ICSalesInvoiceLine Then
        Return CType(Me.Line, ICSalesInvoiceLine).CanWriteProperty(propertyName)
      Else
        Return True
      End If
    End Function

    ''' <summary>
    ''' The source must be a detached copy of the same product, such as one made by
    ''' GetObject(source), which has no Line.
    ''' </summary>
    Public Sub Update(ByVal source As SalesLineSourceProductFrom)
      If source.Product <> Me.Product OrElse source.Line IsNot Nothing Then
        Throw New InvalidOperationException("Cannot update a source from object with another product line object, " & _
                                            "only a special object from the source")
      End If
      ' update only those properties which matter to the core parent object, that way we are 
      ' responsible only to date in a more isolated state
      If source.MethodChoice <> Me.MethodChoice Then
        Me.MethodChoice = source.MethodChoice
      End If
      ' Comparing first avoids pushing unchanged values through the setters onto the parent line.
      If source.Location <> Me.Location Then
        Me.Location = source.Location
      End If
      If source.ProductUnitOfMeasure <> Me.ProductUnitOfMeasure Then
        Me.ProductUnitOfMeasure = source.ProductUnitOfMeasure
      End If
      If source.Quantity <> Me.Quantity Then
        Me.Quantity = source.Quantity
      End If
      ' Source location and quantity are copied only when the source's method choice allows them
      ' to be edited.
      If source.CanWriteProperty("SourceFromLocation") AndAlso source.SourceFromLocation <> Me.SourceFromLocation Then
        Me.SourceFromLocation = source.SourceFromLocation
      End If
      If source.CanWriteProperty("SourceFromQuantity") AndAlso source.SourceFromQuantity <> Me.SourceFromQuantity Then
        Me.SourceFromQuantity = source.SourceFromQuantity
      End If
    End Sub

    ''' <summary>
    ''' SourceFromQuantity is editable only for Combination, and SourceFromLocation for any choice
    ''' except AllFromProduct. The line decides for quantity, location and unit of measure.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      Select Case propertyName
        Case _QuantityProperty.Name
          Return Me.CanWriteLineProperty(propertyName)
        Case _SourceFromQuantityProperty.Name
          Return Me.MethodChoice = SourceFromProductChoice.Combination
        Case _SourceFromLocationProperty.Name
          Return (Me.MethodChoice <> SourceFromProductChoice.AllFromProduct)
        Case _LocationProperty.Name, _ProductUnitOfMeasureProperty.Name
          Return Me.CanWriteLineProperty(propertyName)
        Case Else
          Return MyBase.CanWriteProperty(propertyName)
      End Select
    End Function

#End Region

#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()

      MyBase.AddBusinessRules()

      ' These priority 0 rules recompute SourceFromQuantity before the priority 1 stock check on
      ' Quantity reads it. Giving that check priority 0 would let it test a stale source quantity.
      ValidationRules.AddRule(Of SalesLineSourceProductFrom) _
      (AddressOf UpdateMethodChoice, _MethodChoiceProperty, 0)

      ValidationRules.AddRule(Of SalesLineSourceProductFrom) _
      (AddressOf UpdateMethodChoice, _QuantityProperty, 0)

      ' 1 stock on hand when quantity changes
      ValidationRules.AddRule(Of SalesLineSourceProductFrom) _
      (AddressOf ValidateStockOnHand, _QuantityProperty, 1)

      ' 1 stock on hand ... within source from product when it changes
      ValidationRules.AddRule(Of SalesLineSourceProductFrom) _
      (AddressOf ValidateSourceFromQuantity, _SourceFromQuantityProperty, 0)

      ' 2 stock on hand when source from quantity changes
      ValidationRules.AddRule(Of SalesLineSourceProductFrom) _
      (AddressOf ValidateSourceFromStockOnHand, _SourceFromQuantityProperty, 0)

      ' 3 location changes detect when selling stock location changes
      ValidationRules.AddRule(Of SalesLineSourceProductFrom) _
      (AddressOf ValidateLocation, _LocationProperty, 0)

      ' 4 source from location changes detect when sourcing stock location changes
      ValidationRules.AddRule(Of SalesLineSourceProductFrom) _
      (AddressOf ValidateSourceFromLocation, _SourceFromLocationProperty, 0)

      ' 5. Unit of measure business rule change detection for validating units of measures
      ValidationRules.AddRule(Of SalesLineSourceProductFrom) _
      (AddressOf ValidateUnitOfMeasure, _ProductUnitOfMeasureProperty, 0)

      ' if method choice changes then the automatic or manual source from quantity changes
      ValidationRules.AddDependentProperty(_MethodChoiceProperty, _SourceFromQuantityProperty)

      ' if the method choice changes then the automatic or manual location will change 
      ValidationRules.AddDependentProperty(_MethodChoiceProperty, _SourceFromLocationProperty)

      ' if the location changes then the stock available may go negative when line quantity is left unchanged
      ValidationRules.AddDependentProperty(_LocationProperty, _QuantityProperty)

      ' if the source from location changes then the stock checked for the line quantity may change as well
      ValidationRules.AddDependentProperty(_SourceFromLocationProperty, _QuantityProperty)

      ' if the source from location changes then the source from stock available may change as well
      ValidationRules.AddDependentProperty(_SourceFromLocationProperty, _SourceFromQuantityProperty)

      ' If the unit of measure changes then the warehouse stock on hand may change accordingly aswell even when the line quantity remains unchanged
      ValidationRules.AddDependentProperty(_ProductUnitOfMeasureProperty, _QuantityProperty)

    End Sub

    Private Shared Function UpdateMethodChoice(ByVal target As SalesLineSourceProductFrom, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.RuleState AndAlso ValidationRuleState.OnFetch Then Return True
      If target.MethodChoice = SourceFromProductChoice.AllFromProduct Then
        ' LoadProperty sets the value without going back through the setter, so this rule does not
        ' re-enter itself.
        target.LoadProperty(_SourceFromQuantityProperty, Decimal.Zero)
      ElseIf target.MethodChoice = SourceFromProductChoice.AllFromSourceFromProduct Then
        ' All from the source product sources the whole base quantity, using the ratio truncated to a whole number.
        ' For example, base 25 and ratio 12.5 give 25 / 12 = 2.083, which rounds up to 3.
        target.LoadProperty(_SourceFromQuantityProperty, _
                            Decimal.Ceiling(target.BaseQuantity.SafeDivide(Decimal.Truncate(target.SourceFromProductRatio))))
      Else
        ' Other choices source only the shortfall beyond stock on hand. For example, base 30,
        ' stock 10 and ratio 12 give 20 / 12 = 1.67, which rounds up to 2. When stock on hand
        ' covers the base quantity, the result is 0.
        target.LoadProperty(_SourceFromQuantityProperty, _
                            Decimal.Ceiling( _
                            If((target.BaseQuantity - target.StockOnHand) < 0, Decimal.Zero, (target.BaseQuantity - target.StockOnHand).SafeDivide(Decimal.Truncate(target.SourceFromProductRatio)))))
      End If
      Return True
    End Function

    Private Shared Function ValidateStockOnHand(ByVal target As SalesLineSourceProductFrom, ByVal e As Csla.Validation.RuleArgs) As Boolean

      ' exactly the same as the invoice/order concept in terms of behaviour as the sources existing stock
      ' is not over drawn

      If Not target.ProductDetails.AllowNegativeStock AndAlso _
        target.ProductDetails.IsDiminishingStock AndAlso _
        target.StockOnHand + Decimal.Round(target.SourceFromQuantity * target.SourceFromProductRatio, 4, MidpointRounding.AwayFromZero) < target.BaseQuantity Then

        ' Stock on hand is held in base units and is divided by the factor so the message shows
        ' the line's unit of measure.
        e.Description = String.Format("Stock will go into negative and is not allowed ({0:0.00##} available).", target.StockOnHand / target.ProductUnitOfMeasureFactor)
        Return False

      ElseIf Not target.SourceFromProductDetails.AllowNegativeStock AndAlso _
        target.SourceFromProductDetails.IsDiminishingStock AndAlso _
        target.SourceFromStockOnHand < target.SourceFromQuantity Then

        e.Description = String.Format("Source From stock will go into negative and is not allowed ({0:0.00##} available).", target.SourceFromStockOnHand)
        Return False

      End If

      Return True

    End Function

    Private Shared Function ValidateSourceFromStockOnHand(ByVal target As SalesLineSourceProductFrom, ByVal e As Csla.Validation.RuleArgs) As Boolean

      ' unlike the validate stock on hand method this function is only concerned with the source
      ' from products stock on hand and not our own.  similar in notion to the process when trying to
      ' add by some number too much to it's parent product.

      If Not target.SourceFromProductDetails.AllowNegativeStock AndAlso _
       target.SourceFromProductDetails.IsDiminishingStock AndAlso _
       target.SourceFromStockOnHand < target.SourceFromQuantity Then

        e.Description = String.Format("Source From stock will go into negative and is not allowed ({0:0.00##} available).", target.SourceFromStockOnHand)
        Return False

      End If

      Return True

    End Function

    Private Shared Function ValidateSourceFromQuantity(ByVal target As SalesLineSourceProductFrom, ByVal e As Csla.Validation.RuleArgs) As Boolean
      ' In Combination the source quantity is capped at the base quantity rounded up, e.g. base
      ' 30.2 allows up to 31.
      If target.MethodChoice = SourceFromProductChoice.Combination AndAlso target.SourceFromQuantity > Decimal.Ceiling(target.BaseQuantity) Then
        ' cannot have more of the source from product than is ever required like normal products, buying more that they need
        e.Description = "Cannot have more source from product than is required."
        Return False
      ElseIf target.MethodChoice <> SourceFromProductChoice.AllFromProduct AndAlso target.SourceFromQuantity > 0 AndAlso target.SourceFromStockOnHand < target.SourceFromQuantity Then
        ' do not have enough source from stock to complete movement, its ok for change however and adjustment is likely required for source from product 
        ' after this transaction has been processed and filled
        e.Description = String.Format("Not enough stock of source from product to complete movement. Stock available is {0}", target.SourceFromStockOnHand)
      End If
      Return True
    End Function

    Private Shared Function ValidateLocation(ByVal target As SalesLineSourceProductFrom, ByVal e As Csla.Validation.RuleArgs) As Boolean
      ' with first instance of the location property ever getting changed on our line items
      ' we should detect if the new location is allowed to sell the item product associated 
      ' with this one.  this is a once off detection though, as you should not be allowed to select
      ' a location which cannot sell when changing a location via setting afterwards in the ui
      Dim valid As Boolean = CommonRules.ValidLocation(target, e)

      ' After the common location check, the location must also be one of the product's locations
      ' that allows sales. This replaces any description set by the common check.
      If Not target.ProductDetails.ProductLocations.Any(Function(obj) obj.Id = target.Location AndAlso obj.AllowSales) Then
        e.Description = "A valid location that can be sold from by the product must be selected"
        valid = False

      End If

      Return valid

    End Function

    Private Shared Function ValidateSourceFromLocation(ByVal target As SalesLineSourceProductFrom, ByVal e As Csla.Validation.RuleArgs) As Boolean
      ' second instance of the source from location changing
      ' the source from location cannot sell at location check

      If target.MethodChoice = SourceFromProductChoice.AllFromProduct Then
        ' obviously this is fine
        Return True
      End If

      Dim valid As Boolean = CommonRules.ValidLocation(target, e)

      ' The source location is checked against the source product's location list.
      If Not target.SourceFromProductDetails.ProductLocations.Any(Function(obj) obj.Id = target.SourceFromLocation AndAlso obj.AllowSales) Then
        e.Description = "A valid source from location that can be sold from by the product must be selected"
        valid = False

      End If

      Return valid

    End Function

    Private Shared Function ValidateUnitOfMeasure(ByVal target As SalesLineSourceProductFrom, ByVal e As Csla.Validation.RuleArgs) As Boolean

      Dim valid As Boolean = CommonRules.ValidUnitOfMeasure(target, e)

      ' The saleable unit check runs only when the common unit of measure check passes.
      If valid Then

        If Not target.ProductDetails.ProductUnitOfMeasures.Any(Function(obj) obj.Id = target.ProductUnitOfMeasure AndAlso obj.CanSell) Then

          e.Description = "A valid unit of measure that can be sold must be selected"
          valid = False

        End If

      End If

      Return valid

    End Function

#End Region

#Region " Factory Methods "

    Public Shared Function GetObject(ByVal source As SalesLineSourceProductFrom) As SalesLineSourceProductFrom
      Return DataPortal.CreateChild(Of SalesLineSourceProductFrom)(source)
    End Function

    Public Shared Function GetObject(ByVal line As ICSalesDeliveryLine) As SalesLineSourceProductFrom
      Return GetObject(line, line.ProductDetails.SourceFromProductMethodChoice)
    End Function

    Friend Shared Function GetObject(ByVal line As ICSalesDeliveryLine, _
                                     ByVal choice As Enumerations.SourceFromProductChoice?, _
                                     Optional ByVal sourceFromQuantity As Decimal? = Nothing, _
                                     Optional ByVal sourceFromLocationId As Integer? = Nothing) As SalesLineSourceProductFrom

      ' A source object exists only for an unprocessed transaction whose product has a valid
      ' source product and whose deliver quantity is positive. Otherwise callers get Nothing. When
      ' RootParent is Nothing, the comparison yields Nothing, which If treats as false.
      If Not line Is Nothing AndAlso _
        line.RootParent?.IsProcessed = False AndAlso _
        line.ProductDetails.SourceFromProduct > 0 AndAlso _
        DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(line.ProductDetails.SourceFromProduct).IsValid AndAlso _
        line.QuantityDeliver > 0 Then

        ' Without an explicit choice, the product's default method choice is used.
        Return DataPortal.FetchChild(Of SalesLineSourceProductFrom)(line, If(choice Is Nothing, line.ProductDetails.SourceFromProductMethodChoice, choice), sourceFromQuantity, sourceFromLocationId)

      Else

        Return Nothing

      End If

    End Function

    Friend Shared Function GetObject(ByVal line As ICSalesInvoiceLine) As SalesLineSourceProductFrom
      Return GetObject(line, line.ProductDetails.SourceFromProductMethodChoice)
    End Function

    Friend Shared Function GetObject(ByVal line As ICSalesInvoiceLine, _
                                     ByVal choice As Enumerations.SourceFromProductChoice?, _
                                     Optional ByVal sourceFromQuantity As Decimal? = Nothing, _
                                     Optional ByVal sourceFromLocationId As Integer? = Nothing) As SalesLineSourceProductFrom

      If Not line Is Nothing AndAlso _
        line.RootParent?.IsProcessed = False AndAlso _
        line.ProductDetails.SourceFromProduct > 0 AndAlso _
        DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(line.ProductDetails.SourceFromProduct).IsValid AndAlso _
        line.QuantityDeliver > 0 Then

        ' Without an explicit choice, the product's default method choice is used.
        Return DataPortal.FetchChild(Of SalesLineSourceProductFrom)(line, If(choice Is Nothing, line.ProductDetails.SourceFromProductMethodChoice, choice), sourceFromQuantity, sourceFromLocationId)

      Else

        Return Nothing

      End If

    End Function

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Turns off IEditableObject edit handling for this child.
    ''' </summary>
    Protected Sub New()
      Me.DisableIEditableObject = True
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Builds a detached copy that Update can later apply. No parent line is involved.
    ''' </summary>
    Private Sub Child_Create(ByVal source As SalesLineSourceProductFrom)
      ' method is only called from the parent's contact points
      Me.LoadProperty(_ProductProperty, source.Product)
      Me.LoadProperty(_ProductUnitOfMeasureProperty, source.ProductUnitOfMeasure)
      Me.LoadProperty(_LocationProperty, source.Location)
      Me.LoadProperty(_QuantityProperty, source.Quantity)
      Me.LoadProperty(_SourceFromLocationProperty, source.SourceFromLocation)
      Me.LoadProperty(_SourceFromQuantityProperty, source.SourceFromQuantity)
      Me.LoadProperty(_MethodChoiceProperty, source.MethodChoice)
      ' determine if these properties can be written based on the parent
      ' state, if the parent is a delivery line then these properties are not 
      ' writeable.... the source object is just used as an indicator of the affected items
      Me.canWriteLocationAndUOM = source.CanWriteProperty("Location")
      ' do not forget about those properties which should be rule checked post an were set
      Me.CheckRules(ValidationRuleState.OnFetch)
    End Sub

    Private Sub Child_Fetch(ByVal transactionLine As ISalesTransactionLine, _
                            ByVal choice As Enumerations.SourceFromProductChoice, _
                            ByVal sourceFromQuantity As Decimal?, _
                            ByVal sourceFromLocationId As Integer?)
      Me.LoadProperty(_ProductProperty, transactionLine.Account)
      Me.LoadProperty(_ProductUnitOfMeasureProperty, transactionLine.UnitOfMeasure)
      Me.LoadProperty(_LocationProperty, transactionLine.Location)
      Me.LoadProperty(_QuantityProperty, transactionLine.QuantityDeliver)
      Me.LoadProperty(_MethodChoiceProperty, choice)
      ' determines how much to set if the choice has been set as automatic combination
      If choice = SourceFromProductChoice.Combination AndAlso _
         sourceFromQuantity IsNot Nothing AndAlso sourceFromQuantity >= 0 Then
        ' round it up here automatically so that it picks up the minimum number than can be sourced across
        ' rather than sometimes how things work out
        Me.LoadProperty(_SourceFromQuantityProperty, Decimal.Ceiling(sourceFromQuantity.Value))
      End If

      ' The source location defaults to the line's location unless a different one is given.
      If Not sourceFromLocationId Is Nothing AndAlso transactionLine.Location <> sourceFromLocationId.Value Then
        Me.LoadProperty(_SourceFromLocationProperty, sourceFromLocationId.Value)
      Else
        Me.LoadProperty(_SourceFromLocationProperty, transactionLine.Location)
      End If

      ' Running every rule after loading makes broken rules visible as soon as the object is
      ' fetched.
      Me.CheckRules()
    End Sub

    Private Sub Child_Insert(ByVal parent As ISalesTransactionLine, ByVal isPosted As Boolean)
      ' at the moment there is nothing concrete here
      ' cannot insert or update anything until the actual parent object
      ' becomes saved.
    End Sub

    Private Sub Child_Update(ByVal parent As ISalesTransactionLine, ByVal isPosted As Boolean)
      ' see insert notes
    End Sub

    Private Sub Child_DeleteSelf(ByVal parent As ISalesTransactionLine, ByVal isPosted As Boolean)
      ' see insert notes as like other business objects hese nested inventory posting items rely 
      ' on a transaction header object which can contain either a sales cash, credit, delivery and so forth.
    End Sub

#End Region

#Region " Posting Inventory Transfer "

    Public ReadOnly Property InventoryPosting As IEnumerable(Of IPostICTransactionLine) Implements IICTransactionLine.InventoryPosting
      Get
#Region " Inventory Postings "

        Dim Items As New List(Of IPostICTransactionLine) 'Inventory Transactions being posted

#End Region

#Region " Process Posting "

        ' Postings are produced only for delivery lines that draw some source stock. Invoice
        ' lines, AllFromProduct or a zero source quantity give an empty list.
        If Line IsNot Nothing AndAlso TypeOf Line Is ICSalesDeliveryLine AndAlso _
          Not Me.MethodChoice = SourceFromProductChoice.AllFromProduct AndAlso Me.SourceFromQuantity > 0 Then

          Dim header As ISalesTransaction

          ' calculate both stock values for the required objects
          Me._SourceFromProductStockValue = Me.SourceFromProductDetails.GetStockCost(Me.SourceFromLocation, 0, Me.SourceFromQuantity, Nothing, Nothing)
          ' Sold-product cost uses the source value spread over the converted quantity. For
          ' example, 3 source units at a ratio of 12 give 36 units, and a source value of 90 gives
          ' 2.5 per unit. The converted quantity repeats the expression in the posting below and
          ' in ValidateStockOnHand, so change all of them together.
          Me._ProductStockValue = Me.ProductDetails.GetStockCost(Me.Location, Decimal.Round(Me.SourceFromQuantity * Me.SourceFromProductRatio, 4, MidpointRounding.AwayFromZero), 0, Me.SourceFromProductStockValue.SafeDivide(Decimal.Round(Me.SourceFromQuantity * Me.SourceFromProductRatio, 4, MidpointRounding.AwayFromZero)), Nothing)

          ' The header supplies the number, reference, date and type shared by both postings. Both
          ' postings carry the same Id, which is always 1.
          header = CType(Me.Line, ICSalesDeliveryLine).RootParent

          ' credit the source from object as it is sold 
          Items.Add(ICPosting.NewObject( _
                    Me.SourceFromProduct, Me.SourceFromLocation, 0, Me._SourceFromProductStockValue, _
                    0, Me._SourceFromProductStockValue, 0, Me.SourceFromQuantity, _
                    Me.Line.Description, header.TransactionNumber, header.Reference, header.TransactionDate, header.TransactionType, Me.Id))

          ' debit the selling product with the actual stock from the source from
          ' free values should be equivalent in the warehouse well
          Items.Add(ICPosting.NewObject( _
                    Me.Product, Me.Location, Me._ProductStockValue, 0, Me._ProductStockValue, 0, _
                    Decimal.Round(Me.SourceFromQuantity * Me.SourceFromProductRatio, 4, MidpointRounding.AwayFromZero), _
                    0, Me.Line.Description, header.TransactionNumber, header.Reference, header.TransactionDate, header.TransactionType, Me.Id))

        End If

        Return Items

#End Region
      End Get
    End Property

#End Region

  End Class

#End Region

End Namespace
