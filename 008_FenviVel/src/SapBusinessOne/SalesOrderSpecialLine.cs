/*
 * Holds one special line of a sales order as three strings. AfterLineNumber and LineType are plain
 * text, so no value is checked against the two types named below.
 */
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace FenviVel.SapBusinessOne
{
    [DataContract]
    public class SalesOrderSpecialLine
    {
        [DataMember(Name = "afterLineNumber")]
        public string AfterLineNumber { get; set; }

        [DataMember(Name = "lineText")]
        public string LineText { get; set; }

        /// <summary>
        /// "lsTextLine" for Line text., "lsInvoiceSubtotal" for Invoice subtotal
        /// </summary>
        [DataMember(Name = "lineType")]
        public string LineType { get; set; }
    }
}
