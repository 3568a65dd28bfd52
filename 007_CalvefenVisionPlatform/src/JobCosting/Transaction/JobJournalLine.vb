Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Csla

Namespace JobCosting.Transaction

    <Serializable()>
    Public NotInheritable Class JobJournalLineList
        Inherits CalvefenBusinessListBase(Of JobJournalLineList, JobJournalLine)
        Implements IJobJournalTransactionLineList

#Region " Authorisation Rules "

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' Override this event to mark all other sibling line items as dirty when a child line is removed.
        ''' This was required to cascade an update / refresh of totals whe
        ''' </summary>
        ''' <param name="index"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
            Call Me.ToList().ForEach(Sub(obj)
                                         If Not obj.IsDirty Then DirectCast(obj, Core.Transaction.ITransactionLine).MarkAsDirty()
                                     End Sub)
        End Sub

        ''' <summary>
        ''' Override to mark all other line item as dirty when a new child line item is added.
        ''' </summary>
        Protected Overrides Sub InsertItem(index As Integer, item As JobJournalLine)
            MyBase.InsertItem(index, item)
            If RaiseListChangedEvents Then
                Call Me.ToList().ForEach(Sub(obj)
                                             If Not obj.IsDirty Then DirectCast(obj, Core.Transaction.ITransactionLine).MarkAsDirty()
                                         End Sub)
            End If
        End Sub

        ''' <summary>
        ''' Override the creation of a new line item to use default from line and batch.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object

            Dim NewLine As JobJournalLine = JobJournalLine.NewObject
            Dim PreviousLine As JobJournalLine = TryCast(Me.RootParent.Lines.LastOrDefault, JobJournalLine)

            MyBase.Add(NewLine)

            UpdateNewLineBatchValues(NewLine, PreviousLine)

            NewLine.RunLineValidationRefreshRules()

            Return NewLine

        End Function

        ''' <summary>
        ''' Update the initial defaults provided in the add new method.
        ''' </summary>
        Private Sub UpdateNewLineBatchValues(NewLine As JobJournalLine, previousLine As JobJournalLine)

            Dim Batch As JobJournal = TryCast(Me.RootParent, JobJournal)

            If Not Batch Is Nothing AndAlso Not previousLine Is Nothing Then

                If Batch.CopyPreviousLinesDescription Then NewLine.Description = previousLine.Description
                If Batch.CopyPreviousLinesReference Then NewLine.Reference = previousLine.Reference
                If Batch.CopyPreviousLinesDate Then NewLine.TransactionDate = previousLine.TransactionDate
                If Batch.IncrementReference Then NewLine.Reference = IncrementReference(previousLine.Reference)

            End If

        End Sub

        Private Shared Function IncrementReference(Reference As String) As String

            Return Platform.Commands.CommonCommands.IncrementReferenceNumber(Reference)

        End Function

        Friend Function ContainsDeleted() As Boolean
            For Each lineItem In MyBase.DeletedList
                If Not lineItem.IsNew Then
                    Return True
                End If
            Next
            Return False
        End Function

#End Region

#Region " Constructors "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function NewList() As JobJournalLineList
            Return DataPortal.CreateChild(Of JobJournalLineList)()
        End Function

        Friend Shared Function GetList(edr As ExtendedSafeDataReader) As JobJournalLineList
            Return DataPortal.FetchChild(Of JobJournalLineList)(edr)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Create()
            MyBase.Child_Create()
        End Sub


        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            Me.RaiseListChangedEvents = False
            Try
                With edr
                    Do While .Read
                        Me.Add(JobJournalLine.GetObject(edr))
                    Loop
                End With
            Finally
                Me.RaiseListChangedEvents = True
            End Try
        End Sub

        Public ReadOnly Property RootParent As IJobJournalTransaction Implements IJobJournalTransactionLineList.RootParent
            Get
                Return CType(Me.Parent, IJobJournalTransaction)
            End Get
        End Property

#End Region

    End Class

    <Serializable()>
    Public NotInheritable Class JobOffsetLine
        Inherits TransactionOffset(Of JobOffsetLine)
        Implements IJobOffset

#Region " Properties and Methods "

#Region " Interface Properties "

        Public Overrides ReadOnly Property CurrencyDetails As Common.CurrencyDetailInfo
            Get
                Return BaseCurrencyDetails
            End Get
        End Property

        Protected Overrides ReadOnly Property PartyType As PartyType
            Get
                Return Enumerations.PartyType.Customer
            End Get
        End Property

#End Region

#Region " Data Properties "

        Private Shared ReadOnly _QuantityProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Public ReadOnly Property Quantity As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        Private Shared ReadOnly _CostCentreProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostCentre)
        Public ReadOnly Property CostCentre As Integer
            Get
                Return GetProperty(_CostCentreProperty)
            End Get
        End Property

        Private Shared ReadOnly _StageProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Stage)
        Public ReadOnly Property Stage As Integer
            Get
                Return GetProperty(_StageProperty)
            End Get
        End Property

        Private Shared ReadOnly _LocationProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Location)
        Public ReadOnly Property Location As Integer
            Get
                Return GetProperty(_LocationProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Product)
        Private ReadOnly Property Product As Integer
            Get
                Return GetProperty(_ProductProperty)
            End Get
        End Property

        Private Shared ReadOnly _MaximumAccrualValueProperty As Csla.PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.MaximumAccrualValue)
        Public ReadOnly Property MaximumAccrualValue As Decimal?
            Get
                Return GetProperty(_MaximumAccrualValueProperty)
            End Get
        End Property

        Private Shared ReadOnly _AccrualUnitValueProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.AccrualUnitValue)
        Friend ReadOnly Property AccrualUnitValue As Decimal
            Get
                Return GetProperty(_AccrualUnitValueProperty)
            End Get
        End Property

#End Region

#Region " Calculation Methods "


        Friend ReadOnly Property AccrualAmount As Decimal
            Get
                If Me.Amount = 0 Then Return 0
                If Math.Abs(Math.Round(Me.AccrualUnitValue * CType(Me, IJobOffset).Quantity, Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)) > Math.Abs(Me.MaximumAccrualValue.GetValueOrDefault(Decimal.MaxValue)) Then
                    Return Me.MaximumAccrualValue.Value
                Else
                    Return Math.Round(Me.AccrualUnitValue * CType(Me, IJobOffset).Quantity, Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                End If
            End Get
        End Property

#End Region

#Region " Object References "

        Friend ReadOnly Property CostCentreDetail As Finance.CostCentreDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of Finance.CostCentreDetailInfo)(Me.CostCentre)
            End Get
        End Property


        Friend ReadOnly Property StageDetail As Inventory.StageDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of Inventory.StageDetailInfo)(Me.Stage)
            End Get
        End Property

        Friend ReadOnly Property LocationDetails As Inventory.LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of Inventory.LocationDetailInfo)(Me.Location)
            End Get
        End Property

        Private ReadOnly Property ProductDetails As Inventory.ProductDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of Inventory.ProductDetailInfo)(Me.Product)
            End Get
        End Property

        ''' <summary>
        ''' Get the job accrual control from the group or location. 
        ''' </summary>
        Friend ReadOnly Property AccrualControl As GeneralLedger.AccountDetailInfo
            Get
                If ProductDetails.IsValid AndAlso ProductDetails.IsDiminishingStock Then
                    If ProductDetails.PostingMethod = InventoryPostByMethod.ProductGroup Then
                        Return ProductDetails.Group.JobAccrualControl
                    Else
                        Return LocationDetails.JobAccrualControl
                    End If
                End If
                Return DetailInfoCache.GetCache().GetObject(Of GeneralLedger.AccountDetailInfo)(0)
            End Get
        End Property

        ''' <summary>
        ''' Get the oosting and / transaction control from the location or group.
        ''' </summary>
        Friend ReadOnly Property ClosingInventoryControl As GeneralLedger.AccountDetailInfo
            Get
                If ProductDetails.IsValid AndAlso ProductDetails.IsDiminishingStock Then
                    If ProductDetails.PostingMethod = InventoryPostByMethod.ProductGroup Then
                        Return ProductDetails.Group.CostOfJobControl
                    Else
                        Return LocationDetails.CostOfJobControl
                    End If
                End If
                Return DetailInfoCache.GetCache().GetObject(Of GeneralLedger.AccountDetailInfo)(0)
            End Get
        End Property

#End Region

        Private ReadOnly Property IJobOffset_Id As Integer Implements IJobOffset.Id
            Get
                Return MyBase.Id
            End Get
        End Property

        Private Property IJobOffset_Quantity As Decimal Implements IJobOffset.Quantity
            Get
                Return Me.Quantity.SafeDivide(MyBase.Total.SafeDivide(Me.Amount)).PrecisionTruncate(10)
            End Get
            Set(value As Decimal)

            End Set
        End Property

        Private ReadOnly Property IJobOffset_TransactionId As Integer Implements IJobOffset.TransactionId
            Get
                Return MyBase.TransactionId
            End Get
        End Property

#End Region

#Region " Constructors "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function GetObject(edr As ExtendedSafeDataReader, JobId As Integer) As JobOffsetLine
            Return DataPortal.FetchChild(Of JobOffsetLine)(edr, JobId)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, JobId As Integer)
            OnFetch(edr)
        End Sub

        Private Sub Child_Insert(parent As JobJournalLine)
            OnInsertUpdate(parent)
        End Sub

        Private Sub Child_Update(parent As JobJournalLine)
            OnInsertUpdate(parent)
        End Sub

        Private Sub OnFetch(edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("JobJournalLineOffsetId"))
                LoadProperty(_TransactionIdProperty, .GetInteger("TransactionId"))
                LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionTypeId"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_TransactionNumberProperty, .GetString("Reference"))
                LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
                LoadProperty(_TotalProperty, .GetDecimal("Debit") - .GetDecimal("Credit"))
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                If .GetDecimal("Quantity") <> 0 Then
                    LoadProperty(_OutstandingProperty, Math.Round((.GetDecimal("Debit") - .GetDecimal("Credit")) / .GetDecimal("Quantity") * .GetDecimal("Outstanding"), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
                    If Math.Abs(Outstanding) > Math.Abs(.GetNullableDecimal("MaximumOutstandingAmount").GetValueOrDefault(Decimal.MaxValue)) Then
                        LoadProperty(_OutstandingProperty, .GetDecimal("MaximumOutstandingAmount"))
                    End If
                End If
                LoadProperty(_SettlementDiscountProperty, 0D)
                LoadProperty(_AmountProperty, .GetDecimal("Amount"))
                LoadProperty(_SourceIdProperty, .GetInteger("SourceId"))
                LoadProperty(_AmountDueProperty, Outstanding)
                LoadProperty(_DiscountAmountProperty, 0D)
                LoadProperty(_CostCentreProperty, .GetInteger("CostCentreId"))
                LoadProperty(_StageProperty, .GetInteger("StageId"))
                LoadProperty(_ProductProperty, .GetInteger("ProductId"))
                If Product <> 0 Then
                    LoadProperty(_AccrualUnitValueProperty, .GetDecimal("AccrualUnitValue"))
                    LoadProperty(_MaximumAccrualValueProperty, .GetNullableDecimal("MaximumAccrualValue"))
                    LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                End If

                If Not edr.GetBoolean("IsPosted") Then
                    ValidationRules.CheckRules(_AmountProperty)
                End If

            End With
        End Sub

        Private Sub OnInsertUpdate(parent As JobJournalLine)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[mergeJobJournalLineOffset]"
                    With cmd
                        .Parameters.AddWithValue("@JobJournalLineOffsetId", Me.Id).Direction = ParameterDirection.InputOutput
                        .Parameters.AddWithValue("@JobJournalLineId", parent.Id)
                        .Parameters.AddWithValue("@Amount", Me.Amount)
                        .Parameters.AddWithValue("@TransactionId", Me.TransactionId)
                        .Parameters.AddWithValue("@ApplicationKey", "APPLICATION-KEY-PLACEHOLDER")
                        .ExecuteNonQuery()

                        If MyBase.IsNew Then LoadProperty(_IdProperty, Convert.ToInt32(.Parameters("@JobJournalLineOffsetId").Value))
                    End With
                End Using
            End Using
        End Sub


#End Region

    End Class

    <Serializable()>
    Public NotInheritable Class JobOffsetLineList
        Inherits CalvefenBusinessListBase(Of JobOffsetLineList, JobOffsetLine)

#Region " Constructors "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function NewList() As JobOffsetLineList
            Return DataPortal.CreateChild(Of JobOffsetLineList)()
        End Function

        Friend Shared Function GetList(Id As Integer, JobId As Integer) As JobOffsetLineList
            Return DataPortal.FetchChild(Of JobOffsetLineList)(Id, JobId)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(Id As Integer, JobId As Integer)
            Me.RaiseListChangedEvents = False
            Try
                Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using cmd = cm.Connection.CreateCommand
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "[jc].[getJobJournalLineOffsets]"
                        cmd.Parameters.AddWithValue("@JobJournalLineId", Id)
                        cmd.Parameters.AddWithValue("@JobId", JobId)
                        Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader())
                            With edr
                                Do While .Read
                                    Me.Add(JobOffsetLine.GetObject(edr, JobId))
                                Loop
                            End With
                        End Using
                    End Using
                End Using
            Finally
                Me.RaiseListChangedEvents = True
            End Try
        End Sub

        Public Sub Child_Update(cb As JobJournal, line As JobJournalLine)
            Me.RaiseListChangedEvents = False
            Try
                For Each child As JobOffsetLine In Me
                    DataPortal.UpdateChild(child, line)
                Next
            Finally
                Me.RaiseListChangedEvents = True
            End Try
        End Sub

#End Region

    End Class

End Namespace
