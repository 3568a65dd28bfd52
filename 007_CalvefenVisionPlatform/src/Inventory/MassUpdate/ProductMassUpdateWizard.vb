' Drives a wizard that changes one chosen product field, or a price scale, across many products at
' once. The selected PropertyToChange decides which table, key and audit columns the base wizard
' works against, with Price moving all of them to the product price table. Validation rules check
' the new value, the source price scale, the currency match and the filter selections, and
' dependent-property links re-run them when related inputs change. Changing the chosen field or
' any filter discards the built source list, so BuildSourceList must be called again once the
' inputs settle. ProductPropertyDetailList supplies the selectable fields and their editors.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.MassUpdate
Imports Calvefen.Vision.Platform.Extensions

Namespace Inventory.MassUpdate

    ''' <summary>
    ''' Product Mass Update Wizard
    ''' </summary>
    <Serializable()>
    Partial Public Class ProductMassUpdateWizard : Inherits MassUpdateWizardBase(Of ProductMassUpdateWizard)
        Implements ILockableObject

#Region " Business Properties and Methods "


        ''' <summary>
        ''' Field name that switches every table-dependent property below from the product table to
        ''' the product price table.
        ''' </summary>
        Private Const PRICE As String = "Price"

        Public Overrides ReadOnly Property ValueToChangeOverridePropertyName As String
            Get
                Dim returnValue As String
                ' For Price the base wizard is pointed at NewPrice instead of its default value
                ' property name; every other field keeps the base behaviour.
                Select Case PropertyToChange
                    Case PRICE
                        returnValue = "NewPrice"
                    Case Else
                        returnValue = MyBase.ValueToChangeOverridePropertyName
                End Select
                Return returnValue
            End Get
        End Property

        Public Overrides ReadOnly Property IdFieldName As String
            Get
                Dim returnValue As String
                ' Reads the backing field directly; Price rows are keyed by ProductPriceId and
                ' every other field by ProductId, which must exist in the table TableName picks
                ' for the same choice.
                Select Case GetProperty(Of String)(_PropertyToChangeProperty)
                    Case PRICE
                        returnValue = "ProductPriceId"
                    Case Else
                        returnValue = "ProductId"
                End Select
                Return returnValue
            End Get
        End Property

        Public Overrides ReadOnly Property TableName As String
            Get
                Dim returnValue As String
                Select Case GetProperty(Of String)(_PropertyToChangeProperty)
                    Case PRICE
                        returnValue = "[ic].[ProductPrice]"
                    Case Else
                        returnValue = "[ic].[Product]"
                End Select
                Return returnValue
            End Get
        End Property

        Public Overrides ReadOnly Property LastModifiedOnFieldName As String
            Get
                Dim returnValue As String
                ' Empty for Price, so no last-modified timestamp column is named for the price
                ' table; the product table records LastModifiedOn.
                Select Case GetProperty(Of String)(_PropertyToChangeProperty)
                    Case PRICE
                        returnValue = String.Empty
                    Case Else
                        returnValue = "LastModifiedOn"
                End Select
                Return returnValue
            End Get
        End Property

        Public Overrides ReadOnly Property LastModifiedByFieldName As String
            Get
                Dim returnValue As String
                ' Same split as LastModifiedOnFieldName, for the user column.
                Select Case GetProperty(Of String)(_PropertyToChangeProperty)
                    Case PRICE
                        returnValue = String.Empty
                    Case Else
                        returnValue = "LastModifiedBy"
                End Select
                Return returnValue
            End Get
        End Property


        ''' <summary>
        ''' For Price this holds the source price scale id the new prices are calculated from;
        ''' CheckPriceSource and CheckPriceScaleCurrency both read it.
        ''' </summary>
        Public Property ValueToUse1 As Object
            Get
                Return GetProperty(_ValueToUse1Property)
            End Get
            Set(value As Object)
                SetProperty(_ValueToUse1Property, value)
            End Set
        End Property
        Private Shared ReadOnly _ValueToUse1Property As PropertyInfo(Of Object) = RegisterProperty(Of Object)(Function(c) c.ValueToUse1)

        ''' <summary>
        ''' Markup percentage for Price; BuildSourceList converts it to an Int32 and sends 0 when it
        ''' is Nothing.
        ''' </summary>
        Public Property ValueToUse2 As Object
            Get
                Return GetProperty(_ValueToUse2Property)
            End Get
            Set(value As Object)
                SetProperty(_ValueToUse2Property, value)
            End Set
        End Property
        Private Shared ReadOnly _ValueToUse2Property As PropertyInfo(Of Object) = RegisterProperty(Of Object)(Function(c) c.ValueToUse2)

        ''' <summary>
        ''' Each filter holds its selection as text; ValidFilter rejects an empty string, and
        ''' changing any of the five clears SourceList.
        ''' </summary>
        Public Property ProductGroupsFilter As String
            Get
                Return GetProperty(_ProductGroupsFilterProperty)
            End Get
            Set(value As String)
                SetProperty(_ProductGroupsFilterProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ProductGroupsFilterProperty As PropertyInfo(Of String) =
            RegisterProperty(Of String)(Function(c) c.ProductGroupsFilter)

        Public Property SortCodesFilter As String
            Get
                Return GetProperty(_SortCodesFilterProperty)
            End Get
            Set(value As String)
                SetProperty(_SortCodesFilterProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _SortCodesFilterProperty As PropertyInfo(Of String) =
            RegisterProperty(Of String)(Function(c) c.SortCodesFilter)

        Public Property SalesTaxCodesFilter As String
            Get
                Return GetProperty(_SalesTaxCodesFilterProperty)
            End Get
            Set(value As String)
                SetProperty(_SalesTaxCodesFilterProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _SalesTaxCodesFilterProperty As PropertyInfo(Of String) =
            RegisterProperty(Of String)(Function(c) c.SalesTaxCodesFilter)

        Public Property PurchasesTaxCodesFilter As String
            Get
                Return GetProperty(_PurchasesTaxCodesFilterProperty)
            End Get
            Set(value As String)
                SetProperty(_PurchasesTaxCodesFilterProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _PurchasesTaxCodesFilterProperty As PropertyInfo(Of String) =
            RegisterProperty(Of String)(Function(c) c.PurchasesTaxCodesFilter)

        Public Property CostingMethodsFilter As String
            Get
                Return GetProperty(_CostingMethodsFilterProperty)
            End Get
            Set(value As String)
                SetProperty(_CostingMethodsFilterProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _CostingMethodsFilterProperty As PropertyInfo(Of String) =
            RegisterProperty(Of String)(Function(c) c.CostingMethodsFilter)

        Public Property PriceScaleFilter As Integer
            Get
                Return GetProperty(_PriceScaleFilterProperty)
            End Get
            Set(value As Integer)
                SetProperty(_PriceScaleFilterProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _PriceScaleFilterProperty As PropertyInfo(Of Integer) =
            RegisterProperty(Of Integer)(Function(c) c.PriceScaleFilter)

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' Required runs at default priority, ahead of the priority 11 and 20 rules below.
            ValidationRules.AddRule(AddressOf Required, _ValueToChangeProperty)

            ' Required and ConvertZeroToNull agree on the three nullable lookup fields: Required
            ' lets them through empty, and ConvertZeroToNull turns a 0 selection into Nothing so
            ' the field is cleared.
            ValidationRules.AddRule(AddressOf ConvertZeroToNull, _ValueToChangeProperty)

            ' Attached to both fields so that a missing source scale also marks ValueToChange as
            ' broken, while the message itself appears only on ValueToUse1.
            ValidationRules.AddRule(AddressOf CheckPriceSource, _ValueToChangeProperty, 11)
            ValidationRules.AddRule(AddressOf CheckPriceSource, _ValueToUse1Property)

            ' Editing ValueToUse1 rechecks ValueToChange, and switching PropertyToChange rechecks
            ' both value fields, because the rules depend on whether Price is chosen.
            ValidationRules.AddDependentProperty(_ValueToUse1Property, _ValueToChangeProperty)
            ValidationRules.AddDependentProperty(_PropertyToChangeProperty, _ValueToChangeProperty)
            ValidationRules.AddDependentProperty(_PropertyToChangeProperty, _ValueToUse1Property)

            ' The currency check runs at priority 20, after the required and source checks, and
            ' queries the database each time it runs.
            ValidationRules.AddRule(AddressOf CheckPriceScaleCurrency, _ValueToChangeProperty, 20)
            ValidationRules.AddRule(AddressOf CheckPriceScaleCurrency, _ValueToUse1Property, 20)

            ' ValidFilter reads whichever property triggered it by name, so one function serves
            ' all five filters.
            ValidationRules.AddRule(AddressOf ValidFilter, _ProductGroupsFilterProperty)
            ValidationRules.AddRule(AddressOf ValidFilter, _SortCodesFilterProperty)
            ValidationRules.AddRule(AddressOf ValidFilter, _SalesTaxCodesFilterProperty)
            ValidationRules.AddRule(AddressOf ValidFilter, _PurchasesTaxCodesFilterProperty)
            ValidationRules.AddRule(AddressOf ValidFilter, _CostingMethodsFilterProperty)

            ValidationRules.AddRule(AddressOf ValidSourceList, _SourceListProperty)

        End Sub

        ''' <summary>
        ''' Returns True in every path; its work is the side effect of replacing a 0 selection with
        ''' Nothing for SortCodeId, SalesTaxCodeId or PurchasesTaxCodeId. Example: ValueToChange 0
        ''' on SortCodeId becomes Nothing, while 5 is left as is.
        ''' </summary>
        Private Shared Function ConvertZeroToNull(target As ProductMassUpdateWizard, e As RuleArgs) As Boolean
            Dim result As Boolean = True

            If target.PropertyToChange.Equals("SortCodeId") OrElse target.PropertyToChange.Equals("SalesTaxCodeId") OrElse target.PropertyToChange.Equals("PurchasesTaxCodeId") Then
                If target.ValueToChange IsNot Nothing Then
                    If target.ValueToChange.ToString.Equals("0") Then
                        ' Assigning through the property raises change handling and re-validation
                        ' of ValueToChange; that second pass finds Nothing and leaves it alone.
                        target.ValueToChange = Nothing
                    End If
                    result = True
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' The three nullable lookup fields may be cleared, so they always pass. Any other field
        ''' fails on Nothing, empty text or 0, naming the field's friendly name in the message; a
        ''' False check box value has the text False, not 0, so it passes.
        ''' </summary>
        Private Shared Function Required(target As ProductMassUpdateWizard, e As RuleArgs) As Boolean
            Dim result As Boolean = True

            If target.PropertyToChange.Equals("SortCodeId") OrElse target.PropertyToChange.Equals("SalesTaxCodeId") OrElse target.PropertyToChange.Equals("PurchasesTaxCodeId") Then
                result = True
            Else
                If target.ValueToChange Is Nothing OrElse
                   String.IsNullOrEmpty(target.ValueToChange.ToString()) OrElse
                   target.ValueToChange.ToString.Equals("0") Then
                    e.Description = String.Format("The {0} field is required.", target.PropertyToChange.ToFriendlyName)
                    result = False
                Else
                    result = True
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Applies only when Price is chosen; the source scale counts as missing on Nothing, empty
        ''' text or 0.
        ''' </summary>
        Private Shared Function CheckPriceSource(target As ProductMassUpdateWizard, e As RuleArgs) As Boolean
            Dim result As Boolean = True

            If target.PropertyToChange = PRICE Then
                If target.ValueToUse1 Is Nothing OrElse
                    String.IsNullOrEmpty(target.ValueToUse1.ToString()) OrElse
                    target.ValueToUse1.ToString.Equals("0") Then
                    If e.PropertyName = _ValueToUse1Property.Name Then
                        e.Description = "The using this price field is required."
                    End If
                    result = False
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Passes until both scales are chosen: Nothing or 0 on either side is accepted. Example:
        ''' updating a scale in one currency from a scale in another returns False with an
        ''' Error-severity message naming both currency codes.
        ''' </summary>
        Private Shared Function CheckPriceScaleCurrency(target As ProductMassUpdateWizard, e As RuleArgs) As Boolean
            Dim result As Boolean = True

            If target.ValueToChange IsNot Nothing AndAlso
                target.ValueToUse1 IsNot Nothing Then

                If target.ValueToChange.ToString.Equals("0") OrElse target.ValueToUse1.ToString.Equals("0") Then
                    result = True
                ElseIf target.PropertyToChange = PRICE Then


                    Dim currencyCode As String = GetCurrencyCode(target.ValueToChange)
                    Dim sourceCurrencyCode As String = GetCurrencyCode(target.ValueToUse1)

                    If sourceCurrencyCode <> currencyCode Then
                        e.Severity = RuleSeverity.Error
                        e.Description = String.Format("Price Scale being updated uses currency [{0}] whereas" &
                                                      " Price Scale to use for the calculation is currency [{1}]. " &
                                                      "Both must be of the same currency.",
                                                      currencyCode,
                                                      sourceCurrencyCode)
                        result = False
                    End If
                End If

            End If

            Return result
        End Function

        Private Shared Function GetCurrencyCode(param As Object) As String

            Dim dic As New Dictionary(Of String, Object)
            dic.Add("@PriceScaleId", param)

            Return ScalarCommand.Execute(Of String)(String.Format("Select {0} FROM {1} INNER JOIN {2} ON {3} = {4} WHERE ({5} = @PriceScaleId) ",
                                                                  "Code",
                                                                  "[gl].[Currency]",
                                                                  "[ic].[PriceScale]",
                                                                  "[gl].[Currency].CurrencyId",
                                                                  "[ic].[PriceScale].CurrencyId",
                                                                  "[ic].[PriceScale].PriceScaleId"), dic)
        End Function


        ''' <summary>
        ''' Broken only when the filter text is empty; the -2 that DataPortal_Create puts in every
        ''' filter passes.
        ''' </summary>
        Private Shared Function ValidFilter(target As ProductMassUpdateWizard, e As RuleArgs) As Boolean

            If String.IsNullOrEmpty(Csla.Utilities.CallByName(target, e.PropertyName, Csla.CallType.Get, Nothing).ToString) Then
                e.Description = "At least 1 item must be selected."
                Return False
            End If

            Return True
        End Function
#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private constructor; new wizards are built through the data portal create path below.
        ''' </summary>
        Private Sub New()
            ' require use of factory method 
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' LoadProperty sets defaults without firing rules or change handlers. The first entry of
        ''' the property list, ProductGroupId given Child_Fetch's order, becomes the initial field,
        ''' and an empty list would fail on Item(0).
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()

            Dim list As ProductPropertyDetailList = ProductPropertyDetailList.GetList

            LoadProperty(_PropertyToChangeListProperty, list)
            LoadProperty(Of String)(_PropertyToChangeProperty, list.Item(0).FieldName)
            LoadProperty(Of Object)(_ValueToChangeProperty, Nothing)
            LoadProperty(_FilterListProperty, ProductFilterDetailList.GetList())

            LoadProperty(_SourceListProperty, Nothing)

            ' Every filter starts as -2 so ValidFilter passes before the user makes a selection.
            LoadProperty(Of String)(_ProductGroupsFilterProperty, "-2")
            LoadProperty(Of String)(_SortCodesFilterProperty, "-2")
            LoadProperty(Of String)(_SalesTaxCodesFilterProperty, "-2")
            LoadProperty(Of String)(_PurchasesTaxCodesFilterProperty, "-2")
            LoadProperty(Of String)(_CostingMethodsFilterProperty, "-2")

            ' Called last, after all wizard-specific defaults are loaded.
            MyBase.DataPortal_Create()
        End Sub


#End Region

#Region "Event Handling"

        ''' <summary>
        ''' Base handling runs first. SetProperty here, unlike LoadProperty, raises its own change
        ''' notification and rules, so clearing a value also re-validates it.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(propertyName As String)
            MyBase.OnPropertyChanged(propertyName)

            Select Case propertyName
                Case _PropertyToChangeProperty.Name
                    ' A value picked for one field does not fit another, such as a price scale id
                    ' left over when switching to Active.
                    SetProperty(Of Object)(_ValueToChangeProperty, Nothing)

                Case _ProductGroupsFilterProperty.Name,
                    _SortCodesFilterProperty.Name,
                    _SalesTaxCodesFilterProperty.Name,
                    _PurchasesTaxCodesFilterProperty.Name,
                    _CostingMethodsFilterProperty.Name

                    ' A list built from the old filters no longer matches them, so it is dropped
                    ' until BuildSourceList runs again.
                    SetProperty(_SourceListProperty, Nothing)

            End Select

        End Sub

        ''' <summary>
        ''' Edits inside the source list or one of its items are reported as a change of SourceList
        ''' itself, so its rules re-run and the wizard sees the edit.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)

            If TypeOf (e.ChildObject) Is ProductSourceDetailList OrElse
               TypeOf (e.ChildObject) Is ProductSourceDetail Then
                PropertyHasChanged(_SourceListProperty.Name)
            End If

        End Sub

#End Region

#Region " Public Methods "
        Public Overrides Sub BuildSourceList()

            ' Passes the chosen field, the five filters and the values as text: ValueToChange
            ' formats to an empty string when Nothing, the next argument repeats it only for
            ' Price, and the markup becomes an integer, 0 when unset. Example: Price with scale 3
            ' from scale 7 and a numeric markup of 12.5 sends 3, 3, 7 and 12, since
            ' Convert.ToInt32 rounds a fractional number to the nearest even integer; Active set
            ' to True sends True, an empty string, an empty string and 0.
            SetProperty(_SourceListProperty, ProductSourceDetailList.GetList(
                PropertyToChange,
                ProductGroupsFilter,
                SortCodesFilter,
                SalesTaxCodesFilter,
                PurchasesTaxCodesFilter,
                CostingMethodsFilter,
                String.Format("{0}", ValueToChange),
                IIf(ValueToChange Is Nothing OrElse GetProperty(_PropertyToChangeProperty) <> PRICE,
                    "",
                    CType(ValueToChange, Object)).ToString,
                String.Format("{0}", ValueToUse1),
                IIf(ValueToUse2 Is Nothing, 0, Convert.ToInt32(ValueToUse2))))

        End Sub

        ''' <summary>
        ''' Fixed description reported through ILockableObject.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Description As String Implements ILockableObject.Description
            Get
                Return "Product Mass Update Wizard"
            End Get
        End Property

        ''' <summary>
        ''' Constant 1, so every wizard instance reports the same lock id.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Id As Integer Implements ILockableObject.Id
            Get
                Return 1
            End Get
        End Property


#End Region

    End Class

    ''' <summary>
    ''' Read-only list of the product fields the wizard can update, each with its display name and
    ''' editor type name.
    ''' </summary>
    <Serializable()>
    Public Class ProductPropertyDetailList : Inherits ReadOnlyListBase(Of ProductPropertyDetailList, PropertyDetail)

#Region " Factory Methods "
        Public Sub New()
            ' use factory methods
        End Sub
        ''' <summary>
        ''' Loaded as a child through the data portal, which calls Child_Fetch.
        ''' </summary>
        Public Shared Function GetList() As ProductPropertyDetailList
            Return DataPortal.FetchChild(Of ProductPropertyDetailList)()
        End Function
#End Region

#Region " Data Access "

        Private Sub Child_Fetch()

            ' The list is read-only, so it is unlocked for filling and relocked at the end; list
            ' change events stay off meanwhile so no event fires for each Add.
            Me.IsReadOnly = False

            RaiseListChangedEvents = False
            ' The order of the Add calls is the order of the list, and its first entry becomes the
            ' wizard's default field.
            Add(PropertyDetail.GetObject("ProductGroupId", "Group", "Calvefen.Vision.WinUI.Controls.ProductGroupLookUpEdit"))

            ' Carries SortCodeFilterType.Product along with the sort code editor.
            Add(
                PropertyDetail.GetObject(
                    "SortCodeId",
                    "Sort Code",
                    "Calvefen.Vision.WinUI.Controls.SortCodeLookupEdit",
                    SortCodeFilterType.Product))

            Add(
                PropertyDetail.GetObject(
                    "SalesTaxCodeId",
                    "Sales Tax Code",
                    "Calvefen.Vision.WinUI.Controls.TaxCodeLookUpEdit"))
            Add(
                PropertyDetail.GetObject(
                    "PurchasesTaxCodeId",
                    "Purchases Tax Code",
                    "Calvefen.Vision.WinUI.Controls.TaxCodeLookUpEdit"))

            Add(PropertyDetail.GetObject("IsActive", "Active", "DevExpress.XtraEditors.CheckEdit"))
            Add(PropertyDetail.GetObject("AllowNegativeStock", "Allow Negative Stock", "DevExpress.XtraEditors.CheckEdit"))
            Add(PropertyDetail.GetObject("IsDiminishingStock", "Diminishing Stock", "DevExpress.XtraEditors.CheckEdit"))
            Add(PropertyDetail.GetObject("IsSerialTracked", "Serial Tracked", "DevExpress.XtraEditors.CheckEdit"))
            Add(PropertyDetail.GetObject("AllowDuplicateSerialNo", "Allow Duplicate Serial Numbers", "DevExpress.XtraEditors.CheckEdit"))
            Add(PropertyDetail.GetObject("IsLotTracked", "Lot Tracked", "DevExpress.XtraEditors.CheckEdit"))
            Add(PropertyDetail.GetObject("IsLotUseByDateReqd", "Lot Tracked Use By Date Required", "DevExpress.XtraEditors.CheckEdit"))

            ' Price is the only entry with several editors, each bound by name to ValueToChange,
            ' ValueToUse1 or ValueToUse2, which is why the wizard has those extra value
            ' properties.
            Add(PropertyDetail.GetObject("Price", "Price", New MassUpdateControl() _
                    {
                         New MassUpdateControl("Calvefen.Vision.WinUI.Controls.PriceScaleLookUpEdit", "Update this Price:", "ValueToChange"),
                         New MassUpdateControl("Calvefen.Vision.WinUI.Controls.PriceScaleLookUpEdit", "Using this Price:", "ValueToUse1"),
                         New MassUpdateControl("Calvefen.Vision.WinUI.Controls.MathCalcEdit", "Applying Markup % of:", "ValueToUse2")
                     }))

            ' A typed Nothing passes the InventoryPostByMethod enumeration type to this overload
            ' without giving a value.
            Add(PropertyDetail.GetObject("InventoryPostByMethodId", "Posting Method", "Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", CType(Nothing, InventoryPostByMethod)))

            ' Events come back on and the list is locked again only after every entry is in place.
            RaiseListChangedEvents = True
            Me.IsReadOnly = True

        End Sub

#End Region

    End Class

End Namespace
