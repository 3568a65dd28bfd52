/*
 * Holds the bill-to and ship-to address parts of a sales order as the nested contract behind
 * CreateSalesOrderTask.AddressExtension. Every part is a string under its own camelCase wire name;
 * a part missing from input stays null, and nothing here formats or checks it.
 */
using System.Reflection.Emit;
using System.Runtime.Serialization;
using SAPbobsCOM;

namespace FenviVel.SapBusinessOne
{
    [DataContract()]
    public class SalesOrderAddressExtension
    {
        /// <summary>
        /// The bill-to group has thirteen parts, and the ship-to group below mirrors them one for
        /// one, but the two are independent. Nothing copies bill-to values into ship-to, so input
        /// with only billTo keys leaves every ShipTo member null.
        /// </summary>
        [DataMember(Name = "billToAddress2")]
        public string BillToAddress2 { get; set; }
        [DataMember(Name = "billToAddress3")]
        public string BillToAddress3 { get; set; }
        [DataMember(Name = "billToAddressType")]
        public string BillToAddressType { get; set; }
        [DataMember(Name = "billToBlock")]
        public string BillToBlock { get; set; }
        [DataMember(Name = "billToBuilding")]
        public string BillToBuilding { get; set; }
        [DataMember(Name = "billToCity")]
        public string BillToCity { get; set; }
        [DataMember(Name = "billToCountry")]
        public string BillToCountry { get; set; }
        [DataMember(Name = "billToCounty")]
        public string BillToCounty { get; set; }
        [DataMember(Name = "billToGlobalLocationNumber")]
        public string BillToGlobalLocationNumber { get; set; }
        [DataMember(Name = "billToState")]
        public string BillToState { get; set; }
        [DataMember(Name = "billToStreet")]
        public string BillToStreet { get; set; }
        [DataMember(Name = "billToStreetNo")]
        public string BillToStreetNo { get; set; }
        /// <summary>
        /// Postal codes stay text, so "01234" keeps its leading zero, and mixed letters and digits
        /// are accepted.
        /// </summary>
        [DataMember(Name = "billToZipCode")]
        public string BillToZipCode { get; set; }
        /// <summary>
        /// The ship-to group starts here; its wire names repeat the bill-to ones with shipTo in
        /// place of billTo, and matching stays case-sensitive.
        /// </summary>
        [DataMember(Name = "shipToAddress2")]
        public string ShipToAddress2 { get; set; }
        [DataMember(Name = "shipToAddress3")]
        public string ShipToAddress3 { get; set; }
        [DataMember(Name = "shipToAddressType")]
        public string ShipToAddressType { get; set; }
        [DataMember(Name = "shipToBlock")]
        public string ShipToBlock { get; set; }
        [DataMember(Name = "shipToBuilding")]
        public string ShipToBuilding { get; set; }
        [DataMember(Name = "shipToCity")]
        public string ShipToCity { get; set; }
        [DataMember(Name = "shipToCountry")]
        public string ShipToCountry { get; set; }
        [DataMember(Name = "shipToCounty")]
        public string ShipToCounty { get; set; }
        [DataMember(Name = "shipToGlobalLocationNumber")]
        public string ShipToGlobalLocationNumber { get; set; }
        [DataMember(Name = "shipToState")]
        public string ShipToState { get; set; }
        [DataMember(Name = "shipToStreet")]
        public string ShipToStreet { get; set; }
        [DataMember(Name = "shipToStreetNo")]
        public string ShipToStreetNo { get; set; }
        [DataMember(Name = "shipToZipCode")]
        public string ShipToZipCode { get; set; }
    }
}
