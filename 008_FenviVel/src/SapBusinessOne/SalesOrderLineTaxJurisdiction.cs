/*
 * Holds one tax jurisdiction entry and is the element type of
 * SalesOrderLineExpense.TaxJurisdictions. JurisdictionCode, LineNumber and TaxAmount are all sent
 * as strings, and UserFields as a nested array.
 */
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace FenviVel.SapBusinessOne
{
    [DataContract]
    public class SalesOrderLineTaxJurisdiction
    {
        [DataMember(Name = "jurisdictionCode")]
        public string JurisdictionCode { get; set; }

        [DataMember(Name = "jurisdictionType")]
        public string JurisdictionType { get; set; }

        [DataMember(Name = "lineNumber")]
        public string LineNumber { get; set; }

        [DataMember(Name = "taxAmount")]
        public string TaxAmount { get; set; }

        [DataMember(Name = "userFields")]
        public UserField[] UserFields { get; set; }
    }
}
