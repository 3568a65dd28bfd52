/*
 * Holds one batch entry for a sales order line as a data contract of strings plus a UserField
 * array. Dates and Quantity are kept as text, so their format is whatever the producer sends and
 * readers must parse them.
 */
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace FenviVel.SapBusinessOne
{
    [DataContract]
    public class SalesOrderLineBatchNumber
    {
        [DataMember(Name = "admissionDate")]
        public string AdmissionDate { get; set; }

        [DataMember(Name = "baseLineNumber")]
        public string BaseLineNumber { get; set; }

        /// <summary>
        /// Batch number. Batch number is BatchNumber in SAP DI API
        /// </summary>
        [DataMember(Name = "batchNumber")]
        public string BatchNumber { get; set; }

        [DataMember(Name = "expiryDate")]
        public string ExpiryDate { get; set; }

        [DataMember(Name = "internalSerialNumber")]
        public string InternalSerialNumber { get; set; }

        [DataMember(Name = "location")]
        public string Location { get; set; }

        [DataMember(Name = "manufacturerSerialNumber")]
        public string ManufacturerSerialNumber { get; set; }

        /// <summary>
        /// The key is manufacturingDate here but manufactureDate in SalesOrderLineSerialNumber, so
        /// copying between the two classes needs an explicit mapping.
        /// </summary>
        [DataMember(Name = "manufacturingDate")]
        public string ManufacturingDate { get; set; }

        /// <summary>
        /// Remarks
        /// </summary>
        [DataMember(Name = "notes")]
        public string Notes { get; set; }

        /// <summary>
        /// A quantity such as 2.5 arrives as the string "2.5" and is not checked as a number during
        /// serialization.
        /// </summary>
        [DataMember(Name = "quantity")]
        public string Quantity { get; set; }

        [DataMember(Name = "trackingNote")]
        public string TrackingNote { get; set; }

        [DataMember(Name = "trackingNoteLine")]
        public string TrackingNoteLine { get; set; }

        [DataMember(Name = "userFields")]
        public UserField[] UserFields { get; set; }
    }
}
