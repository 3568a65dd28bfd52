/*
 * Holds one withholding tax line of a sales order line as a data contract of strings and a
 * UserField array. Each amount comes in three forms, plain, Fc and Sys, each a separate string,
 * and nothing here keeps them consistent with each other.
 */
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace FenviVel.SapBusinessOne
{
    [DataContract]
    public class SalesOrderLineWithholdingTaxLine
    {
        [DataMember(Name = "baseDocEntry")]
        public string BaseDocEntry { get; set; }

        [DataMember(Name = "baseDocLine")]
        public string BaseDocLine { get; set; }

        [DataMember(Name = "baseDocType")]
        public string BaseDocType { get; set; }

        [DataMember(Name = "cstCodeIncoming")]
        public string CSTCodeIncoming { get; set; }

        [DataMember(Name = "cstCodeOutgoing")]
        public string CSTCodeOutgoing { get; set; }

        [DataMember(Name = "taxableAmount")]
        public string TaxableAmount { get; set; }


        [DataMember(Name = "taxableAmountFc")]
        public string TaxableAmountFC { get; set; }

        /// <summary>
        /// The C# name is TaxableAmountinSys but the key is taxableAmountInSys, and the matching
        /// amount below uses wtAmountSys with no In. The Name values, not the property names,
        /// decide the keys.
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
