' Represents one imported product/supplier row as a CSLA business object. Attributes map each
' property to an import column and declare required, length and range checks. Rows sit in a
' ProductSupplierImportList, and the rule methods read that list and, for priorities and units of
' measure, the database, so OnPropertyChanged re-runs rules on sibling rows when one row changes.
' GetSupplier fetches the saved row for a product and supplier pair through the data portal. If
' none exists, it creates a row with those codes and runs all rules.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation

Namespace Import

    Public Class ProductSupplierImport
        Inherits ImportBusinessBase(Of ProductSupplierImport)

#Region " Business Properties "

        ''' <summary>
        ''' Fetched rows take their id from ProductSupplierId and created rows from GetNextId.
        ''' CheckProductSupplierOnGrid compares this id to skip the row itself when looking for
        ''' duplicates.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' Holds the flag passed to GetSupplier. It has no setter and is loaded in DataPortal_Fetch
        ''' before the read, so both the found and the created paths carry it.
        ''' </summary>
        Private ReadOnly Property AllowNew() As Boolean
            Get
                Return GetProperty(_AllowNewProperty)
            End Get
        End Property
        Private Shared ReadOnly _AllowNewProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowNew)

        ''' <summary>
        ''' Gets and set the Product field
        ''' </summary>
        <Required(), RequiredForUpdate(), RequiredForNew()> _
        <ImportProperty("ProductId", "Calvefen.Vision.WinUI.Controls.RepositoryItemProductLookUpEdit")> _
        Public Property ProductCode() As Integer
            Get
                Return GetProperty(_ProductCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProductCodeProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' CanWriteProperty refuses this name, so ProductCode is set only by LoadProperty, from the
        ''' fetched row or from the GetSupplier criteria.
        ''' </summary>
        Private Shared ReadOnly _ProductCodeProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.ProductCode)

        ''' <summary>
        ''' Gets and set the Supplier field
        ''' </summary>
        <Required(), RequiredForUpdate(), RequiredForNew()> _
        <ImportProperty("SupplierId", "Calvefen.Vision.WinUI.Controls.RepositoryItemSupplierLookUpEdit")> _
        Public Property SupplierCode() As Integer
            Get
                Return GetProperty(_SupplierCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SupplierCodeProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' CanWriteProperty also refuses SupplierCode, so it too comes only from LoadProperty in
        ''' the data-portal methods.
        ''' </summary>
        Private Shared ReadOnly _SupplierCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SupplierCode)

        ''' <summary>
        ''' Gets and set the supplier's Product Code
        ''' </summary>
        <StringLength(30)> _
        <ImportProperty("Code")> _
        Public Property SupplierProductCode() As String
            Get
                Return GetProperty(_SupplierProductCodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SupplierProductCodeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _SupplierProductCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierProductCode)

        ''' <summary>
        ''' Gets and sets the Notes value
        ''' </summary>
        <ImportProperty("Notes")> _
        Public Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)

        ''' <summary>
        ''' Gets and set Back to back supplier
        ''' </summary>
        <ImportProperty("IsBackToBackSupplier")> _
        Public Property IsBackToBackSupplier() As Boolean
            Get
                Return GetProperty(_IsBackToBackSupplierProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsBackToBackSupplierProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _IsBackToBackSupplierProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsBackToBackSupplier)

        ''' <summary>
        ''' Gets and set the supplier priority
        ''' </summary>
        <Required(), RequiredForNew(), Range(1, Integer.MaxValue)> _
        <ImportProperty("SupplierPriority")> _
        Public Property SupplierPriority() As Integer
            Get
                Return GetProperty(_SupplierPriorityProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SupplierPriorityProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' The Range attribute needs 1 or more, but DataPortal_Create loads 0, so a newly created
        ''' row fails here until a priority is entered. CheckSupplierPriority checks uniqueness per
        ''' product.
        ''' </summary>
        Private Shared ReadOnly _SupplierPriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SupplierPriority)

        ''' <summary>
        ''' Gets and set the order unit of measure
        ''' </summary>
        <ImportProperty("UnitOfMeasureId", "Calvefen.Vision.WinUI.Controls.RepositoryItemUnitOfMeasureLookUpEdit", , ImportPropertyAttribute.PropertyParentType.Secondary)> _
        Public Property UnitOfMeasureCode() As Integer
            Get
                Return GetProperty(_UnitOfMeasureCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_UnitOfMeasureCodeProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' A value of 0 means no unit is chosen. In that case IsValidUOM passes, the two quantity
        ''' fields become read-only and UnitOfMeasureChanged clears them.
        ''' </summary>
        Private Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasureCode)

        ''' <summary>
        ''' Gets and sets the Break quantity breaks for this Uom
        ''' </summary>
        <PositiveRange()> _
        <ImportProperty("UnitOfMeasureQuantity")> _
        Public Property UnitOfMeasureQuantityBreak() As Decimal?
            Get
                Return GetProperty(_UnitOfMeasureQuantityBreakProperty)
            End Get
            Set(ByVal value As Decimal?)
                SetProperty(_UnitOfMeasureQuantityBreakProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' ValidMinimumQuantity treats a null break as 1 and a break of 0 as no restriction.
        ''' </summary>
        Private Shared ReadOnly _UnitOfMeasureQuantityBreakProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.UnitOfMeasureQuantityBreak)

        ''' <summary>
        ''' Gets and set the Unit of measure minimum quantity
        ''' </summary>
        <PositiveRange()> _
        <ImportProperty("UnitOfMeasureMinimumQuantity")> _
        Public Property UnitOfMeasureMinimumQuantity() As Decimal?
            Get
                Return GetProperty(_UnitOfMeasureMinimumQuantityProperty)
            End Get
            Set(ByVal value As Decimal?)
                SetProperty(_UnitOfMeasureMinimumQuantityProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' ValidMinimumQuantity requires a whole multiple of the break quantity. A null minimum
        ''' counts as 0, which always passes.
        ''' </summary>
        Private Shared ReadOnly _UnitOfMeasureMinimumQuantityProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.UnitOfMeasureMinimumQuantity)

        ''' <summary>
        ''' Gets and sets the numbers of days to deliver for this supplier and product combination
        ''' </summary>
        <PositiveRange()> _
       <ImportProperty("DaysToDeliver")> _
        Public Property DaysToDeliver() As Decimal?
            Get
                Return GetProperty(_DaysToDeliverProperty)
            End Get
            Set(ByVal value As Decimal?)
                SetProperty(_DaysToDeliverProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _DaysToDeliverProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.DaysToDeliver)

#End Region

#Region "Overrides"

        ''' <summary>
        ''' Refuses writes to the product and supplier codes outright. It allows writes to the two
        ''' quantity fields only while a unit of measure is chosen, and defers every other property
        ''' to the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_ProductCodeProperty.Name) OrElse propertyName.Equals(_SupplierCodeProperty.Name) Then
                Return False
            ElseIf propertyName.Equals(_UnitOfMeasureMinimumQuantityProperty.Name) OrElse propertyName.Equals(_UnitOfMeasureQuantityBreakProperty.Name) Then
                ' Example: with UnitOfMeasureCode 0 both quantity fields are read-only; once any
                ' positive unit code is set they become editable.
                Return Me.UnitOfMeasureCode > 0
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If

        End Function

        ''' <summary>
        ''' Keeps rules that depend on other rows current and applies quantity defaults before the
        ''' base class raises the change.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(propertyName As String)

            ' perform a trinity of dependent validations check
            Dim parent As ProductSupplierImportList = TryCast(Me.Parent, ProductSupplierImportList)
            ' Sibling checks need the owning list, so a row without one gets only the
            ' unit-of-measure handling below.
            If parent IsNot Nothing Then
                If propertyName.Equals(_SupplierCodeProperty.Name) Then
                    ' Duplicate detection depends on other rows, so every row of the same product,
                    ' this one included, re-runs its supplier rule. Without this, a row that
                    ' stopped being a duplicate would keep its old error.
                    parent.Where(Function(obj) obj.ProductCode = Me.ProductCode).ToList.ForEach(Sub(s) s.CheckRules(_SupplierCodeProperty))
                End If
                If propertyName.Equals(_SupplierPriorityProperty.Name) Then
                    ' Priority clashes are also per product, so rows of this product re-check
                    ' their priority rule against the new value.
                    parent.Where(Function(obj) obj.ProductCode = Me.ProductCode).ToList.ForEach(Sub(s) s.CheckRules(_SupplierPriorityProperty))
                End If
                If propertyName.Equals(_ProductCodeProperty.Name) Then
                    ' The value has already changed here, so rows sharing this supplier re-run the
                    ' supplier rule against the new product code.
                    parent.Where(Function(obj) obj.SupplierCode = Me.SupplierCode).ToList.ForEach(Sub(s) s.CheckRules(_SupplierCodeProperty))
                End If
            End If

            ' perform a minimum quantity change
            If propertyName.Equals(_UnitOfMeasureCodeProperty.Name) OrElse propertyName.Equals(_UnitOfMeasureQuantityBreakProperty.Name) OrElse propertyName.Equals(_UnitOfMeasureMinimumQuantityProperty.Name) Then
                ' Setting the quantities inside UnitOfMeasureChanged raises this method again. Its
                ' HasValue guards stop that recursion once both values are set.
                UnitOfMeasureChanged(Me)
            End If

            ' The base call runs last, so listeners are notified after sibling rules and quantity
            ' defaults have been updated.
            MyBase.OnPropertyChanged(propertyName)
        End Sub

        ''' <summary>
        ''' Adds list-wide and database rules on top of the attribute rules and links the properties
        ''' whose rules depend on each other.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Both cross-row rules run at priority 5. CSLA evaluates rules in ascending priority,
            ' so they come after lower-numbered rules on the same property.
            ValidationRules.AddRule(Of ProductSupplierImport)(AddressOf CheckProductSupplierOnGrid, _SupplierCodeProperty, 5)
            ValidationRules.AddRule(Of ProductSupplierImport)(AddressOf CheckSupplierPriority, _SupplierPriorityProperty, 5)
            ' The True flag makes each dependency two-way. Product, supplier and priority form
            ' three linked pairs, so changing any one re-runs the rules of the other two.
            ValidationRules.AddDependentProperty(_ProductCodeProperty, _SupplierCodeProperty, True)
            ValidationRules.AddDependentProperty(_ProductCodeProperty, _SupplierPriorityProperty, True)
            ValidationRules.AddDependentProperty(_SupplierCodeProperty, _SupplierPriorityProperty, True)
            ' The general unit check runs at priority 1, before the database lookup in IsValidUOM
            ' at priority 2.
            ValidationRules.AddRule(AddressOf CommonRules.ValidUnitOfMeasure, _UnitOfMeasureCodeProperty, 1)
            ValidationRules.AddRule(Of ProductSupplierImport)(AddressOf IsValidUOM, _UnitOfMeasureCodeProperty, 2)

            'Add a rule to determine if the minimum amount is a multiple of the break
            '    value. Ensure low priority so that it is after property required rule.
            ValidationRules.AddRule(Of ProductSupplierImport)(AddressOf ValidMinimumQuantity, _UnitOfMeasureMinimumQuantityProperty, 6)
            ' The same rule is attached to both quantities, and the next line makes them mutually
            ' dependent, so editing either one revalidates the pair.
            ValidationRules.AddRule(Of ProductSupplierImport)(AddressOf ValidMinimumQuantity, _UnitOfMeasureQuantityBreakProperty, 6)
            ValidationRules.AddDependentProperty(_UnitOfMeasureMinimumQuantityProperty, _UnitOfMeasureQuantityBreakProperty, True)

        End Sub

#End Region
#Region " Data Access & Factory Methods "

        ''' <summary>
        ''' Fails when another row in the same list holds the same product and supplier pair.
        ''' </summary>
        Public Shared Function CheckProductSupplierOnGrid(target As ProductSupplierImport, e As RuleArgs) As Boolean

            ' Rows with no list, or with either code still 0, are not checked and pass.
            If Not target.Parent Is Nothing AndAlso target.ProductCode > 0 AndAlso target.SupplierCode > 0 Then
                e.Description = "Found duplicate product and supplier combination."
                ' Example: rows with ids 1 and 2 that both hold product 10 and supplier 5 both
                ' fail. A single such row passes because its own id is excluded.
                With CType(target.Parent, ProductSupplierImportList)
                    ' check if any other item with the same product and supplier on the grid;
                    If .Any(Function(obj) obj.ProductCode = target.ProductCode AndAlso obj.SupplierCode = target.SupplierCode AndAlso obj.Id <> target.Id) Then
                        Return False
                    End If
                End With
            End If
            Return True
        End Function

        ''' <summary>
        ''' Fails when another supplier of the same product already uses this priority, either in
        ''' the saved ProductSupplier table or on the grid. The message set last tells which source
        ''' caused the failure.
        ''' </summary>
        Public Shared Function CheckSupplierPriority(target As ProductSupplierImport, e As RuleArgs) As Boolean

            If Not target.Parent Is Nothing AndAlso target.ProductCode > 0 AndAlso target.SupplierCode > 0 Then
                ' Identifiers are fixed strings placed by String.Format, while the three values go
                ' in as command parameters.
                e.Description = "Found duplicate product and supplier priority combination in the database."

                ' check for priority in the database
                Dim databaseResultSupplierId As Integer = ScalarCommand.Execute(Of Integer)(String.Format("SELECT TOP 1 {0} FROM {1} 
                                                                                              WHERE {2} = @ProductId
                                                                                              And {3} <> @SupplierCode 
																									And {4} = @SupplierPriority", _
                                                                                              "SupplierId", "[ic].[ProductSupplier]", "ProductId", "SupplierId", "SupplierPriority"),
                                                                                              New Dictionary(Of String, Object) From {{"@ProductId", target.ProductCode},
                                                                                                                                       {"@SupplierCode", target.SupplierCode},
                                                                                                                                       {"@SupplierPriority", target.SupplierPriority}
                                                                                                                                      })
                ' An id above 0 means another supplier of this product already holds this priority
                ' in the saved table.
                If databaseResultSupplierId > 0 Then
                    'check if it is not the same record
                    With CType(target.Parent, ProductSupplierImportList)
                        ' The saved clash is ignored only when the grid also holds a row for that
                        ' other supplier with a different priority, since the import will move it.
                        ' Example: saved product 10 / supplier 3 at priority 1 and target product
                        ' 10 / supplier 5 at priority 1; with no grid row for supplier 3 at
                        ' another priority, the rule fails with the database message.
                        If Not .Any(Function(obj) obj.ProductCode = target.ProductCode AndAlso obj.SupplierCode = databaseResultSupplierId AndAlso obj.SupplierPriority <> target.SupplierPriority) Then
                            Return False
                        End If
                    End With

                    ' Once the saved clash is resolved, the same grid check as the no-match branch
                    ' decides the result.
                    e.Description = "Found duplicate product and supplier priority combination on the grid."
                    'check from the grid
                    With CType(target.Parent, ProductSupplierImportList)
                        ' check if any other item with the same product and on the grid;
                        If Not .Any(Function(obj) obj.ProductCode = target.ProductCode AndAlso obj.SupplierCode <> target.SupplierCode AndAlso obj.SupplierPriority = target.SupplierPriority) Then
                            Return True
                        End If
                    End With
                    Return False

                Else
                    ' With no saved clash, the rule fails only if another supplier of the same
                    ' product on the grid uses the same priority.
                    e.Description = "Found duplicate product and supplier priority combination on the grid."
                    'check from the grid
                    With CType(target.Parent, ProductSupplierImportList)
                        ' check if any other item with the same product and on the grid;
                        If .Any(Function(obj) obj.ProductCode = target.ProductCode AndAlso obj.SupplierCode <> target.SupplierCode AndAlso obj.SupplierPriority = target.SupplierPriority) Then
                            Return False
                        End If
                    End With

                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Example: break 6 with minimum 12 passes; minimum 10 fails because 10 Mod 6 is 4. With a
        ''' null break, 1 is used, so any whole minimum passes but 2.5 fails. The early return for a
        ''' zero break also avoids a Decimal division by zero in Mod.
        ''' </summary>
        Private Shared Function ValidMinimumQuantity(target As ProductSupplierImport, e As RuleArgs) As Boolean
            ' Description.
            e.Description = ("Invalid minimum quantity")

            ' Default to 1.
            Dim breakQuantity As Decimal = target.UnitOfMeasureQuantityBreak.GetValueOrDefault(1)

            ' Set valid, if zero.
            If breakQuantity = 0 Then Return True

            ' Is minimum quantity amount is a multiple of the break value.
            Return (target.UnitOfMeasureMinimumQuantity.GetValueOrDefault(0) Mod breakQuantity = 0)

        End Function

        ''' <summary>
        ''' Called from OnPropertyChanged whenever the unit or either quantity changes.
        ''' </summary>
        Private Shared Sub UnitOfMeasureChanged(target As ProductSupplierImport)
            If target.UnitOfMeasureCode > 0 Then
                ' Example: choosing a unit on a row with empty quantities gives break 1 and
                ' minimum 1, which pass ValidMinimumQuantity; values already present are kept.
                If Not target.UnitOfMeasureQuantityBreak.HasValue Then target.UnitOfMeasureQuantityBreak = 1
                If Not target.UnitOfMeasureMinimumQuantity.HasValue Then target.UnitOfMeasureMinimumQuantity = 1
            Else
                ' BypassPropertyChecks is needed because CanWriteProperty makes both quantity
                ' fields read-only once the unit code is 0.
                Using target.BypassPropertyChecks
                    target.UnitOfMeasureMinimumQuantity = Nothing
                    target.UnitOfMeasureQuantityBreak = Nothing
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Checks that the chosen unit is linked to this row's product and marked purchasable.
        ''' </summary>
        Private Shared Function IsValidUOM(target As ProductSupplierImport, e As RuleArgs) As Boolean
            ' With no unit chosen there is nothing to look up.
            If target.UnitOfMeasureCode = 0 Then Return True

            ' The query filters on CanPurchase being true and also selects that column, so any
            ' returned row reads back as True.
            Dim result As Boolean = ScalarCommand.Execute(Of Boolean)(String.Format("SELECT {0} 
                                                                       FROM {1} 
                                                                      WHERE {2} = @ProductId 
                                                                        AND {3} = @UnitOfMeasureId
                                                                        AND {4} = @TrueValue",
                                                                        "CanPurchase", "[ic].[ProductUnitOfMeasure]", "ProductId", "UnitOfMeasureId", "CanPurchase"),
                                                                        New Dictionary(Of String, Object) From {{"@ProductId", target.ProductCode},
                                                                                                                {"@UnitOfMeasureId", target.UnitOfMeasureCode},
                                                                                                                {"@TrueValue", True}}
                                                             )
            e.Description = "Unit of Measure must be assigned to the product"
            Return result
        End Function

        ''' <summary>
        ''' Factory method. Gets an existing <see
        ''' cref="ProductSupplierImport"/>.
        ''' </summary>
        ''' <returns>A reference to the fetched <see
        ''' cref="ProductSupplierImport"/>.</returns>
        Public Shared Function GetSupplier(ProductId As Integer, SupplierId As Integer, AllowNew As Boolean) As ProductSupplierImport
            ' Packs the ids and the flag into criteria. The data portal then runs
            ' DataPortal_Fetch, which either loads the saved row or builds a new one.
            Return DataPortal.Fetch(Of ProductSupplierImport)(New ProductSupplierImportCriteria(ProductId, SupplierId, AllowNew))
        End Function

        ''' <summary>
        ''' Loads the saved import row for the criteria's product and supplier, or falls back to
        ''' creating one.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As ProductSupplierImportCriteria)

            LoadProperty(_AllowNewProperty, criteria.AllowNew)
            ' Reads the ProductSupplierImport table over the Platform connection and passes both
            ' ids as parameters.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = ctx.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * FROM {0} 
                                      WHERE {1} = @ProductId 
                                        AND {2} = @SupplierId", _
                                      "[ic].[ProductSupplierImport]", _
                                      "ProductId", _
                                      "SupplierId")
                    command.Parameters.AddWithValue("@ProductId", criteria.Product)
                    command.Parameters.AddWithValue("@SupplierId", criteria.Supplier)
                    Using reader As New ExtendedSafeDataReader(command.ExecuteReader)
                        ' When no saved row exists, a new row is built from the criteria instead
                        ' of failing the fetch, and all rules run at once; its priority of 0 fails
                        ' the Range rule straight away.
                        If Not reader.Read Then
                            DataPortal_Create(criteria)
                            CheckRules()
                            ' because both ProductCode and SupplierCode are now 
                            '    non-blank, they should be run thru drop down field
                            '    values to update search.
                            Exit Sub
                        End If
                        With reader
                            ' Only the first matching row is read. The quantity and delivery
                            ' columns keep database nulls as Nothing.
                            LoadProperty(_IdProperty, .GetInteger("ProductSupplierId"))
                            LoadProperty(_ProductCodeProperty, .GetInteger("ProductId"))
                            LoadProperty(_SupplierCodeProperty, .GetInteger("SupplierId"))
                            LoadProperty(_SupplierProductCodeProperty, .GetString("Code"))
                            LoadProperty(_NotesProperty, .GetString("Notes"))
                            LoadProperty(_IsBackToBackSupplierProperty, .GetBoolean("IsBackToBackSupplier"))
                            LoadProperty(_SupplierPriorityProperty, .GetInteger("SupplierPriority"))
                            LoadProperty(_UnitOfMeasureCodeProperty, .GetInteger("UnitOfMeasureId"))
                            LoadProperty(_UnitOfMeasureQuantityBreakProperty, .GetNullableDecimal("UnitOfMeasureQuantity"))
                            LoadProperty(_UnitOfMeasureMinimumQuantityProperty, .GetNullableDecimal("UnitOfMeasureMinimumQuantity"))
                            LoadProperty(_DaysToDeliverProperty, .GetNullableDecimal("DaysToDeliver"))
                        End With
                    End Using
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Builds a new row from the criteria. DataPortal_Fetch calls it when no saved row exists.
        ''' </summary>
        Private Sub DataPortal_Create(criteria As ProductSupplierImportCriteria)
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_ProductCodeProperty, criteria.Product)
            LoadProperty(_SupplierCodeProperty, criteria.Supplier)
            LoadProperty(_SupplierPriorityProperty, 0)
            ' MarkNew runs last so the row ends up flagged as new, even though it was reached
            ' through a fetch.
            MyBase.DataPortal_Create()
            MarkNew()
        End Sub
#End Region

#Region " Criteria "

        ''' <summary>
        ''' Serializable so the criteria can pass through the CSLA data portal. It carries the two
        ''' ids and the AllowNew flag into DataPortal_Fetch.
        ''' </summary>
        <Serializable()> _
        Private Class ProductSupplierImportCriteria

            Public ReadOnly Property Product() As Integer
                Get
                    Return _Product
                End Get
            End Property
            Private _Product As Integer

            Public ReadOnly Property Supplier() As Integer
                Get
                    Return _Supplier
                End Get
            End Property
            Private _Supplier As Integer

            Public ReadOnly Property AllowNew() As Boolean
                Get
                    Return _AllowNew
                End Get
            End Property
            Private _AllowNew As Boolean

            Public Sub New(Product As Integer, Supplier As Integer, AllowNew As Boolean)
                _Product = Product
                _Supplier = Supplier
                _AllowNew = AllowNew
            End Sub

        End Class

#End Region

    End Class

End Namespace
