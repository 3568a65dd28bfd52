Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Csla.Security
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Transaction
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Common

Namespace Debtors.Transaction

    <Serializable()> _
    Public NotInheritable Class CustomerOffsetAllocationLine
        Inherits CalvefenGeneralBusinessBase(Of CustomerOffsetAllocationLine)
        Implements ICustomerOffsetAllocationTransactionLine, IProcessable, ICashTaxTransactionLine, IDiscountTaxTransactionLine, ITransactionOffsetAdjustment

#Region " Attributes & Properties "

        Private _hasDiscountPostings As Boolean

#Region " Field Properties "

        Public Overrides ReadOnly Property Id As Integer Implements ICustomerOffsetAllocationTransactionLine.Id
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Id", "Transaction Id."))

        Public ReadOnly Property LineNo As Integer
            Get
                If Not TypeOf Parent Is CustomerOffsetAllocationLineList Then Return Nothing
                Return DirectCast(Parent, CustomerOffsetAllocationLineList).IndexOf(Me) + 1
            End Get
        End Property

#Region "Transaction details"

        Public ReadOnly Property TransactionDate As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(New PropertyInfo(Of Date)("TransactionDate", "Transaction Date."))

        Public ReadOnly Property TransactionTypeId As TransactionType
            Get
                Return GetProperty(_TransactionTypeIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _TransactionTypeIdProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(New PropertyInfo(Of TransactionType)("TransactionTypeId", "Transaction Type Id."))

        Public ReadOnly Property TransactionType As String
            Get
                Return TransactionTypeId.ToString("g").ToFriendlyName
            End Get
        End Property

        Public ReadOnly Property Debit As Decimal
            Get
                Return GetProperty(_DebitProperty)
            End Get
        End Property
        Private Shared ReadOnly _DebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("Debit", "Debit amount."))

        Public ReadOnly Property Credit As Decimal
            Get
                Return GetProperty(_CreditProperty)
            End Get
        End Property
        Private Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("Credit", "Credit amount."))

        Public ReadOnly Property Outstanding As Decimal
            Get
                Return GetProperty(_OutstandingProperty)
            End Get
        End Property
        Private Shared ReadOnly _OutstandingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("Outstanding", "Outstanding amount."))

        Public ReadOnly Property BaseDebit As Decimal
            Get
                Return GetProperty(_BaseDebitProperty)
            End Get
        End Property
        Private Shared ReadOnly _BaseDebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("BaseDebit", "Base Debit amount."))

        Public ReadOnly Property BaseCredit As Decimal
            Get
                Return GetProperty(_BaseCreditProperty)
            End Get
        End Property
        Private Shared ReadOnly _BaseCreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("BaseCredit", "Base Credit amount."))

        Public ReadOnly Property BaseOutstanding As Decimal
            Get
                Return GetProperty(_BaseOutstandingProperty)
            End Get
        End Property
        Private Shared ReadOnly _BaseOutstandingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("BaseOutstanding", "Base Outstanding amount."))

        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property
        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Reference", "Reference."))

        Public ReadOnly Property ExternalReference As String
            Get
                Return GetProperty(_ExternalReferenceProperty)
            End Get
        End Property
        Private Shared ReadOnly _ExternalReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("ExternalReference", "External Reference."))

        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Description", "Description."))

        Public ReadOnly Property BatchNo As Integer
            Get
                Return GetProperty(_BatchNoProperty)
            End Get
        End Property
        Private Shared ReadOnly _BatchNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("BatchNo", "Batch No."))

        Public ReadOnly Property SequenceNo As Integer
            Get
                Return GetProperty(_SequenceNoProperty)
            End Get
        End Property
        Private Shared ReadOnly _SequenceNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("SequenceNo", "Sequence No."))

        Public ReadOnly Property AuditNo As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property
        Private Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("AuditNo", "Audit No."))

#End Region

        Public ReadOnly Property CurrencyId As Integer
            Get
                Return GetProperty(_CurrencyIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _CurrencyIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("CurrencyId", "Currency Id."))

        Public ReadOnly Property ExchangeRate As Decimal
            Get
                Return GetProperty(_ExchangeRateProperty)
            End Get
        End Property
        Private Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("ExchangeRate", "Exchange Rate."))

        Public ReadOnly Property ExchangeRateIsFixed As Boolean
            Get
                Return GetProperty(_ExchangeRateIsFixedProperty)
            End Get
        End Property
        Private Shared ReadOnly _ExchangeRateIsFixedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("ExchangeRateIsFixed", "Exchange Rate Is Fixed."))

        Public ReadOnly Property UnRealisedGain As Decimal
            Get
                Return GetProperty(_UnRealisedGainProperty)
            End Get
        End Property
        Private Shared ReadOnly _UnRealisedGainProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("UnRealisedGain", "Un Realised Gain."))

        Public ReadOnly Property UnRealisedLoss As Decimal
            Get
                Return GetProperty(_UnRealisedLossProperty)
            End Get
        End Property
        Private Shared ReadOnly _UnRealisedLossProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("UnRealisedLoss", "Un Realised Loss."))

        Public ReadOnly Property ParentTransactionId As Integer
            Get
                Return GetProperty(_ParentTransactionIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _ParentTransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("ParentTransactionId", "Parent Transaction Id."))

        Public ReadOnly Property ParentTransactionTypeId As TransactionType
            Get
                Return GetProperty(_ParentTransactionTypeIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _ParentTransactionTypeIdProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(New PropertyInfo(Of TransactionType)("ParentTransactionTypeId", "Parent Transaction Type Id."))

        Public ReadOnly Property ParentTransactionReference As String
            Get
                Return GetProperty(_ParentTransactionReferenceProperty)
            End Get
        End Property
        Private Shared ReadOnly _ParentTransactionReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("ParentTransactionReference", "Parent Transaction Reference."))

        Public ReadOnly Property ParentTransactionExternalReference As String
            Get
                Return GetProperty(_ParentTransactionExternalReferenceProperty)
            End Get
        End Property
        Private Shared ReadOnly _ParentTransactionExternalReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("ParentTransactionExternalReference", "Parent Transaction External Reference."))

        Public ReadOnly Property ParentTransactionDescription As String
            Get
                Return GetProperty(_ParentTransactionDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _ParentTransactionDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("ParentTransactionDescription", "Parent Transaction Description."))

        Public ReadOnly Property ParentSourceId As Integer
            Get
                Return GetProperty(_ParentSourceIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _ParentSourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("ParentSourceId", "Parent Source Id."))

        Public ReadOnly Property ParentSourceLineId As Integer
            Get
                Return GetProperty(_ParentSourceLineIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _ParentSourceLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("ParentSourceLineId", "Parent Source Line Id."))

        Public ReadOnly Property ParentSourceLineNo As Integer
            Get
                Return GetProperty(_ParentSourceLineNoProperty)
            End Get
        End Property
        Private Shared ReadOnly _ParentSourceLineNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("ParentSourceLineNo", "Parent Source Line No."))

        Public ReadOnly Property TransactionSourceId As Integer
            Get
                Return GetProperty(_TransactionSourceIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _TransactionSourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("TransactionSourceId", "Transaction Source Id."))

        Public ReadOnly Property TransactionParentSourceId As Integer
            Get
                Return GetProperty(_TransactionParentSourceIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _TransactionParentSourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("TransactionParentSourceId", "Transaction Parent Source Id."))

        Public ReadOnly Property TransactionParentSourceLineId As Integer
            Get
                Return TransactionSourceId
            End Get
        End Property

        Public ReadOnly Property TransactionParentSourceLineNo As Integer
            Get
                Return GetProperty(_TransactionParentSourceLineNoProperty)
            End Get
        End Property
        Private Shared ReadOnly _TransactionParentSourceLineNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("TransactionParentSourceLineNo", "Transaction Parent Source Line No."))

#Region "Offset Details"

        Public ReadOnly Property OffsetAmount As Decimal
            Get
                Return GetProperty(_OffsetAmountProperty)
            End Get
        End Property
        Private Shared ReadOnly _OffsetAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("OffsetAmount", "Offset Amount."))

        Public ReadOnly Property OffsetBaseAmount As Decimal
            Get
                Return GetProperty(_OffsetBaseAmountProperty)
            End Get
        End Property
        Private Shared ReadOnly _OffsetBaseAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("OffsetBaseAmount", "Offset Base Amount."))

        Public ReadOnly Property OffsetUnRealisedGain As Decimal
            Get
                Return GetProperty(_OffsetUnRealisedGainProperty)
            End Get
        End Property
        Private Shared ReadOnly _OffsetUnRealisedGainProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("OffsetUnRealisedGain", "Offset Unrealised Gain."))

        Public ReadOnly Property OffsetUnRealisedLoss As Decimal
            Get
                Return GetProperty(_OffsetUnRealisedLossProperty)
            End Get
        End Property
        Private Shared ReadOnly _OffsetUnRealisedLossProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("OffsetUnRealisedLoss", "Offset Unrealised Loss."))

        Public ReadOnly Property OffsetDate As Date
            Get
                Return GetProperty(_OffsetDateProperty)
            End Get
        End Property
        Private Shared ReadOnly _OffsetDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(New PropertyInfo(Of Date)("OffsetDate", "Offset Date."))

        Public ReadOnly Property OffsetId As Integer
            Get
                Return GetProperty(_OffsetIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _OffsetIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("OffsetId", "Offset Id."))

#End Region

#End Region

#Region " Child Lists "

        Public ReadOnly Property OffsetLines As CustomerOffsetAllocationLineList
            Get
                Return GetProperty(_OffsetLinesProperty)
            End Get
        End Property
        Private Shared ReadOnly _OffsetLinesProperty As PropertyInfo(Of CustomerOffsetAllocationLineList) = RegisterProperty(Of CustomerOffsetAllocationLineList)(New PropertyInfo(Of CustomerOffsetAllocationLineList)("OffsetLines", "Offset Lines."))

#End Region

        Friend Property OffsetAmountAdjustment As Decimal
            Get
                Return GetProperty(_OffsetAmountAdjustmentProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_OffsetAmountAdjustmentProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _OffsetAmountAdjustmentProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("OffsetAmountAdjustment", "Offset Amount Adjustment."))

        Friend Property ActualAdjustment As Decimal
            Get
                Return GetProperty(_ActualAdjustmentProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_ActualAdjustmentProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ActualAdjustmentProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("ActualAdjustment", "Actual Adjustment."))

#End Region

#Region " UI Shaping Properties "

        Public ReadOnly Property AllocationDebit As Decimal
            Get
                If ParentTransactionId > 0 Then
                    Return If((OffsetAmount + OffsetAmountAdjustment) > 0, 0, -(OffsetAmount + OffsetAmountAdjustment))
                End If
                Return Debit - GetChildDebitOffset()
            End Get
        End Property

        Private Function GetChildDebitOffset() As Decimal
            If RootParent IsNot Nothing AndAlso IsParentTransaction Then
                Return OffsetLines.ToList.Sum(Function(obj) If(obj.OffsetAmount + obj.OffsetAmountAdjustment > 0, 0D, -(obj.OffsetAmount + obj.OffsetAmountAdjustment)))
            End If
            Return 0
        End Function

        Private Function GetChildCreditOffset() As Decimal
            If RootParent IsNot Nothing AndAlso IsParentTransaction Then
                Return OffsetLines.ToList.Sum(Function(obj) If(obj.OffsetAmount + obj.OffsetAmountAdjustment > 0, obj.OffsetAmount + obj.OffsetAmountAdjustment, 0D))
            End If
            Return 0
        End Function

        Public ReadOnly Property AllocationCredit As Decimal
            Get
                If ParentTransactionId > 0 Then Return If((OffsetAmount + OffsetAmountAdjustment) > 0, (OffsetAmount + OffsetAmountAdjustment), 0)
                Return Credit - GetChildCreditOffset()
            End Get
        End Property

        Public ReadOnly Property AllocationOutstanding As Decimal
            Get
                If ParentTransactionId > 0 Then Return 0
                Return Outstanding
            End Get
        End Property

        Public ReadOnly Property CanAllocate() As Boolean
            Get
                Return Not AllocationOutstanding = 0 AndAlso Not IsProcessed
            End Get
        End Property

        Public ReadOnly Property CanUnAllocate() As Boolean
            Get
                Return Not IsProcessed AndAlso Not _hasDiscountPostings AndAlso _
                    (ParentTransactionId > 0 OrElse OffsetLines.Count > 0)
            End Get
        End Property

        Public ReadOnly Property ChildOnly As Boolean
            Get
                Return TransactionTypeId = Core.Enumerations.TransactionType.SalesInvoice
            End Get
        End Property

        Public ReadOnly Property IsChildTransaction As Boolean
            Get
                Return ParentTransactionId > 0
            End Get
        End Property

        Public ReadOnly Property IsParentTransaction As Boolean
            Get
                Return ParentTransactionId <= 0 AndAlso OffsetLines.Count > 0
            End Get
        End Property

        Public ReadOnly Property IsUnAllocatedTransaction As Boolean
            Get
                Return ParentTransactionId <= 0 AndAlso (OffsetLines.Count = 0 OrElse
                            (OffsetLines.Count > 0 AndAlso Not AllocationOutstanding = 0))
            End Get
        End Property

        Public ReadOnly Property IsAllocatedTransaction As Boolean
            Get
                Return ParentTransactionId > 0 OrElse OffsetLines.Count > 0
            End Get
        End Property

        Public ReadOnly Property LineParent As CustomerOffsetAllocationLine
            Get
                If Parent IsNot Nothing AndAlso TypeOf Parent Is CustomerOffsetAllocationLineList Then
                    Return DirectCast(Parent, CustomerOffsetAllocationLineList).LineParent
                End If
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property RootParent As ICustomerOffsetAllocationTransaction
            Get
                If Parent IsNot Nothing AndAlso DirectCast(Parent, ICustomerOffsetAllocationTransactionLineList).RootParent IsNot Nothing Then
                    Return DirectCast(Parent, ICustomerOffsetAllocationTransactionLineList).RootParent
                End If
                Return Nothing
            End Get
        End Property

#End Region

#Region "Loading"

#Region " FETCH "

#End Region

#End Region

#Region "Saving"

        Private Sub DoInsertUpdate(ByVal Parent As CustomerOffsetAllocation, ByVal IsPosted As Boolean)

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                OnBeforeInsertUpdate(IsPosted)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[addCustomerOffsetAllocationLine]"

                    With cmd
                        .Parameters.AddWithValue("@CustomerOffsetAllocationLineId", 0)
                        .Parameters.AddWithValue("@CustomerOffsetAllocationId", Parent.Id)
                        .Parameters.AddWithValue("@LineNo", LineNo)
                        .Parameters.AddWithValue("@TransactionId", Id)
                        .Parameters.AddWithValue("@TransactionTypeId", TransactionTypeId)
                        .Parameters.AddWithValue("@TransactionDate", TransactionDate)
                        .Parameters.AddWithValue("@Reference", Reference)
                        .Parameters.AddWithValue("@ExternalReference", ExternalReference)
                        .Parameters.AddWithValue("@Description", Description)
                        .Parameters.AddWithValue("@Debit", BaseDebit)
                        .Parameters.AddWithValue("@Credit", BaseCredit)
                        .Parameters.AddWithValue("@Outstanding", BaseOutstanding)
                        .Parameters.AddWithValue("@ForeignDebit", Debit)
                        .Parameters.AddWithValue("@ForeignCredit", Credit)
                        .Parameters.AddWithValue("@ForeignOutstanding", Outstanding)
                        .Parameters.AddWithValue("@CurrencyId", CurrencyId)
                        .Parameters.AddWithValue("@ExchangeRate", ExchangeRate)
                        .Parameters.AddWithValue("@ExchangeRateIsFixed", ExchangeRateIsFixed)
                        .Parameters.AddWithValue("@UnRealisedGain", UnRealisedGain)
                        .Parameters.AddWithValue("@UnRealisedLoss", UnRealisedLoss)
                        .Parameters.AddWithValue("@BatchNo", BatchNo)
                        .Parameters.AddWithValue("@SequenceNo", SequenceNo)
                        .Parameters.AddWithValue("@ParentTransactionId", ParentTransactionId)
                        .Parameters.AddWithValue("@OffsetId", OffsetId)
                        .Parameters.AddWithValue("@OffsetAmount", OffsetAmount)
                        .Parameters.AddWithValue("@OffsetBaseAmount", OffsetBaseAmount)
                        .Parameters.AddWithValue("@OffsetUnRealisedGain", OffsetUnRealisedGain)
                        .Parameters.AddWithValue("@OffsetUnRealisedLoss", OffsetUnRealisedLoss)
                        .Parameters.AddWithValue("@OffsetDate", IIf(OffsetDate = Nothing, DBNull.Value, OffsetDate))
                        .Parameters.AddWithValue("@SourceId", TransactionSourceId)
                        .Parameters.AddWithValue("@ParentSourceId", TransactionParentSourceId)
                        .Parameters.AddWithValue("@ParentSourceLineNo", TransactionParentSourceLineNo)
                        .Parameters.AddWithValue("@ParentHasDiscount", _hasDiscountPostings)
                        .Parameters.AddWithValue("@OffsetAdjustment", OffsetAmountAdjustment)
                        .Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                        .ExecuteNonQuery()

                        FieldManager.UpdateChildren(Parent, IsPosted)

                    End With

                End Using
                OnAfterInsertUpdate(IsPosted)
            End Using

        End Sub

#End Region

#Region "Factory Methods"

        Private Function Copy() As CustomerOffsetAllocationLine
            Return DirectCast(Copy1(), CustomerOffsetAllocationLine)
        End Function

        Private Function Copy1() As ITransactionLine Implements ITransactionLine.Copy
            Dim lineCopy As CustomerOffsetAllocationLine = MyBase.Clone()
            lineCopy.MarkNew()
            Return lineCopy
        End Function

#Region " Existing Child "

        Private Sub New()
            DisableIEditableObject = True
        End Sub

        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal IsNew As Boolean, Optional ByVal IsOffsets As Boolean = False) As CustomerOffsetAllocationLine
            Return DataPortal.FetchChild(Of CustomerOffsetAllocationLine)(New Object() {edr, IsNew, IsOffsets})
        End Function

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal IsNew As Boolean, ByVal IsOffsets As Boolean)
            If IsNew Then
                FetchNew(edr)
            Else
                FetchProcessed(edr, IsOffsets)
            End If
        End Sub

        Private Sub FetchNew(ByVal edr As ExtendedSafeDataReader)

            With edr
                LoadProperty(_IdProperty, .GetInteger("TransactionId"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadPropertyConvert(Of TransactionType, Integer)(_TransactionTypeIdProperty, .GetInteger("TransactionTypeId"))
                LoadProperty(_DebitProperty, .GetDecimal("ForeignDebit"))
                LoadProperty(_CreditProperty, .GetDecimal("ForeignCredit"))
                LoadProperty(_OutstandingProperty, .GetDecimal("ForeignOutstanding"))
                LoadProperty(_BaseDebitProperty, .GetDecimal("Debit"))
                LoadProperty(_BaseCreditProperty, .GetDecimal("Credit"))
                LoadProperty(_BaseOutstandingProperty, .GetDecimal("Outstanding"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_ExternalReferenceProperty, .GetString("ExternalReference"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_BatchNoProperty, .GetInteger("BatchNo"))
                LoadProperty(_SequenceNoProperty, .GetInteger("SequenceNo"))
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                LoadProperty(_CurrencyIdProperty, .GetInteger("CurrencyId"))
                LoadProperty(_ExchangeRateProperty, .GetDecimal("ExchangeRate"))
                LoadProperty(_ExchangeRateIsFixedProperty, .GetBoolean("ExchangeRateIsFixed"))
                LoadProperty(_UnRealisedGainProperty, .GetDecimal("UnRealisedGain"))
                LoadProperty(_UnRealisedLossProperty, .GetDecimal("UnRealisedLoss"))
                LoadProperty(_ParentTransactionIdProperty, .GetInteger("ParentTransactionId"))
                LoadProperty(_OffsetAmountProperty, .GetDecimal("OffsetAmount"))
                LoadProperty(_OffsetBaseAmountProperty, .GetDecimal("OffsetBaseAmount"))
                LoadProperty(_OffsetUnRealisedGainProperty, .GetDecimal("OffsetUnRealisedGain"))
                LoadProperty(_OffsetUnRealisedLossProperty, .GetDecimal("OffsetUnRealisedLoss"))
                LoadProperty(_OffsetDateProperty, .GetDateTime("OffsetDate"))
                LoadProperty(_OffsetIdProperty, .GetInteger("OffsetId"))
                LoadProperty(_TransactionSourceIdProperty, .GetInteger("SourceId"))
                LoadProperty(_TransactionParentSourceIdProperty, .GetInteger("ParentSourceId"))
                LoadProperty(_TransactionParentSourceLineNoProperty, .GetInteger("LineNo"))

                _hasDiscountPostings = .GetDecimal("DiscountAmount") <> 0

                LoadProperty(_OffsetLinesProperty, If(.GetBoolean("GetOffsets"), CustomerOffsetAllocationLineList.GetOffsetList(Id), CustomerOffsetAllocationLineList.NewList))

                CheckRules(_DebitProperty)

            End With

        End Sub

        Private Sub FetchProcessed(ByVal edr As ExtendedSafeDataReader, ByVal IsOffsets As Boolean)

            With edr
                LoadProperty(_IdProperty, .GetInteger("TransactionId"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadPropertyConvert(Of TransactionType, Integer)(_TransactionTypeIdProperty, .GetInteger("TransactionTypeId"))
                LoadProperty(_DebitProperty, .GetDecimal("ForeignDebit"))
                LoadProperty(_CreditProperty, .GetDecimal("ForeignCredit"))
                LoadProperty(_OutstandingProperty, .GetDecimal("ForeignOutstanding"))
                LoadProperty(_BaseDebitProperty, .GetDecimal("Debit"))
                LoadProperty(_BaseCreditProperty, .GetDecimal("Credit"))
                LoadProperty(_BaseOutstandingProperty, .GetDecimal("Outstanding"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_ExternalReferenceProperty, .GetString("ExternalReference"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_BatchNoProperty, .GetInteger("BatchNo"))
                LoadProperty(_SequenceNoProperty, .GetInteger("SequenceNo"))
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                LoadProperty(_CurrencyIdProperty, .GetInteger("CurrencyId"))
                LoadProperty(_ExchangeRateProperty, .GetDecimal("ExchangeRate"))
                LoadProperty(_ExchangeRateIsFixedProperty, .GetBoolean("ExchangeRateIsFixed"))
                LoadProperty(_UnRealisedGainProperty, .GetDecimal("UnRealisedGain"))
                LoadProperty(_UnRealisedLossProperty, .GetDecimal("UnRealisedLoss"))
                LoadProperty(_ParentTransactionIdProperty, .GetInteger("ParentTransactionId"))
                LoadProperty(_OffsetAmountProperty, .GetDecimal("OffsetAmount"))
                LoadProperty(_OffsetBaseAmountProperty, .GetDecimal("OffsetBaseAmount"))
                LoadProperty(_OffsetUnRealisedGainProperty, .GetDecimal("OffsetUnRealisedGain"))
                LoadProperty(_OffsetUnRealisedLossProperty, .GetDecimal("OffsetUnRealisedLoss"))
                LoadProperty(_OffsetDateProperty, .GetDateTime("OffsetDate"))
                LoadProperty(_OffsetIdProperty, .GetInteger("OffsetId"))
                LoadProperty(_TransactionSourceIdProperty, .GetInteger("SourceId"))
                LoadProperty(_TransactionParentSourceIdProperty, .GetInteger("ParentSourceId"))
                LoadProperty(_TransactionParentSourceLineNoProperty, .GetInteger("ParentSourceLineNo"))

                _hasDiscountPostings = .GetBoolean("ParentHasDiscount")

                LoadProperty(_OffsetLinesProperty, If(IsOffsets, CustomerOffsetAllocationLineList.NewList, CustomerOffsetAllocationLineList.GetOffsetList(.GetInteger("CustomerOffsetAllocationId"), Id)))

            End With

        End Sub

#End Region

#Region " Child Lines "

        Private Overloads Sub Child_Insert(ByVal Parent As CustomerOffsetAllocation, ByVal IsPosted As Boolean)
            DoInsertUpdate(Parent, IsPosted)
        End Sub

        Private Overloads Sub Child_Update(ByVal Parent As CustomerOffsetAllocation, ByVal IsPosted As Boolean)
            DoInsertUpdate(Parent, IsPosted)
        End Sub

        Private Overloads Sub Child_DeleteSelf(ByVal Parent As CustomerOffsetAllocation, ByVal IsPosted As Boolean)
            FieldManager.UpdateChildren(Parent, IsPosted)
        End Sub

#End Region

#End Region

#Region "Child Specific"

        Private Sub SetParentSourceDetails(ByVal SourceId As Integer, ByVal SourceLineId As Integer, ByVal SourceLineNo As Integer, ByVal SourceReference As String,
                                            ByVal SourceExternalReference As String, ByVal SourceDescription As String, ByVal SourceTransactionTypeId As TransactionType)
            SetProperty(_ParentTransactionTypeIdProperty, SourceTransactionTypeId)
            SetProperty(_ParentTransactionReferenceProperty, SourceReference)
            SetProperty(_ParentTransactionExternalReferenceProperty, SourceExternalReference)
            SetProperty(_ParentTransactionDescriptionProperty, SourceDescription)
            SetProperty(_ParentSourceIdProperty, SourceId)
            SetProperty(_ParentSourceLineIdProperty, SourceLineId)
            SetProperty(_ParentSourceLineNoProperty, SourceLineNo)
        End Sub

        Private Sub UpdateOutstanding(ByVal Adjustment As Decimal)
            SetProperty(_OutstandingProperty, Outstanding + Adjustment)
            SetProperty(_BaseOutstandingProperty, Decimal.Round(Outstanding / ExchangeRate, RootParent.CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
        End Sub

        Friend Sub UpdateOffsetAmount(ByVal Adjustment As Decimal)
            OffsetAmountAdjustment += Adjustment
        End Sub

        Private Sub UpdateRecords(ByVal TransactionId As Integer, ByVal Adjustment As Decimal)
            DirectCast(RootParent, CustomerOffsetAllocation).Lines.ToList.ForEach(Sub(obj) If obj.Id = TransactionId Then obj.UpdateOutstanding(Adjustment))
            DirectCast(RootParent, CustomerOffsetAllocation).Lines.ToList.ForEach(Sub(obj) obj.OffsetLines.ToList.ForEach(Sub(obj1) If obj1.Id = TransactionId Then obj1.UpdateOutstanding(Adjustment)))
        End Sub

        Private Sub OnBeforeInsertUpdate(ByVal IsPosted As Boolean)

        End Sub

        Private Sub OnAfterInsertUpdate(ByVal IsPosted As Boolean)

        End Sub

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If IsProcessed Then Return False
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(New RuleHandler(Of CustomerOffsetAllocationLine, RuleArgs)(AddressOf ValidateOutstanding), _OutstandingProperty, 0)
            ValidationRules.AddRule(New RuleHandler(Of CustomerOffsetAllocationLine, RuleArgs)(AddressOf WarnForDiscount), _DebitProperty, 1)
        End Sub

        Private Shared Function ValidateOutstanding(ByVal target As CustomerOffsetAllocationLine, ByVal e As RuleArgs) As Boolean

            If target.IsProcessed Then Return True

            If Not target.Debit = 0 AndAlso (-target.Outstanding) > target.Debit Then
                e.Description = String.Format("The outstanding amount cannot be greater than the negative debit amount for line {0}.", If(String.IsNullOrEmpty(target.Reference.Trim), target.ExternalReference, target.Reference))
                Return False
            End If

            If Not target.Credit = 0 AndAlso (target.Outstanding) > target.Credit Then
                e.Description = String.Format("The outstanding amount cannot be greater than the credit amount for line {0}.", If(String.IsNullOrEmpty(target.Reference.Trim), target.ExternalReference, target.Reference))
                Return False
            End If

            If Not target.Debit = 0 AndAlso target.Outstanding > 0 Then
                e.Description = String.Format("The outstanding amount cannot be greater than zero for line {0}.", If(String.IsNullOrEmpty(target.Reference.Trim), target.ExternalReference, target.Reference))
                Return False
            End If
            If Not target.Credit = 0 AndAlso target.Outstanding < 0 Then
                e.Description = String.Format("The outstanding amount cannot be less than zero for line {0}.", If(String.IsNullOrEmpty(target.Reference.Trim), target.ExternalReference, target.Reference))
                Return False
            End If

            Return True

        End Function

        Private Shared Function WarnForDiscount(ByVal target As CustomerOffsetAllocationLine, ByVal e As RuleArgs) As Boolean

            If target.IsProcessed Then Return True

            If target.IsParentTransaction AndAlso target._hasDiscountPostings AndAlso target.OffsetLines.Any(Function(obj) obj.OffsetId > 0) Then
                e.Severity = RuleSeverity.Warning
                e.Description = "This transaction has had discount attributed and cannot be unallocated."
                Return False
            End If

            If target.IsChildTransaction AndAlso target._hasDiscountPostings Then
                e.Severity = RuleSeverity.Warning
                e.Description = "This transaction has had discount attributed and cannot be unallocated."
                Return False
            End If

            Return True

        End Function

#End Region

#Region " Un/Allocation Methods "

        Public Function GetAllocateChildMaximumAmount() As Decimal
            If CanAllocate Then
                Return Outstanding
            End If
            Return Nothing
        End Function

        Public Function GetAllocateChildMinimumAmount() As Decimal
            If CanAllocate Then
                Return (If(Outstanding >= 0, 1D, -1D) / (10 ^ RootParent.CustomerDetails.Group.Currency.Decimals))
            End If
            Return Nothing
        End Function

        Public Function GetUnallocateChildMaximumAmount() As Decimal
            If CanUnAllocate AndAlso IsChildTransaction Then
                Return AllocationCredit - AllocationDebit
            End If
            Return Nothing
        End Function

        Public Function GetUnallocateChildMinimumAmount() As Decimal
            If CanUnAllocate AndAlso IsChildTransaction Then
                Return (If(AllocationCredit - AllocationDebit >= 0, 1D, -1D) / (10 ^ RootParent.CustomerDetails.Group.Currency.Decimals))
            End If
            Return Nothing
        End Function

        Public Sub UnAllocateChild(ByVal UnAllocationAmount As Decimal)
            Dim Sign As Integer = If(GetUnallocateChildMaximumAmount() >= 0, 1, -1)
            Dim ActualMaximum As Decimal = Sign * GetUnallocateChildMaximumAmount()
            Dim ActualAmount As Decimal = Sign * UnAllocationAmount
            If CanUnAllocate AndAlso IsChildTransaction AndAlso ActualAmount > 0 AndAlso ActualAmount <= ActualMaximum Then
                UpdateRecords(Id, UnAllocationAmount)
                UpdateRecords(ParentTransactionId, -UnAllocationAmount)
                UpdateOffsetAmount(-UnAllocationAmount)
                SetParentSourceDetails(LineParent.TransactionParentSourceId, LineParent.TransactionParentSourceLineId, LineParent.TransactionParentSourceLineNo, LineParent.Reference, LineParent.ExternalReference, LineParent.Description, LineParent.TransactionTypeId)
                ActualAdjustment = -UnAllocationAmount
                DirectCast(RootParent, CustomerOffsetAllocation).AddUnallocation(Me.Copy)
                If Not HasUnallocatedTransaction() Then
                    Dim clone As CustomerOffsetAllocationLine = Copy()
                    clone.ClearOffsetDetails()
                    clone.SetParentSourceDetails(0, 0, 0, "", "", "", Core.Enumerations.TransactionType.Journal)
                    DirectCast(RootParent, CustomerOffsetAllocation).Lines.Add(clone)
                End If
                If ActualAmount = ActualMaximum Then
                    If Parent IsNot Nothing AndAlso TypeOf Parent Is CustomerOffsetAllocationLineList Then DirectCast(Parent, CustomerOffsetAllocationLineList).Remove(Me)
                End If
            End If
        End Sub

        Public Function GetUnallocateParentAmount() As Decimal
            If CanUnAllocate AndAlso IsParentTransaction Then
                Return AllocationCredit - AllocationDebit - Outstanding
            End If
            Return Nothing
        End Function

        Public Sub UnAllocateParent()
            If CanUnAllocate AndAlso IsParentTransaction Then
                UpdateRecords(Id, GetUnallocateParentAmount())
                OffsetLines.ToList.ForEach(Sub(obj)
                                               Dim MoveAmount As Decimal = obj.GetUnallocateChildMaximumAmount()
                                               obj.UpdateRecords(obj.Id, MoveAmount)
                                               obj.UpdateOffsetAmount(-MoveAmount)
                                               obj.SetParentSourceDetails(TransactionParentSourceId, TransactionParentSourceLineId, TransactionParentSourceLineNo, Reference, ExternalReference, Description, TransactionTypeId)
                                               obj.ActualAdjustment = -MoveAmount
                                               DirectCast(RootParent, CustomerOffsetAllocation).AddUnallocation(obj.Copy)
                                               If Not obj.HasUnallocatedTransaction Then
                                                   obj.ClearOffsetDetails()
                                                   obj.SetParentSourceDetails(0, 0, 0, "", "", "", Core.Enumerations.TransactionType.Journal)
                                                   DirectCast(RootParent, CustomerOffsetAllocation).Lines.Add(obj)
                                               End If
                                           End Sub)
                If HasUnallocatedTransaction AndAlso Not IsUnAllocatedTransaction Then
                    DirectCast(RootParent, CustomerOffsetAllocation).Lines.Remove(Me)
                Else
                    ClearOffsetDetails()
                    OffsetLines.Clear()
                End If
            End If
        End Sub

#End Region

#Region "ITransactionLine - ICustomerCustomerOffsetAllocationTransactionLine"

        ''' <summary>
        ''' True when the allocation already lists this transaction as an unallocated line of its
        ''' own.
        ''' </summary>
        Private Function HasUnallocatedTransaction() As Boolean
            Return RootParent IsNot Nothing AndAlso DirectCast(RootParent, CustomerOffsetAllocation).Lines.
                Any(Function(obj) obj IsNot Me AndAlso obj.Id = Id AndAlso obj.IsUnAllocatedTransaction)
        End Function

        Private Sub ClearOffsetDetails()
            SetProperty(_ParentTransactionIdProperty, 0)
            SetProperty(_OffsetIdProperty, 0)
            SetProperty(_OffsetAmountProperty, 0)
            SetProperty(_OffsetBaseAmountProperty, 0)
            SetProperty(_OffsetUnRealisedGainProperty, 0)
            SetProperty(_OffsetUnRealisedLossProperty, 0)
            SetProperty(_OffsetDateProperty, Nothing)
            OffsetAmountAdjustment = 0
            CheckRules(_DebitProperty)
        End Sub

        Public Property Notes As String Implements ITransactionLine.Notes
            Get
                Return String.Empty
            End Get
            Set(ByVal value As String)
            End Set
        End Property

        Private Sub MarkAsDirty() Implements ITransactionLine.MarkAsDirty

            MyBase.MarkDirty()
            OffsetLines.ToList.ForEach(Sub(obj) obj.MarkDirty())

        End Sub

        Private Sub DoProcess() Implements ITransactionLine.DoProcess
            'Nothing to do here
        End Sub

        ReadOnly Property IsProcessable As Boolean Implements IProcessable.IsProcessable
            Get
                Return DirectCast(Parent, CustomerOffsetAllocationLineList).RootParent.IsProcessable
            End Get
        End Property

        ReadOnly Property IsProcessed As Boolean Implements IProcessable.IsProcessed
            Get
                If Parent IsNot Nothing Then Return DirectCast(Parent, CustomerOffsetAllocationLineList).RootParent.IsProcessed
                Return False
            End Get
        End Property

        Private ReadOnly Property TaxPostings As IEnumerable(Of IPostTaxTransactionLine) Implements ICashTaxTransactionLine.TaxPostings
            Get
                Dim postings As List(Of IPostTaxTransactionLine) = Nothing
                If LineNo = 1 Then
                    postings = New List(Of IPostTaxTransactionLine)
                    Dim allocation As CustomerOffsetAllocation = DirectCast(RootParent, CustomerOffsetAllocation)
                    For Each adjustment As ITransactionOffsetAdjustment In allocation.OffsetAdjustments
                        If adjustment.ParentTransactionType <> Core.Enumerations.TransactionType.SalesCredit Then
                            postings.Add(DirectCast(TaxPosting.NewCashObject(adjustment.SourceId, adjustment.ParentSourceId, adjustment.TransactionType, adjustment.ParentSourceLineId, adjustment.ParentSourceLineNo, adjustment.BaseAmount, adjustment.ParentDescription, adjustment.ParentExternalReference, adjustment.ParentReference, allocation.TransactionDate, adjustment.ParentTransactionType), IPostTaxTransactionLine))
                        End If
                    Next
                End If
                Return postings
            End Get
        End Property

        Private ReadOnly Property DiscountTaxPostings As IEnumerable(Of IPostTaxTransactionLine) Implements IDiscountTaxTransactionLine.TaxPostings
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property Amount As Decimal Implements ITransactionOffsetAdjustment.Amount
            Get
                Return OffsetAmountAdjustment
            End Get
        End Property

        Private ReadOnly Property BaseAmount As Decimal Implements ITransactionOffsetAdjustment.BaseAmount
            Get
                Return Decimal.Round(OffsetAmountAdjustment / ExchangeRate, UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Private ReadOnly Property BaseDiscountAmount As Decimal Implements ITransactionOffsetAdjustment.BaseDiscountAmount
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property Description1 As String Implements ITransactionOffsetAdjustment.Description
            Get
                Return ExternalReference
            End Get
        End Property

        Private ReadOnly Property DiscountAmount As Decimal Implements ITransactionOffsetAdjustment.DiscountAmount
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ExchangeRate1 As Decimal Implements ITransactionOffsetAdjustment.ExchangeRate
            Get
                Return ExchangeRate
            End Get
        End Property

        Private ReadOnly Property ExternalReference1 As String Implements ITransactionOffsetAdjustment.ExternalReference
            Get
                Return ExternalReference
            End Get
        End Property

        Private ReadOnly Property OffsetId1 As Integer Implements ITransactionOffsetAdjustment.OffsetId
            Get
                Return OffsetId
            End Get
        End Property

        Private ReadOnly Property ParentSourceId1 As Integer Implements ITransactionOffsetAdjustment.ParentSourceId
            Get
                Return ParentSourceId
            End Get
        End Property

        Private ReadOnly Property ParentSourceLineId1 As Integer Implements ITransactionOffsetAdjustment.ParentSourceLineId
            Get
                Return ParentSourceLineId
            End Get
        End Property

        Private ReadOnly Property ParentSourceLineNo1 As Integer Implements ITransactionOffsetAdjustment.ParentSourceLineNo
            Get
                Return ParentSourceLineNo
            End Get
        End Property

        Private ReadOnly Property ParentTransactionId1 As Integer Implements ITransactionOffsetAdjustment.ParentTransactionId
            Get
                Return ParentTransactionId
            End Get
        End Property

        Private ReadOnly Property ParentTransactionType As TransactionType Implements ITransactionOffsetAdjustment.ParentTransactionType
            Get
                Return ParentTransactionTypeId
            End Get
        End Property

        Private ReadOnly Property ParentExternalReference As String Implements ITransactionOffsetAdjustment.ParentExternalReference
            Get
                Return ParentTransactionExternalReference
            End Get
        End Property

        Private ReadOnly Property ParentReference As String Implements ITransactionOffsetAdjustment.ParentReference
            Get
                Return ParentTransactionReference
            End Get
        End Property

        Private ReadOnly Property ParentDescription As String Implements ITransactionOffsetAdjustment.ParentDescription
            Get
                Return ParentTransactionDescription
            End Get
        End Property

        Private ReadOnly Property Reference1 As String Implements ITransactionOffsetAdjustment.Reference
            Get
                Return Reference
            End Get
        End Property

        Private ReadOnly Property SourceId1 As Integer Implements ITransactionOffsetAdjustment.SourceId
            Get
                Return TransactionSourceId
            End Get
        End Property

        Private ReadOnly Property TransactionId1 As Integer Implements ITransactionOffsetAdjustment.TransactionId
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property TransactionType1 As TransactionType Implements ITransactionOffsetAdjustment.TransactionType
            Get
                Return TransactionTypeId
            End Get
        End Property

        Private ReadOnly Property UnRealisedGain1 As Decimal Implements ITransactionOffsetAdjustment.UnRealisedGain
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property UnRealisedLoss1 As Decimal Implements ITransactionOffsetAdjustment.UnRealisedLoss
            Get
                Return 0
            End Get
        End Property

#End Region

    End Class

End Namespace
