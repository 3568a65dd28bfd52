' Represents one product-at-location row being imported, built on CSLA managed properties and
' validation rules; every public editable field carries an import mapping, and some also carry
' required or range attributes. A row comes from GetLocation, which fetches the matching import
' record or, when none exists, creates a new row for the given product and location. The rules
' here check the row against its sibling rows in the parent ProductLocationImportList and against
' the ic.ProductLocation table. They keep the reorder and maximum levels consistent and make sure
' an alternate purchase location is defined for the product and open to purchases.
' CanWriteProperty and the rules share state: AllowPurchases decides whether the alternate
' location may be edited, and NBalanceExists, refreshed during update rule runs, decides whether
' an existing row's last purchase cost may be changed.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Import

    <Serializable()> _
    Public Class ProductLocationImport
        Inherits ImportBusinessBase(Of ProductLocationImport)

#Region " Properties "

        ''' <summary>
        ''' Key of the row, read-only from outside and set only by LoadProperty, either from
        ''' ProductLocationId on fetch or from GetNextId on create. The rule that refreshes
        ''' NBalanceExists is registered against this property.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' Get the Id (Primary Key)
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the fetch criteria at the start of every fetch, whether the record is found
        ''' or a new row is created.
        ''' </summary>
        Private Shared ReadOnly _AllowNewProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowNew)

        ''' <summary>
        ''' Can we add a new component
        ''' </summary>
        Private ReadOnly Property AllowNew() As Boolean
            Get
                Return GetProperty(_AllowNewProperty)
            End Get
        End Property

        ''' <summary>
        ''' Product and location together identify the row. Both are required, and CanWriteProperty
        ''' refuses writes to either, so they are set only through LoadProperty during fetch or
        ''' create.
        ''' </summary>
        Private Shared ReadOnly _ProductProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductCode)

        ''' <summary>
        ''' Get / Set the Product Id
        ''' </summary>
        <Required()> _
        <RequiredForUpdate()> _
        <RequiredForNew()> _
        <ImportProperty("ProductId", "Calvefen.Vision.WinUI.Controls.RepositoryItemProductLookUpEdit")> _
        Public Property ProductCode() As Integer
            Get
                Return GetProperty(_ProductProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProductProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' A change of ProductCode also reruns this property's rules through the dependency added
        ''' in AddBusinessRules, so the duplicate-pair check sees either key change.
        ''' </summary>
        Private Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Location)

        ''' <summary>
        ''' Get / Set the Location Id
        ''' </summary>
        <Required()> _
        <RequiredForUpdate()> _
        <RequiredForNew()> _
        <ImportProperty("LocationId", "Calvefen.Vision.WinUI.Controls.RepositoryItemLocationLookUpEdit")> _
        Public Property Location() As Integer
            Get
                Return GetProperty(_LocationProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_LocationProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BinNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BinNo)

        ''' <summary>
        ''' Get / Set the Bin No
        ''' </summary>
        <ImportProperty("BinNo")> _
        <StringLength(255)> _
        Public Property BinNo() As String
            Get
                Return GetProperty(_BinNoProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_BinNoProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' CheckReOrderLevel compares this value with MaximumLevel whenever either of the two
        ''' levels changes.
        ''' </summary>
        Private Shared ReadOnly _ReOrderLevelProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ReOrderLevel)

        ''' <summary>
        ''' Get / Set the Re-Order Level Value
        ''' </summary>
        <ImportProperty("ReorderLevel")> _
        <PositiveRange()> _
        Public Property ReOrderLevel() As Decimal
            Get
                Return GetProperty(_ReOrderLevelProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_ReOrderLevelProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The range admits -1, which CheckReOrderLevel treats as no maximum. With -1 any reorder
        ''' level passes. With any value of 0 or more, the reorder level may not exceed it.
        ''' </summary>
        Private Shared ReadOnly _MaximumLevelProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MaximumLevel)

        ''' <summary>
        ''' Get / Set the Maximum Level Value
        ''' </summary>
        <ImportProperty("MaximumLevel")> _
        <Range(-1, Decimal.MaxValue)> _
        Public Property MaximumLevel() As Decimal
            Get
                Return GetProperty(_MaximumLevelProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_MaximumLevelProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DaysToDeliverProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DaysToDeliver)

        ''' <summary>
        ''' Get / Set the Days to Deliver Value
        ''' </summary>
        <ImportProperty("DaysToDeliver")> _
        <PositiveRange()> _
        Public Property DaysToDeliver() As Decimal
            Get
                Return GetProperty(_DaysToDeliverProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_DaysToDeliverProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AllowSalesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowSales)

        ''' <summary>
        ''' Get / Set Allow Sales Flag
        ''' </summary>
        <ImportProperty("AllowSales")> _
        Public Property AllowSales() As Boolean
            Get
                Return GetProperty(_AllowSalesProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowSalesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Changing this flag runs UpdateAlternatePurchaseLocation. That rule clears this row's
        ''' alternate location when purchases are allowed and rechecks sibling rows that name this
        ''' row's location as their alternate.
        ''' </summary>
        Private Shared ReadOnly _AllowPurchasesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowPurchases)

        ''' <summary>
        ''' Get / Set Allow Purchases Flag
        ''' </summary>
        <ImportProperty("AllowPurchases")> _
        Public Property AllowPurchases() As Boolean
            Get
                Return GetProperty(_AllowPurchasesProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowPurchasesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AllowJobsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowJobs)

        ''' <summary>
        ''' Get / Set Allow Jobs Flag
        ''' </summary>
        <ImportProperty("AllowJobs")> _
        Public Property AllowJobs() As Boolean
            Get
                Return GetProperty(_AllowJobsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowJobsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AllowServiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowService)

        ''' <summary>
        ''' Get / Set Allow Service Flag
        ''' </summary>
        <ImportProperty("AllowService")> _
        Public Property AllowService() As Boolean
            Get
                Return GetProperty(_AllowServiceProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowServiceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AllowInventoryProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowInventory)

        ''' <summary>
        ''' Get / Set Allow Inventory Flag
        ''' </summary>
        <ImportProperty("AllowInventory")> _
        Public Property AllowInventory() As Boolean
            Get
                Return GetProperty(_AllowInventoryProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowInventoryProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Zero means no alternate, and CheckAlternatePurchaseLocation skips all of its checks for
        ''' zero. CanWriteProperty lets this be edited only while AllowPurchases is False.
        ''' </summary>
        Private Shared ReadOnly _AlternatePurchaseLocationIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AlternatePurchaseLocation)

        ''' <summary>
        ''' Gets or sets the identifier to the AlternatePurchaseLocation
        ''' </summary>
        <ImportProperty("AlternatePurchaseLocationId", "Calvefen.Vision.WinUI.Controls.RepositoryItemLocationLookUpEdit")> _
        Public Property AlternatePurchaseLocation() As Integer
            Get
                Return GetProperty(_AlternatePurchaseLocationIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AlternatePurchaseLocationIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' For an existing row this is writable only while NBalanceExists is False; see
        ''' CanWriteProperty.
        ''' </summary>
        Private Shared ReadOnly _LastPurchaseCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LastPurchaseCost)

        ''' <summary>
        ''' Get / Set the Last Purchase Cost Level Value
        ''' </summary>
        <ImportProperty("LastPurchaseCost")> _
        <PositiveRange()> _
        Public Property LastPurchaseCost() As Decimal
            Get
                Return GetProperty(_LastPurchaseCostProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_LastPurchaseCostProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Has no setter. It is filled from the fetched record and refreshed from
        ''' ic.ProductLocationImport by UpdateImportSpecificProperties during update rule runs.
        ''' </summary>
        Private Shared ReadOnly _NBalanceExistsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.NBalanceExists)

        Public ReadOnly Property NBalanceExists() As Boolean
            Get
                Return GetProperty(_NBalanceExistsProperty)
            End Get
        End Property

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' The checks run in order. For an existing row, LastPurchaseCost is decided by
        ''' NBalanceExists alone and returns before the base check. Product and location are always
        ''' refused, and the alternate location follows AllowPurchases. Every other property, and
        ''' LastPurchaseCost on a new row, is passed to the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If IsNew = False Then
                If propertyName = _LastPurchaseCostProperty.Name Then
                    Return Not NBalanceExists
                End If
            End If
            ' Editing the row's identity is refused here. Loading code uses LoadProperty, which
            ' does not pass through this check, so fetch and create can still set these keys.
            If propertyName.Equals(_ProductProperty.Name) _
              OrElse propertyName.Equals(_LocationProperty.Name) Then
                Return False
            ElseIf propertyName.Equals(_AlternatePurchaseLocationIdProperty.Name) Then
                'Only update when purchases are not allowed at this location.
                Return Not AllowPurchases
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Each rule is registered against the property whose change triggers it. CheckReOrderLevel
        ''' is registered on both level properties so that an edit to either one revalidates the
        ''' pair.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            'Handle non visible items
            ValidationRules.AddRule(Of ProductLocationImport)( _
                AddressOf UpdateImportSpecificProperties, _
                _IdProperty, 1)
            ' Together with the product-to-location dependency below, a change to either key
            ' reruns the duplicate check.
            ValidationRules.AddRule(Of ProductLocationImport)( _
                AddressOf CheckProductLocationOnGrid, _
                _LocationProperty, 5)
            ' Tied to AllowPurchases so that toggling the flag clears this row's alternate
            ' location and revalidates the sibling rows that depend on it.
            ValidationRules.AddRule(Of ProductLocationImport)( _
                AddressOf UpdateAlternatePurchaseLocation, _
                _AllowPurchasesProperty, 5)
            ValidationRules.AddRule(Of ProductLocationImport)( _
                AddressOf CheckAlternatePurchaseLocation, _
                _AlternatePurchaseLocationIdProperty, 5)
            ValidationRules.AddRule(Of ProductLocationImport)( _
                AddressOf CheckReOrderLevel, _
                _ReOrderLevelProperty, 5)
            ' Same rule on MaximumLevel; the rule reads e.PropertyName to choose which message
            ' applies.
            ValidationRules.AddRule(Of ProductLocationImport)( _
                AddressOf CheckReOrderLevel, _
                _MaximumLevelProperty, 5)
            'Add Dependencies
            ValidationRules.AddDependentProperty(_ReOrderLevelProperty, _MaximumLevelProperty, True)
            ' The level dependency above runs both ways, so editing either level rechecks the
            ' other and a stale error on the untouched level can clear. This one makes a product
            ' change recheck Location.
            ValidationRules.AddDependentProperty(_ProductProperty, _LocationProperty)
        End Sub

        ''' <summary>
        ''' Passes unless both keys are positive and the row sits in a ProductLocationImportList
        ''' whose IsDuplicate reports the pair. A row with no such parent, or with a zero key, is
        ''' never flagged here.
        ''' </summary>
        Private Shared Function CheckProductLocationOnGrid(ByVal target As ProductLocationImport, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.ProductCode > 0 AndAlso _
              target.Location > 0 Then
                'Check If Part Of List
                Dim List = TryCast(target.Parent, ProductLocationImportList)
                If List IsNot Nothing Then
                    ' The description is set before the test because it is shown only when the
                    ' rule returns False.
                    e.Description = "Found duplicate product and location combination."

                    Return Not List.IsDuplicate(target.ProductCode, target.Location)
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Runs only when RuleState is None. Example: ReOrderLevel 10 with MaximumLevel 5 fails.
        ''' The same 10 with MaximumLevel -1 passes because the comparison is skipped. A value of 10
        ''' with 10 passes, since only strictly greater fails.
        ''' </summary>
        Private Shared Function CheckReOrderLevel(ByVal target As ProductLocationImport, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.None Then
                Return True
            End If

            ' Both branches test the same condition. Which one fires depends on the property that
            ' triggered the rule, so the message names the field that was just edited.
            If e.PropertyName.Equals(_ReOrderLevelProperty.Name) Then
                If target.MaximumLevel >= 0 Then
                    'Check if order point is greater than maximum level.
                    If target.ReOrderLevel > target.MaximumLevel Then
                        'Conditions met for error
                        e.Description = _
                          "Reorder level cannot be greater than maximum level unless maximum level is -1."
                        Return False
                    End If
                End If
            End If
            If e.PropertyName.Equals(_MaximumLevelProperty.Name) Then
                If target.MaximumLevel >= 0 Then
                    'Check if maximum is less than re-order point.
                    If target.ReOrderLevel > target.MaximumLevel Then
                        'Conditions met for error
                        e.Description = _
                          "Maximum level cannot be less than reorder level unless maximum level is -1."
                        Return False
                    End If
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Works in three stages. First, the alternate may not equal the row's own location.
        ''' Second, the product must already have a row at the alternate location, either in this
        ''' import list or in ic.ProductLocation. Third, that alternate row must allow purchases.
        ''' The later stages run only when the row has a parent and both ProductCode and
        ''' AlternatePurchaseLocation are positive, and they treat the parent as a
        ''' ProductLocationImportList.
        ''' </summary>
        Private Shared Function CheckAlternatePurchaseLocation(ByVal target As ProductLocationImport, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.AlternatePurchaseLocation <> 0 AndAlso _
                target.Location = target.AlternatePurchaseLocation Then
                e.Description = "Alternate purchase location cannot be the same as the original location."
                Return False
            End If

            If target.Parent IsNot Nothing AndAlso _
                target.ProductCode > 0 AndAlso _
                target.AlternatePurchaseLocation > 0 Then

                ' Example: product 12 with alternate location 3 passes this step if any list row
                ' has product 12 at location 3, or if the database count for that pair is above
                ' zero. Because AndAlso short-circuits, the query runs only when the list has no
                ' such row.
                If Not CType(target.Parent, ProductLocationImportList).Any( _
                       Function(obj) obj.ProductCode = target.ProductCode _
                                     AndAlso obj.Location = target.AlternatePurchaseLocation) AndAlso _
                   ScalarCommand.Execute(Of Integer)( _
                       String.Format("SELECT COUNT(1) FROM {0} " & vbCrLf & _
                                     "WHERE {1} = {2}" & vbCrLf & _
                                     "AND {3} = {4}", _
                                     "[ic].[ProductLocation]", _
                                     "ProductId", _
                                     target.ProductCode, _
                                     "LocationId", _
                                     target.AlternatePurchaseLocation)) = 0 Then

                    e.Description = "Alternate purchase location must be defined for the product."
                    Return False
                End If

                ' One description serves both outcomes below and appears only if one of them
                ' returns False.
                e.Description = "Alternate purchase location must be a location that can be purchased into."

                ' When the pair exists both in the database and in this list, the list row will
                ' replace the stored one. So only the list row's AllowPurchases value counts here,
                ' and the stored flag is ignored.
                If target.UpdatingLine Then
                    'Within the line being updated see if the line will no longer be valid
                    If CType(target.Parent, ProductLocationImportList).Any( _
                    Function(obj) obj.AllowPurchases AndAlso _
                                    obj.ProductCode = target.ProductCode AndAlso _
                                    obj.Location = target.AlternatePurchaseLocation) Then

                        Return True '## Same Product Location Available for Purchase

                    Else
                        Return False '## Same Product Location NOT Available for Purchase
                    End If
                Else
                    'Within the line being added, see if the user is picking a location that can be purchased into
                    If Not CType(target.Parent, ProductLocationImportList).Any( _
                           Function(obj) obj.AllowPurchases AndAlso _
                                           obj.ProductCode = target.ProductCode AndAlso _
                                           obj.Location = target.AlternatePurchaseLocation) Then
                        ' The stored flag is consulted only when no list row for the pair allows
                        ' purchases; a list row with AllowPurchases True is enough to pass without
                        ' a query. The flag is compared through the @TrueValue parameter, while
                        ' the two keys are formatted into the text.
                        If Not ScalarCommand.RecordExists( _
                         String.Format("SELECT NULL FROM {0} " & vbCrLf & _
                                       "WHERE {1} = {2}" & vbCrLf & _
                                       "  AND {3} = {4} " & vbCrLf & _
                                       "  AND {5} = @TrueValue ", _
                                       "[ic].[ProductLocation]", _
                                       "ProductId", _
                                       target.ProductCode, _
                                       "LocationId", _
                                       target.AlternatePurchaseLocation, _
                                       "AllowPurchases"), _
                                     "@TrueValue", _
                                     True) Then

                            Return False 'Not Available for purchase

                        End If
                    End If
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' True only when the product and alternate location pair already exists in
        ''' ic.ProductLocation and the import list also holds a row for that pair, meaning the
        ''' import rewrites an existing record. The query runs only when there is a parent and both
        ''' keys are positive; every other case returns False.
        ''' </summary>
        Private Function UpdatingLine() As Boolean
            If Parent IsNot Nothing AndAlso _
                ProductCode > 0 AndAlso _
                AlternatePurchaseLocation > 0 AndAlso _
                ScalarCommand.Execute(Of Integer)( _
                    String.Format("SELECT COUNT(1) FROM {0} " & vbCrLf & _
                                  "WHERE {1} = {2}" & vbCrLf & _
                                  "AND {3} = {4}", _
                                  "[ic].[ProductLocation]", _
                                  "ProductId", _
                                  ProductCode, _
                                  "LocationId", _
                                  AlternatePurchaseLocation)) > 0 Then

                If CType(Parent, ProductLocationImportList).Any( _
                Function(obj) obj.ProductCode = ProductCode AndAlso _
                obj.Location = AlternatePurchaseLocation) Then

                    Return True '## The same product and location pair as the one that is being updated

                Else
                    Return False '## The same product and location pair as the one that is being added
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Runs only when RuleState is None and always returns True. It works through side effects
        ''' rather than by reporting an error.
        ''' </summary>
        Private Shared Function UpdateAlternatePurchaseLocation(ByVal target As ProductLocationImport, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.None Then
                Return True
            End If

            If target.AllowPurchases Then
                ' BypassPropertyChecks is needed because CanWriteProperty refuses
                ' AlternatePurchaseLocation while AllowPurchases is True. Assigning Nothing to an
                ' Integer stores 0, which the alternate-location checks treat as no alternate.
                Using target.BypassPropertyChecks()
                    target.AlternatePurchaseLocation = Nothing
                End Using
            End If

            If target.Parent IsNot Nothing Then
                Dim badPurchaseLocations As Generic.List(Of ProductLocationImport)

                ' Collects sibling rows of the same product that name this row's location as their
                ' alternate, excluding this row by Id. Whether those rows pass
                ' CheckAlternatePurchaseLocation depends on this row's AllowPurchases.
                badPurchaseLocations = CType(target.Parent, ProductLocationImportList).Where( _
                    Function(obj) obj.AlternatePurchaseLocation = target.Location AndAlso _
                                    target.Id <> obj.Id AndAlso _
                                    target.ProductCode = obj.ProductCode _
                    ).ToList()

                ' Rechecks each collected row first, then this row's own alternate location, which
                ' may just have been cleared.
                badPurchaseLocations.ForEach(Sub(o) o.CheckRules(_AlternatePurchaseLocationIdProperty))
                target.CheckRules(_AlternatePurchaseLocationIdProperty)
            End If

            Return True

        End Function

        ''' <summary>
        ''' Runs only when RuleState is OnUpdate and always returns True. It loads NBalanceExists
        ''' for this row's Id without triggering rules; if no record matches, the current value
        ''' stays. Its only effect is the value CanWriteProperty later reads for LastPurchaseCost.
        ''' </summary>
        Public Shared Function UpdateImportSpecificProperties(ByVal target As ProductLocationImport, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> Vision.Platform.Validation.ValidationRuleState.OnUpdate Then
                Return True
            End If

            'Get a new connection for loading the balance flag
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm = cn.Connection.CreateCommand()
                    Dim fields As New Generic.List(Of String)
                    fields.Add("NBalanceExists")

                    cm.CommandType = System.Data.CommandType.Text
                    ' Keyed by ProductLocationId, the same column DataPortal_Fetch loads into Id.
                    ' The Id is passed as a parameter.
                    cm.CommandText = String.Format("SELECT {0} FROM {1} WHERE {2} = @Id", _
                                                   fields.ToDelimeterSeparatedString(","), _
                                                   "[ic].[ProductLocationImport]", _
                                                   "ProductLocationId")
                    cm.Parameters.AddWithValue("@Id", target.Id)

                    Using sdr As New Core.Data.ExtendedSafeDataReader(cm.ExecuteReader)
                        With sdr
                            If sdr.Read Then
                                target.LoadProperty(_NBalanceExistsProperty, .GetBoolean("NBalanceExists"))
                            End If
                        End With
                    End Using
                End Using
            End Using
            Return True
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Entry point for loading a row. The data portal routes the criteria to DataPortal_Fetch,
        ''' which returns either the stored import record or a new row for ProductId and LocationId;
        ''' AllowNew is carried through and stored on the row.
        ''' </summary>
        Public Shared Function GetLocation(ByVal ProductId As Integer, ByVal LocationId As Integer, ByVal AllowNew As Boolean) As ProductLocationImport

            Return DataPortal.Fetch(Of ProductLocationImport)(New ProductLocationImportcriteria(ProductId, LocationId, AllowNew))

        End Function

        ''' <summary>
        ''' Marked serializable so the data portal can carry the criteria across its boundary. Its
        ''' read-only properties are set once, in the constructor.
        ''' </summary>
        <Serializable()> _
        Private Class ProductLocationImportcriteria
            Public ReadOnly Property Product() As Integer
            Public ReadOnly Property Location() As Integer
            Public ReadOnly Property AllowNew() As Boolean

            Sub New(ByVal Product As Integer, ByVal Location As Integer, ByVal AllowNew As Boolean)
                Me.Product = Product
                Me.Location = Location
                Me.AllowNew = AllowNew
            End Sub
        End Class

#Region " Data Access "

        ''' <summary>
        ''' Loads the product location from the database, or creates a new one
        ''' when no record is found.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As ProductLocationImportcriteria)

            ' Loaded before the query so the value is kept whether the record is found or a new
            ' row is created.
            LoadProperty(_AllowNewProperty, criteria.AllowNew)

            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm = cn.Connection.CreateCommand
                    cm.CommandType = System.Data.CommandType.Text
                    ' Looks up the import record by product and location, with both passed as
                    ' parameters. The column names read below must exist in this table.
                    cm.CommandText = String.Format("SELECT * FROM {0} " & vbCrLf & _
                                                   "WHERE {1} = @ProductId " & vbCrLf & _
                                                   "  AND {2} = @LocationId", _
                                                   "[ic].[ProductLocationImport]", _
                                                   "ProductId", _
                                                   "LocationId")
                    cm.Parameters.AddWithValue("@ProductId", criteria.Product)
                    cm.Parameters.AddWithValue("@LocationId", criteria.Location)
                    Using sdr As New Core.Data.ExtendedSafeDataReader(cm.ExecuteReader)
                        ' A missing record is not an error. The row is created for the requested
                        ' keys, and its rules are checked at once so broken rules show on the new
                        ' row immediately.
                        If Not sdr.Read() Then
                            'No records found therefore we can't fetch the product location
                            'Do a create with the criteria
                            DataPortal_Create(criteria)
                            CheckRules()
                        Else
                            With sdr
                                ' Columns are copied with LoadProperty, which sets values without
                                ' running rules or CanWriteProperty. This is how the read-only Id,
                                ' Product, Location and NBalanceExists get filled.
                                LoadProperty(_IdProperty, .GetInteger("ProductLocationId"))
                                LoadProperty(_ProductProperty, sdr.GetInteger("ProductId"))
                                LoadProperty(_LocationProperty, sdr.GetInteger("LocationId"))
                                LoadProperty(_BinNoProperty, .GetString("BinNo"))
                                LoadProperty(_ReOrderLevelProperty, .GetDecimal("ReorderLevel"))
                                LoadProperty(_MaximumLevelProperty, .GetDecimal("MaximumLevel"))
                                LoadProperty(_DaysToDeliverProperty, .GetDecimal("DaysToDeliver"))
                                LoadProperty(_AllowSalesProperty, .GetBoolean("AllowSales"))
                                LoadProperty(_AllowPurchasesProperty, .GetBoolean("AllowPurchases"))
                                LoadProperty(_AllowJobsProperty, .GetBoolean("AllowJobs"))
                                LoadProperty(_AllowServiceProperty, .GetBoolean("AllowService"))
                                LoadProperty(_AllowInventoryProperty, .GetBoolean("AllowInventory"))
                                LoadProperty(_AlternatePurchaseLocationIdProperty, .GetInteger("AlternatePurchaseLocationId"))
                                LoadProperty(_LastPurchaseCostProperty, .GetDecimal("LastPurchaseCost"))
                                LoadProperty(_NBalanceExistsProperty, sdr.GetBoolean("NBalanceExists"))
                            End With
                        End If
                    End Using

                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Reached from DataPortal_Fetch when no record matches. The Id comes from GetNextId rather
        ''' than from a stored record, and Product and Location are loaded directly because
        ''' CanWriteProperty refuses them. The keys are in place before the base create runs, and
        ''' MarkNew then flags the row as new.
        ''' </summary>
        Private Overloads Sub DataPortal_Create(ByVal criteria As ProductLocationImportcriteria)

            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_ProductProperty, criteria.Product)
            LoadProperty(_LocationProperty, criteria.Location)
            'Call base class
            MyBase.DataPortal_Create()
            Me.MarkNew()
        End Sub

#End Region

#End Region

    End Class

End Namespace
