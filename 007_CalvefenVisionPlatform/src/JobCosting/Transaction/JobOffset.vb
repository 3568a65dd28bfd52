' Represents one outstanding job cost line that a sales invoice can offset. It is built either
' from a data reader row or from a transaction id, quantity and amount. The list class reads rows
' through GetObject and Child_Fetch, which turn the outstanding quantity and its share of the net
' debit into Quantity and Amount. Product, location and accrual limits are loaded only when
' present. AccrualAmount rounds the unit accrual times quantity to the base currency's decimals
' and caps it. AccrualControl and ClosingInventoryControl pick their ledger accounts from the
' product group or from the location.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace JobCosting.Transaction

    <Serializable()> _
    Public Class JobOffset
        Inherits CalvefenBusinessBase(Of JobOffset)
        Implements Core.Transaction.IJobOffset
#Region " Business Methods "

        ''' <summary>
        ''' Both construction paths fill Id from GetNextId rather than from a column, so it
        ''' identifies the instance within the list, not a stored record.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Private Shared ReadOnly _AmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Amount)
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.TransactionId)
        Private Shared ReadOnly _LocationProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Location)
        Private Shared ReadOnly _ProductProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Product)
        Private Shared ReadOnly _MaximumAccrualValueProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.MaximumAccrualValue, 0)
        Private Shared ReadOnly _AccrualUnitValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.AccrualUnitValue)

        Public Overrides ReadOnly Property Id As Integer Implements Core.Transaction.IJobOffset.Id
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Public Property Quantity() As Decimal Implements Core.Transaction.IJobOffset.Quantity
            Get
                Return GetProperty(_QuantityProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_QuantityProperty, value)
            End Set
        End Property
        Public ReadOnly Property Amount() As Decimal
            Get
                Return GetProperty(_AmountProperty)
            End Get
        End Property
        Public ReadOnly Property TransactionId() As Int32 Implements Core.Transaction.IJobOffset.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property
        ''' <summary>
        ''' Supplies the Decimals used to round AccrualAmount; it is read from the user default
        ''' manager on each call, not stored with the object.
        ''' </summary>
        Public ReadOnly Property BaseCurrencyDetails() As CurrencyDetailInfo
            Get
                Return UserDefaultManager.GetManager.CM.Currency
            End Get
        End Property
        Public ReadOnly Property Location() As Int32
            Get
                Return GetProperty(_LocationProperty)
            End Get
        End Property
        ''' <summary>
        ''' Product stays 0 when the row had no outstanding quantity or the object came from the
        ''' three-argument GetObject, and a 0 here also stops Child_Fetch from loading the accrual
        ''' fields and location.
        ''' </summary>
        Private ReadOnly Property Product() As Int32
            Get
                Return GetProperty(_ProductProperty)
            End Get
        End Property
        Public ReadOnly Property MaximumAccrualValue() As Decimal?
            Get
                Return GetProperty(_MaximumAccrualValueProperty)
            End Get
        End Property
        Friend ReadOnly Property AccrualUnitValue() As Decimal
            Get
                Return GetProperty(_AccrualUnitValueProperty)
            End Get
        End Property
        ''' <summary>
        ''' A zero Amount means nothing to accrue, so 0 is returned without rounding. Otherwise the
        ''' unit accrual times Quantity is rounded to the base currency decimals, away from zero,
        ''' and compared by absolute value with the maximum. A missing maximum counts as
        ''' Decimal.MaxValue, so no cap applies.
        ''' </summary>
        Friend ReadOnly Property AccrualAmount() As Decimal
            Get
                If Me.Amount = 0 Then
                    Return 0
                Else
                    ' For example, unit 1.125 times quantity 3 is 3.375, which rounds to 3.38 with
                    ' two decimals. With a maximum of 3, the maximum is returned as stored,
                    ' keeping its own sign. With no maximum, 3.38 is returned.
                    If Math.Abs(Decimal.Round(Me.AccrualUnitValue * Me.Quantity, Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)) > Math.Abs(Me.MaximumAccrualValue.GetValueOrDefault(Decimal.MaxValue)) Then
                        Return Me.MaximumAccrualValue.Value
                    Else
                        Return Decimal.Round(Me.AccrualUnitValue * Me.Quantity, Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                    End If
                End If
            End Get
        End Property
        Friend ReadOnly Property LocationDetails() As Inventory.LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of Inventory.LocationDetailInfo)(Me.Location)
            End Get
        End Property
        Private ReadOnly Property ProductDetails() As Inventory.ProductDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(Me.Product)
            End Get
        End Property
        ''' <summary>
        ''' Only a valid product with diminishing stock gets a real control account: the product
        ''' group's when posting by product group, otherwise the location's. Any other case falls
        ''' back to the cached account with key 0.
        ''' </summary>
        Friend ReadOnly Property AccrualControl() As GeneralLedger.AccountDetailInfo
            Get
                If (Me.ProductDetails.IsValid AndAlso Me.ProductDetails.IsDiminishingStock) Then
                    If Me.ProductDetails.PostingMethod = Core.Enumerations.InventoryPostByMethod.ProductGroup Then
                        Return Me.ProductDetails.Group.JobAccrualControl
                    Else
                        Return Me.LocationDetails.JobAccrualControl
                    End If
                Else
                    Return DetailInfoCache.GetCache.GetObject(Of GeneralLedger.AccountDetailInfo)(0)
                End If
            End Get
        End Property
        ''' <summary>
        ''' This property uses the same conditions as AccrualControl but returns the cost-of-job
        ''' accounts, so both accounts come from the same source, group or location, for a given
        ''' product.
        ''' </summary>
        Friend ReadOnly Property ClosingInventoryControl() As GeneralLedger.AccountDetailInfo
            Get
                If (Me.ProductDetails.IsValid AndAlso Me.ProductDetails.IsDiminishingStock) Then
                    If Me.ProductDetails.PostingMethod = Core.Enumerations.InventoryPostByMethod.ProductGroup Then
                        Return Me.ProductDetails.Group.CostOfJobControl
                    Else
                        Return Me.LocationDetails.CostOfJobControl
                    End If
                Else
                    Return DetailInfoCache.GetCache.GetObject(Of GeneralLedger.AccountDetailInfo)(0)
                End If
            End Get
        End Property
#End Region

#Region " Constructors "


        Private Sub New()
        End Sub

        ''' <summary>
        ''' Runs the data portal child fetch, which lands in Child_Fetch with the reader positioned
        ''' on the current row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As JobOffset
            Return DataPortal.FetchChild(Of JobOffset)(edr)
        End Function

        Friend Shared Function GetObject(ByVal TransactionId As Int32, ByVal Quantity As Decimal, ByVal Amount As Decimal) As JobOffset
            Return New JobOffset(TransactionId, Quantity, Amount)
        End Function

        ''' <summary>
        ''' Only Id, TransactionId, Quantity and Amount are set here, so Product, Location and the
        ''' accrual values keep their defaults and AccrualAmount works with a zero unit value.
        ''' </summary>
        Private Sub New(ByVal TransactionId As Int32, ByVal Quantity As Decimal, ByVal Amount As Decimal)

            LoadProperty(_IdProperty, GetNextId) 'arbitrary key
            LoadProperty(_TransactionIdProperty, TransactionId)
            LoadProperty(_QuantityProperty, Quantity)
            LoadProperty(_AmountProperty, Amount)

            ' MarkOld clears the new flag so the object counts as existing data rather than
            ' something to insert.
            Me.MarkOld()
        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, GetNextId) 'arbitrary key
                LoadProperty(_TransactionIdProperty, .GetInteger("TransactionId"))
                LoadProperty(_QuantityProperty, .GetDecimal("Outstanding"))
                ' Amount and Product are loaded only for rows with an outstanding quantity, so
                ' fully offset rows keep Amount and Product at 0.
                If .GetDecimal("Outstanding") <> 0 Then
                    ' Amount is the per-unit net value scaled to what is still outstanding. For
                    ' example, Debit 100, Credit 0, Quantity 4 and Outstanding 1 give (100 - 0) /
                    ' 4 * 1 = 25.
                    LoadProperty(_AmountProperty, ((.GetDecimal("Debit") - .GetDecimal("Credit")) / .GetDecimal("Quantity")) * .GetDecimal("Outstanding"))
                    LoadProperty(_ProductProperty, .GetInteger("ProductId"))
                End If
                ' Accrual unit value, maximum and location are read only when a product was
                ' loaded; the maximum may be null, which leaves AccrualAmount uncapped.
                If Me.Product <> 0 Then
                    LoadProperty(_AccrualUnitValueProperty, .GetDecimal("AccrualUnitValue"))
                    LoadProperty(_MaximumAccrualValueProperty, .GetNullableDecimal("MaximumAccrualValue"))
                    LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                End If
            End With
            ' Clearing the ByVal parameter affects only this local copy; the caller's Using block
            ' still owns and disposes the reader.
            edr = Nothing
        End Sub
#End Region

#Region " Data Access "
        Protected Overrides Sub DataPortal_Create()
            Throw New NotImplementedException
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of JobOffset, Int32))
            Throw New NotImplementedException
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            Throw New NotImplementedException
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            Throw New NotImplementedException
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of JobOffset, Int32))
            Throw New NotImplementedException
        End Sub

        Private Sub DoInsertUpdate()
            Throw New NotImplementedException
        End Sub

#End Region

    End Class
End Namespace
