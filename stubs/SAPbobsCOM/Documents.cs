// Stands in for SAP Business One's DI API (SAPbobsCOM): the document parts and enums that the sales
// order handler sets; Company.cs holds what they do.
using System;

namespace SAPbobsCOM
{
    public enum BoAdEpnsDistribMethods {}
    public enum BoAdEpnsTaxTypes {}
    public enum BoCorInvItemStatus {}
    public enum BoDataServerTypes {}
    public enum BoDocLineType {}
    public enum BoDocSpecialLineType {}
    public enum BoDocSummaryTypes {}
    public enum BoDocWhsUpdateTypes {}
    public enum BoDocumentSubType {}
    public enum BoDocumentTypes {}
    public enum BoInterimDocTypes {}
    public enum BoObjectTypes { oOrders = 17 }
    public enum BoPayTermDueTypes {}
    public enum BoSoStatus {}
    public enum BoStatus {}
    public enum BoSuppLangs {}
    public enum BoTaxTypes {}
    public enum BoTransactionTypeEnum {}
    public enum BoYesNoEnum { tNO, tYES }
    public enum ClosingOptionEnum {}
    public enum DocumentDeliveryTypeEnum {}
    public enum DownPaymentTypeEnum {}
    public enum EDocGenerationTypeEnum {}
    public enum EDocStatusEnum {}
    public enum ElecCommStatusEnum {}
    public enum FolioLetterEnum {}
    public enum PrintStatusEnum {}

    public partial class Documents : Record
    {
        public string Address, Address2, AgentCode, ATDocumentType, AuthorizationCode, Box1099, BPChannelCode,
            CardCode, CardName, CentralBankIndicator, ClosingRemarks, Comments, ControlAccount, DocCurrency,
            DocObjectCodeEx, EDocErrorCode, EDocErrorMessage, EDocNum, ETaxNumber, ExternalCorrectedDocNum,
            FederalTaxID, FiscalDocNum, FolioPrefixString, Indicator, JournalMemo, ManualNumber, NTSApprovedNumber,
            NumAtCard, OpeningRemarks, PaymentMethod, PaymentReference, PayToBankAccountNo, PayToBankBranch,
            PayToBankCode, PayToBankCountry, PayToCode, PickRemark, PointOfIssueCode, POSEquipmentNumber,
            POSManufacturerSerialNumber, Project, Reference1, Reference2, Requester, RequesterEmail, RequesterName,
            SequenceModel, SeriesString, ShipToCode, SubSeriesString, Supplier, TaxExemptionLetterNum,
            TrackingNumber, VehiclePlate;
        public int AnnualInvoiceDeclarationReference, AttachmentEntry, BlanketAgreementNumber, BPChannelContact,
            BPL_IDAssignedToInvoice, CashDiscountDateOffset, ContactPersonCode, DocNum, DocumentsOwner,
            EDocExportFormat, EDocSeries, ETaxWebSite, ExtraDays, ExtraMonth, FolioNumber, FolioNumberFrom,
            FolioNumberTo, Form1099, GroupNumber, GroupSeries, GTSChecker, GTSPayee, ImportFileNum,
            InternalCorrectedDocNum, LanguageCode, NumberOfInstallments, PaymentBlockEntry, PaymentGroupCode,
            POSCashierNumber, POSDailySummaryNo, POSReceiptNo, Receiver, RelatedEntry, RelatedType, Releaser,
            ReqType, RequesterBranch, RequesterDepartment, SalesPersonCode, SequenceCode, SequenceSerial, Series,
            TransportationCode;
        public BoYesNoEnum ApplyCurrentVATRatesForDownPaymentsToDraw, ApplyTaxOnFirstInstallment,
            ArchiveNonremovableSalesQuotation, BlockDunning, Confirmed, CreateOnlineQuotation, DeferredTax,
            GroupHandWritten, HandWritten, InsuranceOperation347, IsAlteration, IsPayToBank, MaximumCashDiscount,
            NTSApproved, OpenForLandedCosts, PartialSupply, PaymentBlock, Pick, PrintSEPADirect, RelevantToGTS,
            ReopenManuallyClosedOrCanceledDocument, ReopenOriginalDocument, ReserveInvoice, ReuseDocumentNum,
            ReuseNotaFiscalNum, RevisionPo, Rounding, SendNotification, ShowSCN, UseCorrectionVATGroup,
            UseShpdGoodsAct;
        public DateTime AssetValueDate, CancelDate, ClosingDate, DocDate, DocDueDate, DocTime, EndDeliveryDate,
            EndDeliveryTime, ExemptionValidityDateFrom, ExemptionValidityDateTo, RequriedDate, SpecifiedClosingDate,
            StartDeliveryDate, StartDeliveryTime, TaxDate, VatDate;
        public ClosingOptionEnum ClosingOption;
        public double DiscountPercent, DocRate, DocTotal, DocTotalFc, DownPayment, DownPaymentAmount,
            DownPaymentAmountFC, DownPaymentAmountSC, DownPaymentPercentage, RoundingDiffAmount,
            ServiceGrossProfitPercent, VatPercent;
        public BoObjectTypes DocObjectCode;
        public BoDocumentTypes DocType;
        public DocumentDeliveryTypeEnum DocumentDelivery;
        public BoDocumentSubType DocumentSubType;
        public BoSoStatus DownPaymentStatus;
        public DownPaymentTypeEnum DownPaymentType;
        public EDocGenerationTypeEnum EDocGenerationType;
        public EDocStatusEnum EDocStatus;
        public ElecCommStatusEnum ElecCommStatus;
        public BoInterimDocTypes InterimType;
        public FolioLetterEnum Letter;
        public PrintStatusEnum Printed;
        public BoPayTermDueTypes StartFrom;
        public BoDocSummaryTypes SummeryType;
        public BoDocWhsUpdateTypes WareHouseUpdateType;
        public AddressExtension AddressExtension = new AddressExtension();
        public DocumentsAdditionalExpenses Expenses = new DocumentsAdditionalExpenses();
        public Document_Lines Lines = new Document_Lines();
        public DocumentPackages Packages = new DocumentPackages();
        public DocumentSpecialLines SpecialLines = new DocumentSpecialLines();
        public WithholdingTaxData WithholdingTaxData = new WithholdingTaxData();
    }

    public class AddressExtension : Record
    {
        public string BillToAddress2, BillToAddress3, BillToAddressType, BillToBlock, BillToBuilding, BillToCity,
            BillToCountry, BillToCounty, BillToGlobalLocationNumber, BillToState, BillToStreet, BillToStreetNo,
            BillToZipCode, ShipToAddress2, ShipToAddress3, ShipToAddressType, ShipToBlock, ShipToBuilding,
            ShipToCity, ShipToCountry, ShipToCounty, ShipToGlobalLocationNumber, ShipToState, ShipToStreet,
            ShipToStreetNo, ShipToZipCode;
    }

    public class DocumentsAdditionalExpenses : Rows
    {
        public int BaseDocEntry, BaseDocLine, BaseDocType, ExpenseCode;
        public double DeductibleTaxSum, LineTotal, TaxSum;
        public BoAdEpnsDistribMethods DistributionMethod;
        public string DistributionRule, DistributionRule2, DistributionRule3, DistributionRule4, DistributionRule5,
            Project, Remarks, TaxCode, VatGroup;
        public BoYesNoEnum LastPurchasePrice, Stock, WTLiable;
    }

    public class Document_Lines : Rows
    {
        public string AccountCode, Address, BarCode, CFOPCode, ChangeAssemlyBoMWarehouse, COGSAccountCode,
            COGSCostingCode, COGSCostingCode2, COGSCostingCode3, COGSCostingCode4, COGSCostingCode5, CostingCode,
            CostingCode2, CostingCode3, CostingCode4, CostingCode5, CountryOrg, CreditOriginCode, CSTCode,
            CSTforCOFINS, CSTforIPI, CSTforPIS, Currency, ExLineNo, FreeText, ItemCode, ItemDescription,
            ItemDetails, LineVendor, MeasureUnit, ProjectCode, SerialNum, ShipToCode, ShipToDescription,
            SupplierCatNum, SWW, TaxCode, Usage, VatGroup, VendorNum, WarehouseCode;
        public int ActualBaseEntry, ActualBaseLine, AgreementNo, AgreementRowNumber, BaseEntry, BaseLine, BaseType,
            GrossBase, Height2Unit, Hight1Unit, Incoterms, Lengh1Unit, Lengh2Unit, LocationCode, ParentLineNum,
            SalesPersonCode, ShippingMethod, TransportMode, UoMEntry, VolumeUnit, Weight1Unit, Weight2Unit,
            Width1Unit, Width2Unit;
        public DateTime ActualDeliveryDate, RequiredDate, ShipDate;
        public BoYesNoEnum BackOrder, ChangeInventoryQuantityIndependently, ConsiderQuantity, ConsumerSalesForecast,
            DeferredTax, DistributeExpense, EnableReturnCost, FreeOfChargeBP, PartialRetirement, TaxLiable, TaxOnly,
            ThirdParty, UseBaseUnits, WithoutInventoryMovement, WTLiable;
        public double CommisionPercent, CorrInvAmountToDiffAcct, CorrInvAmountToStock, DefectAndBreakup,
            DiscountPercent, ExciseAmount, Factor1, Factor2, Factor3, Factor4, GrossBuyPrice,
            GrossProfitTotalBasePrice, Height1, Height2, InventoryQuantity, Lengh1, Lengh2, LineTotal, NetTaxAmount,
            NetTaxAmountFC, PackageQuantity, Price, PriceAfterVAT, Quantity, Rate, RequiredQuantity, RetirementAPC,
            RetirementQuantity, ReturnCost, RowTotalFC, Shortages, Surpluses, TaxPercentagePerRow, TaxTotal,
            UnitPrice, UnitsOfMeasurment, Volume, Weight1, Weight2, Width1, Width2;
        public BoCorInvItemStatus CorrectionInvoiceItem;
        public BoStatus LineStatus;
        public BoDocLineType LineType;
        public BoTaxTypes TaxType;
        public BoTransactionTypeEnum TransactionType;
        public BatchNumbers BatchNumbers = new BatchNumbers();
        public DocumentLinesBinAllocations BinAllocations = new DocumentLinesBinAllocations();
        public Document_LinesAdditionalExpenses Expenses = new Document_LinesAdditionalExpenses();
        public LineTaxJurisdictions TaxJurisdictions = new LineTaxJurisdictions();
        public SerialNumbers SerialNumbers = new SerialNumbers();
        public WithholdingTaxLines WithholdingTaxLines = new WithholdingTaxLines();
    }

    public class BatchNumbers : Rows
    {
        public DateTime AddmisionDate, ExpiryDate, ManufacturingDate;
        public int BaseLineNumber, TrackingNote, TrackingNoteLine;
        public string BatchNumber, InternalSerialNumber, Location, ManufacturerSerialNumber, Notes;
        public double Quantity;
    }

    public class DocumentLinesBinAllocations : Rows
    {
        public BoYesNoEnum AllowNegativeQuantity;
        public int BaseLineNumber, BinAbsEntry, SerialAndBatchNumbersBaseLine;
        public double Quantity;
    }

    public class Document_LinesAdditionalExpenses : Rows
    {
        public int BaseGroup, ExpenseCode, GroupCode, LineNumber;
        public string DistributionRule, DistributionRule2, DistributionRule3, DistributionRule4, DistributionRule5,
            Project, TaxCode, VatGroup;
        public double LineTotal, TaxSum;
        public BoAdEpnsTaxTypes TaxType;
        public BoYesNoEnum WTLiable;
        public LineTaxJurisdictions TaxJurisdictions = new LineTaxJurisdictions();
    }

    public class LineTaxJurisdictions : Rows
    {
        public string JurisdictionCode;
        public int JurisdictionType, LineNumber;
        public double TaxAmount;
    }

    public class SerialNumbers : Rows
    {
        public int BaseLineNumber, SystemSerialNumber, TrackingNote, TrackingNoteLine;
        public string BatchID, InternalSerialNumber, Location, ManufacturerSerialNumber, Notes;
        public DateTime ExpiryDate, ManufactureDate, ReceptionDate, WarrantyEnd, WarrantyStart;
        public double Quantity;
    }

    public class WithholdingTaxLines : Rows
    {
        public int BaseDocEntry, BaseDocLine, BaseDocType;
        public string CSTCodeIncoming, CSTCodeOutgoing, WTCode;
        public double TaxableAmount, TaxableAmountFC, TaxableAmountinSys, WTAmount, WTAmountFC, WTAmountSys;
    }

    public class DocumentPackages : Rows
    {
        public int Number, Units;
        public string Type;
        public DocumentPackageItems Items = new DocumentPackageItems();
    }

    public class DocumentPackageItems : Rows
    {
        public string ItemCode;
        public double Quantity, UnitsOfMeasurement;
        public int UoMEntry;
    }

    public class DocumentSpecialLines : Rows
    {
        public int AfterLineNumber;
        public string LineText;
        public BoDocSpecialLineType LineType;
    }

    public class WithholdingTaxData : Rows
    {
        public int BaseDocEntry, BaseDocLine, BaseDocType;
        public double TaxableAmount, TaxableAmountFC, TaxableAmountinSys, WTAmount, WTAmountFC, WTAmountSys;
        public string WTCode;
    }
}
