' Reads outstanding service-request lines from the sales-line offsets stored procedure into a
' child list of offset objects, one per returned row. The list's two fetch paths call the same
' procedure: one passes only the service request id, the other also passes a sales invoice id, a
' ratio and the sales-invoice transaction type. Each row is loaded by the offset's own
' Child_Fetch, which prorates the amount to the outstanding quantity and only loads accrual data
' when a product is present. Each offset then derives a rounded, optionally capped accrual amount
' and picks its accrual and cost-of-service ledger accounts from either the product group or the
' location, depending on the product's posting method.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Service.Transaction.ServiceOffsetList
Imports Csla

Namespace Service.Transaction

    ''' <summary>
    ''' Child collection of ServiceOffset objects, built only through the Friend factory methods and
    ''' filled by one of the two Child_Fetch overloads below.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ServiceOffsetList
        Inherits CalvefenBusinessListBase(Of ServiceOffsetList, ServiceOffset)

        Private Sub New()
            ' Private to force caller to use methods below
        End Sub

#Region "Factory"

        ''' <summary>
        ''' Creates an empty child list through the data portal without running a query.
        ''' </summary>
        Friend Shared Function NewList() As ServiceOffsetList

            Return DataPortal.CreateChild(Of ServiceOffsetList)()

        End Function

#Region " Specialized List "

        ''' <summary>
        ''' Wraps the id in a SingleCriteria so the data portal routes the call to the Child_Fetch
        ''' overload that takes that criteria type.
        ''' </summary>
        Friend Shared Function GetList(ByVal ServiceId As Integer) As ServiceOffsetList
            Return DataPortal.FetchChild(Of ServiceOffsetList)(New SingleCriteria(Of ServiceOffsetList, Integer)(ServiceId))
        End Function

#End Region


        ''' <summary>
        ''' Passes the three values straight through, so the data portal matches them by type to the
        ''' three-argument Child_Fetch overload.
        ''' </summary>
        Friend Shared Function GetList(ByVal ServiceId As Integer, ByVal invoiceId As Integer, ByVal ratio As Decimal) As ServiceOffsetList
            Return DataPortal.FetchChild(Of ServiceOffsetList)(ServiceId, invoiceId, ratio)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Events are switched off while rows are added one by one and switched back on at the end,
        ''' so listeners are not notified for each row.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal serviceRequestId As Integer, ByVal invoiceId As Integer, ByVal ratio As Decimal)
            Me.RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getSalesLineOffsets]"
                    cmd.Parameters.AddWithValue("@ServiceRequestId", serviceRequestId)
                    cmd.Parameters.AddWithValue("@SalesInvoiceId", invoiceId)
                    cmd.Parameters.AddWithValue("@SalesInvoiceRatio", ratio)
                    ' The enum is converted to its integer value because the procedure receives
                    ' the transaction type as a number.
                    cmd.Parameters.AddWithValue("@SalesTransactionType", Convert.ToInt32(Core.Enumerations.TransactionType.SalesInvoice))
                    ' Every row returned becomes one ServiceOffset, added in the order the
                    ' procedure returns them.
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(ServiceOffset.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            Me.RaiseListChangedEvents = True
        End Sub

        ''' <summary>
        ''' Calls the same procedure as the other overload, but adds only the service request id
        ''' parameter.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal criteria As SingleCriteria(Of ServiceOffsetList, Integer))
            Me.RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getSalesLineOffsets]"
                    cmd.Parameters.AddWithValue("@ServiceRequestId", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(ServiceOffset.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class



    ''' <summary>
    ''' One outstanding offset line: the quantity still open, its prorated amount, and the product,
    ''' location and accrual values used to work out accrual postings.
    ''' </summary>
    <Serializable()>
    Public Class ServiceOffset
        Inherits CalvefenBusinessBase(Of ServiceOffset)
        Implements Core.Transaction.IServiceRequestOffset


#Region "Business Properties & Methods"


#Region "Current"

        ''' <summary>
        ''' Id does not come from the database; both construction paths assign it from GetNextId.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Id"))
        ''' <summary>
        ''' Gets the property ID value.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer Implements Core.Transaction.IServiceRequestOffset.Id
            Get
                Return MyBase.GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' Holds the outstanding quantity from the row and can be changed; AccrualAmount is
        ''' recalculated from the current value each time it is read.
        ''' </summary>
        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("Quantity"))
        ''' <summary>
        ''' Gets or sets the property Quantity value.
        ''' </summary>
        Public Property Quantity() As Decimal Implements Core.Transaction.IServiceRequestOffset.Quantity
            Get
                Return MyBase.GetProperty(_QuantityProperty)
            End Get
            Set(ByVal value As Decimal)
                MyBase.SetProperty(_QuantityProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Debit minus credit prorated to the outstanding quantity during the fetch, or the amount
        ''' given to the in-memory factory.
        ''' </summary>
        Private Shared ReadOnly _AmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("Amount"))
        ''' <summary>
        ''' Gets the property Amount value.
        ''' </summary>
        Public ReadOnly Property Amount() As Decimal
            Get
                Return MyBase.GetProperty(_AmountProperty)
            End Get
        End Property
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("TransactionId"))
        ''' <summary>
        ''' Gets the property TransactionId value.
        ''' </summary>
        Public ReadOnly Property TransactionId() As Integer Implements Core.Transaction.IServiceRequestOffset.TransactionId
            Get
                Return MyBase.GetProperty(_TransactionIdProperty)
            End Get
        End Property
        ''' <summary>
        ''' Read on every call from the user default manager; its Decimals value sets the rounding
        ''' precision of AccrualAmount.
        ''' </summary>
        Public ReadOnly Property BaseCurrencyDetails() As Platform.Common.CurrencyDetailInfo
            Get
                Return Platform.Common.UserDefaultManager.GetManager.CM.Currency
            End Get
        End Property
        Private Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Location"))
        ''' <summary>
        ''' Gets the location of the offset.
        ''' </summary>
        Public ReadOnly Property Location() As Integer
            Get
                Return MyBase.GetProperty(_LocationProperty)
            End Get
        End Property
        Private Shared ReadOnly _ProductProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Product"))
        Private ReadOnly Property Product() As Integer
            Get
                Return MyBase.GetProperty(_ProductProperty)
            End Get
        End Property
        ''' <summary>
        ''' Optional cap on the accrual; it is only loaded when the row has a product and stays
        ''' Nothing otherwise.
        ''' </summary>
        Private Shared ReadOnly _MaximumAccrualValueProperty As PropertyInfo(Of System.Nullable(Of Decimal)) = RegisterProperty(Of System.Nullable(Of Decimal))(New PropertyInfo(Of System.Nullable(Of Decimal))("MaximumAccrualValue"))
        ''' <summary>
        ''' Gets the property MaximumAccrualValue value.
        ''' </summary>
        Public ReadOnly Property MaximumAccrualValue() As System.Nullable(Of Decimal)
            Get
                Return MyBase.GetProperty(_MaximumAccrualValueProperty)
            End Get
        End Property

        Private Shared ReadOnly _AccrualUnitValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("AccrualUnitValue"))
        ''' <summary>
        ''' Gets the property AccrualUnitValue value.
        ''' </summary>
        Friend ReadOnly Property AccrualUnitValue() As Decimal
            Get
                Return MyBase.GetProperty(_AccrualUnitValueProperty)
            End Get
        End Property
        ''' <summary>
        ''' Gets the property AccrualAmount value.
        ''' </summary>
        Friend ReadOnly Property AccrualAmount() As Decimal
            Get
                ' has to have value
                If Me.Amount = 0 Then
                    ' With no amount there is no accrual, even if a unit value and quantity exist;
                    ' rows with nothing outstanding never get an amount, so they land here.
                    Return 0
                Else
                    ' Compares absolute values so negative quantities are capped too, and returns
                    ' the cap with its own sign. Example: unit value 2.345, quantity 3, 2 decimals
                    ' gives 7.035, rounded away from zero to 7.04; with a cap of 5, 7.04 > 5 so 5
                    ' is returned. The -1 default is never used because HasValue is checked first.
                    If Me.MaximumAccrualValue.HasValue AndAlso Math.Abs(Decimal.Round(Me.AccrualUnitValue * Me.Quantity, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)) > Math.Abs(Me.MaximumAccrualValue.GetValueOrDefault(-1)) Then
                        Return Me.MaximumAccrualValue.Value
                    Else
                        Return Decimal.Round(Me.AccrualUnitValue * Me.Quantity, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                    End If
                End If
            End Get
        End Property
        ''' <summary>
        ''' Looked up in the shared detail cache by Location, which stays 0 unless the row had a
        ''' product.
        ''' </summary>
        Friend ReadOnly Property LocationDetails() As Inventory.LocationDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache.GetObject(Of Inventory.LocationDetailInfo)(Me.Location)
            End Get
        End Property

#End Region

#Region "Original"

        ''' <summary>
        ''' Cached product details for the Product id; the accrual account properties read it
        ''' several times, and each read goes through the cache.
        ''' </summary>
        Private ReadOnly Property ProductDetails() As Inventory.ProductDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(Me.Product)
            End Get
        End Property

#End Region

#Region "Accrual"
        ''' <summary>
        '''  Expense account to which the accrued costs will be posted.     
        ''' </summary>
        ''' <value>G/L account and its detail.</value>
        Friend ReadOnly Property AccrualControl() As GeneralLedger.AccountDetailInfo
            Get

                ' For valid diminishing-stock products the account comes from the product group
                ' when the product posts by group, otherwise from the location; any other product
                ' gets the cached account entry for id 0.
                If ProductDetails.IsValid AndAlso ProductDetails.IsDiminishingStock Then
                    'so lets check posting logic
                    If ProductDetails.PostingMethod = Core.Enumerations.InventoryPostByMethod.ProductGroup Then
                        Return ProductDetails.Group.ServiceAccrualControl
                    Else
                        Return Me.LocationDetails.ServiceAccrualControl
                    End If
                Else
                    Return Core.DetailInfoCache.GetCache.GetObject(Of GeneralLedger.AccountDetailInfo)(0)
                End If

            End Get
        End Property

        ''' <summary>
        ''' Follows the same selection as AccrualControl, but returns the cost-of-service account
        ''' instead of the service accrual account.
        ''' </summary>
        Friend ReadOnly Property ClosingInventoryControl() As GeneralLedger.AccountDetailInfo
            Get

                If ProductDetails.IsValid AndAlso ProductDetails.IsDiminishingStock Then
                    If ProductDetails.PostingMethod = Core.Enumerations.InventoryPostByMethod.ProductGroup Then
                        Return ProductDetails.Group.CostOfServiceControl
                    Else
                        Return Me.LocationDetails.CostOfServiceControl
                    End If
                Else
                    Return Core.DetailInfoCache.GetCache.GetObject(Of GeneralLedger.AccountDetailInfo)(0)
                End If

            End Get
        End Property
#End Region


#End Region

#Region "Factory"


        ''' <summary>
        ''' Private so instances come only from the data portal or the factory below.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Builds an offset from the reader's current row through the data portal, which runs the
        ''' Child_Fetch below.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ServiceOffset
            Return DataPortal.FetchChild(Of ServiceOffset)(edr)
        End Function

        ''' <summary>
        ''' Builds an offset in memory without a product, so AccrualUnitValue stays 0 and
        ''' AccrualAmount works out to 0.
        ''' </summary>
        Friend Shared Function GetObject(ByVal TransactionId As Integer, ByVal Quantity As Decimal, ByVal Amount As Decimal) As ServiceOffset
            Return New ServiceOffset(TransactionId, Quantity, Amount)
        End Function

        Private Sub New(ByVal TransactionId As Integer, ByVal Quantity As Decimal, ByVal Amount As Decimal)
            MyBase.LoadProperty(_IdProperty, Me.GetNextId)
            MyBase.LoadProperty(_TransactionIdProperty, TransactionId)
            MyBase.LoadProperty(_QuantityProperty, Quantity)
            MyBase.LoadProperty(_AmountProperty, Amount)
            ' Marks the object as existing and unchanged, so it is not treated as a new item.
            Me.MarkOld()
        End Sub


#End Region

#Region "Data Access"

        ''' <summary>
        ''' Loads one row. Quantity is the outstanding quantity, and Amount is the per-unit net
        ''' value times that quantity.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                MyBase.LoadProperty(_IdProperty, Me.GetNextId)
                MyBase.LoadProperty(_TransactionIdProperty, .GetInteger("TransactionId"))

                'check to see if we have a balancing transaction
                MyBase.LoadProperty(_QuantityProperty, .GetDecimal("Outstanding"))
                ' Example: debit 100, credit 0, quantity 4, outstanding 3 gives 100 / 4 * 3 = 75.
                ' When nothing is outstanding, Amount and Product stay 0.
                If .GetDecimal("Outstanding") <> 0 Then
                    MyBase.LoadProperty(_AmountProperty, (((.GetDecimal("Debit") - .GetDecimal("Credit")) / .GetDecimal("Quantity")) * .GetDecimal("Outstanding")))
                    MyBase.LoadProperty(_ProductProperty, .GetInteger("ProductId"))
                End If

                ' Accrual values and location are only loaded when a product was loaded; otherwise
                ' they keep their defaults and AccrualAmount only works from Amount and Quantity.
                If Me.Product <> 0 Then
                    MyBase.LoadProperty(_AccrualUnitValueProperty, .GetDecimal("AccrualUnitValue"))
                    MyBase.LoadProperty(_MaximumAccrualValueProperty, .GetNullableDecimal("MaximumAccrualValue"))
                    MyBase.LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                End If
            End With
        End Sub

#End Region

    End Class


End Namespace
