' Represents one product row in an inventory mass update as a CSLA child object. GetObject asks
' the data portal to run Child_Fetch, which copies the product's current settings from the reader,
' records which setting the update targets and its new value as text, and marks the row as
' included. Child_Fetch then runs the validation rules, which are all attached to Include. Each
' rule acts only when the targeted setting is the one it guards. When the change is not allowed
' for this product, the rule sets a warning description and clears Include, which drops the row
' from the update. Several rules query the database through ScalarCommand, so fetching a row can
' run queries against the database.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.MassUpdate
Imports Calvefen.Vision.Platform.Extensions

Namespace Inventory.MassUpdate
    ''' <summary>
    ''' Code, Description, Id and Include are exposed through ISourceDetail. Include is the only
    ''' publicly settable property; every other value is loaded once in Child_Fetch and then read by
    ''' the rules or by NewPrice.
    ''' </summary>
    <Serializable()> _
    Public Class ProductSourceDetail
        Inherits CalvefenGeneralBusinessBase(Of ProductSourceDetail)
        Implements ISourceDetail

#Region " Business Properties & Methods "

#Region " Properties "

        ''' <summary>
        ''' The markup is not read from the reader: it comes from the markUpPerc argument of
        ''' GetObject, and NewPrice is the only member that reads it.
        ''' </summary>
        Private Shared ReadOnly _MarkupPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MarkupPercentage)
        Private ReadOnly Property MarkupPercentage() As Decimal
            Get
                Return GetProperty(_MarkupPercentageProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code() As String Implements ISourceDetail.Code
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String Implements ISourceDetail.Description
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer Implements ISourceDetail.Id
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Include is loaded as True, so every row starts selected. Any rule that rejects the
        ''' change sets it back to False.
        ''' </summary>
        Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)
        Public Property Include() As Boolean Implements ISourceDetail.Include
            Get
                Return GetProperty(_IncludeProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Group)

        ''' <summary>
        ''' The attribute names an editor control type by string. This marks the property as a
        ''' mass-update parameter that is edited through that control.
        ''' </summary>
        <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.ProductGroupLookUpEdit")>
        Public ReadOnly Property Group() As Integer
            Get
                Return GetProperty(_GroupProperty)
            End Get
        End Property

        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortCode)

        <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.SortCodeLookupEdit")>
        Public ReadOnly Property SortCode() As Integer
            Get
                Return GetProperty(_SortCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalesTaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesTaxCode)

        <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.TaxCodeLookUpEdit")>
        Public ReadOnly Property SalesTaxCode() As Integer
            Get
                Return GetProperty(_SalesTaxCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _PurchasesTaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PurchasesTaxCode)

        <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.TaxCodeLookUpEdit")>
        Public ReadOnly Property PurchasesTaxCode() As Integer
            Get
                Return GetProperty(_PurchasesTaxCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' CheckNegativeStock and CheckDiminishingStock read the costing method to decide whether a
        ''' setting change is allowed.
        ''' </summary>
        Private Shared ReadOnly _CostingMethodProperty As PropertyInfo(Of InventoryCostingMethod) = RegisterProperty(Of InventoryCostingMethod)(Function(c) c.CostingMethod)

        ''' <summary>
        ''' For enum-valued parameters, the attribute also carries the enum type, here
        ''' InventoryCostingMethod.
        ''' </summary>
        <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", GetType(InventoryCostingMethod))>
        Public ReadOnly Property CostingMethod() As InventoryCostingMethod
            Get
                Return GetProperty(_CostingMethodProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _AllowNegativeStockProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowNegativeStock)
        Public ReadOnly Property AllowNegativeStock() As Boolean
            Get
                Return GetProperty(_AllowNegativeStockProperty)
            End Get
        End Property

        Private Shared ReadOnly _LotTrackedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.LotTracked)
        Public ReadOnly Property LotTracked() As Boolean
            Get
                Return GetProperty(_LotTrackedProperty)
            End Get
        End Property

        Private Shared ReadOnly _SerialTrackedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SerialTracked)
        Public ReadOnly Property SerialTracked() As Boolean
            Get
                Return GetProperty(_SerialTrackedProperty)
            End Get
        End Property

        Private Shared ReadOnly _LotUseByDateRequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.LotUseByDateRequired)
        Public ReadOnly Property LotUseByDateRequired() As Boolean
            Get
                Return GetProperty(_LotUseByDateRequiredProperty)
            End Get
        End Property

        Private Shared ReadOnly _AllowDuplicateSerialNumbersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowDuplicateSerialNumbers)
        Public ReadOnly Property AllowDuplicateSerialNumbers() As Boolean
            Get
                Return GetProperty(_AllowDuplicateSerialNumbersProperty)
            End Get
        End Property

        Private Shared ReadOnly _DiminishingStockProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DiminishingStock)
        Public ReadOnly Property DiminishingStock() As Boolean
            Get
                Return GetProperty(_DiminishingStockProperty)
            End Get
        End Property

        Private Shared ReadOnly _PriceTargetProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.PriceTarget)
        Private Property PriceTarget() As Decimal
            Get
                Return GetProperty(_PriceTargetProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_PriceTargetProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' PriceSource is the base amount that NewPrice marks up.
        ''' </summary>
        Private Shared ReadOnly _PriceSourceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.PriceSource)
        Private Property PriceSource() As Decimal
            Get
                Return GetProperty(_PriceSourceProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_PriceSourceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' When True, CheckNegativeStock skips the negative-balance query, and
        ''' CheckDiminishingStock skips its costing-method branch. It does not skip the QoHExists
        ''' test.
        ''' </summary>
        Private Shared ReadOnly _AllowNonDiminishingProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowNonDiminishing)
        Private Property AllowNonDiminishing() As Boolean
            Get
                Return GetProperty(_AllowNonDiminishingProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowNonDiminishingProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Adds MarkupPercentage percent of PriceSource to PriceSource. For example, a source of 20
        ''' with a markup of 15 gives 20 + 20 * 15 / 100 = 23. A markup of -10 gives 18, and a
        ''' markup of 0 returns the source unchanged.
        ''' </summary>
        Friend ReadOnly Property NewPrice() As Decimal
            Get
                Return GetProperty(_PriceSourceProperty) + (GetProperty(_PriceSourceProperty) * GetProperty(_MarkupPercentageProperty) / 100)
            End Get
        End Property

        ''' <summary>
        ''' QoHExists is a flag supplied by the reader. It is enough by itself to reject an
        ''' IsDiminishingStock change.
        ''' </summary>
        Private Shared ReadOnly _QoHExistsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.QoHExists)
        Public ReadOnly Property QoHExists() As Boolean
            Get
                Return GetProperty(_QoHExistsProperty)
            End Get
        End Property
        ''' <summary>
        ''' CheckPostByMethod compares the product's current posting method, held here, with the
        ''' requested new value.
        ''' </summary>
        Private Shared ReadOnly _PostByMethodProperty As PropertyInfo(Of InventoryPostByMethod) = RegisterProperty(Of InventoryPostByMethod)(Function(c) c.PostByMethod)

        <MassUpdateParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", GetType(InventoryPostByMethod))>
        Public ReadOnly Property PostByMethod() As InventoryPostByMethod
            Get
                Return GetProperty(_PostByMethodProperty)
            End Get
        End Property
#End Region

#Region " Methods "

#Region "Validation Rules"

        ''' <summary>
        ''' All seven rules hang off Include at priority 10. They run from the CheckRules call at
        ''' the end of Child_Fetch, and CSLA also rechecks them whenever SetProperty changes
        ''' Include.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules
                .AddRule(AddressOf CheckValidSerialTracked, _IncludeProperty, 10)
                .AddRule(AddressOf CheckValidLotTracked, _IncludeProperty, 10)
                .AddRule(AddressOf CheckNegativeStock, _IncludeProperty, 10)
                .AddRule(AddressOf CheckDiminishingStock, _IncludeProperty, 10)
                .AddRule(AddressOf HasLotNumbers, _IncludeProperty, 10)
                .AddRule(AddressOf HasSerialNumbers, _IncludeProperty, 10)
                .AddRule(AddressOf CheckPostByMethod, _IncludeProperty, 10)
            End With

        End Sub

        ''' <summary>
        ''' This rule applies only when the update targets AllowDuplicateSerialNo. The change is
        ''' refused for products that are not serial tracked.
        ''' </summary>
        Private Shared Function CheckValidSerialTracked(ByVal target As ProductSourceDetail, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' The setting name is compared with the data column name, not the property name. Every
            ' other setting passes this rule unchanged.
            If target._propertyToChange.Equals("AllowDuplicateSerialNo") Then
                If Not target.SerialTracked Then
                    e.Description = "Cannot update 'Allow Duplicate Serial Numbers' setting as this item must be 'Serial Tracked'."
                    e.Severity = Csla.Validation.RuleSeverity.Warning
                    target.Include = False
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' This rule applies only when the update targets IsLotUseByDateReqd. The change is refused
        ''' unless the product is lot tracked.
        ''' </summary>
        Private Shared Function CheckValidLotTracked(ByVal target As ProductSourceDetail, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target._propertyToChange.Equals("IsLotUseByDateReqd") Then
                If Not target.LotTracked Then
                    e.Description = "Cannot update 'Lot Use By Date Required' setting as this item must be 'Lot Tracked'."
                    e.Severity = Csla.Validation.RuleSeverity.Warning
                    target.Include = False
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' This rule applies only when the update targets AllowNegativeStock, and only while the
        ''' row is still included. It does nothing if an earlier rule has already cleared Include.
        ''' </summary>
        Private Shared Function CheckNegativeStock(ByVal target As ProductSourceDetail, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target._propertyToChange.Equals("AllowNegativeStock") Then
                If target.Include Then
                    ' The severity is set before either test, so both rejection messages below are
                    ' reported as warnings.
                    e.Severity = Csla.Validation.RuleSeverity.Warning
                    ' Products costed by LIFO, FIFO or Serial are refused outright, before any
                    ' database query is made.
                    If InventoryCostingMethod.LIFO = target.CostingMethod OrElse _
                        InventoryCostingMethod.FIFO = target.CostingMethod OrElse _
                        InventoryCostingMethod.Serial = target.CostingMethod Then

                        e.Description = "Cannot update 'Allow Negative Stock' setting for FIFO/LIFO/SERIAL costed products."
                        target.Include = False
                        Return False
                    End If

                    If Not target.AllowNonDiminishing Then
                        ' Looks for any ProductBalance row of this product with a quantity below
                        ' zero. A single such row blocks the change.
                        If ScalarCommand.RecordExists( _
                            String.Format("SELECT NULL FROM {0} WHERE {1} = @ProductId And {2} < 0", "[ic].[ProductBalance]", "ProductId", "Quantity"), "@ProductId", target.Id) Then
                            e.Description = "Cannot update 'Allow Negative Stock' setting for products with a negative quantity on hand"
                            target.Include = False
                            Return False
                        End If
                    End If
                End If

            End If
            Return True
        End Function

        ''' <summary>
        ''' This rule applies only when the update targets IsDiminishingStock.
        ''' </summary>
        Private Shared Function CheckDiminishingStock(ByVal target As ProductSourceDetail, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target._propertyToChange.Equals("IsDiminishingStock") Then
                ' AndAlso binds tighter than OrElse, so this reads (DiminishingStock AndAlso not
                ' Standard costing AndAlso not AllowNonDiminishing) OrElse QoHExists. For example,
                ' a product with DiminishingStock False but QoHExists True is still refused.
                If target.DiminishingStock _
                    AndAlso target.CostingMethod <> InventoryCostingMethod.Standard _
                    AndAlso Not target.AllowNonDiminishing _
                    OrElse target.QoHExists Then
                    e.Description = "Cannot activate 'Is Diminishing' setting for products with quantity on hand."
                    e.Severity = Csla.Validation.RuleSeverity.Warning
                    target.Include = False

                    Return False
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' This rule applies only when the update targets IsSerialTracked. The change is refused
        ''' while any serial number sourced from this product is still available.
        ''' </summary>
        Private Shared Function HasSerialNumbers(ByVal target As ProductSourceDetail, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target._propertyToChange.Equals("IsSerialTracked") Then
                Dim parameters As New Dictionary(Of String, Object)
                parameters.Add("@ProductId", target.Id)
                ' The count covers only rows with IsAvailable = 1. Any non-zero count rejects the
                ' change.
                If ScalarCommand.Execute(Of Integer)(String.Format("Select COUNT({0}) 
                                                            FROM {1} 
                                                            WHERE {2} = @ProductId And IsAvailable = 1", "SerialNumberId", "[ic].[SerialNumber]", "SourceProductId"), parameters) <> 0 Then
                    e.Description = "Cannot update 'Serial Tracked' setting as this item has available serial tracked items'."
                    e.Severity = Csla.Validation.RuleSeverity.Warning
                    target.Include = False
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' This rule applies only when the update targets IsLotTracked. The change is refused while
        ''' any lot sourced from this product has a non-zero quantity.
        ''' </summary>
        Private Shared Function HasLotNumbers(ByVal target As ProductSourceDetail, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target._propertyToChange.Equals("IsLotTracked") Then
                Dim parameters As New Dictionary(Of String, Object)
                parameters.Add("@ProductId", target.Id)
                ' Quantity <> 0 counts negative lot quantities as well as positive ones.
                If ScalarCommand.Execute(Of Integer)(String.Format("Select COUNT({0}) 
                                                FROM {1} 
                                                WHERE {2} = @ProductId And Quantity <> 0 ", "LotNumberId", "[ic].[LotNumber]", "SourceProductId"), parameters) <> 0 Then
                    e.Description = "Cannot update 'Lot Tracked' setting as this item has available lot tracked items'."
                    e.Severity = Csla.Validation.RuleSeverity.Warning
                    target.Include = False
                    Return False
                End If
            End If
            Return True
        End Function
        ''' <summary>
        ''' Guards changes to the posting method or to the product group. It checks three things in
        ''' order: that the inventory defaults allow the switch, that the posting accounts involved
        ''' are set up, and finally that the product has no transactions.
        ''' </summary>
        Private Shared Function CheckPostByMethod(ByVal target As ProductSourceDetail, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Any other setting passes at once. The account and transaction checks below run for
            ' both of the guarded settings.
            If Not target._propertyToChange.Equals("InventoryPostByMethodId") AndAlso Not target._propertyToChange.Equals("ProductGroupId") Then Return True

            If target._propertyToChange.Equals("InventoryPostByMethodId") Then

                ' Refuses a switch in either direction between Location and ProductGroup when the
                ' product and the inventory defaults both hold the old method. For example, new
                ' value "Location", product ProductGroup and default ProductGroup is refused; the
                ' same switch with the default set to Location goes on to the checks below.
                If target._propertynewValue = InventoryPostByMethod.Location.ToString AndAlso target.PostByMethod = InventoryPostByMethod.ProductGroup AndAlso DefaultInfo.GetObject.PostByMethod = InventoryPostByMethod.ProductGroup OrElse _
                    target._propertynewValue = InventoryPostByMethod.ProductGroup.ToString AndAlso target.PostByMethod = InventoryPostByMethod.Location AndAlso DefaultInfo.GetObject.PostByMethod = InventoryPostByMethod.Location Then

                    ' The message uses ToFriendlyName on the new-value text to show the requested
                    ' method.
                    e.Description = String.Format("Unable to change posting method - inventory defaults not set to allow {0}", target._propertynewValue.ToFriendlyName)
                    e.Severity = Csla.Validation.RuleSeverity.Warning
                    target.Include = False

                    Return False
                End If

            End If

            ' Which query runs depends on the new value. A request for Location checks locations;
            ' anything else, including a new group id, checks product groups.
            Dim sql As String
            Dim desc As String
            Dim groupId As Object = target.Group
            ' When ProductGroupId is the target, the new value is a group id rather than a method
            ' name. It therefore never equals "Location" and always takes the product-group
            ' branch.
            If target._propertynewValue = InventoryPostByMethod.Location.ToString Then
                desc = "Locations"
                ' This query is not filtered by product. It fails if any active location in the
                ' whole table lacks any of the four posting accounts.
                sql = String.Format("SELECT TOP 1 'a' 
                       FROM {0}
                      WHERE {1} = 1 
                        AND ({2} IS NULL
                             OR {3} IS NULL
                             OR {4} IS NULL
                             OR {5} IS NULL)",
                          "[ic].[Location]",
                          "IsActive",
                          "SalesAccountId",
                          "PurchasesAccountId",
                          "ClosingInventoryAccountId",
                          "InventoryAccountId")
            Else
                desc = "Product Groups"
                ' Uses the new group when the group itself is changing, otherwise the item's
                ' current Group, so only that group's four posting accounts are checked.
                If target._propertyToChange.Equals("ProductGroupId") Then groupId = target._propertynewValue
                sql = String.Format("SELECT TOP 1 'a' 
                       FROM {0}
                      WHERE {1} = 1
                        AND {2} = {3}
                        AND ({4} IS NULL
                             OR {5} IS NULL
                             OR {6} IS NULL
                             OR {7} IS NULL)",
                          "[ic].[ProductGroup]",
                          "IsActive",
                          "ProductGroupId", "@ProductGroupId",
                          "SalesAccountId",
                          "PurchasesAccountId",
                          "ClosingInventoryAccountId",
                          "InventoryAccountId")
            End If

            ' The account message is set in advance. It only takes effect if the rule returns
            ' False, and the transactions check overwrites it when that check is the one that
            ' fails.
            e.Severity = Csla.Validation.RuleSeverity.Warning
            e.Description = String.Format("Mandatory postings accounts for one or more active {0} are missing.", desc)

            ' A returned record means some required account is missing, which rejects the row. The
            ' @ProductGroupId parameter is passed in both branches; only the product-group query
            ' refers to it.
            Dim retVal As Boolean = Not ScalarCommand.RecordExists(sql, "@ProductGroupId", groupId)

            If Not retVal Then
                target.Include = False
            Else
                ' The transactions check runs only once the accounts are complete. It rejects the
                ' row if any transactions exist for the product id, whichever of the two settings
                ' is being changed.
                retVal = Not Validation.HasTransactionsRule.TransactionsExist(GetType(Product), target.Id)
                If retVal = False Then
                    e.Description = "Cannot change posting method as transactions exist for this product"
                    target.Include = False
                End If
            End If

            Return retVal

        End Function

#End Region

#End Region

#Region " Constructors "

        ''' <summary>
        ''' The constructor is private, so rows are created through GetObject, with the data portal
        ''' calling Child_Fetch.
        ''' </summary>
        Private Sub New()
            ' force use of factory
        End Sub

#End Region

#Region " Data Access "
        ''' <summary>
        ''' This holds the data column name of the targeted setting, such as "AllowNegativeStock".
        ''' Each rule compares it with its own literal to decide whether to act.
        ''' </summary>
        Private _propertyToChange As String
        ''' <summary>
        ''' The new value is kept as text. For posting methods it is compared with the enum member
        ''' names; for a group change it is used directly as the group id.
        ''' </summary>
        Private _propertynewValue As String
        ''' <summary>
        ''' The setting name and new value are held per instance: Child_Fetch stores them, and every
        ''' validation rule of this item reads them.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal markUpPerc As Decimal, ByVal propertyToChange As String, ByVal propertynewValue As String) As ProductSourceDetail
            ' FetchChild creates the object as a child and passes the same four arguments on to
            ' Child_Fetch.
            Return DataPortal.FetchChild(Of ProductSourceDetail)(edr, markUpPerc, propertyToChange, propertynewValue)
        End Function

        ''' <summary>
        ''' The two setting fields are assigned before any property is loaded, and CheckRules runs
        ''' last. This order matters because the rules read both the fields and the loaded values.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal markUpPerc As Decimal, ByVal propertyToChange As String, ByVal propertynewValue As String)
            _propertyToChange = propertyToChange
            _propertynewValue = propertynewValue
            With edr
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_IdProperty, .GetInteger("MassUpdateId"))
                LoadProperty(_IncludeProperty, True)
                LoadProperty(_SortCodeProperty, .GetInteger("SortCodeId"))
                LoadProperty(_GroupProperty, .GetInteger("ProductGroupId"))
                LoadProperty(_SalesTaxCodeProperty, .GetInteger("SalesTaxCodeId"))
                LoadProperty(_PurchasesTaxCodeProperty, .GetInteger("PurchasesTaxCodeId"))
                ' GetEnum converts the stored CostingMethodId into InventoryCostingMethod, which
                ' the rules compare against LIFO, FIFO, Serial and Standard.
                LoadProperty(_CostingMethodProperty, .GetEnum(Of InventoryCostingMethod)("CostingMethodId"))

                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                LoadProperty(_AllowNegativeStockProperty, .GetBoolean("AllowNegativeStock"))
                LoadProperty(_LotTrackedProperty, .GetBoolean("IsLotTracked"))
                LoadProperty(_SerialTrackedProperty, .GetBoolean("IsSerialTracked"))
                LoadProperty(_LotUseByDateRequiredProperty, .GetBoolean("IsLotUseByDateReqd"))
                LoadProperty(_AllowDuplicateSerialNumbersProperty, .GetBoolean("AllowDuplicateSerialNo"))
                LoadProperty(_DiminishingStockProperty, .GetBoolean("IsDiminishingStock"))
                LoadProperty(_PriceSourceProperty, .GetDecimal("PriceSource"))
                LoadProperty(_PriceTargetProperty, .GetDecimal("PriceTarget"))
                LoadProperty(_AllowNonDiminishingProperty, .GetBoolean("AllowNonDiminishing"))

                ' The markup comes from the caller, not from a reader column.
                LoadProperty(_MarkupPercentageProperty, markUpPerc)

                LoadProperty(_QoHExistsProperty, .GetBoolean("QoHExists"))
                LoadProperty(_PostByMethodProperty, .GetEnum(Of InventoryPostByMethod)("InventoryPostByMethodId"))
            End With

            ' The rules are checked here, after every value is loaded. Run any earlier, they would
            ' see default values and could wrongly pass or clear Include.
            ValidationRules.CheckRules()
        End Sub

#End Region

#End Region

    End Class

End Namespace
