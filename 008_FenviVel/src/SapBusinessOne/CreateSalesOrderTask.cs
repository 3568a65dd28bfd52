/*
 * Carries the header of a sales order request as a data contract that a serializer fills from
 * incoming text. Each scalar field is a string under a camelCase wire name. The address extension
 * arrives as one nested object, and expenses, lines, packages, special lines, user fields and both
 * withholding sets arrive as arrays of their own contract types. The class holds no logic, so
 * nothing is parsed, range-checked or defaulted here: empty strings, nulls and malformed numbers
 * or dates pass through unchanged to whatever code reads the object.
 */
using System.Reflection.Emit;
using System.Runtime.Serialization;
using SAPbobsCOM;

namespace FenviVel.SapBusinessOne
{
    /// <summary>
    /// DataContract makes the contract opt-in: only members marked DataMember are read or written,
    /// so a new property without the attribute is silently ignored on both sides. No Name or
    /// Namespace is given, so the contract name is the class name and the namespace is derived from
    /// the CLR namespace; moving or renaming the class changes what XML input must carry. With XML,
    /// members are written in alphabetical order of wire name, so addressExtension comes third,
    /// right after address and address2, not near the end as in source.
    /// </summary>
    [DataContract()]
    public class CreateSalesOrderTask : Task
    {
        /// <summary>
        /// The Name string, not the property name, is the key on the wire, and matching is
        /// case-sensitive: input with "Address" instead of "address" binds nothing. No member sets
        /// IsRequired, so a missing key raises no error and simply leaves the property null. A
        /// property can be renamed freely as long as its Name stays.
        /// </summary>
        [DataMember(Name = "address")]
        public string Address { get; set; }
        [DataMember(Name = "address2")]
        public string Address2 { get; set; }
        [DataMember(Name = "agentCode")]
        public string AgentCode { get; set; }
        [DataMember(Name = "annualInvoiceDeclarationReference")]
        public string AnnualInvoiceDeclarationReference { get; set; }
        /// <summary>
        /// Wire names do not follow property casing: here "Vat" on the wire maps to VAT in code,
        /// and the same holds for pairs such as docTotalFc and DocTotalFC, so take key names from
        /// the attribute, not from the property.
        /// </summary>
        [DataMember(Name = "applyCurrentVatRatesForDownPaymentsToDraw")]
        public string ApplyCurrentVATRatesForDownPaymentsToDraw { get; set; }
        [DataMember(Name = "applyTaxOnFirstInstalment")]
        public string ApplyTaxOnFirstInstalment { get; set; }
        [DataMember(Name = "archiveNonremovableSalesQuotation")]
        public string ArchiveNonremovableSalesQuotation { get; set; }
        /// <summary>
        /// Dates and times are plain strings in this contract, so any text is accepted and no
        /// format, time zone or ordering between related dates is checked here.
        /// </summary>
        [DataMember(Name = "assetValueDate")]
        public string AssetValueDate { get; set; }
        [DataMember(Name = "atDocumentType")]
        public string ATDocumentType { get; set; }
        [DataMember(Name = "attachmentEntry")]
        public string AttachmentEntry { get; set; }
        [DataMember(Name = "authorizationCode")]
        public string AuthorizationCode { get; set; }
        [DataMember(Name = "blanketAgreementNumber")]
        public string BlanketAgreementNumber { get; set; }
        [DataMember(Name = "blockDunning")]
        public string BlockDunning { get; set; }
        [DataMember(Name = "box1099")]
        public string Box1099 { get; set; }
        [DataMember(Name = "bpChannelCode")]
        public string BPChannelCode { get; set; }
        [DataMember(Name = "bpChannelContact")]
        public string BPChannelContact { get; set; }
        /// <summary>
        /// The wire name "bplIdAssignedToInvoice" drops the underscore and lowers ID to Id; sending
        /// "bpl_IDAssignedToInvoice" would leave this property null without any error.
        /// </summary>
        [DataMember(Name = "bplIdAssignedToInvoice")]
        public string BPL_IDAssignedToInvoice { get; set; }
        [DataMember(Name = "cancelDate")]
        public string CancelDate { get; set; }
        [DataMember(Name = "cardCode")]
        public string CardCode { get; set; }
        [DataMember(Name = "cardName")]
        public string CardName { get; set; }
        [DataMember(Name = "cashDiscountDateOffset")]
        public string CashDiscountDateOffset { get; set; }
        [DataMember(Name = "centralBankIndicator")]
        public string CentralBankIndicator { get; set; }
        [DataMember(Name = "closingDate")]
        public string ClosingDate { get; set; }
        [DataMember(Name = "closingOption")]
        public string ClosingOption { get; set; }
        [DataMember(Name = "closingRemarks")]
        public string ClosingRemarks { get; set; }
        [DataMember(Name = "comments")]
        public string Comments { get; set; }
        [DataMember(Name = "confirmed")]
        public string Confirmed { get; set; }
        [DataMember(Name = "contactPersonCode")]
        public string ContactPersonCode { get; set; }
        [DataMember(Name = "controlAccount")]
        public string ControlAccount { get; set; }
        [DataMember(Name = "createOnlineQuotation")]
        public string CreateOnlineQuotation { get; set; }
        [DataMember(Name = "deferredTax")]
        public string DeferredTax { get; set; }
        /// <summary>
        /// Percentages and amounts are text as well: "12.5" is kept as those four characters and
        /// "12,5" is kept just the same. Which decimal separator is meant, and whether a value lies
        /// between 0 and 100, is not settled by this class.
        /// </summary>
        [DataMember(Name = "discountPercent")]
        public string DiscountPercent { get; set; }
        [DataMember(Name = "docCurrency")]
        public string DocCurrency { get; set; }
        [DataMember(Name = "docDate")]
        public string DocDate { get; set; }
        [DataMember(Name = "docDueDate")]
        public string DocDueDate { get; set; }
        /// <summary>
        /// Identifiers such as DocNum are strings, so leading zeros survive: "007" stays "007"
        /// rather than becoming 7, and non-numeric text is also accepted.
        /// </summary>
        [DataMember(Name = "docNum")]
        public string DocNum { get; set; }
        [DataMember(Name = "docObjectCode")]
        public string DocObjectCode { get; set; }
        [DataMember(Name = "docObjectCodeEx")]
        public string DocObjectCodeEx { get; set; }
        [DataMember(Name = "docRate")]
        public string DocRate { get; set; }
        [DataMember(Name = "docTime")]
        public string DocTime { get; set; }
        /// <summary>
        /// DocTotal is stored as given and is not compared with the sum of Lines; a request may
        /// carry a total that disagrees with its lines and still deserialize.
        /// </summary>
        [DataMember(Name = "docTotal")]
        public string DocTotal { get; set; }
        [DataMember(Name = "docTotalFc")]
        public string DocTotalFC { get; set; }
        [DataMember(Name = "docType")]
        public string DocType { get; set; }
        [DataMember(Name = "documentDelivery")]
        public string DocumentDelivery { get; set; }
        [DataMember(Name = "documentsOwner")]
        public string DocumentsOwner { get; set; }
        [DataMember(Name = "documentSubType")]
        public string DocumentSubType { get; set; }
        /// <summary>
        /// Yes/no flags like DownPayment are strings rather than booleans, so "Y", "true", "1" and
        /// "" are all accepted; a missing key gives null, which is distinct from an empty string.
        /// </summary>
        [DataMember(Name = "downPayment")]
        public string DownPayment { get; set; }
        [DataMember(Name = "downPaymentAmount")]
        public string DownPaymentAmount { get; set; }
        [DataMember(Name = "downPaymentAmountFc")]
        public string DownPaymentAmountFC { get; set; }
        [DataMember(Name = "downPaymentAmountSc")]
        public string DownPaymentAmountSC { get; set; }
        [DataMember(Name = "downPaymentPercentage")]
        public string DownPaymentPercentage { get; set; }
        [DataMember(Name = "downPaymentStatus")]
        public string DownPaymentStatus { get; set; }
        [DataMember(Name = "downPaymentType")]
        public string DownPaymentType { get; set; }
        /// <summary>
        /// The "eDoc" prefix keeps a lowercase e on the wire, so "EDocErrorCode" in input would not
        /// bind to this property.
        /// </summary>
        [DataMember(Name = "eDocErrorCode")]
        public string EDocErrorCode { get; set; }
        [DataMember(Name = "eDocErrorMessage")]
        public string EDocErrorMessage { get; set; }
        [DataMember(Name = "eDocExportFormat")]
        public string EDocExportFormat { get; set; }
        [DataMember(Name = "eDocGenerationType")]
        public string EDocGenerationType { get; set; }
        [DataMember(Name = "eDocNum")]
        public string EDocNum { get; set; }
        [DataMember(Name = "eDocSeries")]
        public string EDocSeries { get; set; }
        [DataMember(Name = "eDocStatus")]
        public string EDocStatus { get; set; }
        [DataMember(Name = "elecCommStatus")]
        public string ElecCommStatus { get; set; }
        [DataMember(Name = "endDeliveryDate")]
        public string EndDeliveryDate { get; set; }
        [DataMember(Name = "endDeliveryTime")]
        public string EndDeliveryTime { get; set; }
        [DataMember(Name = "eTaxNumber")]
        public string ETaxNumber { get; set; }
        [DataMember(Name = "eTaxWebSite")]
        public string ETaxWebSite { get; set; }
        [DataMember(Name = "exemptionValidityDateFrom")]
        public string ExemptionValidityDateFrom { get; set; }
        [DataMember(Name = "exemptionValidityDateTo")]
        public string ExemptionValidityDateTo { get; set; }
        [DataMember(Name = "externalCorrectedDocNum")]
        public string ExternalCorrectedDocNum { get; set; }
        [DataMember(Name = "extraDays")]
        public string ExtraDays { get; set; }
        [DataMember(Name = "extraMonth")]
        public string ExtraMonth { get; set; }
        [DataMember(Name = "federalTaxId")]
        public string FederalTaxID { get; set; }
        [DataMember(Name = "fiscalDocNum")]
        public string FiscalDocNum { get; set; }
        [DataMember(Name = "folioNumber")]
        public string FolioNumber { get; set; }
        [DataMember(Name = "folioNumberFrom")]
        public string FolioNumberFrom { get; set; }
        [DataMember(Name = "folioNumberTo")]
        public string FolioNumberTo { get; set; }
        [DataMember(Name = "folioPrefixString")]
        public string FolioPrefixString { get; set; }
        [DataMember(Name = "form1099")]
        public string Form1099 { get; set; }
        [DataMember(Name = "groupHandWritten")]
        public string GroupHandWritten { get; set; }
        [DataMember(Name = "groupNumber")]
        public string GroupNumber { get; set; }
        [DataMember(Name = "groupSeries")]
        public string GroupSeries { get; set; }
        [DataMember(Name = "gtsChecker")]
        public string GTSChecker { get; set; }
        [DataMember(Name = "gtsPayee")]
        public string GTSPayee { get; set; }
        [DataMember(Name = "handWritten")]
        public string HandWritten { get; set; }
        [DataMember(Name = "importFileNum")]
        public string ImportFileNum { get; set; }
        [DataMember(Name = "indicator")]
        public string Indicator { get; set; }
        [DataMember(Name = "insuranceOperation347")]
        public string InsuranceOperation347 { get; set; }
        [DataMember(Name = "interimType")]
        public string InterimType { get; set; }
        [DataMember(Name = "internalCorrectedDocNum")]
        public string InternalCorrectedDocNum { get; set; }
        [DataMember(Name = "isAlteration")]
        public string IsAlteration { get; set; }
        [DataMember(Name = "isPayToBank")]
        public string IsPayToBank { get; set; }
        [DataMember(Name = "journalMemo")]
        public string JournalMemo { get; set; }
        [DataMember(Name = "languageCode")]
        public string LanguageCode { get; set; }
        [DataMember(Name = "letter")]
        public string Letter { get; set; }
        [DataMember(Name = "manualNumber")]
        public string ManualNumber { get; set; }
        [DataMember(Name = "maximumCashDiscount")]
        public string MaximumCashDiscount { get; set; }
        [DataMember(Name = "ntsApproved")]
        public string NTSApproved { get; set; }
        [DataMember(Name = "ntsApprovedNumber")]
        public string NTSApprovedNumber { get; set; }
        [DataMember(Name = "numAtCard")]
        public string NumAtCard { get; set; }
        /// <summary>
        /// A count held as text: "0", "-1" or "three" all deserialize, since no numeric conversion
        /// happens at this point.
        /// </summary>
        [DataMember(Name = "numberOfInstalments")]
        public string NumberOfInstalments { get; set; }
        [DataMember(Name = "openForLandedCosts")]
        public string OpenForLandedCosts { get; set; }
        [DataMember(Name = "openingRemarks")]
        public string OpeningRemarks { get; set; }
        [DataMember(Name = "partialSupply")]
        public string PartialSupply { get; set; }
        [DataMember(Name = "paymentBlock")]
        public string PaymentBlock { get; set; }
        [DataMember(Name = "paymentBlockEntry")]
        public string PaymentBlockEntry { get; set; }
        [DataMember(Name = "paymentGroupCode")]
        public string PaymentGroupCode { get; set; }
        [DataMember(Name = "paymentMethod")]
        public string PaymentMethod { get; set; }
        [DataMember(Name = "paymentReference")]
        public string PaymentReference { get; set; }
        /// <summary>
        /// Bank details are kept exactly as sent, spaces and leading zeros included, since no
        /// normalization happens between input and these properties.
        /// </summary>
        [DataMember(Name = "payToBankAccountNo")]
        public string PayToBankAccountNo { get; set; }
        [DataMember(Name = "payToBankBranch")]
        public string PayToBankBranch { get; set; }
        [DataMember(Name = "payToBankCode")]
        public string PayToBankCode { get; set; }
        [DataMember(Name = "payToBankCountry")]
        public string PayToBankCountry { get; set; }
        [DataMember(Name = "payToCode")]
        public string PayToCode { get; set; }
        [DataMember(Name = "pick")]
        public string Pick { get; set; }
        [DataMember(Name = "pickRemark")]
        public string PickRemark { get; set; }
        [DataMember(Name = "pointOfIssueCode")]
        public string PointOfIssueCode { get; set; }
        [DataMember(Name = "posCashierNumber")]
        public string POSCashierNumber { get; set; }
        [DataMember(Name = "posDailySummaryNo")]
        public string POSDailySummaryNo { get; set; }
        [DataMember(Name = "posEquipmentNumber")]
        public string POSEquipmentNumber { get; set; }
        [DataMember(Name = "posManufacturerSerialNumber")]
        public string POSManufacturerSerialNumber { get; set; }
        [DataMember(Name = "posReceiptNo")]
        public string POSReceiptNo { get; set; }
        [DataMember(Name = "printed")]
        public string Printed { get; set; }
        [DataMember(Name = "printSepaDirect")]
        public string PrintSEPADirect { get; set; }
        [DataMember(Name = "project")]
        public string Project { get; set; }
        [DataMember(Name = "receiver")]
        public string Receiver { get; set; }
        [DataMember(Name = "reference1")]
        public string Reference1 { get; set; }
        [DataMember(Name = "reference2")]
        public string Reference2 { get; set; }
        [DataMember(Name = "relatedEntry")]
        public string RelatedEntry { get; set; }
        [DataMember(Name = "relatedType")]
        public string RelatedType { get; set; }
        [DataMember(Name = "releaser")]
        public string Releaser { get; set; }
        [DataMember(Name = "relevantToGts")]
        public string RelevantToGTS { get; set; }
        [DataMember(Name = "reopenManuallyClosedOrCanceledDocument")]
        public string ReopenManuallyClosedOrCanceledDocument { get; set; }
        [DataMember(Name = "reopenOriginalDocument")]
        public string ReopenOriginalDocument { get; set; }
        [DataMember(Name = "reqType")]
        public string ReqType { get; set; }
        [DataMember(Name = "requester")]
        public string Requester { get; set; }
        [DataMember(Name = "requesterBranch")]
        public string RequesterBranch { get; set; }
        [DataMember(Name = "requesterDepartment")]
        public string RequesterDepartment { get; set; }
        /// <summary>
        /// RequesterEmail is free text; an address-like format is not checked when the request is
        /// read.
        /// </summary>
        [DataMember(Name = "requesterEmail")]
        public string RequesterEmail { get; set; }
        [DataMember(Name = "requesterName")]
        public string RequesterName { get; set; }
        [DataMember(Name = "requiredDate")]
        public string RequiredDate { get; set; }
        [DataMember(Name = "reserveInvoice")]
        public string ReserveInvoice { get; set; }
        [DataMember(Name = "reuseDocumentNum")]
        public string ReuseDocumentNum { get; set; }
        [DataMember(Name = "reuseNotaFiscalNum")]
        public string ReuseNotaFiscalNum { get; set; }
        [DataMember(Name = "revisionPo")]
        public string RevisionPo { get; set; }
        [DataMember(Name = "rounding")]
        public string Rounding { get; set; }
        [DataMember(Name = "roundingDiffAmount")]
        public string RoundingDiffAmount { get; set; }
        [DataMember(Name = "salesPersonCode")]
        public string SalesPersonCode { get; set; }
        [DataMember(Name = "sendNotification")]
        public string SendNotification { get; set; }
        [DataMember(Name = "sequenceCode")]
        public string SequenceCode { get; set; }
        [DataMember(Name = "sequenceModel")]
        public string SequenceModel { get; set; }
        [DataMember(Name = "sequenceSerial")]
        public string SequenceSerial { get; set; }
        /// <summary>
        /// Series and SeriesString are separate keys with no link in this class; setting one leaves
        /// the other null.
        /// </summary>
        [DataMember(Name = "series")]
        public string Series { get; set; }
        [DataMember(Name = "seriesString")]
        public string SeriesString { get; set; }
        [DataMember(Name = "serviceGrossProfitPercent")]
        public string ServiceGrossProfitPercent { get; set; }
        [DataMember(Name = "shipToCode")]
        public string ShipToCode { get; set; }
        [DataMember(Name = "showScn")]
        public string ShowSCN { get; set; }
        [DataMember(Name = "specifiedClosingDate")]
        public string SpecifiedClosingDate { get; set; }
        [DataMember(Name = "startDeliveryDate")]
        public string StartDeliveryDate { get; set; }
        [DataMember(Name = "startDeliveryTime")]
        public string StartDeliveryTime { get; set; }
        [DataMember(Name = "startFrom")]
        public string StartFrom { get; set; }
        [DataMember(Name = "subSeriesString")]
        public string SubSeriesString { get; set; }
        [DataMember(Name = "summaryType")]
        public string SummaryType { get; set; }
        [DataMember(Name = "supplier")]
        public string Supplier { get; set; }
        /// <summary>
        /// TaxDate, DocDate and DocDueDate are independent strings, so a due date earlier than the
        /// document date is accepted by this class unchanged.
        /// </summary>
        [DataMember(Name = "taxDate")]
        public string TaxDate { get; set; }
        [DataMember(Name = "taxExemptionLetterNum")]
        public string TaxExemptionLetterNum { get; set; }
        [DataMember(Name = "trackingNumber")]
        public string TrackingNumber { get; set; }
        [DataMember(Name = "transportationCode")]
        public string TransportationCode { get; set; }
        [DataMember(Name = "useCorrectionVatGroup")]
        public string UseCorrectionVATGroup { get; set; }
        [DataMember(Name = "useShpdGoodsAct")]
        public string UseShpdGoodsAct { get; set; }
        [DataMember(Name = "vatDate")]
        public string VatDate { get; set; }
        [DataMember(Name = "vatPercent")]
        public string VatPercent { get; set; }
        [DataMember(Name = "vehiclePlate")]
        public string VehiclePlate { get; set; }
        [DataMember(Name = "wareHouseUpdateType")]
        public string WareHouseUpdateType { get; set; }
        /// <summary>
        /// A single nested object rather than an array. When "addressExtension" is absent it stays
        /// null, so readers must handle a missing extension before touching its bill-to or ship-to
        /// parts.
        /// </summary>
        [DataMember(Name = "addressExtension")]
        public SalesOrderAddressExtension AddressExtension { get; set; }
        /// <summary>
        /// Collection members are arrays that stay null when their key is absent and become
        /// zero-length when the input holds an empty list, so the two cases differ; element order
        /// follows the input.
        /// </summary>
        [DataMember(Name = "expenses")]
        public SalesOrderExpense[] Expenses { get; set; }
        /// <summary>
        /// No minimum is enforced on Lines: an order with no lines, or with null entries inside the
        /// array, deserializes without error.
        /// </summary>
        [DataMember(Name = "lines")]
        public SalesOrderLine[] Lines { get; set; }
        [DataMember(Name = "packages")]
        public SalesOrderPackage[] Packages { get; set; }
        [DataMember(Name = "specialLines")]
        public SalesOrderSpecialLine[] SpecialLines { get; set; }
        /// <summary>
        /// User fields travel as their own contract type in one array, next to rather than inside
        /// the fixed header fields above.
        /// </summary>
        [DataMember(Name = "userFields")]
        public UserField[] UserFields { get; set; }
        [DataMember(Name = "withholdingTaxDatas")]
        public SalesOrderWithholdingTaxData[] WithholdingTaxDatas { get; set; }
        /// <summary>
        /// The wire name "withholdingTaxDataWtx" is singular while the property is plural, and it
        /// differs from "withholdingTaxDatas" only by its suffix; an input key such as
        /// "withholdingTaxDataWtxs" matches nothing and leaves this array null.
        /// </summary>
        [DataMember(Name = "withholdingTaxDataWtx")]
        public SalesOrderWithholdingTaxDataWTX[] WithholdingTaxDataWTXs { get; set; }
    }
}
