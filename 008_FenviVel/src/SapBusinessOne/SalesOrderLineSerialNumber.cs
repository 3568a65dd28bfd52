/*
 * Holds one serial number entry for a sales order line as a data contract of strings and a
 * UserField array. Dates such as WarrantyStart and WarrantyEnd, and the Quantity, are text, so no
 * date or number check happens during serialization.
 */
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace FenviVel.SapBusinessOne
{
    [DataContract]
    public class SalesOrderLineSerialNumber
    {
        [DataMember(Name = "baseLineNumber")]
        public string BaseLineNumber { get; set; }

        /// <summary>
        /// Batch number. Batch number is BatchNumber in SAP DI API
        /// </summary>
        [DataMember(Name = "batchId")]
        public string BatchID { get; set; }

        [DataMember(Name = "expiryDate")]
        public string ExpiryDate { get; set; }

        [DataMember(Name = "internalSerialNumber")]
        public string InternalSerialNumber { get; set; }

        [DataMember(Name = "location")]
        public string Location { get; set; }

        /// <summary>
        /// The key is manufactureDate here, while SalesOrderLineBatchNumber uses manufacturingDate.
        /// Code that moves data between the two classes must map the names itself.
        /// </summary>
        [DataMember(Name = "manufactureDate")]
        public string ManufactureDate { get; set; }

        [DataMember(Name = "manufacturerSerialNumber")]
        public string ManufacturerSerialNumber { get; set; }

        [DataMember(Name = "notes")]
        public string Notes { get; set; }

        [DataMember(Name = "quantity")]
        public string Quantity { get; set; }

        /// <summary>
        /// This class uses the key receptionDate where SalesOrderLineBatchNumber carries
        /// admissionDate, so the two cannot be copied field for field by key.
        /// </summary>
        [DataMember(Name = "receptionDate")]
        public string ReceptionDate { get; set; }

        [DataMember(Name = "systemSerialNumber")]
        public string SystemSerialNumber { get; set; }

        [DataMember(Name = "trackingNote")]
        public string TrackingNote { get; set; }

        [DataMember(Name = "trackingNoteLine")]
        public string TrackingNoteLine { get; set; }

        [DataMember(Name = "warrantyEnd")]
        public string WarrantyEnd { get; set; }

        [DataMember(Name = "warrantyStart")]
        public string WarrantyStart { get; set; }

        [DataMember(Name = "userFields")]
        public UserField[] UserFields { get; set; }
    }
}
