using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace FenviVel.SapBusinessOne
{
    /// <summary>
    /// Represents possible use of ASNPackages in EDI transactions
    /// </summary>
    [DataContract]
    public class SalesOrderPackageItem
    {
        /// <summary>
        /// No. of the item in this package
        /// </summary>
        [DataMember(Name = "itemCode")]
        public string ItemCode { get; set; }

        /// <summary>
        /// Quantity of the item in the package
        /// </summary>
        [DataMember(Name = "quantity")]
        public string Quantity { get; set; }

        /// <summary>
        /// Unit of which the package is measured
        /// </summary>
        [DataMember(Name = "unitsOfMeasurement")]
        public string UnitsOfMeasurement { get; set; }

        /// <summary>
        /// Unit of which the package is measured
        /// </summary>
        [DataMember(Name = "uomEntry")]
        public string UoMEntry { get; set; }

        /// <summary>
        /// Extra fields for the package item; may be null.
        /// </summary>
        [DataMember(Name = "userFields")]
        public UserField[] UserFields { get; set; }
    }
}
