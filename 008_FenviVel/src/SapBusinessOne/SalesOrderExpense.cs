/*
 * Carries one expense entry of a sales order as a data contract in which every member is a string,
 * apart from the UserField array. Amounts such as LineTotal and TaxSum cross the wire as text, so
 * parsing and number format belong to the code that fills or reads them. Each DataMember Name
 * fixes the camelCase key, so a property can be renamed in C# without changing the payload.
 */
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace FenviVel.SapBusinessOne
{
    /// <summary>
    /// Only properties marked DataMember are serialized. A key missing from the input leaves its
    /// property null rather than empty.
    /// </summary>
    [DataContract]
    public class SalesOrderExpense
    {
        [DataMember(Name = "baseDocEntry")]
        public string BaseDocEntry { get; set; }

        [DataMember(Name = "baseDocLine")]
        public string BaseDocLine { get; set; }

        [DataMember(Name = "baseDocType")]
        public string BaseDocType { get; set; }

        [DataMember(Name = "deductibleTaxSum")]
        public string DeductibleTaxSum { get; set; }

        [DataMember(Name = "distributionMethod")]
        public string DistributionMethod { get; set; }

        [DataMember(Name = "distributionRule")]
        public string DistributionRule { get; set; }

        [DataMember(Name = "distributionRule2")]
        public string DistributionRule2 { get; set; }

        [DataMember(Name = "distributionRule3")]
        public string DistributionRule3 { get; set; }

        [DataMember(Name = "distributionRule4")]
        public string DistributionRule4 { get; set; }

        [DataMember(Name = "distributionRule5")]
        public string DistributionRule5 { get; set; }

        [DataMember(Name = "expenseCode")]
        public string ExpenseCode { get; set; }

        [DataMember(Name = "lastPurchasePrice")]
        public string LastPurchasePrice { get; set; }

        [DataMember(Name = "lineTotal")]
        public string LineTotal { get; set; }

        [DataMember(Name = "project")]
        public string Project { get; set; }

        [DataMember(Name = "remarks")]
        public string Remarks { get; set; }

        [DataMember(Name = "stock")]
        public string Stock { get; set; }

        [DataMember(Name = "taxCode")]
        public string TaxCode { get; set; }

        [DataMember(Name = "taxSum")]
        public string TaxSum { get; set; }

        [DataMember(Name = "vatGroup")]
        public string VatGroup { get; set; }

        /// <summary>
        /// WithholdingTax 源泉徴収対象
        /// </summary>
        [DataMember(Name = "wtLiable")]
        public string WTLiable { get; set; }

        /// <summary>
        /// This is null when the payload has no userFields key, so any caller that loops over it
        /// must check for null first.
        /// </summary>
        [DataMember(Name = "userFields")]
        public UserField[] UserFields { get; set; }
    }
}
