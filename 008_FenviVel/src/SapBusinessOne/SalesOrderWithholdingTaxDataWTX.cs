/*
 * Holds one withholding tax entry as a data contract of strings and a UserField array. It shares
 * the taxable amount and withholding amount keys with SalesOrderWithholdingTaxData, but it names
 * its entry by wtAbsId rather than wtCode and adds rate and exemptRate.
 */
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace FenviVel.SapBusinessOne
{
    [DataContract]
    public class SalesOrderWithholdingTaxDataWTX
    {
        [DataMember(Name = "exemptRate")]
        public string ExemptRate { get; set; }

        /// <summary>
        /// Rate and ExemptRate are text, so no numeric range is enforced on them here.
        /// </summary>
        [DataMember(Name = "rate")]
        public string Rate { get; set; }

        [DataMember(Name = "taxableAmount")]
        public string TaxableAmount { get; set; }

        [DataMember(Name = "taxableAmountFc")]
        public string TaxableAmountFC { get; set; }

        [DataMember(Name = "taxableAmountInSys")]
        public string TaxableAmountinSys { get; set; }

        [DataMember(Name = "wtAbsId")]
        public string WTAbsId { get; set; }

        [DataMember(Name = "wtAmount")]
        public string WTAmount { get; set; }

        [DataMember(Name = "wtAmountFc")]
        public string WTAmountFC { get; set; }

        [DataMember(Name = "wtAmountSys")]
        public string WTAmountSys { get; set; }

        [DataMember(Name = "userFields")]
        public UserField[] UserFields { get; set; }
    }
}
