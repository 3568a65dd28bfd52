' Holds product lines for a product decision, loaded either for one product on a sales transaction
' line or from a text product search. Each GetList overload wraps its arguments in its own
' criteria class, and the CSLA data portal routes that class to the DataPortal_Fetch overload that
' takes it. Both fetches turn off list-change notifications, call a stored procedure and set up
' product custom fields from the first result set. They then fetch extended properties when
' allowed, move to the second result set and add one ProductDecisionLine per row. The list also
' keeps the decision mode and, for searches, the customer and supplier ids.
Imports Csla
Imports System.Linq
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Common.Transaction
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Debtors.Transaction

Namespace Common.Transaction

#Region "Lookup Item"

    <Serializable()>
    Public Class ProductDecisionLineList
        Inherits CalvefenBusinessListBase(Of ProductDecisionLineList, ProductDecisionLine)
        Implements IExtendedPropertyInfoList


#Region "Business Properties and Methods"

        ''' <summary>
        ''' Forwards the event only while RaiseListChangedEvents is True. The fetches set the flag
        ''' False, so they add rows without raising a change event per row.
        ''' </summary>
        Protected Overrides Sub OnListChanged(e As System.ComponentModel.ListChangedEventArgs)
            If RaiseListChangedEvents Then
                MyBase.OnListChanged(e)
            End If
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Set by the fetch: it takes the criteria's mode on the transaction path and is always
        ''' Search on the search path.
        ''' </summary>
        Private _DecisionMode As ProductDecisionMode
        Public ReadOnly Property DecisionMode As ProductDecisionMode
            Get
                Return _DecisionMode
            End Get
        End Property

        ''' <summary>
        ''' Only the search fetch assigns this and _SupplierId. After a transaction fetch both stay
        ''' 0.
        ''' </summary>
        Private _CustomerId As Integer
        Public ReadOnly Property CustomerId As Integer
            Get
                Return _CustomerId
            End Get
        End Property

        Private _SupplierId As Integer
        Public ReadOnly Property SupplierId As Integer
            Get
                Return _SupplierId
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Friend rather than Private, so besides the data portal, other code in this assembly can
        ''' create an empty list.
        ''' </summary>
        Friend Sub New()
            ' Use factory methods and do not use direct creation.
        End Sub

        ''' <summary>
        ''' Factory method. Loads a <see cref="ProductDecisionLineList"/> collection.
        ''' </summary>
        ''' <returns>A reference to the fetched <see cref="ProductDecisionLineList"/> collection.</returns>
        Public Shared Function GetList(productId As Integer, productDecisionMode As ProductDecisionMode, transactionLine As ISalesTransactionLine) As ProductDecisionLineList

            ' TransactionCriteria selects the transaction-line fetch. transactionLine must not be
            ' Nothing, because that fetch reads its Location and UnitOfMeasure.
            Return DataPortal.Fetch(Of ProductDecisionLineList)(New TransactionCriteria(productId, productDecisionMode, transactionLine))

        End Function

        ''' <summary>
        ''' Factory method. Loads a <see cref="ProductDecisionLineList"/> collection.
        ''' </summary>
        ''' <returns>A reference to the fetched <see cref="ProductDecisionLineList"/> collection.</returns>
        Public Shared Function GetList(
            customerId As Integer, supplierId As Integer, searchText As String, showAllResults As Boolean, disableBarcodeSearch As Boolean, disableProductCodeSearch As Boolean, disableCustomerSearch As Boolean, disableSupplierSearch As Boolean, disableCustomSearch As Boolean, barcodeSearchType As Admin.Breakpoints.ProductSearchType, productCodeSearchType As Admin.Breakpoints.ProductSearchType, customerSearchType As Admin.Breakpoints.ProductSearchType, supplierSearchType As Admin.Breakpoints.ProductSearchType, customSearchType As Admin.Breakpoints.ProductSearchType) As ProductDecisionLineList

            ' SearchCriteria's constructor is positional. Swapping the customer and supplier flags
            ' or search types here would exchange them with no error.
            Return DataPortal.Fetch(Of ProductDecisionLineList)(
                New SearchCriteria(customerId, supplierId, searchText, showAllResults, disableBarcodeSearch, disableProductCodeSearch, disableCustomerSearch, disableSupplierSearch, disableCustomSearch, barcodeSearchType, productCodeSearchType, customerSearchType, supplierSearchType, customSearchType))

        End Function

#Region " Data Access "

        ''' <summary>
        ''' Loads all <see cref="ProductDecisionLineList"/> collection items.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As TransactionCriteria)

            ' Notifications stay off while rows are added and are switched back on once the fetch
            ' completes.
            RaiseListChangedEvents = False
            _DecisionMode = criteria.ProductDecisionMode

            ' Each fetch opens its own Platform connection and disposes it when the Using block
            ' ends.
            Using connection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using command = connection.Connection.CreateCommand()

                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[ic].[getProductDecisionLines]"


                    command.Parameters.AddWithValue("@ProductDecisionMode", criteria.ProductDecisionMode)
                    command.Parameters.AddWithValue("@ProductId", criteria.ProductId)
                    ' The sales line supplies the location and unit of measure parameters, so a
                    ' Nothing line fails at this point.
                    command.Parameters.AddWithValue("@LocationId", criteria.TransactionLine.Location)
                    command.Parameters.AddWithValue("@UnitOfMeasureId", criteria.TransactionLine.UnitOfMeasure)

                    Using reader As New ExtendedSafeDataReader(command.ExecuteReader())

                        ' The reader is still on the first result set here, so the custom field
                        ' setup sees that set. GetType(...).Name yields the bare class name
                        ' Product.
                        CustomFields(Of ProductDecisionLine).InitFields(GetType(Calvefen.Vision.Platform.Inventory.Product).Name, reader)

                        ' Extended properties are fetched only when the enquiry list allows
                        ' access; otherwise ExtendedProperties stays Nothing.
                        If Inventory.Enquiry.ExtendedPropertyInfoList.CanAccess() Then
                            _ExtendedProperties = DataPortal.FetchChild(Of CustomFields(Of ProductDecisionLine))()
                        End If

                        ' Moves past the first result set to the second, whose rows become the
                        ' list items.
                        reader.NextResult()

                        While reader.Read

                            ' Each line gets the same sales line and decision mode that the fetch
                            ' was asked for.
                            Me.Add(ProductDecisionLine.GetObject(reader, criteria.TransactionLine, criteria.ProductDecisionMode))

                        End While

                    End Using

                End Using

            End Using

            RaiseListChangedEvents = True


        End Sub

        ''' <summary>
        ''' Loads all <see cref="ProductDecisionLineList"/> collection items.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As SearchCriteria)

            RaiseListChangedEvents = False
            ' A search always runs in Search mode whatever the caller passes. The list keeps the
            ' customer and supplier it was searched for.
            _DecisionMode = ProductDecisionMode.Search
            _CustomerId = criteria.CustomerId
            _SupplierId = criteria.SupplierId

            Using connection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using command = connection.Connection.CreateCommand()

                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[ic].[productSearch]"

                    ' The search text is sent as given; nothing here trims it or rejects an empty
                    ' value.
                    command.Parameters.AddWithValue("@SearchTerm", criteria.SearchText)

                    ' Ids of zero or less are left out of the command altogether. For example,
                    ' customerId 0 with supplierId 17 adds only @SupplierId.
                    If (criteria.CustomerId > 0) Then command.Parameters.AddWithValue("@CustomerId", criteria.CustomerId)
                    If (criteria.SupplierId > 0) Then command.Parameters.AddWithValue("@SupplierId", criteria.SupplierId)

                    ' ShowAllResults and the five Disable flags are Booleans and are sent
                    ' unchanged.
                    command.Parameters.AddWithValue("@ShowAllResults", criteria.ShowAllResults)
                    command.Parameters.AddWithValue("@DisableBarcodeSearch", criteria.DisableBarcodeSearch)
                    command.Parameters.AddWithValue("@DisableProductCodeSearch", criteria.DisableProductCodeSearch)
                    command.Parameters.AddWithValue("@DisableCustomerSearch", criteria.DisableCustomerSearch)
                    command.Parameters.AddWithValue("@DisableSupplierSearch", criteria.DisableSupplierSearch)
                    command.Parameters.AddWithValue("@DisableCustomSearch", criteria.DisableCustomSearch)
                    ' The five search types are enums and are sent as their Int32 values.
                    command.Parameters.AddWithValue("@BarcodeSearchType", Convert.ToInt32(criteria.BarcodeSearchType))
                    command.Parameters.AddWithValue("@ProductCodeSearchType", Convert.ToInt32(criteria.ProductCodeSearchType))
                    command.Parameters.AddWithValue("@CustomerSearchType", Convert.ToInt32(criteria.CustomerSearchType))
                    command.Parameters.AddWithValue("@SupplierSearchType", Convert.ToInt32(criteria.SupplierSearchType))
                    command.Parameters.AddWithValue("@CustomSearchType", Convert.ToInt32(criteria.CustomSearchType))

                    Using reader As New ExtendedSafeDataReader(command.ExecuteReader())

                        ' Same sequence as the transaction fetch: custom fields from the first
                        ' result set, then extended properties if access is allowed, then the line
                        ' rows.
                        CustomFields(Of ProductDecisionLine).InitFields(GetType(Calvefen.Vision.Platform.Inventory.Product).Name, reader)

                        If Inventory.Enquiry.ExtendedPropertyInfoList.CanAccess() Then
                            _ExtendedProperties = DataPortal.FetchChild(Of CustomFields(Of ProductDecisionLine))()
                        End If

                        reader.NextResult()

                        While reader.Read

                            ' Search lines have no sales line, so Nothing is passed in its place.
                            Me.Add(ProductDecisionLine.GetObject(reader, Nothing, ProductDecisionMode.Search))

                        End While

                    End Using

                End Using

            End Using

            RaiseListChangedEvents = True


        End Sub


#End Region

#End Region

#Region "IExtendedPropertyInfoList Implementation"

        ''' <summary>
        ''' Stays Nothing unless the fetch found access allowed. ExtendedProperties returns this
        ''' same instance.
        ''' </summary>
        Private _ExtendedProperties As ICustomFields
        Public ReadOnly Property ExtendedProperties As Enquiry.ICustomFields Implements Enquiry.IExtendedPropertyInfoList.ExtendedProperties
            Get
                Return _ExtendedProperties
            End Get
        End Property


#End Region

        ''' <summary>
        ''' Used only by the transaction-line GetList, and Serializable so the data portal can carry
        ''' it.
        ''' </summary>
        <Serializable>
        Private Class TransactionCriteria
            Inherits CriteriaBase

            Private _ProductId As Integer

            Public ReadOnly Property ProductId As Integer
                Get
                    Return _ProductId
                End Get
            End Property

            Private _ProductDecisionMode As ProductDecisionMode
            Public ReadOnly Property ProductDecisionMode As ProductDecisionMode
                Get
                    Return _ProductDecisionMode
                End Get
            End Property

            ''' <summary>
            ''' Held by reference. The fetch reads its Location and UnitOfMeasure when it builds
            ''' parameters.
            ''' </summary>
            Private _TransactionLine As ISalesTransactionLine
            Public ReadOnly Property TransactionLine As ISalesTransactionLine
                Get
                    Return _TransactionLine
                End Get
            End Property


            Public Sub New(productId As Integer, productDecisionMode As ProductDecisionMode, transactionLine As ISalesTransactionLine)
                _ProductId = productId
                _ProductDecisionMode = productDecisionMode
                _TransactionLine = transactionLine
            End Sub
        End Class

        ''' <summary>
        ''' Protected rather than Private, so derived lists can also build search criteria. Each
        ''' value feeds a parameter of [ic].[productSearch], and the two ids are added only when
        ''' positive.
        ''' </summary>
        <Serializable>
        Protected Class SearchCriteria
            Inherits CriteriaBase

            Private _CustomerId As Integer
            Public ReadOnly Property CustomerId As Integer
                Get
                    Return _CustomerId
                End Get
            End Property

            Private _SupplierId As Integer
            Public ReadOnly Property SupplierId As Integer
                Get
                    Return _SupplierId
                End Get
            End Property

            Private _SearchText As String
            Public ReadOnly Property SearchText As String
                Get
                    Return _SearchText
                End Get

            End Property

            Private _ShowAllResults As Boolean
            Public ReadOnly Property ShowAllResults() As Boolean
                Get
                    Return _ShowAllResults
                End Get

            End Property

            Private _DisableBarcodeSearch As Boolean
            Public ReadOnly Property DisableBarcodeSearch() As Boolean
                Get
                    Return _DisableBarcodeSearch
                End Get
            End Property
            Private _DisableProductCodeSearch As Boolean
            Public ReadOnly Property DisableProductCodeSearch() As Boolean
                Get
                    Return _DisableProductCodeSearch
                End Get
            End Property
            Private _DisableSupplierSearch As Boolean
            Public ReadOnly Property DisableSupplierSearch() As Boolean
                Get
                    Return _DisableSupplierSearch
                End Get
            End Property
            Private _DisableCustomerSearch As Boolean
            Public ReadOnly Property DisableCustomerSearch() As Boolean
                Get
                    Return _DisableCustomerSearch
                End Get
            End Property
            Private _DisableCustomSearch As Boolean
            Public ReadOnly Property DisableCustomSearch() As Boolean
                Get
                    Return _DisableCustomSearch
                End Get
            End Property

            Private _BarcodeSearchType As Admin.Breakpoints.ProductSearchType
            Public ReadOnly Property BarcodeSearchType As Admin.Breakpoints.ProductSearchType
                Get
                    Return _BarcodeSearchType
                End Get
            End Property
            Private _ProductCodeSearchType As Admin.Breakpoints.ProductSearchType
            Public ReadOnly Property ProductCodeSearchType As Admin.Breakpoints.ProductSearchType
                Get
                    Return _ProductCodeSearchType
                End Get
            End Property
            Private _CustomerSearchType As Admin.Breakpoints.ProductSearchType
            Public ReadOnly Property CustomerSearchType As Admin.Breakpoints.ProductSearchType
                Get
                    Return _CustomerSearchType
                End Get
            End Property
            Private _SupplierSearchType As Admin.Breakpoints.ProductSearchType
            Public ReadOnly Property SupplierSearchType As Admin.Breakpoints.ProductSearchType
                Get
                    Return _SupplierSearchType
                End Get
            End Property
            Private _CustomSearchType As Admin.Breakpoints.ProductSearchType
            Public ReadOnly Property CustomSearchType As Admin.Breakpoints.ProductSearchType
                Get
                    Return _CustomSearchType
                End Get
            End Property


            ''' <summary>
            ''' Arguments are stored exactly as given, with no validation. The parameter order is
            ''' customer before supplier for the ids, the flags and the search types.
            ''' </summary>
            Public Sub New(customerId As Integer, supplierId As Integer, searchText As String, showAllResults As Boolean, disableBarcodeSearch As Boolean, disableProductCodeSearch As Boolean, disableCustomerSearch As Boolean, disableSupplierSearch As Boolean, disableCustomSearch As Boolean, barcodeSearchType As Admin.Breakpoints.ProductSearchType, productCodeSearchType As Admin.Breakpoints.ProductSearchType, customerSearchType As Admin.Breakpoints.ProductSearchType, supplierSearchType As Admin.Breakpoints.ProductSearchType, customSearchType As Admin.Breakpoints.ProductSearchType)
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

    End Class

#End Region

End Namespace
