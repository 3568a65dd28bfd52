using System.Runtime.Serialization;
using FenviVel.SapBusinessOne;

namespace FenviVel.SapBusinessOne
{
    /// <summary>
    /// Data contract for one sales order line exchanged with the web service; member names set the
    /// JSON/XML keys, so renaming a property is safe but changing a Name breaks the wire format.
    /// </summary>
    [DataContract]
    public class SalesOrderLine
    {
        /// <summary>
        /// Every scalar member is a string, so numbers, dates and flags pass through unparsed and
        /// an absent key deserializes to null rather than a default value.
        /// </summary>
        [DataMember(Name = "accountCode")]
        public string AccountCode { get; set; }

        [DataMember(Name = "actualBaseEntry")]
        public string ActualBaseEntry { get; set; }

        [DataMember(Name = "actualBaseLine")]
        public string ActualBaseLine { get; set; }

        [DataMember(Name = "actualDeliveryDate")]
        public string ActualDeliveryDate { get; set; }

        [DataMember(Name = "address")]
        public string Address { get; set; }

        [DataMember(Name = "agreementNo")]
        public string AgreementNo { get; set; }

        [DataMember(Name = "agreementRowNumber")]
        public string AgreementRowNumber { get; set; }

        [DataMember(Name = "backOrder")]
        public string BackOrder { get; set; }

        [DataMember(Name = "barCode")]
        public string BarCode { get; set; }

        [DataMember(Name = "baseEntry")]
        public string BaseEntry { get; set; }

        [DataMember(Name = "baseLine")]
        public string BaseLine { get; set; }

        [DataMember(Name = "baseType")]
        public string BaseType { get; set; }

        [DataMember(Name = "cfopCode")]
        public string CFOPCode { get; set; }

        /// <summary>
        /// The contract key keeps this exact spelling; correcting it would stop the value from
        /// binding.
        /// </summary>
        [DataMember(Name = "changeAssemlyBomWarehouse")]
        public string ChangeAssemlyBoMWarehouse { get; set; }

        [DataMember(Name = "changeInventoryQuantityIndependently")]
        public string ChangeInventoryQuantityIndependently { get; set; }

        [DataMember(Name = "cogsAccountCode")]
        public string COGSAccountCode { get; set; }

        [DataMember(Name = "cogsCostingCode")]
        public string COGSCostingCode { get; set; }

        [DataMember(Name = "cogsCostingCode2")]
        public string COGSCostingCode2 { get; set; }

        [DataMember(Name = "cogsCostingCode3")]
        public string COGSCostingCode3 { get; set; }

        [DataMember(Name = "cogsCostingCode4")]
        public string COGSCostingCode4 { get; set; }

        [DataMember(Name = "cogsCostingCode5")]
        public string COGSCostingCode5 { get; set; }

        [DataMember(Name = "commissionPercent")]
        public string CommissionPercent { get; set; }

        [DataMember(Name = "considerQuantity")]
        public string ConsiderQuantity { get; set; }

        [DataMember(Name = "consumerSalesForecast")]
        public string ConsumerSalesForecast { get; set; }

        [DataMember(Name = "correctionInvoiceItem")]
        public string CorrectionInvoiceItem { get; set; }

        [DataMember(Name = "corrInvAmountToDiffAcct")]
        public string CorrInvAmountToDiffAcct { get; set; }

        [DataMember(Name = "corrInvAmountToStock")]
        public string CorrInvAmountToStock { get; set; }

        [DataMember(Name = "costingCode")]
        public string CostingCode { get; set; }

        [DataMember(Name = "costingCode2")]
        public string CostingCode2 { get; set; }

        [DataMember(Name = "costingCode3")]
        public string CostingCode3 { get; set; }

        [DataMember(Name = "costingCode4")]
        public string CostingCode4 { get; set; }

        [DataMember(Name = "costingCode5")]
        public string CostingCode5 { get; set; }

        [DataMember(Name = "countryOrg")]
        public string CountryOrg { get; set; }

        [DataMember(Name = "creditOriginCode")]
        public string CreditOriginCode { get; set; }

        [DataMember(Name = "cstCode")]
        public string CSTCode { get; set; }

        [DataMember(Name = "cstForCofins")]
        public string CSTforCOFINS { get; set; }

        [DataMember(Name = "cstForIpi")]
        public string CSTforIPI { get; set; }

        [DataMember(Name = "cstForPis")]
        public string CSTforPIS { get; set; }

        [DataMember(Name = "currency")]
        public string Currency { get; set; }

        [DataMember(Name = "defectAndBreakup")]
        public string DefectAndBreakup { get; set; }

        [DataMember(Name = "deferredTax")]
        public string DeferredTax { get; set; }

        [DataMember(Name = "discountPercent")]
        public string DiscountPercent { get; set; }

        [DataMember(Name = "distributeExpense")]
        public string DistributeExpense { get; set; }

        [DataMember(Name = "enableReturnCost")]
        public string EnableReturnCost { get; set; }

        [DataMember(Name = "exciseAmount")]
        public string ExciseAmount { get; set; }

        [DataMember(Name = "exLineNo")]
        public string ExLineNo { get; set; }

        [DataMember(Name = "factor1")]
        public string Factor1 { get; set; }

        [DataMember(Name = "factor2")]
        public string Factor2 { get; set; }

        [DataMember(Name = "factor3")]
        public string Factor3 { get; set; }

        [DataMember(Name = "factor4")]
        public string Factor4 { get; set; }

        [DataMember(Name = "freeOfChargeBp")]
        public string FreeOfChargeBP { get; set; }

        [DataMember(Name = "freeText")]
        public string FreeText { get; set; }

        [DataMember(Name = "grossBase")]
        public string GrossBase { get; set; }

        [DataMember(Name = "grossBuyPrice")]
        public string GrossBuyPrice { get; set; }

        [DataMember(Name = "grossProfitTotalBasePrice")]
        public string GrossProfitTotalBasePrice { get; set; }

        [DataMember(Name = "height1")]
        public string Height1 { get; set; }

        [DataMember(Name = "height2")]
        public string Height2 { get; set; }

        [DataMember(Name = "height2Unit")]
        public string Height2Unit { get; set; }

        [DataMember(Name = "height1Unit")]
        public string Height1Unit { get; set; }

        [DataMember(Name = "incoterms")]
        public string Incoterms { get; set; }

        [DataMember(Name = "inventoryQuantity")]
        public string InventoryQuantity { get; set; }

        [DataMember(Name = "itemCode")]
        public string ItemCode { get; set; }

        [DataMember(Name = "itemDescription")]
        public string ItemDescription { get; set; }

        [DataMember(Name = "itemDetails")]
        public string ItemDetails { get; set; }

        [DataMember(Name = "length1")]
        public string Length1 { get; set; }

        [DataMember(Name = "length1Unit")]
        public string Length1Unit { get; set; }

        [DataMember(Name = "length2")]
        public string Length2 { get; set; }

        [DataMember(Name = "length2Unit")]
        public string Length2Unit { get; set; }

        [DataMember(Name = "lineStatus")]
        public string LineStatus { get; set; }

        [DataMember(Name = "lineTotal")]
        public string LineTotal { get; set; }

        [DataMember(Name = "lineType")]
        public string LineType { get; set; }

        [DataMember(Name = "lineVendor")]
        public string LineVendor { get; set; }

        [DataMember(Name = "locationCode")]
        public string LocationCode { get; set; }

        [DataMember(Name = "measureUnit")]
        public string MeasureUnit { get; set; }

        [DataMember(Name = "netTaxAmount")]
        public string NetTaxAmount { get; set; }

        [DataMember(Name = "netTaxAmountFc")]
        public string NetTaxAmountFC { get; set; }

        [DataMember(Name = "packageQuantity")]
        public string PackageQuantity { get; set; }

        [DataMember(Name = "parentLineNum")]
        public string ParentLineNum { get; set; }

        [DataMember(Name = "partialRetirement")]
        public string PartialRetirement { get; set; }

        [DataMember(Name = "price")]
        public string Price { get; set; }

        [DataMember(Name = "priceAfterVat")]
        public string PriceAfterVAT { get; set; }

        [DataMember(Name = "projectCode")]
        public string ProjectCode { get; set; }

        [DataMember(Name = "quantity")]
        public string Quantity { get; set; }

        [DataMember(Name = "rate")]
        public string Rate { get; set; }

        [DataMember(Name = "requiredDate")]
        public string RequiredDate { get; set; }

        [DataMember(Name = "requiredQuantity")]
        public string RequiredQuantity { get; set; }

        [DataMember(Name = "retirementApc")]
        public string RetirementAPC { get; set; }

        [DataMember(Name = "retirementQuantity")]
        public string RetirementQuantity { get; set; }

        [DataMember(Name = "returnCost")]
        public string ReturnCost { get; set; }

        [DataMember(Name = "rowTotalFc")]
        public string RowTotalFC { get; set; }

        [DataMember(Name = "salesPersonCode")]
        public string SalesPersonCode { get; set; }

        [DataMember(Name = "serialNum")]
        public string SerialNum { get; set; }

        [DataMember(Name = "shipDate")]
        public string ShipDate { get; set; }

        [DataMember(Name = "shippingMethod")]
        public string ShippingMethod { get; set; }

        [DataMember(Name = "shipToCode")]
        public string ShipToCode { get; set; }

        [DataMember(Name = "shipToDescription")]
        public string ShipToDescription { get; set; }

        [DataMember(Name = "shortages")]
        public string Shortages { get; set; }

        [DataMember(Name = "supplierCatNum")]
        public string SupplierCatNum { get; set; }

        [DataMember(Name = "surpluses")]
        public string Surpluses { get; set; }

        /// <summary>
        /// Member named by the short key as it stands; the value is carried as an opaque string.
        /// </summary>
        [DataMember(Name = "sww")]
        public string SWW { get; set; }

        [DataMember(Name = "taxCode")]
        public string TaxCode { get; set; }

        [DataMember(Name = "taxLiable")]
        public string TaxLiable { get; set; }

        [DataMember(Name = "taxOnly")]
        public string TaxOnly { get; set; }

        [DataMember(Name = "taxPercentagePerRow")]
        public string TaxPercentagePerRow { get; set; }

        [DataMember(Name = "taxTotal")]
        public string TaxTotal { get; set; }

        [DataMember(Name = "taxType")]
        public string TaxType { get; set; }

        [DataMember(Name = "thirdParty")]
        public string ThirdParty { get; set; }

        [DataMember(Name = "transactionType")]
        public string TransactionType { get; set; }

        [DataMember(Name = "transportMode")]
        public string TransportMode { get; set; }

        [DataMember(Name = "unitPrice")]
        public string UnitPrice { get; set; }

        [DataMember(Name = "unitsOfMeasurement")]
        public string UnitsOfMeasurement { get; set; }

        [DataMember(Name = "uomEntry")]
        public string UoMEntry { get; set; }

        [DataMember(Name = "usage")]
        public string Usage { get; set; }

        [DataMember(Name = "useBaseUnits")]
        public string UseBaseUnits { get; set; }

        [DataMember(Name = "vatGroup")]
        public string VatGroup { get; set; }

        [DataMember(Name = "vendorNum")]
        public string VendorNum { get; set; }

        [DataMember(Name = "volume")]
        public string Volume { get; set; }

        [DataMember(Name = "volumeUnit")]
        public string VolumeUnit { get; set; }

        [DataMember(Name = "warehouseCode")]
        public string WarehouseCode { get; set; }

        [DataMember(Name = "weight1")]
        public string Weight1 { get; set; }

        [DataMember(Name = "weight1Unit")]
        public string Weight1Unit { get; set; }

        [DataMember(Name = "weight2")]
        public string Weight2 { get; set; }

        [DataMember(Name = "weight2Unit")]
        public string Weight2Unit { get; set; }

        [DataMember(Name = "width1")]
        public string Width1 { get; set; }

        [DataMember(Name = "width1Unit")]
        public string Width1Unit { get; set; }

        [DataMember(Name = "width2")]
        public string Width2 { get; set; }

        [DataMember(Name = "width2Unit")]
        public string Width2Unit { get; set; }

        [DataMember(Name = "withoutInventoryMovement")]
        public string WithoutInventoryMovement { get; set; }

        [DataMember(Name = "wtLiable")]
        public string WTLiable { get; set; }

        /// <summary>
        /// Child collections are null, not empty, when the key is missing, so readers must check
        /// before iterating.
        /// </summary>
        [DataMember(Name = "batchNumbers")]
        public SalesOrderLineBatchNumber[] BatchNumbers { get; set; }

        [DataMember(Name = "binAllocations")]
        public SalesOrderLineBinAllocation[] BinAllocations { get; set; }

        [DataMember(Name = "expenses")]
        public SalesOrderLineExpense[] Expenses { get; set; }

        [DataMember(Name = "serialNumbers")]
        public SalesOrderLineSerialNumber[] SerialNumbers { get; set; }

        [DataMember(Name = "taxJurisdictions")]
        public SalesOrderLineTaxJurisdiction[] TaxJurisdictions { get; set; }

        /// <summary>
        /// Custom key/value pairs for this line; duplicate keys are kept in order as received.
        /// </summary>
        [DataMember(Name = "userFields")]
        public UserField[] UserFields { get; set; }

        [DataMember(Name = "withholdingTaxLines")]
        public SalesOrderLineWithholdingTaxLine[] WithholdingTaxLines { get; set; }
    }
}
