/*
 * Holds withholding tax data for a sales order as a data contract of strings and a UserField
 * array. It has the same keys as SalesOrderLineWithholdingTaxLine except the cstCodeIncoming and
 * cstCodeOutgoing pair.
 */
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace FenviVel.SapBusinessOne
{
    [DataContract]
    public class SalesOrderWithholdingTaxData
    {
        [DataMember(Name = "baseDocEntry")]
        public string BaseDocEntry { get; set; }

        [DataMember(Name = "baseDocLine")]
        public string BaseDocLine { get; set; }

        [DataMember(Name = "baseDocType")]
        public string BaseDocType { get; set; }

        [DataMember(Name = "taxableAmount")]
        public string TaxableAmount { get; set; }

        [DataMember(Name = "taxableAmountFc")]
        public string TaxableAmountFC { get; set; }

        /// <summary>
        /// The property name and the key differ in the case of In, so renaming the property leaves
        /// the key taxableAmountInSys unchanged.
        /// </summary>
        [DataMember(Name = "taxableAmountInSys")]
        public string TaxableAmountinSys { get; set; }

        [DataMember(Name = "wtAmount")]
        public string WTAmount { get; set; }

        [DataMember(Name = "wtAmountFc")]
        public string WTAmountFC { get; set; }

        [DataMember(Name = "wtAmountSys")]
        public string WTAmountSys { get; set; }

        [DataMember(Name = "wtCode")]
        public string WTCode { get; set; }

        [DataMember(Name = "userFields")]
        public UserField[] UserFields { get; set; }
    }
}
