' Holds one row of a creditor special price table as a CSLA child object: a supplier, a product of
' one of four kinds, a quantity, a value and a currency. New rows come from Child_Create, either
' with defaults or copied from another row, and existing rows come from Child_Fetch reading a data
' reader. Child_Insert and Child_Update both send the row through one merge stored procedure,
' while Child_DeleteSelf removes it by Id. Validation rules look up the chosen supplier or product
' when its id changes, reject inactive records and cache the looked-up code in a read-only
' property, which the sort fields then read. TableType decides whether Value is a discount
' percentage or a price, so changing it re-runs the Value rule.
#Region "Imports"

Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Utilities
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Security
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Validation

#End Region

Namespace Creditors

    ''' <summary>
    ''' Serializable because CSLA moves business objects through its data portal, and the base class
    ''' is generic over this type so registered properties and rules bind to SpecialPriceDetail.
    ''' </summary>
    <Serializable()> _
    Public Class SpecialPriceDetail
        Inherits CalvefenGeneralBusinessBase(Of SpecialPriceDetail)

#Region " Business Methods "

        ''' <summary>
        ''' Id is read-only to callers and is always set through LoadProperty: by the default
        ''' Child_Create, by Child_Fetch, and from the output parameter after each merge.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the parent key read from the SpecialPriceId column on fetch; nothing else in this
        ''' class writes it, and the merge takes the parent id as an argument instead.
        ''' </summary>
        Private Shared ReadOnly _ProductSPInfoIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductSPInfoId)
        Public ReadOnly Property ProductSPInfoId() As Integer
            Get
                Return GetProperty(_ProductSPInfoIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SupplierTypeProperty As PropertyInfo(Of SpecialPriceAccountType) = RegisterProperty(Of SpecialPriceAccountType)(Function(c) c.SupplierType)
        <Required()> _
        Public Property SupplierType() As SpecialPriceAccountType
            Get
                Return GetProperty(_SupplierTypeProperty)
            End Get
            Set(ByVal value As SpecialPriceAccountType)
                SetProperty(_SupplierTypeProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _SupplierIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SupplierId)
        <Required()> _
        Public Property SupplierId() As Integer
            Get
                Return GetProperty(_SupplierIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SupplierIdProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _ProductTypeProperty As PropertyInfo(Of SpecialPriceProductType) = RegisterProperty(Of SpecialPriceProductType)(Function(c) c.ProductType)
        <Required()> _
        Public Property ProductType() As SpecialPriceProductType
            Get
                Return GetProperty(_ProductTypeProperty)
            End Get
            Set(ByVal value As SpecialPriceProductType)
                SetProperty(_ProductTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' StructureTypeId only applies to Structure rows: CanWriteProperty blocks writes for other
        ''' product types, and ValidStructureType resets it to 0 when ProductType moves away from
        ''' Structure. It is read on fetch but is not among the merge parameters.
        ''' </summary>
        Protected Shared ReadOnly _StructureTypeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StructureTypeId)
        Public Property StructureTypeId() As Integer
            Get
                Return GetProperty(_StructureTypeIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_StructureTypeIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' One id field serves every product kind. ProductType decides whether it names a product,
        ''' a product structure, a structured product or a structure, and that choice drives the
        ''' lookup in ValidAccount, the column read in Child_Fetch and the column written in
        ''' DoInsertUpdate.
        ''' </summary>
        Protected Shared ReadOnly _ProductIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductId)
        <Required()> _
        Public Property ProductId() As Integer
            Get
                Return GetProperty(_ProductIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProductIdProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        <PositiveRange()> _
        Public Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Rounds to four places with halves away from zero, so 2.00005 is stored as 2.0001
                ' and -2.00005 as -2.0001; values loaded through LoadProperty on fetch or copy
                ' skip this rounding.
                SetProperty(_QuantityProperty, Math.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' Value is a discount percentage when TableType is Discount and a price otherwise;
        ''' ValidDiscountOrPrice applies the matching range.
        ''' </summary>
        Protected Shared ReadOnly _ValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Value)
        Public Property Value() As Decimal
            Get
                Return GetProperty(_ValueProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Uses the same four-place rounding as Quantity, so 9.99995 is stored as 10.0000.
                SetProperty(_ValueProperty, Math.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Private Shared ReadOnly _TableTypeProperty As PropertyInfo(Of SpecialPriceTableType) = RegisterProperty(Of SpecialPriceTableType)(Function(c) c.TableType)
        Public Property TableType() As SpecialPriceTableType
            Get
                Return GetProperty(_TableTypeProperty)
            End Get
            Set(ByVal value As SpecialPriceTableType)
                SetProperty(_TableTypeProperty, value)
                ' The Value rule depends on TableType, so it is re-run here: a Value of 150 is a
                ' valid price, but after switching TableType to Discount the same row becomes
                ' broken with the percentage message.
                ValidationRules.CheckRules(_ValueProperty.Name)
            End Set
        End Property

        Private Shared ReadOnly _CurrencyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Currency)
        <Required()> _
        Public Property Currency() As Integer
            Get
                Return GetProperty(_CurrencyProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CurrencyProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _SupplierCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierCode)
        ''' <summary>
        ''' Filled by ValidAccount after a successful supplier lookup or from the SupplierCode
        ''' column on fetch; a copy made by Child_Create loads SupplierId without this code.
        ''' SupplierSortField returns it unchanged.
        ''' </summary>
        Public ReadOnly Property SupplierCode() As String
            Get
                Return GetProperty(_SupplierCodeProperty)
            End Get
        End Property

        Public ReadOnly Property SupplierSortField As String
            Get
                Return SupplierCode
            End Get
        End Property

        Protected Shared ReadOnly _ProductCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductCode)
        Public ReadOnly Property ProductCode() As String
            Get
                Return GetProperty(_ProductCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProductStructureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductStructureCode)
        Public ReadOnly Property ProductStructureCode() As String
            Get
                Return GetProperty(_ProductStructureCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _StructuredProductCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StructuredProductCode)
        Public ReadOnly Property StructuredProductCode() As String
            Get
                Return GetProperty(_StructuredProductCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _StructureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StructureCode)
        Public ReadOnly Property StructureCode() As String
            Get
                Return GetProperty(_StructureCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _StructureTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StructureType)
        Public ReadOnly Property StructureType() As String
            Get
                Return GetProperty(_StructureTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returns the cached code that matches the current ProductType, and an unrecognised type
        ''' falls back to ProductCode. The result is whatever Child_Fetch or ValidAccount last
        ''' loaded for that kind.
        ''' </summary>
        Public ReadOnly Property ProductSortField As String
            Get
                Select Case ProductType
                    Case SpecialPriceProductType.Product
                        Return ProductCode
                    Case SpecialPriceProductType.ProductStructure
                        Return ProductStructureCode
                    Case SpecialPriceProductType.StructuredProduct
                        Return StructuredProductCode
                    Case SpecialPriceProductType.Structure
                        Return StructureCode
                    Case Else
                        Return ProductCode
                End Select
            End Get
        End Property

        ''' <summary>
        ''' StructureTypeId is writable only while ProductType is Structure, and for that property
        ''' the base class check is not consulted; every other property defers to the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_StructureTypeIdProperty.Name) Then
                Return ProductType = SpecialPriceProductType.Structure
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' ValidAccount is registered on both ProductId and SupplierId and branches on
        ''' e.PropertyName, while ValidStructureType runs when ProductType changes.
        ''' ValidDiscountOrPrice gets priority 10, so it runs after Value rules with lower priority
        ''' numbers.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of SpecialPriceDetail)(AddressOf ValidAccount, _ProductIdProperty)
            ValidationRules.AddRule(Of SpecialPriceDetail)(AddressOf ValidAccount, _SupplierIdProperty)
            ValidationRules.AddRule(Of SpecialPriceDetail)(AddressOf ValidDiscountOrPrice, _ValueProperty, 10)
            ValidationRules.AddRule(Of SpecialPriceDetail)(AddressOf ValidStructureType, _ProductTypeProperty)
        End Sub

        ''' <summary>
        ''' Always returns True because it is used for its side effect. When ProductType is anything
        ''' but Structure, it clears StructureTypeId to 0 through LoadProperty inside
        ''' BypassPropertyChecks, which skips the write check CanWriteProperty would now refuse.
        ''' </summary>
        Private Shared Function ValidStructureType(target As SpecialPriceDetail, e As RuleArgs) As Boolean
            If e.PropertyName.Equals("ProductType") Then
                If Not target.ProductType = SpecialPriceProductType.Structure Then
                    Using target.BypassPropertyChecks
                        target.LoadProperty(_StructureTypeIdProperty, 0)
                    End Using
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Returns False with no message when target is not a SpecialPriceDetail. For Discount
        ''' tables the range is inclusive, so -100 and 100 pass while 100.5 and -100.5 fail; for
        ''' other table types only negatives are rejected, so 0 passes.
        ''' </summary>
        Private Shared Function ValidDiscountOrPrice(target As Object, e As RuleArgs) As Boolean
            Dim detail As SpecialPriceDetail = TryCast(target, SpecialPriceDetail)
            If detail IsNot Nothing Then
                If detail.TableType = SpecialPriceTableType.Discount Then
                    If detail.Value >= -100 AndAlso Not Convert.ToDouble(detail.Value) > 100.0 Then
                        Return True
                    End If
                    e.Description = "Discount percentage must be in the range -100% to +100%"
                    Return False
                ElseIf detail.Value < 0 Then
                    e.Description = "Price entered cannot be negative."
                    Return False
                ElseIf detail.Value > Decimal.MaxValue Then
                    e.Description = "Price entered is not a valid entry."
                    Return False
                End If
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Runs for ProductId and SupplierId changes. First, when ProductId is positive and the
        ''' kind is structured product, product structure or structure, the licence must include
        ''' structured stock, or the rule fails before any lookup. Then one branch is chosen by
        ''' property name and type; each looks up the record, fails if it is inactive and caches its
        ''' code.
        ''' </summary>
        Private Shared Function ValidAccount(target As SpecialPriceDetail, e As RuleArgs) As Boolean
            If target.ProductId > 0 AndAlso e.PropertyName.Equals("ProductId") Then
                If target.ProductType = SpecialPriceProductType.StructuredProduct OrElse target.ProductType = SpecialPriceProductType.Structure OrElse target.ProductType = SpecialPriceProductType.ProductStructure Then
                    If Not Licensing.LicenseRights.ModuleRights.HasStructuredStock Then
                        e.Description = "You cannot use Structured products with your current licence."
                        Return False
                    End If
                End If
            End If

            ' Supplier lookup happens only when SupplierType is Account. Other supplier types pass
            ' without a lookup. A SupplierId of -1 clears the cached code without an active check,
            ' while every other id, including 0, is looked up.
            If e.PropertyName.Equals("SupplierId") AndAlso target.SupplierType = SpecialPriceAccountType.Account Then
                If target.SupplierId <> -1 Then
                    Dim supplier = SupplierDetailInfo.GetObject(target.SupplierId)
                    If Not supplier.Active Then
                        e.Description = "Not a valid supplier"
                        Return False
                    End If
                    ' The code is cached only after the active check passes, so a failed lookup
                    ' leaves the previous SupplierCode in place.
                    target.LoadProperty(_SupplierCodeProperty, supplier.Code)
                Else
                    target.LoadProperty(_SupplierCodeProperty, String.Empty)
                End If
            ElseIf e.PropertyName.Equals("ProductId") AndAlso target.ProductType = SpecialPriceProductType.Product Then
                If target.ProductId <> -1 Then
                    If Not Validation.CommonRules.ValidProduct(target, e) Then
                        Return False
                    End If
                    ' After the shared rule passes, the product record is read to cache its Code,
                    ' which ProductSortField returns for Product rows.
                    Dim product = ProductDetailInfo.GetObject(target.ProductId)
                    target.LoadProperty(_ProductCodeProperty, product.Code)
                Else
                    target.LoadProperty(_ProductCodeProperty, String.Empty)
                End If
            ElseIf e.PropertyName.Equals("ProductId") AndAlso target.ProductType = SpecialPriceProductType.StructuredProduct Then
                If target.ProductId > 0 Then
                    Dim pData = StructuredProductDetailInfo.GetObject(target.ProductId)
                    If Not pData.Active Then
                        e.Description = "Not a valid structured product"
                        Return False
                    End If
                    target.LoadProperty(_StructuredProductCodeProperty, pData.Code)
                Else
                    e.Description = "Not a valid structured product"
                    Return False
                End If
            ElseIf e.PropertyName.Equals("ProductId") AndAlso target.ProductType = SpecialPriceProductType.ProductStructure Then
                If target.ProductId > 0 Then
                    Dim pData = ProductStructureDetailInfo.GetObject(target.ProductId)
                    If Not pData.Active Then
                        e.Description = "Not a valid product structure"
                        Return False
                    End If
                    target.LoadProperty(_ProductStructureCodeProperty, pData.Code)
                Else
                    e.Description = "Not a valid product structure"
                    Return False
                End If
            ElseIf e.PropertyName.Equals("ProductId") AndAlso target.ProductType = SpecialPriceProductType.Structure Then

                If target.ProductId > 0 Then
                    Dim pData = StructureDetailInfo.GetObject(target.ProductId)
                    If Not pData.Active Then
                        e.Description = "Not a valid structure"
                        Return False
                    End If
                    target.LoadProperty(_StructureCodeProperty, pData.Code)
                Else
                    e.Description = "Not a valid structure"
                    Return False
                End If

            End If
            ' Reached when no branch failed or when none applied.
            Return True
        End Function

#End Region

#Region " Constructors "

        Private Sub New()
            ' require use of factory methods
            DisableIEditableObject = True
        End Sub

#End Region

#Region " Data Access "

#Region " Create "

        ''' <summary>
        ''' Copies source into a new child with the given table type. The runtime enum type of
        ''' setIdToZero picks which id starts at 0: any SpecialPriceAccountType value clears
        ''' SupplierId, any SpecialPriceProductType value clears ProductId, and any other enum
        ''' clears neither.
        ''' </summary>
        Protected Friend Shared Function NewObject(source As SpecialPriceDetail, tableType As SpecialPriceTableType, setIdToZero As [Enum]) As SpecialPriceDetail
            Return DataPortal.CreateChild(Of SpecialPriceDetail)(source, tableType, setIdToZero)
        End Function

        ''' <summary>
        ''' Defaults for a brand new row are quantity 1, value 0, an Account supplier, a Product
        ''' product and currency id 1, with the given table type. LoadProperty sets them without
        ''' running rules, and MyBase.Child_Create comes last so the base class sees the loaded
        ''' values.
        ''' </summary>
        Protected Overloads Sub Child_Create(tableType As SpecialPriceTableType)
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_QuantityProperty, 1)
            LoadProperty(_ValueProperty, 0)
            LoadProperty(_SupplierTypeProperty, SpecialPriceAccountType.Account)
            LoadProperty(_ProductTypeProperty, SpecialPriceProductType.Product)
            LoadProperty(_TableTypeProperty, tableType)
            LoadProperty(_CurrencyProperty, 1)
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Copy overload used by NewObject. The id reset writes through the public setters on
        ''' source itself, so the source row is also left with that id at 0 and runs its own rules
        ''' for that property; the copy then takes the zeroed value.
        ''' </summary>
        Private Overloads Sub Child_Create(source As SpecialPriceDetail, tableType As SpecialPriceTableType, setIdToZero As [Enum])

            If TypeOf setIdToZero Is SpecialPriceAccountType Then
                source.SupplierId = 0
            ElseIf TypeOf setIdToZero Is SpecialPriceProductType Then
                source.ProductId = 0
            End If

            ' Only the editable fields are copied. Id, the cached codes, StructureTypeId and
            ' ProductSPInfoId are not loaded, so the copy's codes stay unset until ValidAccount
            ' runs on a later id change.
            LoadProperty(_SupplierTypeProperty, source.SupplierType)
            LoadProperty(_SupplierIdProperty, source.SupplierId)
            LoadProperty(_ProductTypeProperty, source.ProductType)
            LoadProperty(_ProductIdProperty, source.ProductId)
            LoadProperty(_QuantityProperty, source.Quantity)
            LoadProperty(_ValueProperty, source.Value)
            LoadProperty(_TableTypeProperty, tableType)
            LoadProperty(_CurrencyProperty, source.Currency)
            MyBase.Child_Create()
        End Sub

#End Region

#Region " Fetch "

        ''' <summary>
        ''' Loads from the caller's reader through Child_Fetch; tableType is passed in rather than
        ''' read from the row.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader, tableType As SpecialPriceTableType) As SpecialPriceDetail
            Return DataPortal.FetchChild(Of SpecialPriceDetail)(dr, tableType)
        End Function

#Region " Child "

        ''' <summary>
        ''' This creates a new row through CreateChild, which runs the Child_Create(tableType)
        ''' overload with its defaults.
        ''' </summary>
        Friend Shared Function GetObject(tableType As SpecialPriceTableType) As SpecialPriceDetail
            Return DataPortal.CreateChild(Of SpecialPriceDetail)(tableType)
        End Function

        ''' <summary>
        ''' ProductType is loaded before the Select so the branch can read it, and each product kind
        ''' takes its id from its own column; a Structure row, for example, reads StructureId into
        ''' ProductId plus the structure type fields. A ProductType not listed leaves ProductId and
        ''' the codes unset, and nothing loaded here is rounded or validated.
        ''' </summary>
        Private Overloads Sub Child_Fetch(edr As ExtendedSafeDataReader, tableType As SpecialPriceTableType)
            With edr
                LoadProperty(_IdProperty, .GetInteger("SpecialPriceDetailId"))
                LoadProperty(_ProductSPInfoIdProperty, .GetInteger("SpecialPriceId"))
                LoadProperty(_SupplierTypeProperty, .GetInteger("SupplierType"))
                LoadProperty(_SupplierIdProperty, .GetInteger("SupplierId"))
                LoadProperty(_SupplierCodeProperty, .GetString("SupplierCode"))
                LoadProperty(_ProductTypeProperty, .GetInteger("ProductType"))
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                LoadProperty(_ValueProperty, .GetDecimal("Value"))
                LoadProperty(_CurrencyProperty, .GetInteger("CurrencyId"))
                LoadProperty(_TableTypeProperty, tableType)

                Select Case ProductType
                    Case SpecialPriceProductType.Product
                        LoadProperty(_ProductIdProperty, .GetInteger("ProductId"))
                        LoadProperty(_ProductCodeProperty, .GetString("ProductCode"))
                    Case SpecialPriceProductType.StructuredProduct
                        LoadProperty(_ProductIdProperty, .GetInteger("StructuredProductId"))
                        LoadProperty(_StructuredProductCodeProperty, .GetString("StructuredProductCode"))
                    Case SpecialPriceProductType.Structure
                        LoadProperty(_ProductIdProperty, .GetInteger("StructureId"))
                        LoadProperty(_StructureCodeProperty, .GetString("StructureCode"))
                        LoadProperty(_StructureTypeIdProperty, .GetInteger("StructureTypeId"))
                        LoadProperty(_StructureTypeProperty, .GetString("StructureTypeCode"))
                    Case SpecialPriceProductType.ProductStructure
                        LoadProperty(_ProductIdProperty, .GetInteger("ProductStructureId"))
                        LoadProperty(_ProductStructureCodeProperty, .GetString("ProductStructureCode"))
                End Select

            End With
        End Sub

#End Region

#End Region

#Region " Insert "

        ''' <summary>
        ''' Inserts go through DoInsertUpdate because a single merge procedure covers both cases.
        ''' </summary>
        Private Overloads Sub Child_Insert(parentId As Integer)
            DoInsertUpdate(parentId)
        End Sub

#End Region

#Region " Update "

        ''' <summary>
        ''' Updates take the same merge path as inserts, so any change to the parameters needs
        ''' making only once, in DoInsertUpdate.
        ''' </summary>
        Private Overloads Sub Child_Update(parentId As Integer)
            DoInsertUpdate(parentId)
        End Sub

#End Region

#Region " Delete "

        ''' <summary>
        ''' Deletes by this row's Id alone through a stored procedure on the Platform company
        ''' connection; nothing else on the object is sent.
        ''' </summary>
        Private Overloads Sub Child_DeleteSelf(ParentId As Integer)
            Using connection = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = connection.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[deleteSpecialPriceDetail]"
                    cmd.Parameters.AddWithValue("@SpecialPriceDetailId", ReadProperty(_IdProperty))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region

        ''' <summary>
        ''' Writes the row through one merge procedure, then reloads Id from the InputOutput
        ''' parameter, so a new row's Id becomes whatever the procedure returns.
        ''' BypassPropertyChecks wraps the property reads while the command is built.
        ''' </summary>
        Private Sub DoInsertUpdate(ParentId As Integer)

            Using connection = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = connection.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[mergeSpecialPriceDetail]"

                    ' The current Id goes in and the stored value comes back; it is read after
                    ' ExecuteNonQuery.
                    Dim idParameter As New SqlParameter("@SpecialPriceDetailId", SqlDbType.Int) With {.Direction = ParameterDirection.InputOutput, .Value = Me.Id}

                    Using BypassPropertyChecks
                        cmd.Parameters.Add(idParameter)
                        cmd.Parameters.AddWithValue("@SpecialPriceId", ParentId)
                        cmd.Parameters.AddWithValue("@SupplierType", SupplierType)
                        ' Negative supplier ids are sent as 0, so a row left at -1 is saved with
                        ' 0.
                        cmd.Parameters.AddWithValue("@SupplierId", If(SupplierId < 0, 0, SupplierId))
                        cmd.Parameters.AddWithValue("@SupplierGroupId", 0)
                        cmd.Parameters.AddWithValue("@ProductType", ProductType)
                        ' ProductId goes to one of four columns chosen by ProductType, and the
                        ' other three get 0. For example, a Structure row with ProductId 42 sends
                        ' 42 as @StructureId and 0 for @ProductId, @ProductStructureId and
                        ' @StructuredProductId; both group ids are always 0.
                        cmd.Parameters.AddWithValue("@ProductId", If(ProductType = SpecialPriceProductType.Product, ProductId, 0))
                        cmd.Parameters.AddWithValue("@ProductGroupId", 0)
                        cmd.Parameters.AddWithValue("@ProductStructureId", If(ProductType = SpecialPriceProductType.ProductStructure, ProductId, 0))
                        cmd.Parameters.AddWithValue("@StructureId", If(ProductType = SpecialPriceProductType.Structure, ProductId, 0))
                        cmd.Parameters.AddWithValue("@StructuredProductId", If(ProductType = SpecialPriceProductType.StructuredProduct, ProductId, 0))
                        cmd.Parameters.AddWithValue("@Quantity", Quantity)
                        cmd.Parameters.AddWithValue("@Value", Value)
                        cmd.Parameters.AddWithValue("@CurrencyId", Currency)
                        cmd.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)
                        ' LastModifiedOn is an output parameter, but its returned value is not
                        ' read back into the object.
                        cmd.Parameters.AddWithValue("@LastModifiedOn", DateTime.Now).Direction = ParameterDirection.Output
                        cmd.ExecuteNonQuery()

                        ' Convert.ToInt32 turns the returned parameter value into the new Id, and
                        ' LoadProperty sets it without rules or write checks on the read-only Id.
                        LoadProperty(_IdProperty, Convert.ToInt32(idParameter.Value))
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
