Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules

Namespace Inventory.Transaction

    <Serializable>
    Partial Public MustInherit Class ManufactureTransactionLine(Of T As ManufactureTransactionLine(Of T))
        Inherits CalvefenGeneralBusinessBase(Of T)
        Implements IManufactureTransactionLine, IMFTransactionLine, ITrackingTransactionLine, ICloneAsNew, IExtendedProperty

#Region " Properties "

        Public Overrides ReadOnly Property Id() As Integer Implements IManufactureTransactionLine.Id
            Get
                Return Me.GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property LineNo() As Integer Implements IManufactureTransactionLine.LineNo
            Get
                ' Gives the 1-based position in the parent list, so the third line in the list
                ' reports 3. A line not yet in a list reports Integer.MaxValue, which puts it
                ' after every attached line when sorting by line number.
                Return If(Me.Parent Is Nothing, Integer.MaxValue, CType(Me.Parent, System.Collections.IList).IndexOf(Me) + 1)
            End Get
        End Property

        <Required(ErrorMessage:="An assembly must be entered")>
        Public Property Assembly() As Integer Implements IManufactureTransactionLine.Assembly
            Get
                Return GetProperty(_AssemblyProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AssemblyProperty, value)
            End Set
        End Property

        Public ReadOnly Property AssemblyDetails() As AssemblyDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AssemblyDetailInfo)(Me.Assembly)
            End Get
        End Property

        <Required(ErrorMessage:="A product must be entered")>
        Public Property Product() As Integer Implements IManufactureTransactionLine.Product
            Get
                ' When no product is stored yet, it is loaded from the assembly's product without
                ' running rules.
                If Me.ReadProperty(_ProductProperty) = 0 Then
                    LoadProperty(_ProductProperty, AssemblyDetails.ProductId)
                End If

                Return GetProperty(_ProductProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ProductProperty, value)
            End Set
        End Property

        Public Property Description() As String Implements IManufactureTransactionLine.Description
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        <Required(ErrorMessage:="A quantity must be entered")>
        Public Overridable Property Quantity() As Decimal Implements IManufactureTransactionLine.Quantity, ITrackingTransactionLine.Quantity
            Get
                Return GetProperty(_QuantityProperty)
            End Get
            Set(value As Decimal)
                ' Quantities are held to 4 decimal places, rounding away from zero, so 1.23455
                ' becomes 1.2346.
                SetProperty(_QuantityProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Public Property MaterialBaseQuantity() As Decimal Implements IManufactureTransactionLine.MaterialBaseQuantity
            Get
                Return GetProperty(_MaterialBaseQuantityProperty)
            End Get
            Friend Set(value As Decimal)
                SetProperty(_MaterialBaseQuantityProperty, value)
            End Set
        End Property

        <Required(ErrorMessage:="A unit cost must be entered")>
        Public Overridable ReadOnly Property UnitCost() As Decimal Implements IManufactureTransactionLine.UnitCost
            Get
                Return GetProperty(_UnitCostProperty)
            End Get
        End Property

        Public Property Notes() As String Implements ITransactionLine.Notes
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

        <Required(ErrorMessage:="A destination location must be entered")>
        Public Property DestinationLocation() As Integer Implements IManufactureTransactionLine.DestinationLocation
            Get
                Return GetProperty(_DestinationLocationProperty)
            End Get
            Set(value As Integer)
                SetProperty(_DestinationLocationProperty, value)
            End Set
        End Property

        <Required(ErrorMessage:="A source location must be entered")>
        Public Property SourceLocation() As Integer Implements IManufactureTransactionLine.SourceLocation
            Get
                Return GetProperty(_SourceLocationProperty)
            End Get
            Set(value As Integer)
                SetProperty(_SourceLocationProperty, value)
            End Set
        End Property

        <Obsolete("Use total property instead")>
        Public ReadOnly Property TotalCost As Decimal
            Get
                Return Total
            End Get
        End Property

        Public ReadOnly Property Total As Decimal Implements IManufactureTransactionLine.Total
            Get
                ' Rounded to the decimal places of the root transaction's base currency. For
                ' example, a unit cost of 2.3456 times a quantity of 3 is 7.0368, which becomes
                ' 7.04 with 2 decimals. The line must belong to a list to reach that currency.
                Return Decimal.Round(UnitCost * Quantity, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property StockValue As Decimal Implements IManufactureTransactionLine.StockValue
            Get
                Return Me.ReadProperty(_StockValueProperty)
            End Get
        End Property

#End Region

#Region " Reference Data "

        Protected ReadOnly Property BaseCurrencyDetails() As CurrencyDetailInfo
            Get
                Return If(Me.Parent Is Nothing, Nothing, CType(Me.Parent, IManufactureTransactionLineList).RootParent.BaseCurrencyDetails)
            End Get
        End Property

        Protected ReadOnly Property TransactionDate As Date Implements ITrackingTransactionLine.TransactionDate
            Get
                Return If(Me.Parent Is Nothing, Nothing, CType(Me.Parent, IManufactureTransactionLineList).RootParent.TransactionDate)
            End Get
        End Property

        Public ReadOnly Property SourceLocationDetails() As LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Me.SourceLocation)
            End Get
        End Property

        Public ReadOnly Property DestinationLocationDetails() As LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Me.DestinationLocation)
            End Get
        End Property

        Protected ReadOnly Property RootParent() As IManufactureTransaction
            Get
                Return If(Me.Parent Is Nothing, Nothing, CType(Me.Parent, IManufactureTransactionLineList).RootParent)
            End Get
        End Property

        Public ReadOnly Property ExtendedProperties() As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties, IManufactureTransactionLine.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

#End Region

#Region " Tracking Child Data "

        'Must have these so can share commmon methods
        Private Property TrackingProperty As TransactionLineTracking Implements IManufactureTransactionLine.Tracking
            Get
                Return Me.Tracking
            End Get
            Set(value As TransactionLineTracking)
                Me.Tracking = value
            End Set
        End Property

        Private Property TrackingIsChanging() As Boolean Implements IManufactureTransactionLine.TrackingIsChanging

        Public Property Tracking As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
            Get
                Return GetProperty(_TrackingProperty)
            End Get
            Set(value As TransactionLineTracking)
                SetProperty(_TrackingProperty, value)
            End Set
        End Property

#End Region

#Region " Transaction Quantities "

        ''' <summary>
        ''' Gets or sets the source order document id this material is linked to.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property SourceOrderId As Integer Implements IManufactureTransactionLine.SourceOrderId
            Get
                Return GetProperty(_SourceOrderIdProperty)
            End Get
            Set(value As Integer)
                SetProperty(_SourceOrderIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the source order line id this material is linked to.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property SourceOrderLineId As Integer Implements IManufactureTransactionLine.SourceOrderLineId
            Get
                Return GetProperty(_SourceOrderLineIdProperty)
            End Get
            Set(value As Integer)
                SetProperty(_SourceOrderLineIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Displays the quantity of material on the order.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property QuantityOrdered As Decimal Implements IManufactureTransactionLine.QuantityOrdered
            Get
                Return GetProperty(_QuantityOrderedProperty)
            End Get
        End Property

        ''' <summary>
        ''' Displays the quantity of material issued on this transaction
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property QuantityIssued As Decimal Implements IManufactureTransactionLine.QuantityIssued
            Get
                Return GetProperty(_QuantityIssuedProperty)
            End Get
        End Property

        ''' <summary>
        ''' Displays the quantity of material returned on this transaction
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property QuantityReturned As Decimal Implements IManufactureTransactionLine.QuantityReturned
            Get
                Return GetProperty(_QuantityReturnedProperty)
            End Get
        End Property

        ''' <summary>
        ''' represents the outstanding quantity which is net of what has been returned
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property QuantityNetIssued() As Decimal Implements IManufactureTransactionLine.QuantityNetIssued
            Get
                ' For example, 10 issued less 3 returned gives 7.
                Return QuantityIssued - QuantityReturned
            End Get
        End Property

        ''' <summary>
        ''' Returns the Quantity less in terms of the base unit of measure used by admin
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property BaseQuantity() As Decimal
            Get
                ' Converts the quantity to the product's base unit. For example, a quantity of 2.5
                ' with a factor of 12 gives 30.
                Return Decimal.Round(Quantity * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Returns the BaseQuantityOrdered less in terms of the base unit of measure used by admin
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property BaseQuantityOrdered() As Decimal
            Get
                Return Decimal.Round(QuantityOrdered * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Returns the BaseQuantityIssued less in terms of the base unit of measure used by admin
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property BaseQuantityIssued() As Decimal
            Get
                Return Decimal.Round(QuantityIssued * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Returns the BaseQuantityReturned less in terms of the base unit of measure used by admin
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property BaseQuantityReturned() As Decimal
            Get
                Return Decimal.Round(QuantityReturned * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

#End Region

#Region " Unit Of Measure "

        Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Sets or retrieves the UoM of the transaction
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Required(ErrorMessage:="A valid unit of measure must be entered")>
        Public Property UnitOfMeasure() As Integer Implements IManufactureTransactionLine.UnitOfMeasure
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
            Set(value As Integer)
                SetProperty(_UnitOfMeasureProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Stores the UnitOfMeasureFactor
        ''' </summary>
        ''' <remarks>This is used instore the relation factor to save constant lookup</remarks>
        Public ReadOnly Property UnitOfMeasureFactor As Decimal Implements IManufactureTransactionLine.UnitOfMeasureFactor
            Get
                Return GetProperty(_UnitOfMeasureFactorProperty)
            End Get
        End Property


#End Region

#Region " Setup and Teardown "

        <StringLength(4)> _
        Public Overridable Property SetupAndTeardownUnitCost As Decimal? Implements IManufactureTransactionLine.SetupAndTeardownUnitCost
            Get
                Return Me.GetProperty(_SetupAndTeardownUnitCostProperty)
            End Get
            Set(value As Decimal?)
                Me.SetProperty(_SetupAndTeardownUnitCostProperty, value)
            End Set
        End Property


        <StringLength(4)> _
        Public Overridable Property SetupAndTeardownCost As Decimal? Implements IManufactureTransactionLine.SetupAndTeardownCost
            Get
                Return Me.GetProperty(_SetupAndTeardownCostProperty)
            End Get
            Set(value As Decimal?)
                ' A Nothing value is stored as Nothing. Any other value is rounded to 4 decimal
                ' places, away from zero.
                Me.SetProperty(_SetupAndTeardownCostProperty, If(value.HasValue, New Decimal?(Decimal.Round(value.Value, 4, MidpointRounding.AwayFromZero)), value))
            End Set
        End Property


#End Region

#Region " Business Rules "


        Friend Sub RunLineValidationRefreshRules()
            ' Runs every rule using the fetch rule state.
            Me.CheckRules(ValidationRuleState.OnFetch)
        End Sub


        Private Sub ValidateNewLine() Implements IManufactureTransactionLine.ValidateNewLine
            Me.RunLineValidationRefreshRules()
        End Sub

        ''' <summary>
        ''' Override of GetClone method to set properties of the clone into a load state
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function GetClone() As Object

            ' Property checks are bypassed while cloning so that the clone is copied without
            ' running authorisation or rules.
            Using (BypassPropertyChecks)
                Return MyBase.GetClone
            End Using

        End Function

        Protected Overrides Sub PropertyHasChanged(propertyName As String)

            MyBase.PropertyHasChanged(propertyName)

            If propertyName.Equals(_TrackingProperty.Name) Then
                ' Each new tracking object is pointed back at this line, so it reads the
                ' quantities and locations of the line that owns it.
                If Me.Tracking IsNot Nothing Then Me.Tracking.TrackingTransactionLine = Me
            End If

        End Sub

        ''' <summary>
        ''' Copies line custom data to another line
        ''' </summary>
        ''' <param name="source">The source line to copy the custom data from</param>
        Private Sub CopyLineCustomFieldData(source As IManufactureTransactionLine)
            ' Copies only the fields this line already has, matching them by name. Fields with no
            ' match in the source keep their current values.
            For Each field In Me.ExtendedProperties
                Dim value = source.ExtendedProperties.FirstOrDefault(Function(c) c.Name = field.Name)
                If value IsNot Nothing Then
                    field.ObjectValue = value.ObjectValue
                End If
            Next
        End Sub

        Private Sub PopulateCustomFields()

            Dim assemblyObject As Object = Nothing
            assemblyObject = CalvefenGeneralBusinessBase(Of Assembly).GetObject(Me.Assembly)

            If assemblyObject IsNot Nothing Then
                For Each field In Me.ExtendedProperties
                    ' Fields are matched by name against the assembly's custom fields. Nothing
                    ' changes when the assembly is not found.
                    Dim value = CType(assemblyObject, IExtendedProperty).ExtendedProperties.FirstOrDefault(Function(c) c.Name = field.Name)
                    If value IsNot Nothing Then
                        field.ObjectValue = value.ObjectValue
                    End If
                Next
            End If

        End Sub

        ''' <summary>
        ''' Updates the line with material information from the processed (source) document
        ''' </summary>
        ''' <param name="source">The processed (source) document</param>
        ''' <param name="line"></param>
        ''' <remarks></remarks>
        Public Sub PopulateLineData(source As IManufactureTransaction, parentType As Type, line As IManufactureTransactionLine) Implements IManufactureTransactionLine.PopulateLineData

            Using (BypassPropertyChecks)

                'These aren't user entered lines and therefore the rules are not firing when new lines get added. 
                'it was either turn off the rules or populate directly. The static presenter access is not feasible
                Me.Assembly = line.Assembly
                Me.Product = line.Product
                ' The unit of measure and its factor are loaded straight from the source line and
                ' are not looked up again. Base quantities therefore match the source line.
                LoadProperty(_UnitOfMeasureProperty, line.UnitOfMeasure)
                LoadProperty(_UnitOfMeasureFactorProperty, line.UnitOfMeasureFactor)
                Me.Description = line.Description
                Me.Notes = line.Notes

                ' Uses an exact type comparison, so locations are swapped only when the parent
                ' type is ManufactureReturn itself and not a type derived from it.
                If parentType Is GetType(ManufactureReturn) Then

                    'Reversal of locations is required when this line type is a return
                    Me.DestinationLocation = line.SourceLocation
                    Me.SourceLocation = line.DestinationLocation

                Else

                    Me.DestinationLocation = line.DestinationLocation
                    Me.SourceLocation = line.SourceLocation

                End If


                Me.CopyLineCustomFieldData(line)

                'Track total issued
                UpdateTransactedQuantities(line)

                'This enables reporting by order
                If TypeOf (source) Is ManufactureOrder Then

                    Me.SourceOrderId = source.TransactionId
                    Me.SourceOrderLineId = line.Id

                    'MaterialOrder issues are exempt from material quantity rules
                    'as we don't know the required qty
                    Quantity = 0

                    If line.SetupAndTeardownCost IsNot Nothing Then
                        Me.SetupAndTeardownUnitCost = line.SetupAndTeardownUnitCost
                        ' Quantity was just set to 0, so the setup and teardown cost worked out
                        ' here is 0, or Nothing when the unit cost is Nothing.
                        Me.SetupAndTeardownCost = line.SetupAndTeardownUnitCost * Me.Quantity
                    Else
                        ' The assembly's total setup and teardown cost is spread over the source
                        ' line quantity. For example, a total of 50 on a quantity of 10 gives 5
                        ' per unit.
                        Me.SetupAndTeardownUnitCost = Platform.Extensions.DecimalExtensions.SafeDivide(Me.AssemblyDetails.SetupAndTeardownCostTotal, line.Quantity)
                        Me.SetupAndTeardownCost = Me.SetupAndTeardownUnitCost * Me.Quantity
                    End If

                Else  'copying something other than an order

                    'These values are only populated from a manufactureorder process
                    Me.SourceOrderId = line.SourceOrderId
                    Me.SourceOrderLineId = line.SourceOrderLineId

                    'Book out qty entered
                    Me.Quantity = line.Quantity

                    If line.Tracking IsNot Nothing Then
                        ' The tracking is cloned so the new line does not share lot and serial
                        ' lists with the source line.
                        LoadProperty(_TrackingProperty, line.Tracking.Clone)
                    End If

                    'We must preserve original cost so WIP is not jagged
                    LoadProperty(_UnitCostProperty, line.UnitCost)

                    'Update material line to assembly with link to this Issue line 
                    Me.RootParent.Materials.UpdateLineId(line.Id, Me.Id)

                End If

            End Using

        End Sub

#Region " Business Rules "

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            'Prevent any validation rules from running when transaction has been Processed
            For Each item In MyBase.FieldManager.GetRegisteredProperties
                ' Priority -5 makes this rule run before every other rule on each registered
                ' property. When it sets StopProcessing, none of the later rules for that property
                ' run.
                ValidationRules.AddRule(Of T)(
                    AddressOf PreventValidationRulesWhenProcessed,
                    item,
                    5 * -1)
            Next

            'Do not have a Unit Of Measure Factor in the rule set as their is on data in the database
            'shall hold on until this data is returned by a stored proc that grabs all the line data when the order is loaded

            ValidationRules.AddRule(Of T)(
                AddressOf UpdateAssemblyRelatedProperties,
                _AssemblyProperty, 0)

            ValidationRules.AddRule(Of T)(
                AddressOf IsValidAssembly,
                _AssemblyProperty, 1)

            ' Changing the product runs the same assembly rules as changing the assembly.
            ValidationRules.AddRule(Of T)(
                AddressOf UpdateAssemblyRelatedProperties,
                _ProductProperty, 0)

            ValidationRules.AddRule(Of T)(
                AddressOf IsValidAssembly,
                 _ProductProperty, 1)

            ValidationRules.AddRule(Of T)(
                AddressOf IsValidSourceLocation,
                _SourceLocationProperty, 1)

            ValidationRules.AddRule(Of T)(
               AddressOf IsValidDestinationLocation,
               _DestinationLocationProperty, 1)

            ' Changing the assembly rechecks the destination location, because the allowed
            ' locations come from the assembly's product.
            ValidationRules.AddDependentProperty(_AssemblyProperty, _DestinationLocationProperty)

            ValidationRules.AddRule(Of T)(
                AddressOf ValueMustBePositive,
                _QuantityProperty)

            ValidationRules.AddRule(Of T)(
                AddressOf WarnWhenQuantityChanged,
                _QuantityProperty)

            'Must add all properties as being required on tracking in case of return
            'logic inside rule indicates whether stock is being returned
            ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityProperty)

            'Validate the load state so not done when fetching object (MF Qty's are drawn from UoM qty's 
            ValidationRules.AddRule(Of T)(
                AddressOf HasValidLicense,
                _AssemblyProperty)

            ValidationRules.AddRule(Of T)(
                AddressOf HasValidLicense,
                _ProductProperty)

            ValidationRules.AddRule(Of T)(
                AddressOf WarnIfEstimatedCostIsNegative,
                _UnitCostProperty, 0)

            'Set to none and asign first valid UoM
            ValidationRules.AddRule(Of T)(
                AddressOf SetDefaultUoM,
                _AssemblyProperty, 1)

            'Have to make sure that UoM is validated first as the costs are updated 
            'on a per base unit of measure basis.  Cost must be updated before the
            'assembly is checked for valid product costing
            ValidationRules.AddRule(Of T)(
                AddressOf IsValidUoM,
                _UnitOfMeasureProperty, 2)

            'Must validate the qty allowing proper calculations to take place
            'this also maintains the assigned unit cost to the cost matrix
            ValidationRules.AddRule(Of T)(
                AddressOf QuantityChanged,
                _QuantityProperty, 2)

            'Receive check must be on source location as we search both locations for
            'existing item in capacity to receive into
            ValidationRules.AddDependentProperty(_SourceLocationProperty, _QuantityProperty)

        End Sub

        Private Shared Function PreventValidationRulesWhenProcessed(target As T, e As RuleArgs) As Boolean

            ' Rules are stopped only when the root transaction is processed and does not allow
            ' writes after processing. A line with no root parent still runs all its rules.
            If (target.RootParent?.IsProcessed).GetValueOrDefault AndAlso
                (Not target.RootParent?.AllowWriteAfterProcess).GetValueOrDefault Then

                e.StopProcessing = True

            End If

            ' Always returns True, so this rule never reports a broken rule itself. It only stops
            ' the rules after it.
            Return True

        End Function

        ''' <summary>
        ''' Choosing an assembly brings its product and choosing a product brings its current
        ''' assembly; a new choice also takes the product's description and base unit of measure,
        ''' and a zero quantity becomes 1. Fetch and update states leave stored values alone.
        ''' </summary>
        Private Shared Function UpdateAssemblyRelatedProperties(target As T, e As RuleArgs) As Boolean
            If target.RuleState = ValidationRuleState.OnFetch OrElse target.RuleState = ValidationRuleState.OnUpdate Then Return True
            If e.PropertyName = _AssemblyProperty.Name Then
                target.LoadProperty(_ProductProperty, If(target.ReadProperty(_AssemblyProperty) = 0, 0, target.AssemblyDetails.ProductId))
            Else
                target.LoadProperty(_AssemblyProperty, If(target.ReadProperty(_ProductProperty) = 0, 0, AssemblyDetailInfo.GetObjectByProduct(target.ReadProperty(_ProductProperty)).Id))
            End If
            If target.ReadProperty(_ProductProperty) = 0 Then Return True

            target.LoadProperty(_DescriptionProperty, target.ProductDetails.Description)
            If target.Quantity = 0 AndAlso target.SourceOrderId = 0 Then target.LoadProperty(_QuantityProperty, 1D)
            Dim baseUnit = target.ProductDetails.ProductUnitOfMeasures.FirstOrDefault(Function(obj) obj.Base)
            If baseUnit IsNot Nothing Then target.UnitOfMeasure = baseUnit.Id
            Return True
        End Function

        ''' <summary>
        ''' Materials generated for this line were sized for MaterialBaseQuantity; a warning shows
        ''' once the line's base quantity no longer matches, so the materials can be regenerated.
        ''' </summary>
        Private Shared Function WarnWhenQuantityChanged(target As T, e As RuleArgs) As Boolean
            Dim root = target.RootParent
            If root Is Nothing OrElse Not root.Materials.Any(Function(obj) obj.ManufactureTransactionLineId = target.Id) Then Return True
            If target.MaterialBaseQuantity <> Decimal.Round(target.Quantity * target.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero) Then
                e.Severity = Csla.Validation.RuleSeverity.Warning
                e.Description = "The quantity has changed since the materials were generated"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Ensures that a job that is not processed can not have a value less than or equal to zero.
        ''' </summary>
        ''' <param name="target"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Shared Function ValueMustBePositive(target As T, e As RuleArgs) As Boolean


            'Do not need to check if the data has been processed
            If target.Parent IsNot Nothing AndAlso
                CType(target.Parent, IManufactureTransactionLineList).RootParent.IsProcessed Then

                Return True

            End If

            'Do not apply the rule to lines set to 0 where you can increase the line quantity (i.e 0.00)
            If target.Quantity = 0.0D AndAlso target.SourceOrderId > 0 Then Return True

            'Do not apply the rule to lines set to 0 where you can chose to use the line or not
            If target.GetType Is GetType(ManufactureOrderLine) AndAlso
                target.Quantity = 0.0D AndAlso
                target.QuantityIssued = 0 AndAlso
                target.QuantityReturned = 0 Then

                Return True

            End If

            ' Zero and negative quantities both fail.
            If target.Quantity <= 0.0D Then

                e.Description = "Value must be positive"
                Return False

            End If

            Return True

        End Function

        Private Shared Function IsValidSourceLocation(target As T, e As RuleArgs) As Boolean

            'Do not need to check if the data has been processed
            If target.Parent IsNot Nothing AndAlso
                CType(target.Parent, IManufactureTransactionLineList).RootParent.IsProcessed Then

                Return True

            End If

            If Not target.SourceLocationDetails.IsValid Then
                e.Description = "A valid source location must be selected"

                Return False
            End If

            'default destination to source
            If target.DestinationLocation <= 0 Then

                If (target.RootParent.TransactionType = TransactionType.ManufactureOrder OrElse
                        target.RootParent.TransactionType = TransactionType.ManufactureIssue) AndAlso
                    target.RootParent.UseWorkOrder Then

                    target.DestinationLocation = target.RootParent.Defaults.MF.QualityAssuranceLocation

                End If

            End If

            'If destination is not set then default to source
            If target.DestinationLocation <= 0 Then

                ' Setting the destination inside this rule runs the destination location rules as
                ' well.
                target.DestinationLocation = target.SourceLocation

            End If

            Return True

        End Function

        Private Shared Function IsValidDestinationLocation(target As T, e As RuleArgs) As Boolean

            'Do not need to check if the data has been processed
            If target.Parent IsNot Nothing AndAlso
                CType(target.Parent, IManufactureTransactionLineList).RootParent.IsProcessed Then

                Return True

            End If

            If Not target.DestinationLocationDetails.IsValid Then
                e.Description = "A valid destination location must be selected"

                Return False
            End If

            ' The first check requires the destination to be one of the product's locations. The
            ' second check also requires that location to allow inventory. Both give the same
            ' message.
            If Not target.AssemblyDetails.ProductDetails.ProductLocations.Any(Function(obj) obj.Id = target.DestinationLocation) Then
                e.Description = "A valid destination location that allows inventory transactions from the product must be selected"

                Return False
            End If

            If Not target.AssemblyDetails.ProductDetails.ProductLocations.Any(Function(obj) (obj.Id = target.DestinationLocation AndAlso obj.AllowInventory)) Then
                e.Description = "A valid destination location that allows inventory transactions from the product must be selected"

                Return False
            End If

            Return True

        End Function

        ''' <summary>Makes sure that value of the field edited on the line is within the boundaries set with Material Order</summary>
        ''' <remarks>QuantityChanged is an OnSave rule</remarks>
        Private Shared Function QuantityChanged(target As T, e As RuleArgs) As Boolean
            ' Issues keep their unit cost as it is. Only returns and other manufacturing
            ' transactions recalculate it here.
            If target.RootParent?.SourceTransactionType = TransactionType.ManufactureIssue Then
                'Issue can exceed the order qty so will always update. Hence the check in the rule
            ElseIf target.RootParent?.TransactionType = TransactionType.ManufactureReturn Then

                'Use location and multiply unit cost
                'Needs to happen when a PO line is tracked as default values do not provide the unit cost for assemblies
                target.LoadProperty(_UnitCostProperty,
                    Decimal.Round(target.AssemblyDetails.ProductDetails.GetUnitCost(target.SourceLocation, 0, target.Quantity * target.UnitOfMeasureFactor, Nothing, Nothing), 4, MidpointRounding.AwayFromZero))

            Else 'all other manufacturing transactions
                ' A zero quantity is priced as 1 so that zero-quantity order lines still get an
                ' estimated unit cost. For example, a quantity of 0 with a factor of 6 prices 6
                ' base units.
                target.LoadProperty(_UnitCostProperty,
                    Decimal.Round(target.AssemblyDetails.GetEstimatedCost(target.SourceLocation, If(target.Quantity <> 0, target.Quantity, 1) * target.UnitOfMeasureFactor, True), 4, MidpointRounding.AwayFromZero))
            End If

            Return True
        End Function

        ''' <summary>
        ''' Checks whether the assembly is valid for manufacture in the context of products from the business rules 
        ''' and whether it is the current manufacturing version if product is involved in variations 
        ''' </summary>
        Private Shared Function IsValidAssembly(target As T, e As RuleArgs) As Boolean

            If Not target.AssemblyDetails.IsValid OrElse
                    Not target.AssemblyDetails.CanManufacture Then

                e.Severity = RuleSeverity.Error
                e.Description = "Assembly is not valid"
                Return False

            End If

            'Test for valid product. Eg Not inactive or a lot/serial number for use only when selling 
            Dim args = New RuleArgs(_ProductProperty)
            If Not Validation.CommonRules.ValidInventoryProduct(target, args) Then

                e.Severity = args.Severity
                e.Description = args.Description
                Return False

            End If

            If (target.IsNew OrElse (target.RootParent?.IsProcessed AndAlso Not target.RootParent?.AllowWriteAfterProcess)) AndAlso
                Not target.AssemblyDetails.CanManufacture Then

                e.Severity = RuleSeverity.Error
                e.Description = "Assembly cannot be manufactured"
                Return False

            Else

                'Update unit cost
                target.CheckRules(_UnitCostProperty)

                If Not target.AssemblyDetails.IsCurrentVersion Then

                    ' Information severity still returns False, but the user sees a notice, not an
                    ' error, for an assembly that is a variation.
                    e.Severity = RuleSeverity.Information
                    e.Description = "This assembly is a variation from the standard"
                    Return False

                End If

            End If

            Return True

        End Function

        Private Shared Function HasValidLicense(target As T, e As RuleArgs) As Boolean
            ' Licensing is not checked for an invalid assembly, because IsValidAssembly already
            ' reports that case.
            If Not target.AssemblyDetails.IsValid Then Return True

            If target.AssemblyDetails.ProductDetails.IsSerialTracked AndAlso Not LicenseRights.ModuleRights.HasSerialTracked Then
                e.Description = "A serial tracked product cannot be used as you do not have license rights to do so"

                Return False
            End If

            If target.AssemblyDetails.ProductDetails.IsLotTracked AndAlso Not LicenseRights.ModuleRights.HasLotTracked Then
                e.Description = "A lot tracked product cannot be used as you do not have license rights to do so"

                Return False
            End If

            Return True
        End Function

        Protected Shared Function WarnIfEstimatedCostIsNegative(target As T, e As RuleArgs) As Boolean
            ' When there is no transaction parent, the check gives Nothing. That is treated as not
            ' processed, so the cost check still runs.
            If CType(target.TransactionParent, IProcessable)?.IsProcessed Then

                Return True

            End If


            If (target.Quantity > 0 AndAlso
                target.UnitCost < 0) Then

                ' A negative unit cost is only a warning on a manufacture order and is an error on
                ' every other transaction type. The message reads "should not" for a warning and
                ' "cannot" for an error.
                e.Severity = If(target.TransactionParent?.TransactionType = TransactionType.ManufactureOrder, RuleSeverity.Warning, RuleSeverity.Error)

                e.Description = String.Format("Negative unit costs {0} be processed", If(e.Severity = RuleSeverity.Warning, "should not", "cannot"))

                Return False
            End If

            Return True
        End Function

        Private Shared Function SetDefaultUoM(target As T, e As RuleArgs) As Boolean

            If target.RuleState = ValidationRuleState.Admin Then

                ' Only runs in the Admin rule state. It picks the last base unit of measure for
                ' the product, or 0 when there is none, and then validates that choice.
                target.LoadProperty(_UnitOfMeasureProperty, (target.ProductDetails.ProductUnitOfMeasures.LastOrDefault(Function(obj) obj.Base)?.Id).GetValueOrDefault(0))

                target.ValidationRules.CheckRules(_UnitOfMeasureProperty)

            End If

            Return True

        End Function

        Private Shared Function IsValidUoM(target As T, e As RuleArgs) As Boolean
            If Not target.UnitOfMeasureDetails.IsValid Then
                e.Description = "A valid unit of measure must be selected"

                Return False
            End If

            If Not target.ProductDetails.ProductUnitOfMeasures.Any(Function(obj) obj.Id = target.UnitOfMeasure) Then
                e.Description = "A valid unit of measure used by the product must be selected"

                Return False
            End If

            ' The factor is loaded only after the unit of measure passes both checks. If a check
            ' fails, the factor keeps its previous value.
            target.LoadProperty(_UnitOfMeasureFactorProperty, target.ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(target.UnitOfMeasure))

            Return True

        End Function

#End Region

#End Region

#Region " Authorisation Rules "

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If propertyName.Equals(_TrackingProperty.Name) Then

                ' Tracking is writable only when the product needs tracking for the stock
                ' direction of this line.
                Return ProductDetails.IsTrackingRequired(StockIn)

            ElseIf propertyName.Equals(_ProductProperty.Name) OrElse
                propertyName.Equals(_AssemblyProperty.Name) OrElse
                propertyName.Equals(_SourceLocationProperty.Name) Then
                ' The product, assembly and source location can be changed only while no assembly
                ' is set, or while the line has no source order line and the root has no
                ' materials. The base write rules must also allow the change.
                Return MyBase.CanWriteProperty(propertyName) AndAlso (Me.Assembly = 0 OrElse (Me.SourceOrderLineId = 0 AndAlso Not (RootParent?.Materials.Any).GetValueOrDefault))

            ElseIf propertyName.Equals(_DestinationLocationProperty.Name) Then
                ' The destination location does not go through the base write check. It is
                ' writable only when no assembly is set or the line has no source order line.
                Return Me.Assembly = 0 OrElse SourceOrderLineId = 0

            ElseIf propertyName.Equals(_UnitOfMeasureFactorProperty.Name) Then
                ' The factor can never be written directly. It is set only through LoadProperty.
                Return False

            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If

        End Function

#End Region

#Region " Property Change Notification "

        Protected Overrides Sub OnPropertyChanging(propertyName As String)

            ' Marks tracking as changing for the length of the change. The flag is cleared in
            ' OnPropertyChanged.
            If TypeOf Me Is ITrackingTransactionLine AndAlso propertyName.Equals(_TrackingProperty.Name) Then
                CType(Me, ITrackingTransactionLine).TrackingIsChanging = True
            End If

            MyBase.OnPropertyChanging(propertyName)

        End Sub

        Protected Overrides Sub OnPropertyChanged(propertyName As String)

            If TypeOf Me Is ITrackingTransactionLine AndAlso propertyName.Equals(_TrackingProperty.Name) Then
                CType(Me, ITrackingTransactionLine).TrackingIsChanging = False
            End If

            MyBase.OnPropertyChanged(propertyName)

        End Sub

#End Region

#Region " Constructors / Data Access "

        Protected Sub New()
            ' DisableIEditableObject is turned on for every line.
            MyBase.DisableIEditableObject = True
        End Sub

        Protected Overloads Sub Child_Create(source As IManufactureTransactionLine)

            ' The factor starts at 1, so base quantities equal the entered quantities until a unit
            ' of measure is validated.
            LoadProperty(_UnitOfMeasureFactorProperty, 1D)

            If source.ExtendedProperties IsNot Nothing Then
                ' The source custom fields are cloned so the new line does not share them with the
                ' source.
                LoadProperty(_ExtendedPropertiesProperty, source.ExtendedProperties.Clone)
            End If

            MyBase.Child_Create()

        End Sub

#End Region

#Region " Transaction Line "

        Public Overridable Sub DoProcess() Implements ITransactionLine.DoProcess
        End Sub

        Public Function Copy() As ITransactionLine Implements ITransactionLine.Copy

            ' The clone keeps every value, including tracking, but gets a new id. It is marked new
            ' and then checked with the fetch rule state.
            Dim line As T = Me.Clone
            line.LoadProperty(_IdProperty, GetNextId())
            line.MarkNew()
            line.RunLineValidationRefreshRules()

            Return line

        End Function

        Friend Sub MarkAsDirty() Implements ITransactionLine.MarkAsDirty
            MyBase.MarkDirty(True)
        End Sub

        Protected Overridable Sub UpdateTransactedQuantities(source As IManufactureTransactionLine) Implements IManufactureTransactionLine.UpdateTransactedQuantities
            LoadProperty(_QuantityOrderedProperty, source.QuantityOrdered)
            LoadProperty(_QuantityIssuedProperty, source.QuantityIssued)
            LoadProperty(_QuantityReturnedProperty, source.QuantityReturned)
        End Sub

        Public ReadOnly Property ProductDetails As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                Return AssemblyDetails.ProductDetails
            End Get
        End Property

#End Region

#Region " Tracking Transaction Line "

        Private ReadOnly Property ITrackingTransactionLine_DestinationLocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
            Get
                Return Nothing
            End Get
        End Property

        Protected Overridable Sub UpdateTrackingDetails(target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails

            ' Tracking is rebuilt only in the OnFetch and Admin rule states, and property checks
            ' are bypassed while it is assigned.
            If RuleState = ValidationRuleState.OnFetch OrElse RuleState = ValidationRuleState.Admin Then
                Using (BypassPropertyChecks)
                    Tracking = TransactionLineTracking.GetObject(target)
                End Using
            End If

        End Sub

        Protected ReadOnly Property TransactionParent As ITransaction Implements ITrackingTransactionLine.TransactionParent
            Get
                Return RootParent
            End Get
        End Property

        Private ReadOnly Property SourceDocumentLineId As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property SourceDocumentType As TransactionType Implements ITrackingTransactionLine.SourceDocumentType
            Get
                Return TransactionType.Journal
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_RuleState As ValidationRuleState Implements ITrackingTransactionLine.RuleState
            Get
                Return RuleState
            End Get
        End Property

        Protected ReadOnly Property CustomerId As Integer Implements ITrackingTransactionLine.CustomerId
            Get
                Return 0
            End Get
        End Property

        Protected ReadOnly Property SupplierId As Integer Implements ITrackingTransactionLine.SupplierId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property JobId As Integer Implements ITrackingTransactionLine.JobId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ServiceItemId As Integer Implements ITrackingTransactionLine.ServiceItemId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ServiceRequestId As Integer Implements ITrackingTransactionLine.ServiceRequestId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property TrackedUnitCost As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
            Get
                Return UnitCost
            End Get
        End Property

        Protected ReadOnly Property TransactionLineId As Integer Implements ITrackingTransactionLine.TransactionLineId
            Get
                Return Id
            End Get
        End Property

        Protected ReadOnly Property WriteTrackingOnProcess As Boolean Implements ITrackingTransactionLine.WriteTrackingOnProcess
            Get
                Return True
            End Get
        End Property

        Private ReadOnly Property TransactionNumber As String Implements ITrackingTransactionLine.TransactionNumber
            Get
                Return If(Me.Parent Is Nothing, String.Empty, CType(Me.Parent, IManufactureTransactionLineList).RootParent.TransactionNumber)
            End Get
        End Property

        Private ReadOnly Property UpdateTracking As Boolean Implements ITrackingTransactionLine.UpdateTracking
            Get
                Return ProductDetails.DoesTrackingNeedUpdating()
            End Get
        End Property

        <System.ComponentModel.DefaultValue(False)>
        Private Property TrackingIsChanging1 As Boolean Implements ITrackingTransactionLine.TrackingIsChanging

        Public ReadOnly Property IncludedInStocktake As Boolean Implements ITrackingTransactionLine.IncludedInStocktake
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IncludedInStockTransfer As Boolean Implements ITrackingTransactionLine.IncludedInStockTransfer
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property LocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
            Get
                ' Tracking uses the destination location, while the interface's
                ' DestinationLocationDetails returns Nothing.
                Return DestinationLocationDetails
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_StockIn As Boolean Implements ITrackingTransactionLine.StockIn
            Get
                Return StockIn
            End Get
        End Property

        Private ReadOnly Property ChildLineId As Integer Implements ITrackingTransactionLine.ChildLineId
            Get
                Return 0
            End Get
        End Property

#End Region

#Region " Inventory Postings "

        ''' <summary>
        ''' True when the line's product comes into stock (issue), False when it goes out (return).
        ''' </summary>
        Protected MustOverride ReadOnly Property StockIn As Boolean Implements IManufactureTransactionLine.StockIn

        Protected MustOverride ReadOnly Property TrackingTransactionType As TransactionType Implements ITrackingTransactionLine.TransactionType

        Private ReadOnly Property IExtendedProperty_ParentID As Integer Implements IExtendedProperty.ParentID
            Get
                Return Id
            End Get
        End Property

        ''' <summary>
        ''' The materials of this line, posted before the line itself.
        ''' </summary>
        Private ReadOnly Property InventoryLines As IEnumerable(Of IICTransactionLine) Implements IMFTransactionLine.InventoryLines
            Get
                If RootParent Is Nothing Then Return New List(Of IICTransactionLine)
                Return RootParent.Materials.Where(Function(obj) obj.ManufactureTransactionLineId = Id).Cast(Of IICTransactionLine)().ToList
            End Get
        End Property

        ''' <summary>
        ''' The manufactured product at its stock value: into the destination location on an issue,
        ''' out of the source location on a return. Orders move no stock.
        ''' </summary>
        Public ReadOnly Property InventoryPosting As IEnumerable(Of IPostICTransactionLine) Implements IICTransactionLine.InventoryPosting
            Get
                Dim result As New List(Of IPostICTransactionLine)
                Dim root = RootParent
                If root Is Nothing OrElse BaseQuantity = 0 OrElse TrackingTransactionType = TransactionType.ManufactureOrder Then Return result
                If StockIn Then
                    result.Add(ICPosting.NewObject(Product, DestinationLocation, StockValue, 0, StockValue, 0, BaseQuantity, 0,
                                                   Description, root.TransactionNumber, root.TransactionReference, root.TransactionDate, TrackingTransactionType, Id))
                Else
                    result.Add(ICPosting.NewObject(Product, SourceLocation, 0, StockValue, 0, StockValue, 0, BaseQuantity,
                                                   Description, root.TransactionNumber, root.TransactionReference, root.TransactionDate, TrackingTransactionType, Id))
                End If
                Return result
            End Get
        End Property

#End Region

#Region " Tracking Details "

        ''' <summary>
        ''' Tracking records are tied to the line's product and stock location; a change to either
        ''' makes them stale, so they are deleted before new ones are written.
        ''' </summary>
        Protected Sub DeleteOldTrackingDetails()
            If FieldManager.IsFieldDirty(_ProductProperty) OrElse
               FieldManager.IsFieldDirty(_SourceLocationProperty) OrElse
               FieldManager.IsFieldDirty(_DestinationLocationProperty) Then
                Core.Data.ScalarCommand.ExecuteNonQuery("[ic].[deleteTransactionLineTrackingDetails]",
                        New Dictionary(Of String, Object) From {{"@TransactionTypeId", TrackingTransactionType},
                                                                {"@TransactionLineId", Id},
                                                                {"@ProductId", Product},
                                                                {"@LocationId", If(StockIn, DestinationLocation, SourceLocation)}},
                        False)
            End If
        End Sub

#End Region

#Region " Clone As New "

        Protected Overridable Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew

            Me.MarkNew()
            LoadProperty(_IdProperty, GetNextId())

            If TypeOf Me Is ITrackingTransactionLine Then

                ' Finds the public Tracking property by its type and clears its lot and serial
                ' numbers, so a copy made as new does not reuse them.
                Dim trackingProp = Me.GetType.GetProperties.First(Function(obj) obj.PropertyType Is GetType(TransactionLineTracking))

                If trackingProp IsNot Nothing AndAlso CType(trackingProp.GetValue(Me, Nothing), TrackingBase(Of TransactionLineTracking)) IsNot Nothing Then
                    CType(trackingProp.GetValue(Me, Nothing), TrackingBase(Of TransactionLineTracking)).SerialNumbers.Clear()
                    CType(trackingProp.GetValue(Me, Nothing), TrackingBase(Of TransactionLineTracking)).LotNumbers.Clear()
                End If

            End If

            ' Rules run again after the id and the tracking are reset.
            CheckRules()

        End Sub

#End Region

    End Class

End Namespace
