' ProductDecision is an in-memory root object holding a list of candidate product lines for a
' sales transaction, built only through the data portal and never persisted. Each NewObject
' overload wraps its arguments in a criteria object, and the portal runs the DataPortal_Create
' overload that matches that criteria type. The filter path stores the mode, the owning
' transaction and a list looked up from a transaction line's account. The search path fixes the
' mode to Search and passes the caller's search text, ids and flags to the list. Id and Save are
' fixed, so the object carries no identity of its own.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common.Transaction
Imports Calvefen.Vision.Platform.Debtors.Transaction
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla

Namespace Common.Transaction

    <Serializable()> _
    Public Class ProductDecision
        Inherits CalvefenBusinessBase(Of ProductDecision)
        Implements IProductDecision

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Overriden Id property.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' A constant 0 is returned whatever was loaded, so instances cannot be told apart
                ' by Id.
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Callers working through IProductDecision get the same constant 0 as callers using the
        ''' class directly.
        ''' </summary>
        Private ReadOnly Property Id_IProductDecision() As Integer Implements IProductDecision.Id
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Gets the containing product decision mode enumeration value.
        ''' </summary>
        Public ReadOnly Property ProductDecisionMode() As ProductDecisionMode Implements IProductDecision.ProductDecisionMode
            Get
                Return ReadProperty(ProductDecisionModeProperty)
            End Get
        End Property
        ''' <summary>
        ''' Only the DataPortal_Create overloads load this value, through LoadProperty; the property
        ''' has no setter.
        ''' </summary>
        Private Shared ReadOnly ProductDecisionModeProperty As PropertyInfo(Of ProductDecisionMode) = RegisterProperty(Of ProductDecisionMode)(Function(c) c.ProductDecisionMode)

        ''' <summary>
        ''' Gets the product decision line list.
        ''' </summary>
        Public ReadOnly Property ProductDecisions() As ProductDecisionLineList Implements IProductDecision.ProductDecisions
            Get
                Return ReadProperty(ProductDecisionsProperty)
            End Get
        End Property
        ''' <summary>
        ''' This holds the list built in DataPortal_Create. The filter path builds it from the
        ''' transaction line's account and mode, and the search path builds it from the search
        ''' criteria.
        ''' </summary>
        Private Shared ReadOnly ProductDecisionsProperty As PropertyInfo(Of ProductDecisionLineList) = RegisterProperty(Of ProductDecisionLineList)(Function(c) c.ProductDecisions)

        ''' <summary>
        ''' Gets the containing product decision transaction.
        ''' </summary>
        Public ReadOnly Property Transaction() As ISalesTransaction Implements IProductDecision.Transaction
            Get
                Return ReadProperty(TransactionProperty)
            End Get
        End Property
        ''' <summary>
        ''' Only the filter path loads this property, so an object built by the search factory never
        ''' has a transaction assigned here.
        ''' </summary>
        Private Shared ReadOnly TransactionProperty As PropertyInfo(Of ISalesTransaction) = RegisterProperty(Of ISalesTransaction)(Function(c) c.Transaction)

#End Region

        ''' <summary>
        ''' Product decisions cannot be saved; calling this always throws.
        ''' </summary>
        Public Overrides Function Save() As ProductDecision
            ' The two DataPortal_Create overloads are the only way this object gets state. No data
            ' access writes anything back.
            Throw New System.NotImplementedException("The product decision class cannot be saved")
        End Function

        ''' <summary>
        ''' The private constructor leaves NewObject and the data portal as the only way to get an
        ''' instance.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Choosing FilterCriteria makes the data portal dispatch to
        ''' DataPortal_Create(FilterCriteria). currentLine must not be Nothing, because that
        ''' overload reads its AccountType and accounts.
        ''' </summary>
        Public Shared Function NewObject(ByVal tmpParent As ISalesTransaction, ByVal currentLine As ISalesTransactionLine, _
                                  ByVal productDecisionMode As ProductDecisionMode) As ProductDecision

            Return Csla.DataPortal.Create(Of ProductDecision)(New FilterCriteria(tmpParent, currentLine, productDecisionMode))

        End Function

        ''' <summary>
        ''' The arguments are forwarded positionally to SearchCriteria.New, where the customer flag
        ''' comes before the supplier flag. Swapping two Boolean or search-type arguments still
        ''' compiles but silently changes which search is disabled.
        ''' </summary>
        Public Shared Function NewObject(ByVal customerId As Integer, ByVal supplierId As Integer, ByVal searchText As String, ByVal showAllResults As Boolean, _
                                        ByVal disableBarcodeSearch As Boolean, ByVal disableProductCodeSearch As Boolean, ByVal disableCustomerSearch As Boolean, _
                                        ByVal disableSupplierSearch As Boolean, ByVal disableCustomSearch As Boolean, ByVal barcodeSearchType As Breakpoints.ProductSearchType, ByVal productCodeSearchType As Breakpoints.ProductSearchType, _
                                        ByVal customerSearchType As Breakpoints.ProductSearchType, ByVal supplierSearchType As Breakpoints.ProductSearchType, ByVal customSearchType As Breakpoints.ProductSearchType) As ProductDecision

            Return Csla.DataPortal.Create(Of ProductDecision)(New SearchCriteria(customerId, supplierId, searchText, showAllResults, disableBarcodeSearch, disableProductCodeSearch, disableCustomerSearch, disableSupplierSearch, disableCustomSearch, barcodeSearchType, productCodeSearchType, customerSearchType, supplierSearchType, customSearchType))

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Creates this parent object by populating it's own properties as well as that of it's child collections.
        ''' </summary>
        Protected Overloads Sub DataPortal_Create(ByVal criteria As FilterCriteria)

            ' The base create runs before this object's own properties are loaded.
            MyBase.DataPortal_Create()

            LoadProperty(ProductDecisionModeProperty, criteria.ProductDecisionMode)
            ' Account2 is used only when the line's AccountType is SalesLineType.SP, and Account
            ' is used otherwise. For example, with Account 1001 and Account2 2002, an SP line
            ' looks up 2002 and any other line type looks up 1001. Both the mode and the line
            ' itself are passed on to GetList.
            LoadProperty(ProductDecisionsProperty, ProductDecisionLineList.GetList(If(criteria.TransactionLine.AccountType = SalesLineType.SP, criteria.TransactionLine.Account2, criteria.TransactionLine.Account), criteria.ProductDecisionMode, criteria.TransactionLine))
            ' The caller's transaction is kept as given. It is not checked against the transaction
            ' that owns criteria.TransactionLine.
            LoadProperty(TransactionProperty, criteria.Transaction)

        End Sub

        ''' <summary>
        ''' Creates this parent object by populating it's own properties as well as that of it's child collections.
        ''' </summary>
        Protected Overloads Sub DataPortal_Create(ByVal criteria As SearchCriteria)

            ' The mode is Search for this path regardless of the caller. None of the search
            ' arguments select or change the mode.
            LoadProperty(ProductDecisionModeProperty, ProductDecisionMode.Search)
            ' Every search value is passed through unchanged, including an empty or Nothing
            ' SearchText. Any filtering on these values happens inside
            ' ProductDecisionLineList.GetList.
            LoadProperty(ProductDecisionsProperty, ProductDecisionLineList.GetList(criteria.CustomerId, criteria.SupplierId, _
                                                                                   criteria.SearchText, criteria.ShowAllResults, criteria.DisableBarcodeSearch, _
                                                                                   criteria.DisableProductCodeSearch, criteria.DisableCustomerSearch, criteria.DisableSupplierSearch, _
                                                                                   criteria.DisableCustomSearch, criteria.BarcodeSearchType, criteria.ProductCodeSearchType, _
                                                                                   criteria.CustomerSearchType, criteria.SupplierSearchType, criteria.CustomSearchType))

        End Sub

        ''' <summary>
        ''' The class is marked Serializable so the criteria can cross the data portal. When the
        ''' portal serializes it, the referenced transaction and line objects are serialized along
        ''' with it.
        ''' </summary>
        <Serializable()> _
        Protected Class FilterCriteria
            Inherits CriteriaBase

            Private _Transaction As ISalesTransaction
            Private _TransactionLine As ISalesTransactionLine
            Private _ProductDecisionMode As ProductDecisionMode

            ''' <summary>
            ''' The transaction is stored only to be copied into the Transaction property. It plays
            ''' no part in the list lookup.
            ''' </summary>
            Public ReadOnly Property Transaction() As ISalesTransaction
                Get
                    Return _Transaction
                End Get
            End Property

            ''' <summary>
            ''' DataPortal_Create(FilterCriteria) reads AccountType, Account and Account2 from this
            ''' line to choose the lookup account.
            ''' </summary>
            Public ReadOnly Property TransactionLine() As ISalesTransactionLine
                Get
                    Return _TransactionLine
                End Get
            End Property

            Public ReadOnly Property ProductDecisionMode() As ProductDecisionMode
                Get
                    Return _ProductDecisionMode
                End Get
            End Property

            ''' <summary>
            ''' All three values are stored as given, without checks. A Nothing transaction line
            ''' only fails later, when DataPortal_Create dereferences it.
            ''' </summary>
            Public Sub New(ByVal transaction As ISalesTransaction, ByVal transactionLine As ISalesTransactionLine, ByVal productDecisionMode As ProductDecisionMode)
                _ProductDecisionMode = productDecisionMode
                _TransactionLine = transactionLine
                _Transaction = transaction
            End Sub

        End Class

        ''' <summary>
        ''' This is an immutable carrier for the fourteen search inputs, and it can only be set
        ''' through its constructor. It is Serializable so it can cross the data portal.
        ''' </summary>
        <Serializable()> _
        Protected Class SearchCriteria
            Inherits CriteriaBase

            ''' <summary>
            ''' Each id is forwarded unchanged to the list lookup, and this class gives no meaning
            ''' to zero.
            ''' </summary>
            Private _CustomerId As Integer
            Private _SupplierId As Integer
            Private _SearchText As String
            ''' <summary>
            ''' Like every flag here, this is only carried through. How it affects results is
            ''' decided by ProductDecisionLineList.GetList.
            ''' </summary>
            Private _ShowAllResults As Boolean
            Private _DisableBarcodeSearch As Boolean
            Private _DisableProductCodeSearch As Boolean
            ''' <summary>
            ''' The fields are declared supplier before customer, but the constructor takes customer
            ''' before supplier. Assignment is by name, so the declaration order does not matter.
            ''' </summary>
            Private _DisableSupplierSearch As Boolean
            Private _DisableCustomerSearch As Boolean
            Private _DisableCustomSearch As Boolean
            ''' <summary>
            ''' There is one search type per search kind (barcode, product code, customer, supplier,
            ''' custom), each paired with the matching Disable flag.
            ''' </summary>
            Private _BarcodeSearchType As Breakpoints.ProductSearchType
            Private _ProductCodeSearchType As Breakpoints.ProductSearchType
            Private _CustomerSearchType As Breakpoints.ProductSearchType
            Private _SupplierSearchType As Breakpoints.ProductSearchType
            Private _CustomSearchType As Breakpoints.ProductSearchType

            Public ReadOnly Property CustomerId() As Integer
                Get
                    Return _CustomerId
                End Get
            End Property

            Public ReadOnly Property SupplierId() As Integer
                Get
                    Return _SupplierId
                End Get
            End Property

            Public ReadOnly Property SearchText() As String
                Get
                    Return _SearchText
                End Get
            End Property

            Public ReadOnly Property ShowAllResults() As Boolean
                Get
                    Return _ShowAllResults
                End Get
            End Property

            Public ReadOnly Property DisableBarcodeSearch() As Boolean
                Get
                    Return _DisableBarcodeSearch
                End Get
            End Property

            Public ReadOnly Property DisableProductCodeSearch() As Boolean
                Get
                    Return _DisableProductCodeSearch
                End Get
            End Property

            Public ReadOnly Property DisableSupplierSearch() As Boolean
                Get
                    Return _DisableSupplierSearch
                End Get
            End Property

            Public ReadOnly Property DisableCustomerSearch() As Boolean
                Get
                    Return _DisableCustomerSearch
                End Get
            End Property

            Public ReadOnly Property DisableCustomSearch() As Boolean
                Get
                    Return _DisableCustomSearch
                End Get
            End Property

            Public ReadOnly Property BarcodeSearchType() As Breakpoints.ProductSearchType
                Get
                    Return _BarcodeSearchType
                End Get
            End Property

            Public ReadOnly Property ProductCodeSearchType() As Breakpoints.ProductSearchType
                Get
                    Return _ProductCodeSearchType
                End Get
            End Property

            Public ReadOnly Property CustomerSearchType() As Breakpoints.ProductSearchType
                Get
                    Return _CustomerSearchType
                End Get
            End Property

            Public ReadOnly Property SupplierSearchType() As Breakpoints.ProductSearchType
                Get
                    Return _SupplierSearchType
                End Get
            End Property

            Public ReadOnly Property CustomSearchType() As Breakpoints.ProductSearchType
                Get
                    Return _CustomSearchType
                End Get
            End Property

            ''' <summary>
            ''' The parameter order must stay aligned with both the NewObject call and the GetList
            ''' call in DataPortal_Create(SearchCriteria). All three places pass these values
            ''' positionally.
            ''' </summary>
            Public Sub New(ByVal customerId As Integer, ByVal supplierId As Integer, ByVal searchText As String, ByVal showAllResults As Boolean, _
                           ByVal disableBarcodeSearch As Boolean, ByVal disableProductCodeSearch As Boolean, ByVal disableCustomerSearch As Boolean, _
                           ByVal disableSupplierSearch As Boolean, ByVal disableCustomSearch As Boolean, ByVal barcodeSearchType As Breakpoints.ProductSearchType, ByVal productCodeSearchType As Breakpoints.ProductSearchType, _
                           ByVal customerSearchType As Breakpoints.ProductSearchType, ByVal supplierSearchType As Breakpoints.ProductSearchType, ByVal customSearchType As Breakpoints.ProductSearchType)
                _CustomerId = customerId
                _SupplierId = supplierId
                _SearchText = searchText
                _ShowAllResults = showAllResults
                _DisableBarcodeSearch = disableBarcodeSearch
                _DisableProductCodeSearch = disableProductCodeSearch
                _DisableCustomerSearch = disableCustomerSearch
                _DisableSupplierSearch = disableSupplierSearch
                _DisableCustomSearch = disableCustomSearch
                _BarcodeSearchType = barcodeSearchType
                _ProductCodeSearchType = productCodeSearchType
                _CustomerSearchType = customerSearchType
                _SupplierSearchType = supplierSearchType
                _CustomSearchType = customSearchType
            End Sub

        End Class

#End Region

    End Class

End Namespace
