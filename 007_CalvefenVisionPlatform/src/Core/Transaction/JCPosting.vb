Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Core.Transaction

    ''' <summary>
    ''' Immutable job costing ledger line, built by two families of factories. The cost factories
    ''' (supplier, product, staff, account and bank) go through NewObject and mark it a charge
    ''' posting. The NewIncome overloads mark it a non-charge posting and fill customer, actual
    ''' cost, retention and offsets instead. Any field a factory does not set keeps its default of
    ''' zero, an empty string or Nothing.
    ''' </summary>
    <Serializable()> _
    Public Class JCPosting
        Implements IPostJCTransactionLine

#Region " Business Properties "

        Private _job As Integer = 0
        ''' <summary>
        ''' Gets the Job.
        ''' </summary>
        ''' <value></value>
        ''' <returns>An Integer value</returns>
        Public ReadOnly Property Job() As Integer Implements IPostJCTransactionLine.Job
            Get
                Return Me._job
            End Get
        End Property

        ''' <summary>
        ''' Set only by the cost factories. Income postings leave it at the enum's zero value.
        ''' </summary>
        Private _accountType As JobLineType
        ''' <summary>
        ''' Gets the JobLineType, this will default to the correct value depending on what factory method is used to create the instance of <see cref="JCPosting"/>.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A JobLineType value</returns>
        Public ReadOnly Property AccountType() As JobLineType Implements IPostJCTransactionLine.AccountType
            Get
                Return Me._accountType
            End Get
        End Property

        Private _credit As Decimal = 0
        ''' <summary>
        ''' Gets the Credit Component.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A Decimal value</returns>
        Public ReadOnly Property Credit() As Decimal Implements IPostJCTransactionLine.Credit
            Get
                Return Me._credit
            End Get
        End Property

        Private _debit As Decimal = 0
        ''' <summary>
        ''' Gets the Debit Component
        ''' </summary>
        ''' <value></value>
        ''' <returns>A Decimal value</returns>
        Public ReadOnly Property Debit() As Decimal Implements IPostJCTransactionLine.Debit
            Get
                Return Me._debit
            End Get
        End Property

        Private _description As String = ""
        ''' <summary>
        ''' Gets the Description.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A String value</returns>
        Public ReadOnly Property Description() As String Implements IPostJCTransactionLine.Description
            Get
                Return Me._description
            End Get
        End Property

        ''' <summary>
        ''' Filled only for charge postings. Income postings leave it at zero.
        ''' </summary>
        Private _estimatedCharge As Decimal
        ''' <summary>
        ''' Gets the EstimatedCharge.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A Decimal value</returns>
        Public ReadOnly Property EstimatedCharge() As Decimal Implements IPostJCTransactionLine.EstimatedCharge
            Get
                Return _estimatedCharge
            End Get
        End Property

        Private _reference As String = ""
        ''' <summary>
        ''' Gets the Reference.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A String value</returns>
        Public ReadOnly Property Reference() As String Implements IPostJCTransactionLine.Reference
            Get
                Return Me._reference
            End Get
        End Property

        Private _transactionDate As Date
        ''' <summary>
        ''' Gets the TransactionDate
        ''' </summary>
        ''' <value></value>
        ''' <returns>A DateTime value</returns>
        Public ReadOnly Property TransactionDate() As Date Implements IPostJCTransactionLine.TransactionDate
            Get
                Return Me._transactionDate
            End Get
        End Property

        Private _externalReference As String = ""
        ''' <summary>
        ''' Gets the ExternalReference.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A String value</returns>
        Public ReadOnly Property ExternalReference() As String Implements IPostJCTransactionLine.ExternalReference
            Get
                Return _externalReference
            End Get
        End Property

        ''' <summary>
        ''' Every factory assigns this, so the SalesInvoice default never reaches a caller.
        ''' </summary>
        Private _transactionType As TransactionType = TransactionType.SalesInvoice
        ''' <summary>
        ''' Gets the TransactionType.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A TransactionType value</returns>
        Public ReadOnly Property TransactionType() As TransactionType Implements IPostJCTransactionLine.TransactionType
            Get
                Return Me._transactionType
            End Get
        End Property

        Private _sourceId As Integer
        ''' <summary>
        ''' Gets the SourceId.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A Int32 value</returns>
        Public ReadOnly Property SourceId() As Integer Implements IPostJCTransactionLine.SourceId
            Get
                Return Me._sourceId
            End Get
        End Property

        Private _parentSourceId As Integer
        ''' <summary>
        ''' Gets any possible parent source Id
        ''' </summary>
        ''' <value></value>
        ''' <returns>A Integer value</returns>
        Public ReadOnly Property ParentSourceId() As Integer Implements IPostJCTransactionLine.ParentSourceId
            Get
                Return Me._parentSourceId
            End Get
        End Property

        ''' <summary>
        ''' Every factory assigns this too. The cost factories use JobCost when the caller omits it.
        ''' The second NewIncome overload copies the posting's own transaction type into it.
        ''' </summary>
        Private _parentSourceTransactionType As TransactionType = TransactionType.SalesInvoice
        ''' <summary>
        ''' Gets any possible parent source transaction type that triggered this transaction eg. delivery docket
        ''' default is nothing.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A TransactionType value</returns>
        Public ReadOnly Property ParentSourceTransactionType() As TransactionType Implements IPostJCTransactionLine.ParentSourceTransactionType
            Get
                Return Me._parentSourceTransactionType
            End Get
        End Property

        Private _costCentre As Integer
        ''' <summary>
        ''' Gets the CostCentre.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A Int32 value</returns>
        Public ReadOnly Property CostCentre() As Integer Implements IPostJCTransactionLine.CostCentre
            Get
                Return Me._costCentre
            End Get
        End Property

        Private _stage As Integer
        ''' <summary>
        ''' Gets the Stage.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A Int32 value</returns>
        Public ReadOnly Property Stage() As Integer Implements IPostJCTransactionLine.Stage
            Get
                Return Me._stage
            End Get
        End Property

        Private _costCategory As Integer
        ''' <summary>
        ''' Gets the CostCategory.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A  Int32 value</returns>
        Public ReadOnly Property CostCategory() As Integer Implements IPostJCTransactionLine.CostCategory
            Get
                Return Me._costCategory
            End Get
        End Property

        Private _account As Integer
        ''' <summary>
        ''' Gets the Account.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A Int32 value</returns>
        Public ReadOnly Property Account() As Integer Implements IPostJCTransactionLine.Account
            Get
                Return Me._account
            End Get
        End Property

        Private _product As Integer
        ''' <summary>
        ''' Gets the Product.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A Int32 value</returns>
        Public ReadOnly Property Product() As Integer Implements IPostJCTransactionLine.Product
            Get
                Return Me._product
            End Get
        End Property

        ''' <summary>
        ''' Only charge postings carry a quantity. Income postings leave it at zero.
        ''' </summary>
        Private _quantity As Decimal
        ''' <summary>
        ''' Gets the Quantity.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A Decimal value</returns>
        Public ReadOnly Property Quantity() As Decimal Implements IPostJCTransactionLine.Quantity
            Get
                Return Me._quantity
            End Get
        End Property

        Private _staff As Integer
        ''' <summary>
        ''' Gets the Staff.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A Int32 value</returns>
        Public ReadOnly Property Staff() As Integer Implements IPostJCTransactionLine.Staff
            Get
                Return Me._staff
            End Get
        End Property

        Private _supplier As Integer
        ''' <summary>
        ''' Gets the Supplier
        ''' </summary>
        ''' <value></value>
        ''' <returns>A Int32 value</returns>
        Public ReadOnly Property Supplier() As Integer Implements IPostJCTransactionLine.Supplier
            Get
                Return Me._supplier
            End Get
        End Property

        Private _customer As Integer
        ''' <summary>
        ''' Gets the Customer.
        ''' </summary>
        ''' <value></value>
        ''' <returns>An Int32</returns>
        Public ReadOnly Property Customer() As Integer Implements IPostJCTransactionLine.Customer
            Get
                Return Me._customer
            End Get
        End Property

        ''' <summary>
        ''' Only the NewIncome overloads set this. Charge postings leave it at zero.
        ''' </summary>
        Private _actualCost As Decimal
        ''' <summary>
        ''' Gets the ActualCost.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A Decimal value</returns>
        Public ReadOnly Property ActualCost() As Decimal Implements IPostJCTransactionLine.ActualCost
            Get
                Return Me._actualCost
            End Get
        End Property


        ''' <summary>
        ''' True for every posting built through NewObject and False for every posting built through
        ''' NewIncome. Which of the other fields are filled follows from this split.
        ''' </summary>
        Private _chargePosting As Boolean
        ''' <summary>
        ''' Gets whether or not this is a charge posting
        ''' </summary>
        ''' <value></value>
        ''' <returns>A Boolean value</returns>
        Public ReadOnly Property ChargePosting() As Boolean Implements IPostJCTransactionLine.ChargePosting
            Get
                Return Me._chargePosting
            End Get
        End Property

        ''' <summary>
        ''' Only NewStaffCost passes a labour rate or labour type. Every other factory sends zero.
        ''' </summary>
        Private _labourRate As Integer = 0
        ''' <summary>
        ''' Gets the LabourRate.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A Integer value</returns>
        Public ReadOnly Property LabourRate() As Integer Implements IPostJCTransactionLine.LabourRate
            Get
                Return Me._labourRate
            End Get
        End Property


        Private _labourType As Integer = 0
        ''' <summary>
        ''' Gets the LabourType.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A Integer value</returns>
        Public ReadOnly Property LabourType() As Integer Implements IPostJCTransactionLine.LabourType
            Get
                Return Me._labourType
            End Get
        End Property


        ''' <summary>
        ''' Left as Nothing for charge postings. NewIncome stores the sequence exactly as given, so
        ''' readers must allow for Nothing.
        ''' </summary>
        Private _offsets As IEnumerable(Of IJobOffset) = Nothing
        ''' <summary>
        ''' Gets the Offsets.
        ''' </summary>
        ''' <value></value>
        ''' <returns>An <see cref="IEnumerable">IEnumerable</see>(of <see cref="IJobOffset">IJobOffset</see>).</returns>
        Public ReadOnly Property Offsets() As IEnumerable(Of IJobOffset) Implements IPostJCTransactionLine.Offsets
            Get
                Return Me._offsets
            End Get
        End Property


        ''' <summary>
        ''' Assigning Nothing to a Decimal gives zero, so a posting without retention reports 0.
        ''' </summary>
        Private _retentionAmount As Decimal = Nothing
        ''' <summary>
        ''' Gets the RetentionAmount
        ''' </summary>
        ''' <value></value>
        ''' <returns>A Decimal value</returns>
        Public ReadOnly Property RetentionAmount As Decimal Implements IPostJCTransactionLine.RetentionAmount
            Get
                Return _retentionAmount
            End Get
        End Property

        ''' <summary>
        ''' Nothing on an Integer is zero. The first NewIncome overload passes Nothing, which leaves
        ''' the tax code at 0.
        ''' </summary>
        Private _retentionTaxCode As Integer = Nothing
        Public ReadOnly Property RetentionTaxCode As Integer Implements IPostJCTransactionLine.RetentionTaxCode
            Get
                Return Me._retentionTaxCode
            End Get
        End Property
#End Region 'Business Properties

#Region " Constructors "

        ''' <summary>
        ''' Private, so instances only come from the shared factories below, and every instance goes
        ''' through their sign handling.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods.
        End Sub

        ''' <summary>
        ''' Factory method. Creates a new <see cref="JCPosting" /> with a <see cref="JobLineType"/> of <see cref="JobLineType.CR">CR</see>.
        ''' </summary>
        ''' <returns></returns>
        Public Shared Function NewSupplierCost(ByVal job As Integer, ByVal accountType As JobLineType, ByVal supplier As Integer, ByVal product As Integer, ByVal sourceId As Integer, ByVal quantity As Decimal, ByVal debit As Decimal, ByVal credit As Decimal, ByVal estimatedCharge As Decimal, ByVal description As String, ByVal reference As String, ByVal externalReference As String, ByVal transactionDate As Date, ByVal transactionType As TransactionType, ByVal costCentre As Integer, ByVal stage As Integer, ByVal costCategory As Integer, Optional ByVal parentSourceId As Integer = 0, Optional ByVal parentSourceTransactionType As TransactionType = TransactionType.JobCost) As JCPosting

            ' A supplier cost must be a CR line. Any other line type throws before an object is
            ' built.
            If accountType <> JobLineType.CR Then
                Throw New ArgumentException("Unable to create a supplier cost that is not a CR")
            End If
            ' Supplier and product are kept. Staff, account, labour type and labour rate are
            ' passed as zero.
            Return NewObject(job, accountType, sourceId, parentSourceId, parentSourceTransactionType, quantity, debit, credit, estimatedCharge, description, reference, externalReference, transactionDate, transactionType, costCentre, stage, costCategory, supplier, product, 0, 0, 0, 0)

        End Function

        ''' <summary>
        ''' Factory method. Creates a new <see cref="JCPosting" /> with a <see cref="JobLineType"/> of <see cref="JobLineType.IC">IC</see>.
        ''' </summary>
        ''' <returns></returns>
        Public Shared Function NewProductCost(ByVal job As Integer, ByVal accountType As JobLineType, ByVal product As Integer, ByVal sourceId As Integer, ByVal quantity As Decimal, ByVal debit As Decimal, ByVal credit As Decimal, ByVal estimatedCharge As Decimal, ByVal description As String, ByVal reference As String, ByVal externalReference As String, ByVal transactionDate As Date, ByVal transactionType As TransactionType, ByVal costCentre As Integer, ByVal stage As Integer, ByVal costCategory As Integer, ByVal project As Integer, Optional ByVal parentSourceId As Integer = 0, Optional ByVal parentSourceTransactionType As TransactionType = TransactionType.JobCost) As JCPosting

            ' A product cost must be an IC line. The supplier is sent as zero, so a product cost
            ' never names a supplier.
            If accountType <> JobLineType.IC Then
                Throw New ArgumentException("Unable to create a product cost that is not a IC")
            End If
            Return NewObject(job, accountType, sourceId, parentSourceId, parentSourceTransactionType, quantity, debit, credit, estimatedCharge, description, reference, externalReference, transactionDate, transactionType, costCentre, stage, costCategory, 0, product, 0, 0, 0, 0)

        End Function

        ''' <summary>
        ''' Factory method. Creates a new <see cref="JCPosting" /> with a <see cref="JobLineType"/> of <see cref="JobLineType.LB">LB</see>.
        ''' </summary>
        ''' <returns></returns>
        Public Shared Function NewStaffCost(ByVal job As Integer, ByVal staff As Integer, ByVal sourceId As Integer,
                                            ByVal quantity As Decimal, ByVal debit As Decimal, ByVal credit As Decimal,
                                            ByVal estimatedCharge As Decimal, ByVal description As String, ByVal reference As String,
                                            ByVal externalReference As String, ByVal transactionDate As Date,
                                            ByVal transactionType As TransactionType, ByVal costCentre As Integer, ByVal stage As Integer,
                                            ByVal costCategory As Integer, ByVal labourType As Integer, ByVal labourRate As Integer,
                                            Optional ByVal parentSourceId As Integer = 0,
                                            Optional ByVal parentSourceTransactionType As TransactionType = TransactionType.JobCost) As JCPosting

            ' The line type is fixed to LB, so no check is needed. NewObject takes labour type
            ' before labour rate, which is the reverse of this method's parameter order.
            Return NewObject(job, JobLineType.LB, sourceId, parentSourceId, parentSourceTransactionType, quantity, debit, credit, estimatedCharge, description, reference, externalReference, transactionDate,
                       transactionType, costCentre, stage, costCategory, 0, 0, staff, 0, labourType, labourRate)

        End Function

        ''' <summary>
        ''' Factory method. Creates a new <see cref="JCPosting" /> with a <see cref="JobLineType"/> of <see cref="JobLineType.GL">GL</see>.
        ''' </summary>
        ''' <returns></returns>
        Public Shared Function NewAccountCost(ByVal job As Integer, ByVal account As Integer, ByVal sourceId As Integer, ByVal quantity As Decimal, ByVal debit As Decimal, ByVal credit As Decimal, ByVal estimatedCharge As Decimal, ByVal description As String, ByVal reference As String, ByVal externalReference As String, ByVal transactionDate As Date, ByVal transactionType As TransactionType, ByVal costCentre As Integer, ByVal stage As Integer, ByVal costCategory As Integer, Optional ByVal parentSourceId As Integer = 0, Optional ByVal parentSourceTransactionType As TransactionType = TransactionType.JobCost) As JCPosting

            ' The line type is fixed to GL. The account fills the account slot, and supplier,
            ' product and staff are zero.
            Return NewObject(job, JobLineType.GL, sourceId, parentSourceId, parentSourceTransactionType, quantity, debit, credit, estimatedCharge, description, reference, externalReference, transactionDate, transactionType, costCentre, stage, costCategory, 0, 0, 0, account, 0, 0)

        End Function

        ''' <summary>
        ''' Factory method. Creates a new <see cref="JCPosting" /> with a <see cref="JobLineType"/> of <see cref="JobLineType.CB">CB</see>.
        ''' </summary>
        ''' <returns></returns>
        Public Shared Function NewBankCost(ByVal job As Integer, ByVal accountType As JobLineType, ByVal account As Integer, ByVal sourceId As Integer, ByVal quantity As Decimal, ByVal debit As Decimal, ByVal credit As Decimal, ByVal estimatedCharge As Decimal, ByVal description As String, ByVal reference As String, ByVal externalReference As String, ByVal transactionDate As Date, ByVal transactionType As TransactionType, ByVal costCentre As Integer, ByVal stage As Integer, ByVal costCategory As Integer, Optional ByVal parentSourceId As Integer = 0, Optional ByVal parentSourceTransactionType As TransactionType = TransactionType.JobCost) As JCPosting

            ' A bank cost must be a CB line, even though the caller supplies the type.
            If accountType <> JobLineType.CB Then
                Throw New ArgumentException("Unable to create a bank cost that is not a CB")
            End If
            ' Same field layout as an account cost; only the line type differs.
            Return NewObject(job, accountType, sourceId, parentSourceId, parentSourceTransactionType, quantity, debit, credit, estimatedCharge, description, reference, externalReference, transactionDate, transactionType, costCentre, stage, costCategory, 0, 0, 0, account, 0, 0)

        End Function

        ''' <summary>
        ''' Factory method. Creates a new <see cref="JCPosting" /> used for posting to WIP Income and Debtors Control.
        ''' </summary>
        ''' <returns></returns>
        Public Shared Function NewIncome(ByVal job As Integer, ByVal customer As Integer, ByVal sourceId As Integer, ByVal parentSourceId As Integer, ByVal parentSourceTransactionType As TransactionType, ByVal debit As Decimal, ByVal credit As Decimal, ByVal actualCost As Decimal, ByVal description As String, ByVal reference As String, ByVal externalReference As String, ByVal transactionDate As Date, ByVal transactionType As TransactionType, ByVal offsets As IEnumerable(Of IJobOffset)) As JCPosting

            ' Delegates with no retention: the amount is zero and the tax code is Nothing, which
            ' becomes 0. Customer is the second argument here but the thirteenth in the full
            ' overload, so arguments cannot be carried between overloads by position.
            Return NewIncome(job, sourceId, parentSourceId, parentSourceTransactionType, debit, credit, actualCost, description, reference, externalReference, transactionDate, transactionType, customer, Decimal.Zero, Nothing, offsets)

        End Function

        ''' <summary>
        ''' Income overload that carries retention, for a posting with no parent source.
        ''' </summary>
        Public Shared Function NewIncome(ByVal job As Integer, ByVal customer As Integer, ByVal sourceId As Integer, ByVal debit As Decimal, ByVal credit As Decimal, ByVal actualCost As Decimal, ByVal description As String, ByVal reference As String, ByVal externalReference As String, ByVal transactionDate As Date, ByVal transactionType As TransactionType, ByVal retentionAmount As Decimal, ByVal retentionTaxCode As Integer, ByVal offsets As IEnumerable(Of IJobOffset)) As JCPosting

            ' With no parent source, the parent id is 0 and the parent transaction type is set to
            ' this posting's own transaction type.
            Return NewIncome(job, sourceId,
                             0, transactionType,
                             debit, credit,
                             actualCost, description,
                             reference, externalReference,
                             transactionDate, transactionType,
                             customer, retentionAmount, retentionTaxCode, offsets)

        End Function

        ''' <summary>
        ''' Factory method. Creates a new <see cref="JCPosting" />
        ''' </summary>
        ''' <returns></returns>
        Private Shared Function NewObject(ByVal job As Integer, ByVal accountType As JobLineType, ByVal sourceId As Integer, ByVal parentSourceId As Integer, ByVal parentSourceTransactionType As TransactionType, ByVal quantity As Decimal, ByVal debit As Decimal, ByVal credit As Decimal, ByVal estimatedCharge As Decimal, ByVal description As String, ByVal reference As String, ByVal externalReference As String, ByVal transactionDate As Date, ByVal transactionType As TransactionType, ByVal costCentre As Integer, ByVal stage As Integer, ByVal costCategory As Integer, ByVal supplier As Integer, ByVal product As Integer, ByVal staff As Integer, ByVal account As Integer, ByVal labourType As Integer, ByVal labourRate As Integer) As JCPosting
            ' Charge posting. Everything that identifies the cost line is copied in, while
            ' customer, actual cost, retention and offsets keep their defaults.
            Dim jcPosting As New JCPosting() With {
                            ._chargePosting = True,
                            ._sourceId = sourceId,
                            ._parentSourceId = parentSourceId,
                            ._parentSourceTransactionType = parentSourceTransactionType,
                            ._job = job,
                            ._description = description,
                            ._reference = reference,
                            ._quantity = quantity,
                            ._externalReference = externalReference,
                            ._transactionDate = transactionDate,
                            ._transactionType = transactionType,
                            ._costCentre = costCentre,
                            ._stage = stage,
                            ._costCategory = costCategory,
                            ._account = account,
                            ._supplier = supplier,
                            ._product = product,
                            ._staff = staff,
                            ._estimatedCharge = estimatedCharge,
                            ._accountType = accountType,
                            ._labourRate = labourRate,
                            ._labourType = labourType
                            }
            With jcPosting
                ' Signs are normalised so that stored amounts are never negative. A negative debit
                ' becomes a credit: debit -75 with credit 0 stores debit 0 and credit 75. A zero
                ' amount leaves its field at zero.
                If debit < 0 Then
                    ._credit = Math.Abs(debit)
                ElseIf debit <> 0 Then
                    ._debit = debit
                End If

                ' Runs after the debit block. A negative credit becomes a debit, so credit -20
                ' with debit 0 stores debit 20. No check here rejects a debit and a credit that
                ' are both non-zero.
                If credit < 0 Then
                    ._debit += Math.Abs(credit)
                ElseIf credit <> 0 Then
                    ._credit += credit
                End If


            End With
            Return jcPosting
        End Function

        ''' <summary>
        ''' Factory Method. Creates a new <see cref="JCPosting"/> with the objective to post directly to the underlying control accounts.
        ''' </summary>
        ''' <param name="job">The Job Identity.</param>
        ''' <param name="sourceId">The SourceId</param>
        ''' <param name="debit">The Debit Amount.</param>
        ''' <param name="credit">The Credit Amount.</param>
        ''' <param name="actualCost">The ActualCost</param>
        ''' <param name="description">The description.</param>
        ''' <param name="reference">The reference.</param>
        ''' <param name="externalReference">The external reference</param>
        ''' <param name="transactionDate">The transactionDate.</param>
        ''' <param name="transactionType">The transactionType.</param>
        ''' <param name="offsets">The offsets.</param>
        ''' <returns></returns>
        Public Shared Function NewIncome(ByVal job As Integer, ByVal sourceId As Integer, ByVal parentSourceId As Integer, ByVal parentSourceTransactionType As TransactionType, ByVal debit As Decimal, ByVal credit As Decimal, ByVal actualCost As Decimal, ByVal description As String, ByVal reference As String, ByVal externalReference As String, ByVal transactionDate As Date, ByVal transactionType As TransactionType, ByVal customer As Integer, ByVal retentionAmount As Decimal, ByVal retentionTaxCode As Integer, ByVal offsets As IEnumerable(Of IJobOffset)) As JCPosting

            ' Non-charge posting aimed at the control accounts. The job line type, quantity,
            ' estimated charge, cost centre, stage, cost category, account, supplier, product and
            ' staff all stay at zero.
            Dim jcPosting As New JCPosting() With
                {
                ._chargePosting = False,
                ._sourceId = sourceId,
                ._parentSourceId = parentSourceId,
                ._parentSourceTransactionType = parentSourceTransactionType,
                ._job = job,
                ._description = description,
                ._reference = reference,
                ._externalReference = externalReference,
                ._transactionDate = transactionDate,
                ._transactionType = transactionType,
                ._actualCost = actualCost,
                ._customer = customer,
                ._retentionAmount = retentionAmount,
                ._retentionTaxCode = retentionTaxCode,
                ._offsets = offsets
                }
            With jcPosting
                ' Same sign rule as NewObject: a negative amount moves to the other side as its
                ' absolute value. For example, credit -300 is stored as debit 300.
                If debit < 0 Then
                    ._credit = Math.Abs(debit)
                ElseIf debit <> 0 Then
                    ._debit = debit
                End If

                If credit < 0 Then
                    ._debit += Math.Abs(credit)
                ElseIf credit <> 0 Then
                    ._credit += credit
                End If
            End With
            Return jcPosting

        End Function

#End Region 'Constructors

#Region "Factory Methods"

#End Region 'Factory Methods

#Region "Shared Methods"

#End Region 'Shared Methods

#Region " Child Data Access "

#End Region

End Class 'JCPosting

End Namespace
