Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace Common.Enquiry
    ''' <summary>
    ''' Read-only row for one cashbook transaction line. It is built only from the current row of a
    ''' data reader, through GetObject, and is serializable so the data portal can carry it. Both
    ''' viewer interfaces are served from the same loaded values, so a change to a loaded property
    ''' changes what both viewers show.
    ''' </summary>
    <Serializable()> _
    Public Class CashbookLineInfo
        Inherits CalvefenReadOnlyBase(Of CashbookLineInfo)
        Implements ITransactionLineViewerInfo
        Implements IEnquiryDetail
#Region " Business Methods "

#Region " Structural Properties "

        ''' <summary>
        ''' This is the cashbook line's own key (CashbookLineId), not the cashbook header;
        ''' TransactionId holds the header key.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)
        Public Overrides ReadOnly Property Id As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                ' The only write to this value is the LoadProperty call in Child_Fetch, which
                ' fills it from the CashbookLineId column. Because instances come only through
                ' GetObject, a line's key is set once per fetch and never changes afterwards.
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The cashbook header key, loaded from CashbookId. IEnquiryDetail.TransactionId returns
        ''' it, so an enquiry opens the whole cashbook transaction rather than the single line.
        ''' </summary>
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.TransactionId)
        Public ReadOnly Property TransactionId As Integer Implements ITransactionLineViewerInfo.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Also returned as IEnquiryDetail.ObjectId, paired with ObjectType.Account, so the
        ''' enquiry's object link points at the bank account.
        ''' </summary>
        Private Shared ReadOnly _BankAccountIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.BankAccountId)
        Public ReadOnly Property BankAccountId As Integer
            Get
                Return GetProperty(_BankAccountIdProperty)
            End Get
            
        End Property

        ''' <summary>
        ''' Never loaded from data: every line in this class reports Cashbook, whatever the source
        ''' row holds.
        ''' </summary>
        Public ReadOnly Property TransactionType As Enumerations.TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                ' This constant is the single source for the type on this class.
                ' TransactionTypeName and the nullable IEnquiryDetail.TransactionType both read
                ' it, so changing it here changes all three members together.
                Return TransactionType.Cashbook
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the CashbookNumber column, which belongs to the cashbook header. Every line
        ''' of the same cashbook therefore reports the same TransactionNumber, and LineNumber is
        ''' what tells the lines apart.
        ''' </summary>
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TransactionNumber)
        Public ReadOnly Property TransactionNumber As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
            
        End Property

        ''' <summary>
        ''' Filled through GetDateTime from the TransactionDate column. Each line carries its own
        ''' copy of the date from the row it was read from.
        ''' </summary>
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(p) p.TransactionDate)
        Public ReadOnly Property TransactionDate As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            
        End Property

        Private Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AccountType)
        Public ReadOnly Property AccountType As String
            Get
                Return GetProperty(_AccountTypeProperty)
            End Get
            
        End Property

        ''' <summary>
        ''' Loaded from the LineNo column. The Integer type is given explicitly in that LoadProperty
        ''' call, but the stored value is the same either way.
        ''' </summary>
        Private Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.LineNumber)
        ''' <summary>
        ''' Shared by ITransactionLineViewerInfo and, through IEnquiryDetail_LineNumber, by
        ''' IEnquiryDetail, so both viewers see the same line number.
        ''' </summary>
        Public ReadOnly Property LineNumber As Integer
            Get
                Return GetProperty(_LineNumberProperty)
            End Get
            
        End Property

        ''' <summary>
        ''' Loaded as text from the Payee column of the same row.
        ''' </summary>
        Private Shared ReadOnly _PayeeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Payee)
        Public ReadOnly Property Payee As String
            Get
                Return GetProperty(_PayeeProperty)
            End Get
            
        End Property

        ''' <summary>
        ''' This is the line's own Description column. The header text is loaded separately into
        ''' CashbookDescription, so a caller that wants the cashbook's description must read that
        ''' property instead.
        ''' </summary>
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Description)
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            
        End Property

        ''' <summary>
        ''' Filled from the CashBookDescription column, whose name differs in case from the property
        ''' name. Every line of one cashbook carries the same header text here.
        ''' </summary>
        Private Shared ReadOnly _CashbookDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.CashbookDescription)
        Public ReadOnly Property CashbookDescription As String
            Get
                Return GetProperty(_CashbookDescriptionProperty)
            End Get
            
        End Property

        ''' <summary>
        ''' The four audit members, CreatedBy, CreatedOn, LastModifiedBy and LastModifiedOn, are
        ''' each loaded from a column of the same name near the end of Child_Fetch.
        ''' </summary>
        Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.CreatedBy)
        Public ReadOnly Property CreatedBy As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
            
        End Property

        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(p) p.CreatedOn)
        Public ReadOnly Property CreatedOn As Date
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
            
        End Property

        Private Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.LastModifiedBy)
        Public ReadOnly Property LastModifiedBy As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
            
        End Property

        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(p) p.LastModifiedOn)
        Public ReadOnly Property LastModifiedOn As Date
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
            
        End Property

        ''' <summary>
        ''' Holds the ProjectId key. ProjectCode and ProjectDescription are read from the same row
        ''' alongside it, so showing the project needs no further lookup.
        ''' </summary>
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Project)
        Public ReadOnly Property Project As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            
        End Property

        ''' <summary>
        ''' Reference and GroupReference are loaded as text from columns of the same names, with no
        ''' change made to either value.
        ''' </summary>
        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Reference)
        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
            
        End Property

        Private Shared ReadOnly _GroupReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.GroupReference)
        Public ReadOnly Property GroupReference As String
            Get
                Return GetProperty(_GroupReferenceProperty)
            End Get
            
        End Property

        ''' <summary>
        ''' Not a registered property. It is worked out on each read from the constant Cashbook
        ''' type, so it is the same for every instance.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                ' The Cashbook enum value is turned into its member name by ToString, and that
                ' name is then passed through the ToFriendlyName extension to give display text.
                ' Nothing stored in the row affects the result.
                Return TransactionType.ToString.ToFriendlyName
            End Get

        End Property

        ''' <summary>
        ''' Loaded from the AuditNo column. IEnquiryDetail.AuditNo returns this same value, so both
        ''' viewers show the same audit number.
        ''' </summary>
        Private Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AuditNo)
        Public ReadOnly Property AuditNo As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get

        End Property

        ''' <summary>
        ''' BankAccountCode and BankAccountDescription are loaded with BankAccountId. They describe
        ''' the same account that IEnquiryDetail.ObjectId points at.
        ''' </summary>
        Private Shared ReadOnly _BankAccountCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.BankAccountCode)
        Public ReadOnly Property BankAccountCode As String
            Get
                Return GetProperty(_BankAccountCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _BankAccountDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.BankAccountDescription)
        Public ReadOnly Property BankAccountDescription As String
            Get
                Return GetProperty(_BankAccountDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' ProjectCode and ProjectDescription are loaded from the row next to the Project key, so
        ''' the project can be displayed without a lookup.
        ''' </summary>
        Private Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ProjectCode)
        Public ReadOnly Property ProjectCode As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ProjectDescription)
        Public ReadOnly Property ProjectDescription As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returns the same Account constant as IEnquiryDetail_ObjectType, which gives that
        ''' constant directly rather than reading this property.
        ''' </summary>
        Private ReadOnly Property ObjectType As ObjectType
            Get
                Return ObjectType.Account
            End Get
        End Property

        ''' <summary>
        ''' Payment and Deposit are stored exactly as read, with no sign change. Both are read again
        ''' later in Child_Fetch as part of the denominator for DiscountPercentage.
        ''' </summary>
        Private Shared ReadOnly _PaymentProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Payment)
        Public ReadOnly Property Payment As Decimal
            Get
                Return GetProperty(_PaymentProperty)
            End Get
        End Property

        Private Shared ReadOnly _DepositProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Deposit)
        Public ReadOnly Property Deposit As Decimal
            Get
                Return GetProperty(_DepositProperty)
            End Get
        End Property

        ''' <summary>
        ''' Withholding is filled from the WithHoldingAmount column. ForeignWithholding comes from
        ''' ForeignWithHoldingAmount in the same way.
        ''' </summary>
        Private Shared ReadOnly _WithholdingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Withholding)
        Public ReadOnly Property Withholding As Decimal
            Get
                Return GetProperty(_WithholdingProperty)
            End Get
        End Property

        Private Shared ReadOnly _ForeignWithholdingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.ForeignWithholding)
        Public ReadOnly Property ForeignWithholding As Decimal
            Get
                Return GetProperty(_ForeignWithholdingProperty)
            End Get
        End Property

        ''' <summary>
        ''' ForeignPayment decides the sign of both Tax and ForeignTax during the fetch. Its value
        ''' therefore shapes those two properties as well as its own.
        ''' </summary>
        Private Shared ReadOnly _ForeignPaymentProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.ForeignPayment)
        Public ReadOnly Property ForeignPayment As Decimal
            Get
                Return GetProperty(_ForeignPaymentProperty)
            End Get
        End Property

        Private Shared ReadOnly _ForeignDepositProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.ForeignDeposit)
        Public ReadOnly Property ForeignDeposit As Decimal
            Get
                Return GetProperty(_ForeignDepositProperty)
            End Get
        End Property

        ''' <summary>
        ''' Voluntary and ForeignVoluntary are read from the VoluntaryAmount and
        ''' ForeignVoluntaryAmount columns, with no sign change.
        ''' </summary>
        Private Shared ReadOnly _VoluntaryProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Voluntary)
        Public ReadOnly Property Voluntary As Decimal
            Get
                Return GetProperty(_VoluntaryProperty)
            End Get
        End Property

        Private Shared ReadOnly _ForeignVoluntaryProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.ForeignVoluntary)
        Public ReadOnly Property ForeignVoluntary As Decimal
            Get
                Return GetProperty(_ForeignVoluntaryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Unlike the other amounts, Tax is not the raw column value. It keeps the column's sign
        ''' only when ForeignPayment is greater than zero; otherwise it is negated.
        ''' </summary>
        Private Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Tax)
        Public ReadOnly Property Tax As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        ''' <summary>
        ''' Negated under the same ForeignPayment test as Tax, so ForeignTax and Tax never differ in
        ''' sign when their columns share a sign.
        ''' </summary>
        Private Shared ReadOnly _ForeignTaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.ForeignTax)
        Public ReadOnly Property ForeignTax As Decimal
            Get
                Return GetProperty(_ForeignTaxProperty)
            End Get
        End Property

        ''' <summary>
        ''' DiscountAmount is both the numerator and part of the denominator of DiscountPercentage.
        ''' It must be loaded before that calculation runs.
        ''' </summary>
        Private Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.DiscountAmount)
        Public ReadOnly Property DiscountAmount As Decimal
            Get
                Return GetProperty(_DiscountAmountProperty)
            End Get
        End Property

        Private Shared ReadOnly _ForeignDiscountAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.ForeignDiscountAmount)
        Public ReadOnly Property ForeignDiscountAmount As Decimal
            Get
                Return GetProperty(_ForeignDiscountAmountProperty)
            End Get
        End Property

        ''' <summary>
        ''' Cash, Presented and EFT are flags read with GetBoolean from columns of the same names.
        ''' </summary>
        Private Shared ReadOnly _CashProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.Cash)
        Public ReadOnly Property Cash As Boolean
            Get
                Return GetProperty(_CashProperty)
            End Get
        End Property

        Private Shared ReadOnly _PresentedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.Presented)
        Public ReadOnly Property Presented As Boolean
            Get
                Return GetProperty(_PresentedProperty)
            End Get
        End Property

        Private Shared ReadOnly _EFTProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.EFT)
        Public ReadOnly Property EFT As Boolean
            Get
                Return GetProperty(_EFTProperty)
            End Get
        End Property

        ''' <summary>
        ''' ExchangeRate, SystemExchangeRate and ExchangeRateIsFixed are stored as read. The home
        ''' and foreign amounts are each loaded from their own columns, not worked out from these
        ''' rates.
        ''' </summary>
        Private Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.ExchangeRate)
        Public ReadOnly Property ExchangeRate As Decimal
            Get
                Return GetProperty(_ExchangeRateProperty)
            End Get
        End Property

        Private Shared ReadOnly _SystemExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.SystemExchangeRate)
        Public ReadOnly Property SystemExchangeRate As Decimal
            Get
                Return GetProperty(_SystemExchangeRateProperty)
            End Get
        End Property

        Private Shared ReadOnly _ExchangeRateIsFixedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.ExchangeRateIsFixed)
        Public ReadOnly Property ExchangeRateIsFixed As Boolean
            Get
                Return GetProperty(_ExchangeRateIsFixedProperty)
            End Get
        End Property

        ''' <summary>
        ''' TaxCode and TaxCodeDescription are loaded as text from the row. Neither one affects the
        ''' sign rule applied to Tax.
        ''' </summary>
        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TaxCode)
        Public ReadOnly Property TaxCode As String
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TaxCodeDescription)
        Public ReadOnly Property TaxCodeDescription As String
            Get
                Return GetProperty(_TaxCodeDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Cheque is a flag and ChequeNumber is text. Both are loaded from the row independently of
        ''' each other.
        ''' </summary>
        Private Shared ReadOnly _ChequeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.Cheque)
        Public ReadOnly Property Cheque As Boolean
            Get
                Return GetProperty(_ChequeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ChequeNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ChequeNumber)
        Public ReadOnly Property ChequeNumber As String
            Get
                Return GetProperty(_ChequeNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' This property has no column of its own. Its value is computed in Child_Fetch from
        ''' DiscountAmount, Deposit and Payment.
        ''' </summary>
        Private Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.DiscountPercentage)
        Public ReadOnly Property DiscountPercentage As Decimal
            Get
                Return GetProperty(_DiscountPercentageProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the HasDocument column as the last step of Child_Fetch.
        ''' </summary>
        Private Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.HasDocument)
        Public ReadOnly Property HasDocument As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        ''' <summary>
        ''' AnalysisCode holds the AnalysisCodeId key. AnalysisCodeCode and AnalysisCodeDescription
        ''' are loaded beside it from the same row.
        ''' </summary>
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.AnalysisCode)
        Public ReadOnly Property AnalysisCode As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _AnalysisCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AnalysisCodeCode)
        Public ReadOnly Property AnalysisCodeCode As String
            Get
                Return GetProperty(_AnalysisCodeCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AnalysisCodeDescription)
        Public ReadOnly Property AnalysisCodeDescription As String
            Get
                Return GetProperty(_AnalysisCodeDescriptionProperty)
            End Get
        End Property

#End Region

#Region " IEnquiryDetail "

        ''' <summary>
        ''' IEnquiryDetail members are implemented privately, so they are reachable only through the
        ''' interface and do not clash with the public properties of the same name.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                ' Delegates to the public LineNumber, so both viewers read one stored value.
                Return LineNumber
            End Get
        End Property

        ''' <summary>
        ''' The interface allows Nothing here, but this class always returns Cashbook.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                ' The non-nullable Cashbook value is widened to the nullable interface type. It is
                ' never Nothing here.
                Return TransactionType
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                ' Returns the header key loaded from CashbookId, not the line's own key.
                Return TransactionId
            End Get
        End Property

        ''' <summary>
        ''' Cashbook lines report no alternate transaction: always Nothing here, and 0 from
        ''' AlternateTransactionId.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' The enquiry object is the bank account, not the supplier, customer, account or job the
        ''' list was filtered by.
        ''' </summary>
        Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return BankAccountId
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                ' This is the same Account constant the private ObjectType property returns, given
                ' directly rather than by reading that property.
                Return Enumerations.ObjectType.Account
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                ' Delegates to the public AuditNo, so both viewers report the same loaded value.
                Return AuditNo
            End Get
        End Property

        ''' <summary>
        ''' Cashbook lines have no source order, so both source order members always return 0.
        ''' </summary>
        Private ReadOnly Property SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property

#End Region

#Region " Shared Members "

        ''' <summary>
        ''' Registers ObjectId with the property system. The ObjectId member itself returns
        ''' BankAccountId and does not read this field.
        ''' </summary>
        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.ObjectId)

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Not public, so instances come only through GetObject and the data portal.
        ''' </summary>
        Protected Sub New()

        End Sub

#End Region

#End Region

#Region " Fetch "

        ''' <summary>
        ''' Reads whatever row the reader is on. The caller must already have called Read, and must
        ''' not advance the reader until this returns.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As CashbookLineInfo
            ' FetchChild creates the instance and runs Child_Fetch in the current process with the
            ' reader passed in. The reader's position is therefore whatever the caller left it on.
            Return DataPortal.FetchChild(Of CashbookLineInfo)(edr)
        End Function

        ''' <summary>
        ''' Column names must match the result set of the stored procedure that feeds the reader.
        ''' The order matters in one place: ForeignPayment must be loaded before Tax and ForeignTax,
        ''' because their sign is read from it.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' Each GetX call inside this With block reads one named column from the reader's
            ' current row. A renamed or missing column in the result set shows up here, at fetch
            ' time.
            With edr
                ' The line key comes from CashbookLineId. The header key is loaded further down
                ' from CashbookId.
                LoadProperty(_IdProperty, .GetInteger("CashbookLineId"))
                LoadProperty(Of Integer)(_LineNumberProperty, .GetInteger("LineNo"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                LoadProperty(Of Integer)(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))
                ' Read with GetDateTime and stored as a Date.
                LoadProperty(Of Date)(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(Of String)(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(Of String)(_GroupReferenceProperty, .GetString("GroupReference"))
                ' Payment and Deposit must be loaded before the DiscountPercentage line below,
                ' which reads both.
                LoadProperty(_PaymentProperty, .GetDecimal("Payment"))
                LoadProperty(_DepositProperty, .GetDecimal("Deposit"))
                ' ForeignPayment has to be in place here, ahead of the Tax and ForeignTax loads
                ' that test it.
                LoadProperty(_ForeignPaymentProperty, .GetDecimal("ForeignPayment"))
                LoadProperty(_ForeignDepositProperty, .GetDecimal("ForeignDeposit"))
                LoadProperty(Of String)(_PayeeProperty, .GetString("Payee"))
                LoadProperty(_WithholdingProperty, .GetDecimal("WithHoldingAmount"))
                LoadProperty(_ForeignWithholdingProperty, .GetDecimal("ForeignWithHoldingAmount"))
                LoadProperty(_VoluntaryProperty, .GetDecimal("VoluntaryAmount"))
                LoadProperty(_ForeignVoluntaryProperty, .GetDecimal("ForeignVoluntaryAmount"))

                ' The sign of the stored tax follows ForeignPayment, which is already loaded at
                ' this point. For example, a Tax column of 12.50 with ForeignPayment 100 gives
                ' 12.50, while ForeignPayment 0 or less gives -12.50. Moving this line above the
                ' ForeignPayment load would make it read 0 and always negate the tax.
                LoadProperty(_TaxProperty, (If(ForeignPayment > 0, 1, -1) * .GetDecimal("Tax")))
                ' Same sign rule as Tax, and it uses ForeignPayment rather than a foreign tax
                ' value, so both tax figures always carry the same sign.
                LoadProperty(_ForeignTaxProperty, (If(ForeignPayment > 0, 1, -1) * .GetDecimal("ForeignTax")))

                ' DiscountAmount and ForeignDiscountAmount are read raw. DiscountAmount is needed
                ' by the percentage worked out further down.
                LoadProperty(_DiscountAmountProperty, .GetDecimal("DiscountAmount"))
                LoadProperty(_ForeignDiscountAmountProperty, .GetDecimal("ForeignDiscountAmount"))
                LoadProperty(_CashProperty, .GetBoolean("Cash"))
                LoadProperty(_PresentedProperty, .GetBoolean("Presented"))
                LoadProperty(_EFTProperty, .GetBoolean("EFT"))
                ' The rates are stored as read and nothing in this method recalculates an amount
                ' from them.
                LoadProperty(_ExchangeRateProperty, .GetDecimal("ExchangeRate"))
                LoadProperty(_SystemExchangeRateProperty, .GetDecimal("SystemExchangeRate"))
                LoadProperty(_ExchangeRateIsFixedProperty, .GetBoolean("ExchangeRateIsFixed"))
                LoadProperty(Of String)(_TaxCodeProperty, .GetString("TaxCode"))
                LoadProperty(Of String)(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                LoadProperty(_ChequeProperty, .GetBoolean("Cheque"))
                LoadProperty(Of String)(_ChequeNumberProperty, .GetString("ChequeNumber"))
                ' Divides DiscountAmount by the gross of Deposit, Payment and DiscountAmount, then
                ' multiplies by 100. For example, a discount of 10 with a payment of 90 and no
                ' deposit gives 10 / (0 + 90 + 10) × 100 = 10. A zero total is left to SafeDivide,
                ' which is given 0D as its second argument. This line must stay after the three
                ' loads it reads.
                LoadProperty(_DiscountPercentageProperty, DiscountAmount.SafeDivide(Deposit + Payment + DiscountAmount, 0D) * 100)
                ' BankAccountId is also what IEnquiryDetail.ObjectId returns. The account code and
                ' description loaded next describe the same account.
                LoadProperty(_BankAccountIdProperty, .GetInteger("BankAccountId"))
                LoadProperty(_BankAccountCodeProperty, .GetString("BankAccountCode"))
                LoadProperty(_BankAccountDescriptionProperty, .GetString("BankAccountDescription"))
                LoadProperty(Of String)(_CashbookDescriptionProperty, .GetString("CashBookDescription"))
                ' The header key and number come from the cashbook row that each line carries, not
                ' from a separate fetch.
                LoadProperty(_TransactionIdProperty, .GetInteger("CashbookId"))
                ' The header number is stored as TransactionNumber, so all lines of one cashbook
                ' share it.
                LoadProperty(_TransactionNumberProperty, .GetString("CashbookNumber"))
                ' The audit fields are copied straight from the row and are not used by any other
                ' member of this class.
                LoadProperty(Of String)(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(Of Date)(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(Of String)(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(Of Date)(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                ' The last two loads depend on no other property, so their position in the method
                ' does not matter.
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
            End With

        End Sub

#End Region

    End Class

End Namespace
