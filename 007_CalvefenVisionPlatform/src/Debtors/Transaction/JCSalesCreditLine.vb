' Defines job-costing variants of a sales credit line and a sales delivery line, plus a
' customer-side offset object loaded from the database. Both line classes take their project and
' extended description from job details, which are looked up in a shared cache by the line's
' account. Both mark every new line as JC before the base create logic runs, and both send fetch,
' insert, update and delete to base-class helpers. The credit line builds offsets and a base unit
' cost only for the first qualifying line per account when crediting an invoice. The delivery line
' recalculates charge and cost from the job's outstanding figures, and SalesOffset reads one
' stored-procedure row for a source transaction and derives its amount due.
Imports Csla
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.JobCosting.Transaction
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Debtors.Transaction

    ''' <summary>
    ''' Credit line for a job account; sealed, and its project, description and offsets come from
    ''' the job rather than user input.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class JCSalesCreditLine

        Inherits SalesCreditLine

        Implements IJobDetail

#Region " Business Properties and Methods "

#Region " Properties "

        ''' <summary>
        ''' Holds the offsets built in DoProcess; it is only ever replaced whole through
        ''' LoadProperty, never assigned through a public setter.
        ''' </summary>
        Private Shared ReadOnly _OffsetsProperty As PropertyInfo(Of JobOffsetList) = RegisterProperty(Of JobOffsetList)(GetType(JCSalesCreditLine), New PropertyInfo(Of JobOffsetList)("Offsets"))

        Public ReadOnly Property JobDetails As JobDetailInfo Implements IJobDetail.JobDetails
            Get
                ' Looked up in the cache on every read, keyed by Account, so changing the account
                ' immediately changes the job data every dependent property sees.
                Return DetailInfoCache.GetCache.GetObject(Of JobDetailInfo)(Account)
            End Get
        End Property

        Public ReadOnly Property Offsets As JobOffsetList
            Get
                Return GetProperty(_OffsetsProperty)
            End Get
        End Property

#End Region

#Region " Project Property Override "

        ''' <summary>
        ''' Always reports the job's project, so the project follows the account.
        ''' </summary>
        Public Overrides Property Project As Integer
            Get
                Return JobDetails.ProjectId
            End Get
            Set(ByVal value As Integer)
                ' The incoming value is discarded and the backing field is overwritten with the
                ' job's project, keeping base-class reads of the field consistent with the getter.
                LoadProperty(_ProjectProperty, JobDetails.ProjectId)
            End Set
        End Property


#End Region

#Region " Extended Description "

        Public Overrides ReadOnly Property ExtendedDescription As String
            Get
                Return JobDetails.ExtendedDescription
            End Get
        End Property


#End Region

#Region " Offsets Handling "

#Region " DoProcess "

        ''' <summary>
        ''' After base processing, either rebuilds the offsets for this account or clears them; the
        ''' base unit cost is the offset total spread over the line quantity, e.g. offsets of 300 on
        ''' a quantity of 3 give 100.
        ''' </summary>
        Public Overrides Sub DoProcess()

            MyBase.DoProcess()

            ' Qualifies only when crediting a sales invoice with a positive quantity and this line
            ' is the first JC line in the parent's lines with the same account and a positive
            ' quantity; the Quantity > 0 test also keeps the unit cost division from dividing by
            ' zero, and the portion passed to GetList is the absolute credit-to-invoiced quantity
            ' ratio, e.g. 2 credited of 8 invoiced gives 0.25.
            If SourceDocumentType = GetType(SalesInvoice).Name AndAlso _
                Me.Quantity > 0 AndAlso _
                    Me.Equals(Me.RootParent.Lines.Cast(Of ISalesTransactionLine).FirstOrDefault( _
                        Function(o) o.AccountType = SalesLineType.JC AndAlso o.Account = Me.Account AndAlso o.Quantity > 0)) Then

                ' See if this is the first encounter with this account. If it is, we'll create the offsets for it, otherwise we're double-dipping
                LoadProperty(_OffsetsProperty, Offsets.GetList(Account, SourceDocumentId, Math.Abs(QuantityCredit.SafeDivide(QuantityInvoiced, 1))))

                ' work out the base unit cost 
                LoadProperty(_BaseUnitCostProperty, Offsets.Sum(Function(o) o.Amount) / (Me.Quantity))

            Else

                ' Every non-qualifying line, including later duplicates of the same account, gets
                ' an empty list and zero cost, so processing again after a line stops qualifying
                ' clears stale offsets.
                LoadProperty(_OffsetsProperty, Offsets.NewList)
                LoadProperty(_BaseUnitCostProperty, 0)

            End If

        End Sub

#End Region

#End Region

#Region " Refresh Charge "

        ''' <summary>
        ''' Left empty so a job credit line keeps its charge, unlike the delivery line, which
        ''' recalculates from the job.
        ''' </summary>
        Protected Overrides Sub RefreshCharge()
            'Do Nothing
        End Sub

#End Region

#Region " CanWriteProperty "

        ''' <summary>
        ''' Location, unit of measure and project are always read-only; quantities, charges, tax
        ''' code and discount are read-only only when the line has a root parent and credits an
        ''' invoice.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            If propertyName.Equals(_LocationProperty.Name) OrElse _
                 propertyName.Equals(_UnitOfMeasureProperty.Name) OrElse _
                 propertyName.Equals(_ProjectProperty.Name) Then

                Return False

            ElseIf propertyName.Equals(_QuantityCreditProperty.Name) OrElse _
                propertyName.Equals(_QuantityReturnProperty.Name) OrElse _
                propertyName.Equals(_UnitChargeExclusiveProperty.Name) OrElse _
                propertyName.Equals(_UnitChargeInclusiveProperty.Name) OrElse _
                 propertyName.Equals(_ChargeExclusiveProperty.Name) OrElse _
                 propertyName.Equals(_ChargeInclusiveProperty.Name) OrElse _
                 propertyName.Equals(_TaxCodeProperty.Name) OrElse _
                 propertyName.Equals(_DiscountPercentageProperty.Name) Then

                ' Must be a credit return
                If RootParent IsNot Nothing AndAlso _
                    SourceDocumentType = GetType(SalesInvoice).Name Then

                    ' When the line has no root parent or does not credit an invoice, the quantity
                    ' and charge fields fall through to the base check below.
                    Return False

                End If

            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function


#End Region

#Region " AddBusinessRules "

        ''' <summary>
        ''' Rules on Account run in priority order, so the job is validated (0) before related
        ''' properties are pulled from it (1).
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Add the validation rules
            ValidationRules.AddRule(Of JCSalesCreditLine)(AddressOf ValidateJob, _AccountProperty, 0)
            ValidationRules.AddRule(Of JCSalesCreditLine)(AddressOf UpdateJCRelatedProperties, _AccountProperty, 1) ' Autofired


            ' The same quantity check is attached to the back-order, return and credit quantities,
            ' so editing any one of them re-runs it.
            ValidationRules.AddRule(Of JCSalesCreditLine)(AddressOf ValidateQuantity, _QuantityBackOrderProperty)
            ValidationRules.AddRule(Of JCSalesCreditLine)(AddressOf ValidateQuantity, _QuantityReturnProperty)
            ValidationRules.AddRule(Of JCSalesCreditLine)(AddressOf ValidateQuantity, _QuantityCreditProperty)
        End Sub

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Protected so instances are created only through the factory methods and the data portal.
        ''' </summary>
        Protected Sub New()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Passes SalesLineType.JC as the account type so Child_Fetch loads the row as a job line.
        ''' </summary>
        Protected Friend Overloads Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As JCSalesCreditLine

            Return DataPortal.FetchChild(Of JCSalesCreditLine)(edr, SalesLineType.JC, currencyDetails)

        End Function

        Protected Friend Overloads Shared Function NewObject() As JCSalesCreditLine
            ' Runs the parameterless Child_Create below.
            Return DataPortal.CreateChild(Of JCSalesCreditLine)()
        End Function

        Protected Friend Overloads Shared Function NewObject(ByVal source As ISalesTransactionLine) As JCSalesCreditLine
            ' Runs the Child_Create overload that copies from an existing line.
            Return DataPortal.CreateChild(Of JCSalesCreditLine)(source)
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub Child_Create()

            ' Set before the base create so base initialisation already sees a JC line.
            MyBase.LoadProperty(_AccountTypeProperty, SalesLineType.JC)
            MyBase.Child_Create()

        End Sub

        Private Overloads Sub Child_Create(ByVal source As ISalesTransactionLine) ' Create from existing

            MyBase.LoadProperty(_AccountTypeProperty, SalesLineType.JC)
            ' Quantities are copied from the source first, then the base chain copies the
            ' remaining fields.
            MyBase.LoadProperty(_QuantityCreditProperty, source.QuantityCredit)
            MyBase.LoadProperty(_QuantityReturnProperty, source.QuantityReturn)
            MyBase.LoadProperty(_QuantityBackOrderProperty, source.QuantityBackOrder)

            ' Do the rest of the create chain
            MyBase.Child_Create(source)

        End Sub

        Private Overloads Sub Child_Fetch( _
            ByVal edr As ExtendedSafeDataReader, _
            ByVal AccountType As SalesLineType, _
            ByVal currencyDetails As CurrencyDetailInfo)

            ' All column reading is done by the shared base helper.
            OnFetch(edr, AccountType, currencyDetails)

        End Sub

        Private Overloads Sub Child_Insert( _
            ByVal parent As SalesCredit, _
            IsPosted As Boolean)

            ' Insert and update share one save path; the posted flag is passed through unchanged.
            OnInsertUpdate(parent, IsPosted)

        End Sub

        Private Overloads Sub Child_Update( _
            ByVal parent As SalesCredit, _
            IsPosted As Boolean)

            OnInsertUpdate(parent, IsPosted)

        End Sub

        Private Overloads Sub Child_DeleteSelf( _
            ByVal parent As SalesCredit, _
            IsPosted As Boolean)

            ' The posted flag is not passed on; deletion depends only on the parent.
            OnDeleteSelf(parent)

        End Sub

#End Region

#End Region

    End Class

    ''' <summary>
    ''' Offset of a customer transaction, identified by source id and transaction type, carrying the
    ''' amount the caller wants to offset.
    ''' </summary>
    <Serializable()> _
    Public Class SalesOffset

        Inherits TransactionOffset(Of SalesOffset)

#Region " Business Properties and Methods "

#Region " Properties "

        ''' <summary>
        ''' Supplied by the caller at fetch time rather than read from the database row.
        ''' </summary>
        Private Shared ReadOnly _CurrencyDetailsProperty As PropertyInfo(Of Calvefen.Vision.Platform.Common.CurrencyDetailInfo) = RegisterProperty(Of Calvefen.Vision.Platform.Common.CurrencyDetailInfo)(Function(c) c.CurrencyDetails)
        Public Overrides ReadOnly Property CurrencyDetails As Calvefen.Vision.Platform.Common.CurrencyDetailInfo
            Get
                Return GetProperty(_CurrencyDetailsProperty)
            End Get
        End Property

        Protected Overrides ReadOnly Property PartyType As PartyType
            Get
                ' Fixed to Customer, as these offsets belong to debtor transactions.
                Return Core.Enumerations.PartyType.Customer
            End Get
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private so the only way to obtain an instance is GetObject through the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function GetObject( _
            ByVal transactionType As TransactionType, _
            ByVal sourceId As Integer, _
            amountOffset As Decimal, _
            currencyDetails As Calvefen.Vision.Platform.Common.CurrencyDetailInfo) As SalesOffset

            ' Dispatches to Child_Fetch below with the same four arguments.
            Return DataPortal.FetchChild(Of SalesOffset)(transactionType, sourceId, amountOffset, currencyDetails)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Runs the getSalesOffset procedure and reads at most the first row; extra rows are
        ''' ignored.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal transactionType As TransactionType, ByVal sourceId As Integer, ByVal amountOffset As Decimal, ByVal currencyDetails As Calvefen.Vision.Platform.Common.CurrencyDetailInfo)

            Using cm = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[getSalesOffset]"

                    cmd.Parameters.AddWithValue("@SourceId", sourceId)
                    cmd.Parameters.AddWithValue("@TransactionTypeId", transactionType)

                    ' Loaded before the query so that, when no row comes back, the object still
                    ' has currency details and remains unprocessed.
                    LoadProperty(_CurrencyDetailsProperty, currencyDetails)
                    LoadProperty(_ProcessProperty, False)

                    Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)

                        If edr.Read Then

                            With edr

                                ' The id comes from GetNextId, not from the row.
                                LoadProperty(_IdProperty, GetNextId())
                                LoadProperty(_TransactionIdProperty, .GetInteger("TransactionId"))
                                LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionTypeId"))
                                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                                LoadProperty(_TransactionNumberProperty, .GetString("Reference"))
                                LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
                                ' Net foreign total as debit minus credit, e.g. debit 0 and credit
                                ' 150 give -150.
                                LoadProperty(_TotalProperty, .GetDecimal("ForeignDebit") - .GetDecimal("ForeignCredit"))
                                LoadProperty(_OutstandingProperty, .GetDecimal("ForeignOutstanding"))
                                LoadProperty(_SettlementDiscountProperty, .GetDecimal("PromptPaymentDiscount"))
                                LoadProperty(_ExchangeRateIsFixedProperty, .GetBoolean("ExchangeRateIsFixed"))
                                LoadProperty(_ExchangeRateProperty, .GetDecimal("ExchangeRate"))
                                LoadProperty(_UnRealisedGainProperty, .GetDecimal("UnRealisedGain"))
                                LoadProperty(_UnRealisedLossProperty, .GetDecimal("UnRealisedLoss"))
                                ' The offset amount is the caller's figure, not a database value.
                                LoadProperty(_AmountProperty, amountOffset)
                                ' Needs Outstanding and SettlementDiscount loaded first; the
                                ' discount is a percentage rounded to 2 places, e.g. outstanding
                                ' 200 at 2.5 gives 5.00 and an amount due of 195.00.
                                LoadProperty(_AmountDueProperty, Me.Outstanding - (Math.Round(Me.Outstanding * (Me.SettlementDiscount / 100), 2, MidpointRounding.AwayFromZero)))
                                ' Set only when a row was found, marking the offset for
                                ' processing.
                                LoadProperty(_ProcessProperty, True)

                                ' Amount rules are checked once all fields are loaded, in the
                                ' fetch rule state.
                                CheckRules(ValidationRuleState.OnFetch, _AmountProperty)

                            End With

                        End If

                    End Using

                End Using

            End Using

        End Sub

#End Region

#End Region

    End Class

    ''' <summary>
    ''' Delivery line for a job account; charge and base cost are derived from the job's outstanding
    ''' figures.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class JCSalesDeliveryLine

        Inherits SalesDeliveryLine

        Implements IJobDetail

#Region " Business Properties and Methods "

#Region " Properties "

        Public ReadOnly Property JobDetails As JobDetailInfo Implements IJobDetail.JobDetails
            Get
                ' Cache lookup keyed by Account on every read, as on the credit line.
                Return DetailInfoCache.GetCache.GetObject(Of JobDetailInfo)(Account)
            End Get
        End Property

#End Region

#Region " Project Property Override "

        Public Overrides Property Project As Integer
            Get
                Return JobDetails.ProjectId
            End Get
            Set(ByVal value As Integer)
                ' The value is ignored; the job's project is stored instead.
                MyBase.LoadProperty(_ProjectProperty, JobDetails.ProjectId)
            End Set
        End Property


#End Region

#Region " Extended Description "

        Public Overrides ReadOnly Property ExtendedDescription As String
            Get
                ' The description always comes from the job.
                Return JobDetails.ExtendedDescription
            End Get
        End Property


#End Region

#Region " Refresh Charge "

        ''' <summary>
        ''' Runs only for a valid job; otherwise charge and base cost keep their current values.
        ''' </summary>
        Protected Overrides Sub RefreshCharge()

            ' Only use the Job values if the job is Costing
            If JobDetails.IsValid Then

                ' Set the wip charge ex to be the outstanding charges
                ChargeExclusive = (JobDetails.OutstandingCharges * CustomerDetails.Group.Currency.BuyRate)

                ' Set the base unit cost to be the outstanding costs
                LoadProperty(_BaseUnitCostProperty, Math.Round(JobDetails.OutstandingCosts.SafeDivide(Me.Quantity), 4, MidpointRounding.AwayFromZero))

            End If

        End Sub

#End Region

#Region " CanWriteProperty "

        ''' <summary>
        ''' Unlike the credit line, only location, unit of measure and project are locked;
        ''' everything else follows the base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            If propertyName.Equals(_LocationProperty.Name) OrElse _
                propertyName.Equals(_UnitOfMeasureProperty.Name) OrElse _
                propertyName.Equals(_ProjectProperty.Name) Then

                Return False

            Else

                Return MyBase.CanWriteProperty(propertyName)

            End If

        End Function


#End Region

#Region " AddBusinessRules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Add the validation rules
            ValidationRules.AddRule(Of JCSalesDeliveryLine)(AddressOf ValidateJob, _AccountProperty, 0)
            ' Priority 1 after the job check at 0, as on the credit line.
            ValidationRules.AddRule(Of JCSalesDeliveryLine)(AddressOf UpdateJCRelatedProperties, _AccountProperty, 1) ' Autofired


            ' Order quantity is checked against a maximum whenever it changes.
            ValidationRules.AddRule(Of JCSalesDeliveryLine)(AddressOf MaximumQuantity, _QuantityOrderProperty)
        End Sub

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Protected so instances come only from the factory methods.
        ''' </summary>
        Protected Sub New()
        End Sub

#End Region

#Region " Factory Methods "

        Protected Friend Overloads Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As JCSalesDeliveryLine

            ' Fetches as a JC line from the current reader row.
            Return DataPortal.FetchChild(Of JCSalesDeliveryLine)(edr, SalesLineType.JC, currencyDetails)

        End Function

        Protected Friend Overloads Shared Function NewObject() As JCSalesDeliveryLine
            Return DataPortal.CreateChild(Of JCSalesDeliveryLine)()
        End Function

        Protected Friend Overloads Shared Function NewObject(ByVal source As ISalesTransactionLine) As JCSalesDeliveryLine
            Return DataPortal.CreateChild(Of JCSalesDeliveryLine)(source)
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub Child_Create()

            ' Account type is set before the base create runs.
            MyBase.LoadProperty(_AccountTypeProperty, SalesLineType.JC)
            MyBase.Child_Create()

        End Sub

        Private Overloads Sub Child_Create(ByVal source As ISalesTransactionLine) ' Create from existing

            MyBase.LoadProperty(_AccountTypeProperty, SalesLineType.JC)
            ' Copies the deliver and order quantities before the base chain copies the rest.
            MyBase.LoadProperty(_QuantityDeliverProperty, source.QuantityDeliver)
            MyBase.LoadProperty(_QuantityOrderProperty, source.QuantityOrder)

            ' Do the rest of the create chain
            MyBase.Child_Create(source)

        End Sub

        Private Overloads Sub Child_Fetch( _
            ByVal edr As ExtendedSafeDataReader, _
            ByVal AccountType As SalesLineType, _
            currencyDetails As CurrencyDetailInfo)

            ' Column reading is left to the shared base helper.
            OnFetch(edr, AccountType, currencyDetails)

        End Sub

        Private Overloads Sub Child_Insert( _
            ByVal parent As SalesDelivery, _
            IsPosted As Boolean)

            ' Insert and update share one save path.
            OnInsertUpdate(parent, IsPosted)

        End Sub

        Private Overloads Sub Child_Update( _
            ByVal parent As SalesDelivery, _
            IsPosted As Boolean)

            OnInsertUpdate(parent, IsPosted)

        End Sub

        Private Overloads Sub Child_DeleteSelf(ByVal parent As SalesDelivery, ByVal IsPosted As Boolean)

            ' The posted flag is not used when deleting.
            OnDeleteSelf(parent)

        End Sub


#End Region

#End Region

    End Class

End Namespace
