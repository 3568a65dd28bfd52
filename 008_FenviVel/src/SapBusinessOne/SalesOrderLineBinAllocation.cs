/*
 * Holds one bin allocation of a sales order line as five string data members. Unlike its sibling
 * classes it has no userFields key, so any such data in the payload is not read into this type.
 */
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace FenviVel.SapBusinessOne
{
    [DataContract]
    public class SalesOrderLineBinAllocation
    {
        [DataMember(Name = "allowNegativeQuantity")]
        public string AllowNegativeQuantity { get; set; }

        [DataMember(Name = "baseLineNumber")]
        public string BaseLineNumber { get; set; }

        [DataMember(Name = "binAbsEntry")]
        public string BinAbsEntry { get; set; }

        [DataMember(Name = "quantity")]
        public string Quantity { get; set; }

        [DataMember(Name = "serialAndBatchNumbersBaseLine")]
        public string SerialAndBatchNumbersBaseLine { get; set; }
    }
}
