/*
 * Holds one expense entry attached to a sales order line as string data members plus two nested
 * arrays: TaxJurisdictions, whose elements are SalesOrderLineTaxJurisdiction contracts serialized
 * under their own keys, and UserFields. Amounts such as LineTotal and TaxSum stay text, so
 * rounding and number format are left to the code that builds or reads the object.
 */
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace FenviVel.SapBusinessOne
{
    [DataContract]
    public class SalesOrderLineExpense
    {
        [DataMember(Name = "baseGroup")]
        public string BaseGroup { get; set; }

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

        [DataMember(Name = "groupCode")]
        public string GroupCode { get; set; }

        [DataMember(Name = "lineNumber")]
        public string LineNumber { get; set; }

        [DataMember(Name = "lineTotal")]
        public string LineTotal { get; set; }

        [DataMember(Name = "project")]
        public string Project { get; set; }

        [DataMember(Name = "taxCode")]
        public string TaxCode { get; set; }

        [DataMember(Name = "taxSum")]
        public string TaxSum { get; set; }

        [DataMember(Name = "taxType")]
        public string TaxType { get; set; }

        [DataMember(Name = "vatGroup")]
        public string VatGroup { get; set; }

        [DataMember(Name = "wtLiable")]
        public string WTLiable { get; set; }

        /// <summary>
        /// Each element is written with the SalesOrderLineTaxJurisdiction contract. A missing
        /// taxJurisdictions key leaves this property null, while an empty one gives a zero-length
        /// array.
        /// </summary>
        [DataMember(Name = "taxJurisdictions")]
        public SalesOrderLineTaxJurisdiction[] TaxJurisdictions { get; set; }

        [DataMember(Name = "userFields")]
        public UserField[] UserFields { get; set; }

    }
}
