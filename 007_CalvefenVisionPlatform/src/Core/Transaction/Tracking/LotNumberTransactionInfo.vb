Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports System.Linq.Expressions
Imports System.ComponentModel
Imports Csla

Namespace Core.Transaction.Tracking
    ''' <summary>
    ''' Holds one lot, with its quantity and use-by date, on a tracked transaction line. Its rules
    ''' only apply once it sits in a LotNumberTransactionInfoList that has a root parent.
    ''' </summary>
    <Serializable()> _
    Public Class LotNumberTransactionInfo
        Inherits CalvefenGeneralBusinessBase(Of LotNumberTransactionInfo)


#Region " Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return MyBase.GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _SourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceId)

        ''' <summary>
        ''' Loads the ID and possibly the serial number ID
        ''' that was used at here
        ''' </summary>
        ''' <remarks>Not all sources will have a secondary ID. For such cases you will get a zero value</remarks>
        Public ReadOnly Property SourceId() As Integer
            Get
                Return MyBase.GetProperty(_SourceIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _LotNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LotNumber)
        <Required()> <StringLength(30)> Public Property LotNumber() As String
            Get
                Return MyBase.GetProperty(_LotNumberProperty)
            End Get
            Set(ByVal value As String)
                MyBase.SetProperty(_LotNumberProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of Enumerations.TransactionType) = RegisterProperty(Of Enumerations.TransactionType)(Function(c) c.TransactionType)
        ''' <summary>
        '''There are 2 possibilities exist for source
        ''' <para>
        '''    a) <em>TransactionType.None</em> - When it's getting the data from the database even serial number id also loading 
        ''' </para>
        ''' <para>
        '''    b) The current Transaction Type - Current Transaction Type
        ''' </para>
        ''' </summary>
        Public ReadOnly Property TransactionType() As Enumerations.TransactionType
            Get
                Return MyBase.GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _UseByDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.UseByDate)
        Public Property UseByDate() As Date?
            Get
                Return MyBase.GetProperty(_UseByDateProperty)
            End Get
            Set(ByVal value As Date?)
                MyBase.SetProperty(_UseByDateProperty, value)
            End Set
        End Property

        Friend Shared _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        <PositiveRange()> Public Property Quantity() As Decimal
            Get
                Return MyBase.GetProperty(_QuantityProperty)
            End Get
            Set(ByVal value As Decimal)
                MyBase.SetProperty(_QuantityProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IsSavedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsSaved)
        ''' <summary>
        ''' Returns a flag which indicates if this is a record that is only transacted in
        ''' the current transaction or one that was used in a previous transaction
        ''' </summary>
        Public ReadOnly Property IsSaved() As Boolean
            Get
                Return MyBase.GetProperty(_IsSavedProperty)
            End Get
        End Property

#End Region

#Region " Rules "
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(AddressOf ValidUseByDate, _UseByDateProperty)
            ' Two rules check the quantity: the serial count and the value itself.
            ValidationRules.AddRule(AddressOf ValidSerialNumberCount, LotNumberTransactionInfo._QuantityProperty)
            ValidationRules.AddRule(AddressOf ValidQuantity, LotNumberTransactionInfo._QuantityProperty)
            ValidationRules.AddRule(AddressOf PreventDuplicateLotNumbers, _LotNumberProperty)
            ' A change to the use-by date re-runs the lot number rules, because the duplicate
            ' check compares use-by dates as well as lot numbers.
            ValidationRules.AddDependentProperty(_UseByDateProperty, _LotNumberProperty)
        End Sub

        Private Shared Function ValidUseByDate(ByVal target As LotNumberTransactionInfo, ByVal e As Csla.Validation.RuleArgs) As Boolean

            'We will enable all lot number validations if and only if
            'this transaction line is a lot numbered item
            Dim transactionLot = TryCast(target.Parent, LotNumberTransactionInfoList)
            ' A lot that is not in a list, or whose list has no root parent, is never checked.
            If transactionLot Is Nothing Then
                Return True
            ElseIf transactionLot.RootParent Is Nothing Then
                Return True
            End If
            ' The tracking line is cast directly, so it must implement IProductDetail or the cast
            ' throws.
            Dim tracking = CType(transactionLot.RootParent.TrackingTransactionLine, IProductDetail)
            If tracking.ProductDetails.LotUseByDateReqd() Then
                If Not target.UseByDate.HasValue Then
                    e.Severity = Csla.Validation.RuleSeverity.Error
                    e.Description = "Use by date is required"
                    Return False
                ElseIf target.UseByDate.HasValue AndAlso target.UseByDate.Value < transactionLot.RootParent.SystemDate Then
                    e.Severity = Csla.Validation.RuleSeverity.Warning
                    e.Description = "Use by date has expired"
                    Return False
                Else
                    Return True
                End If
            Else
                Return True
            End If

        End Function

        Private Shared Function ValidSerialNumberCount(ByVal target As LotNumberTransactionInfo, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim lotNumberList = TryCast(target.Parent, LotNumberTransactionInfoList)
            If lotNumberList Is Nothing Then Return True
            Dim tracking = lotNumberList.RootParent

            If tracking Is Nothing OrElse tracking.TrackingType <> Core.Tracking.TrackingCommon.TrackingType.SerialAndLot Then Return True

            Dim containsSerialNumberQuantity = (From serialNumber In tracking.SerialNumbers
                                            Where serialNumber.LotNumberId.Equals(target.Id)).Count()

            ' For serial-and-lot tracking, the number of serial numbers pointing at this lot's Id
            ' must equal the quantity. A quantity of 3 needs exactly 3 serials, and a fractional
            ' quantity such as 2.5 can never match.
            If containsSerialNumberQuantity <> target.Quantity Then
                e.Description = "Invalid quantity of assigned serial numbers"
                Return False
            Else
                Return True
            End If
        End Function

        Private Shared Function ValidQuantity(ByVal target As LotNumberTransactionInfo, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim lotNumbers = TryCast(target.Parent, LotNumberTransactionInfoList)
            ' A zero quantity is accepted only on stocktake lines. It is also accepted when the
            ' lot has no parent list or the list has no root parent.
            If lotNumbers IsNot Nothing AndAlso target.Quantity = Decimal.Zero Then
                Dim tracking = lotNumbers.RootParent
                If tracking IsNot Nothing AndAlso tracking.TrackingTransactionLine.TransactionType <> Enumerations.TransactionType.Stocktake Then
                    e.Description = "Quantity must be greater than zero"
                    Return False
                End If
            End If

            ' Also if the tracking is serial and lot then we must get whole numbers only
            If lotNumbers IsNot Nothing Then
                Dim tracking = lotNumbers.RootParent
                If tracking IsNot Nothing AndAlso tracking.TrackingType() = Core.Tracking.TrackingCommon.TrackingType.SerialAndLot Then
                    ' The quantity must be whole, for example 2.5 truncates to 2 and fails, while
                    ' 3.0 passes.
                    If Decimal.Truncate(target.Quantity) <> target.Quantity Then
                        e.Description = "Quantity must be a whole number"
                        Return False
                    End If
                End If
            End If

            Return True
        End Function

        Private Shared Function PreventDuplicateLotNumbers(ByVal target As LotNumberTransactionInfo, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim lotNumbers = TryCast(target.Parent, LotNumberTransactionInfoList)
            If lotNumbers IsNot Nothing Then
                e.Description = "Duplicate lot numbers cannot be created in a transaction single line"
                ' A lot counts as a duplicate when another entry has the same lot number, compared
                ' case-insensitively under the current culture, and the same use-by date. A
                ' missing date is treated as Date.MinValue, so two undated lots with the same
                ' number clash. Entries are told apart by Id, so Ids must be unique within the
                ' list.
                Return Not (From o In lotNumbers
                            Where _
                                o.LotNumber.Equals(target.LotNumber, StringComparison.CurrentCultureIgnoreCase) AndAlso _
                                o.UseByDate.GetValueOrDefault(Date.MinValue) = target.UseByDate.GetValueOrDefault(Date.MinValue) AndAlso _
                                o.Id <> target.Id).Any
            Else
                Return True
            End If
        End Function

#End Region

#Region " Constructors "
        Private Sub New()
            ' Prevents use of factory methods until child saves
            Me.DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' When fromSource is true, the row comes from a source transaction and gets a running Id.
        ''' Otherwise the saved Id is kept.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As Data.ExtendedSafeDataReader, ByVal fromSource As Boolean) As LotNumberTransactionInfo
            Return DataPortal.FetchChild(Of LotNumberTransactionInfo)(edr, fromSource)
        End Function

        ''' <summary>
        ''' Re-create child from existing lot number and quantity
        ''' </summary>
        ''' <param name="lotNumber"></param>
        ''' <param name="quantity"></param>
        Friend Shared Function GetObject(ByVal lotNumber As String, ByVal useByDate As Date?, ByVal quantity As Decimal) As LotNumberTransactionInfo
            Return DataPortal.FetchChild(Of LotNumberTransactionInfo)(lotNumber, useByDate, quantity)
        End Function

        Friend Shared Function NewObject() As LotNumberTransactionInfo
            Return Csla.DataPortal.CreateChild(Of LotNumberTransactionInfo)()
        End Function

        ''' <summary>
        ''' Creates new child object by copying details of supplied existing child
        ''' </summary>
        Friend Shared Function GetObject(ByVal lotNumberInfo As LotNumberTransactionInfo) As LotNumberTransactionInfo
            Return DataPortal.FetchChild(Of LotNumberTransactionInfo)(lotNumberInfo)
        End Function


#End Region

#Region " Data Access "
        Private Sub Child_Fetch(ByVal lotNumber As String, ByVal useByDate As Date?, ByVal quantity As Decimal)
            MyBase.LoadProperty(_IdProperty, GetNextId())
            MyBase.LoadProperty(_LotNumberProperty, lotNumber)
            MyBase.LoadProperty(_UseByDateProperty, useByDate)
            MyBase.LoadProperty(_QuantityProperty, quantity)
            ' This calls the base Child_Create rather than this class's own, so the supplied
            ' use-by date and quantity are not reset to the defaults.
            MyBase.Child_Create()
        End Sub

        ''' <param name="fromSource"></param>
        ''' <remarks>
        ''' Due to a rewrite of the data store the old data store was populated in the manner, when a lot number record 
        ''' allocated twice, it would create another lot number entry for the line item
        ''' We need to make sure that the old data is populated the same way.
        ''' For that, none of the data populated here should carry the actual record ID from the DB, but should have a running ID.
        ''' </remarks>
        Private Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader, ByVal fromSource As Boolean)
            With edr
                If fromSource Then
                    ' This is a detail from source so lot number ID should be a running one *(explained above)*
                    MyBase.LoadProperty(_IdProperty, GetNextId())
                    MyBase.LoadProperty(_SourceIdProperty, .GetInteger("LotNumberId"))
                Else
                    ' This is a saved transaction detail so lot number ID should be its saved value
                    MyBase.LoadProperty(_IdProperty, .GetInteger("LotNumberId"))
                    ' Source Id is the serial number ID which is used for a given transaction
                    MyBase.LoadProperty(_SourceIdProperty, .GetInteger("SourceId"))
                End If
                MyBase.LoadProperty(_LotNumberProperty, .GetString("LotNumber"))
                MyBase.LoadProperty(_UseByDateProperty, .GetNullableDateTime("UseByDate"))
                ' The sign of the stored quantity is dropped so the value passes the
                ' positive-range rule. For example, -5 loads as 5.
                MyBase.LoadProperty(_QuantityProperty, Math.Abs(.GetDecimal("Quantity")))
                MyBase.LoadProperty(_IsSavedProperty, .GetBoolean("IsSaved"))
                MyBase.LoadProperty(_TransactionTypeProperty, .GetEnum(Of Enumerations.TransactionType)("TransactionTypeId"))
            End With
        End Sub

        ''' <summary>
        ''' A new lot starts with quantity 1 and no use-by date. The lot number is left unset, so
        ''' the required rule applies until one is entered.
        ''' </summary>
        Private Sub Child_Create()
            MyBase.LoadProperty(_IdProperty, GetNextId())
            MyBase.LoadProperty(_UseByDateProperty, Nothing)
            MyBase.LoadProperty(_QuantityProperty, 1)
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' The copy gets a fresh running Id but keeps IsSaved. SourceId and TransactionType are not
        ''' copied and keep their defaults.
        ''' </summary>
        Private Sub Child_Fetch(ByVal lotNumberInfo As LotNumberTransactionInfo)
            MyBase.LoadProperty(_IdProperty, GetNextId())
            MyBase.LoadProperty(_LotNumberProperty, lotNumberInfo.LotNumber)
            MyBase.LoadProperty(_QuantityProperty, lotNumberInfo.Quantity)
            MyBase.LoadProperty(_UseByDateProperty, lotNumberInfo.UseByDate)
            MyBase.LoadProperty(_IsSavedProperty, lotNumberInfo.IsSaved)
        End Sub

#End Region

        ''' <summary>
        ''' Updates the Id with the given new Id
        ''' This is mainly used for avoid placeholder row IDs are conflicting with newly created lot rows
        ''' </summary>
        ''' <param name="newId">New Id to be replaced</param>
        Friend Sub UpdateId(ByVal newId As Integer)
            ' LoadProperty sets the Id without running rules or marking the object dirty. Serial
            ' numbers are matched to this lot by Id, so changing it changes which serials count
            ' toward the quantity.
            MyBase.LoadProperty(_IdProperty, newId)
        End Sub

    End Class

End Namespace
