Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Authorisation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Extensions

Namespace Service.Transaction
    <Serializable()>
    Public NotInheritable Class ServiceJournalLineList
        Inherits CalvefenBusinessListBase(Of ServiceJournalLineList, ServiceJournalLine)
        Implements IServiceJournalTransactionLineList


        ''' <summary>
        ''' The lines collection is an unordered collection
        ''' the SortedBindingList does not handle a refresh all correctly
        ''' due to the unordered nature of the collection 
        ''' for that reason all remaining lines are marked as dirty
        ''' </summary>
        ''' <param name="index"></param>
        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            MyBase.RemoveItem(index)
            Me.ToList.ForEach(Sub(obj)
                                  If obj.IsDirty = False Then
                                      DirectCast(obj, ITransactionLine).MarkAsDirty()
                                  End If
                              End Sub)
        End Sub

        ''' <summary>
        ''' in case the item is inserted outside of the addNewHandler
        '''(through a cancelnew or insert) ensure that all the other lines are marked as dirty 
        ''' </summary>
        ''' <param name="index"></param>
        ''' <param name="item"></param>
        ''' <remarks>http://msdn.microsoft.com/en-us/library/ms404330.aspx</remarks>
        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As ServiceJournalLine)
            MyBase.InsertItem(index, item)
            ' The check is skipped while list change events are off. Child_Fetch turns them off,
            ' so lines loaded from the database are not marked dirty.
            If Me.RaiseListChangedEvents Then
                Me.ToList.ForEach(Sub(obj)
                                      If obj.IsDirty = False Then
                                          DirectCast(obj, ITransactionLine).MarkAsDirty()
                                      End If
                                  End Sub)
            End If
        End Sub

        Protected Overrides Function AddNewCore() As Object
            Dim NewLine = ServiceJournalLine.NewObject
            ' The previous line is captured before Add. When RootParent.Lines is this list, the
            ' new line cannot then be taken as its own predecessor.
            Dim PreviousLine As ServiceJournalLine = TryCast(Me.RootParent.Lines.LastOrDefault, ServiceJournalLine)
            Me.Add(NewLine)
            UpdateNewLineBatchValues(NewLine, PreviousLine)
            ' Validation runs after the batch values are copied, so the rules see the copied
            ' description, reference and date.
            NewLine.RunLineValidationRefreshRules()
            Return NewLine
        End Function


        Private Sub UpdateNewLineBatchValues(ByVal NewLine As ServiceJournalLine, ByVal previousLine As ServiceJournalLine)
            Dim Parent As ServiceJournal = TryCast(Me.RootParent, ServiceJournal)
            ' Nothing is copied for the first line, or when the root is not a ServiceJournal.
            If Parent IsNot Nothing AndAlso previousLine IsNot Nothing Then
                If Parent.CopyPreviousLinesDescription Then
                    NewLine.Description = previousLine.Description
                End If
                If Parent.CopyPreviousLinesReference Then
                    NewLine.Reference = previousLine.Reference
                End If
                If Parent.CopyPreviousLinesDate Then
                    NewLine.TransactionDate = previousLine.TransactionDate
                End If
                ' This runs after the reference copy, so when both options are set the incremented
                ' reference replaces the copied one.
                If Parent.IncrementReference Then
                    NewLine.Reference = IncrementReference(previousLine.Reference)
                End If
            End If
        End Sub

        Private Shared Function IncrementReference(ByVal Reference As String) As String
            Return Commands.CommonCommands.IncrementReferenceNumber(Reference)
        End Function

        Friend Function ContainsDeleted() As Boolean

            ' Only items that already existed in the database count. Lines added and then removed
            ' before saving have nothing to delete.
            For Each child In DeletedList
                If child.IsNew = False Then
                    Return True
                End If
            Next

            Return False

        End Function

#Region "DataPortal Methods"


        Private Sub New()
            'do not allow to new without the factory methods
        End Sub

        Friend Shared Function NewList() As ServiceJournalLineList
            Return DataPortal.CreateChild(Of ServiceJournalLineList)()
        End Function

        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As ServiceJournalLineList
            Return DataPortal.FetchChild(Of ServiceJournalLineList)(edr)
        End Function

        Private Overloads Sub Child_Create()
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            ' Events are switched off so that InsertItem does not mark every fetched line dirty.
            ' The Finally block turns them back on even if reading fails.
            Me.RaiseListChangedEvents = False
            Try
                With edr
                    Do While .Read
                        Me.Add(ServiceJournalLine.GetObject(edr))
                    Loop
                End With
            Finally
                Me.RaiseListChangedEvents = True
            End Try
        End Sub

#End Region

        Public ReadOnly Property RootParent As IServiceJournalTransaction Implements IServiceJournalTransactionLineList.RootParent
            Get
                Return DirectCast(Parent, IServiceJournalTransaction)
            End Get
        End Property
    End Class

    <Serializable()>
    Public NotInheritable Class ServiceOffsetLine
        Inherits TransactionOffset(Of ServiceOffsetLine)
        Implements IServiceRequestOffset

        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Private Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Location)
        Private Shared ReadOnly _ProductProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Product)
        Private Shared ReadOnly _MaximumAccrualValueProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.MaximumAccrualValue)
        Private Shared ReadOnly _AccrualUnitValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.AccrualUnitValue)

#Region "Properties"

        Public Overrides ReadOnly Property CurrencyDetails As Common.CurrencyDetailInfo
            Get
                Return BaseCurrencyDetails
            End Get
        End Property

        Protected Overrides ReadOnly Property PartyType As PartyType
            Get
                Return PartyType.Customer
            End Get
        End Property

        Public ReadOnly Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        Public ReadOnly Property Location() As Integer
            Get
                Return GetProperty(_LocationProperty)
            End Get
        End Property


        Private ReadOnly Property Product() As Integer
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
        ''' test for max accrual limit
        ''' </summary>
        Friend ReadOnly Property AccrualAmount As Decimal
            Get
                ' An offset with a zero Amount accrues nothing, whatever its unit value or
                ' quantity.
                If Amount <> 0 Then
                    ' A missing maximum becomes Decimal.MaxValue, so the amount is never capped.
                    ' Both sides are compared as absolute values. For example, unit value 2.50
                    ' times quantity 12 gives 30.00; with a maximum of 25 the maximum is returned,
                    ' and with no maximum 30.00 is returned.
                    If Math.Abs(Decimal.Round(AccrualUnitValue * CType(Me, IServiceRequestOffset).Quantity, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)) > Math.Abs(MaximumAccrualValue.GetValueOrDefault(Decimal.MaxValue)) Then
                        Return MaximumAccrualValue.Value
                    Else
                        Return Decimal.Round(AccrualUnitValue * CType(Me, IServiceRequestOffset).Quantity, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                    End If
                End If
                Return 0
            End Get
        End Property

        Friend ReadOnly Property LocationDetails As LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Location)
            End Get
        End Property

        Private ReadOnly Property ProductDetails As ProductDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Product)
            End Get
        End Property


        Friend ReadOnly Property AccrualControl() As GeneralLedger.AccountDetailInfo
            Get
                ' Only diminishing-stock products use the group or location accrual account.
                ' Products posted by group use the product group's account; all others use the
                ' location's account.
                If ProductDetails.IsValid AndAlso ProductDetails.IsDiminishingStock Then
                    If ProductDetails.PostingMethod = InventoryPostByMethod.ProductGroup Then
                        Return ProductDetails.Group.ServiceAccrualControl
                    End If
                    Return LocationDetails.ServiceAccrualControl
                End If
                ' For any other product, the account with id 0 is taken from the cache.
                Return DetailInfoCache.GetCache.GetObject(Of GeneralLedger.AccountDetailInfo)(0)
            End Get
        End Property

        Friend ReadOnly Property ClosingInventoryControl() As GeneralLedger.AccountDetailInfo
            Get
                ' This uses the same selection as AccrualControl, but with the cost of service
                ' accounts.
                If ProductDetails.IsValid AndAlso ProductDetails.IsDiminishingStock Then
                    If ProductDetails.PostingMethod = InventoryPostByMethod.ProductGroup Then
                        Return ProductDetails.Group.CostOfServiceControl
                    End If
                    Return LocationDetails.CostOfServiceControl
                End If
                Return DetailInfoCache.GetCache.GetObject(Of GeneralLedger.AccountDetailInfo)(0)
            End Get
        End Property

        Private ReadOnly Property IServiceRequestOffset_Id As Integer Implements IServiceRequestOffset.Id
            Get
                Return MyBase.Id
            End Get
        End Property

        Private Property IServiceRequestOffset_Quantity As Decimal Implements IServiceRequestOffset.Quantity
            Get
                ' This is the quantity in proportion to the amount applied. For example, Quantity
                ' 10, Total 200 and Amount 50 give 200 / 50 = 4, then 10 / 4 = 2.5. The result is
                ' truncated to 10 decimal places.
                Return Quantity _
                    .SafeDivide(Total _
                    .SafeDivide(Amount)) _
                    .PrecisionTruncate(10)
            End Get
            Set(ByVal value As Decimal)

            End Set
        End Property

        Private ReadOnly Property IServiceRequestOffset_TransactionId As Integer Implements IServiceRequestOffset.TransactionId
            Get
                Return TransactionId
            End Get
        End Property

#End Region

#Region "Construction"

        Private Sub New()

        End Sub

        Friend Shared Function GetObject(edr As ExtendedSafeDataReader, ServiceRequestId As Integer) As ServiceOffsetLine
            Return DataPortal.FetchChild(Of ServiceOffsetLine)(edr, ServiceRequestId)
        End Function

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, ServiceRequestId As Integer)
            Me.OnFetch(edr)
        End Sub

#End Region

        Private Sub Child_Insert(ByVal parent As ServiceJournalLine)
            Me.OnInsertUpdate(parent)
        End Sub

        Private Sub Child_Update(ByVal parent As ServiceJournalLine)
            Me.OnInsertUpdate(parent)
        End Sub

#Region "Data Access"

        ''' <summary>
        ''' called after the transaction base has loaded the common properties
        ''' </summary>
        ''' <param name="edr">a reader object that is not closed until after this step is completed</param>
        ''' <remarks>the common properties are read directly from the reader</remarks>
        Private Overloads Sub OnFetch(ByVal edr As ExtendedSafeDataReader)
            With edr

                MyBase.LoadProperty(_IdProperty, .GetInteger("ServiceJournalLineOffsetId"))
                MyBase.LoadProperty(_TransactionIdProperty, .GetInteger("TransactionId"))
                MyBase.LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionTypeId"))
                MyBase.LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                MyBase.LoadProperty(_TransactionNumberProperty, .GetString("Reference"))
                MyBase.LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
                ' Total is signed, so a credit-side transaction gives a negative Total.
                MyBase.LoadProperty(_TotalProperty, .GetDecimal("Debit") - .GetDecimal("Credit"))
                MyBase.LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                If .GetDecimal("Quantity") <> 0 Then
                    ' Outstanding is the unit value (Debit minus Credit, divided by Quantity)
                    ' times the Outstanding column, rounded to base currency decimals. For
                    ' example, Debit 300, Credit 0, Quantity 3 and Outstanding 2 give 100 * 2 =
                    ' 200.00. When Quantity is zero this is skipped and Outstanding keeps its
                    ' default.
                    MyBase.LoadProperty(_OutstandingProperty, Decimal.Round((.GetDecimal("Debit") - .GetDecimal("Credit")) / .GetDecimal("Quantity") * .GetDecimal("Outstanding"), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
                End If
                MyBase.LoadProperty(_SettlementDiscountProperty, 0D)
                MyBase.LoadProperty(_AmountProperty, .GetDecimal("Amount"))
                MyBase.LoadProperty(_SourceIdProperty, .GetInteger("SourceId"))
                'unposted fields are the same thing
                MyBase.LoadProperty(_AmountDueProperty, Me.Outstanding)
                'discount amount is initialised to 0 as multiple discounts
                MyBase.LoadProperty(_DiscountAmountProperty, 0D)

                'load the service properties
                LoadProperty(_ProductProperty, .GetInteger("ProductId"))
                ' The accrual unit value, maximum and location are only read when a product is
                ' set. Otherwise they stay at 0, Nothing and 0.
                If Product <> 0 Then
                    LoadProperty(_AccrualUnitValueProperty, .GetDecimal("AccrualUnitValue"))
                    LoadProperty(_MaximumAccrualValueProperty, .GetNullableDecimal("MaximumAccrualValue"))
                    LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                End If


                ' Posted offsets are loaded without running the Amount rules.
                If Not edr.GetBoolean("IsPosted") Then
                    ' triggers the conditional validation rule when loaded from database
                    MyBase.ValidationRules.CheckRules(_AmountProperty)
                End If

            End With
        End Sub

        Private Sub OnInsertUpdate(ByVal parent As ServiceJournalLine)

            Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[mergeServiceJournalLineOffset]"

                    With cmd
                        Dim oId As SqlClient.SqlParameter = .Parameters.AddWithValue("@ServiceJournalLineOffsetId", Id)
                        ' The id is sent in and read back, so the same procedure serves both
                        ' insert and update.
                        oId.Direction = ParameterDirection.InputOutput

                        'Inputs
                        .Parameters.AddWithValue("@ServiceJournalLineId", parent.Id)
                        .Parameters.AddWithValue("@Amount", Amount)
                        .Parameters.AddWithValue("@TransactionId", TransactionId)

                        .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")


                        .ExecuteNonQuery()

                        ' The returned id is only taken for a new offset. An existing offset keeps
                        ' the id it was loaded with.
                        If Me.IsNew Then
                            LoadProperty(_IdProperty, CInt(oId.Value))
                        End If
                    End With

                End Using

            End Using

        End Sub

#End Region

    End Class

    <Serializable()>
    Public NotInheritable Class ServiceOffsetLineList
        Inherits CalvefenBusinessListBase(Of ServiceOffsetLineList, ServiceOffsetLine)

        Private Sub New()
            ' require use of factory methods
        End Sub

#Region " Factory Methods "

        Friend Shared Function NewList() As ServiceOffsetLineList
            Return DataPortal.CreateChild(Of ServiceOffsetLineList)()
        End Function

        Friend Shared Function GetList(ByVal Id As Integer, ServiceRequestId As Integer) As ServiceOffsetLineList
            Return DataPortal.FetchChild(Of ServiceOffsetLineList)(Id, ServiceRequestId)
        End Function

        ''' <summary>
        ''' True when any offset is marked to be processed.
        ''' </summary>
        Friend ReadOnly Property OffsetsMarkedForProcess As Boolean
            Get
                Return Me.Any(Function(obj) obj.Process)
            End Get
        End Property

#End Region

#Region " Data Access "

        Private Overloads Sub Child_Fetch(Id As Integer, ServiceRequestId As Integer)
            ' Events are switched off while loading and turned back on in Finally, even if the
            ' procedure or reader fails.
            Me.RaiseListChangedEvents = False
            Try
                Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using cmd = ctx.Connection.CreateCommand
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "[sv].[getServiceJournalLineOffsets]"
                        cmd.Parameters.AddWithValue("@ServiceJournalLineId", Id)
                        cmd.Parameters.AddWithValue("@ServiceRequestId", ServiceRequestId)

                        ' Each row is turned into an offset while the reader is open. OnFetch
                        ' reads its columns directly from the current row.
                        Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                            With edr
                                Do While .Read
                                    Me.Add(ServiceOffsetLine.GetObject(edr, ServiceRequestId))
                                Loop
                            End With
                        End Using
                    End Using
                End Using
            Finally
                Me.RaiseListChangedEvents = True
            End Try

        End Sub


        Public Sub Child_Update(ByVal journal As ServiceJournal, ByVal line As ServiceJournalLine)

            ' Every offset is passed to UpdateChild with the journal line as its parent.
            ' ServiceOffsetLine needs that parent to supply @ServiceJournalLineId.
            Me.RaiseListChangedEvents = False
            Try
                Using enumerator = Me.GetEnumerator
                    Do While enumerator.MoveNext
                        DataPortal.UpdateChild(enumerator.Current, line)
                    Loop
                End Using
            Finally
                Me.RaiseListChangedEvents = True
            End Try

        End Sub

#End Region

    End Class


End Namespace
