using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace FenviVel.SapBusinessOne
{
    /// <summary>
    /// Represents a Package line in the EDI_ASN_Packages data model.
    /// The Packages line represents packages and items in packages for the EDI ASN service.
    /// </summary>
    [DataContract]
    public class SalesOrderPackage
    {
        /// <summary>
        /// Number of the package
        /// </summary>
        [DataMember(Name = "number")]
        public string Number { get; set; }

        /// <summary>
        /// Type of package
        /// </summary>
        [DataMember(Name = "type")]
        public string Type { get; set; }

        /// <summary>
        /// Unit of which the package is measured
        /// </summary>
        [DataMember(Name = "units")]
        public string Units { get; set; }

        /// <summary>
        /// Get or set the ASNPackagesItemsLines of this package
        /// </summary>
        [DataMember(Name = "items")]
        public SalesOrderPackageItem[] Items { get; set; }

        /// <summary>
        /// Get or set the user fields of the package
        /// </summary>
        [DataMember(Name = "userFields")]
        public UserField[] UserFields { get; set; }
    }
}
