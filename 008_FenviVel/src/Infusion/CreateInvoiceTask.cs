/*
 * Serializable invoice-creation task: a header with database, account, customer name and address,
 * delivery address, dates, free-form user fields, order, location and rep details, plus an array
 * of invoice lines. Every header value, including dates, freight and rounding, is held as a
 * string, so parsing and validation happen wherever the task is consumed.
 */
using System.Runtime.Serialization;

namespace FenviVel.Infusion
{
    [DataContract]
    public class CreateInvoiceTask : Task
    {

        [DataMember(Name = "database")]
        public string Database { get; set; }

        [DataMember(Name = "account")]
        public string Account { get; set; }

        [DataMember(Name = "locate")]
        public string Locate { get; set; }

        [DataMember(Name = "name")]
        public string Name { get; set; }

        /// <summary>
        /// Billing address is four free lines plus a separate postcode; the delivery block below
        /// repeats the same shape under delivery-prefixed names.
        /// </summary>
        [DataMember(Name = "address1")]
        public string Address1 { get; set; }

        [DataMember(Name = "address2")]
        public string Address2 { get; set; }

        [DataMember(Name = "address3")]
        public string Address3 { get; set; }

        [DataMember(Name = "address4")]
        public string Address4 { get; set; }

        [DataMember(Name = "postCode")]
        public string PostCode { get; set; }

        [DataMember(Name = "deliveryName")]
        public string DeliveryName { get; set; }

        [DataMember(Name = "deliveryAddress1")]
        public string DeliveryAddress1 { get; set; }

        [DataMember(Name = "deliveryAddress2")]
        public string DeliveryAddress2 { get; set; }

        [DataMember(Name = "deliveryAddress3")]
        public string DeliveryAddress3 { get; set; }

        [DataMember(Name = "deliveryAddress4")]
        public string DeliveryAddress4 { get; set; }

        [DataMember(Name = "deliveryPostCode")]
        public string DeliveryPostCode { get; set; }

        /// <summary>
        /// Dates travel as strings, so their format is whatever the sender and receiver agree on.
        /// </summary>
        [DataMember(Name = "date")]
        public string Date { get; set; }

        [DataMember(Name = "deliveryDate")]
        public string DeliveryDate { get; set; }

        [DataMember(Name = "enteredBy")]
        public string EnteredBy { get; set; }

        /// <summary>
        /// Freight is a string like every other header value.
        /// </summary>
        [DataMember(Name = "freight")]
        public string Freight { get; set; }

        /// <summary>
        /// Six numbered user text fields and two user date fields follow; each is an independent
        /// slot with its own contract name.
        /// </summary>
        [DataMember(Name = "headerUser1")]
        public string HeaderUser1 { get; set; }

        [DataMember(Name = "headerUser2")]
        public string HeaderUser2 { get; set; }

        [DataMember(Name = "headerUser3")]
        public string HeaderUser3 { get; set; }

        [DataMember(Name = "headerUser4")]
        public string HeaderUser4 { get; set; }

        [DataMember(Name = "headerUser5")]
        public string HeaderUser5 { get; set; }

        [DataMember(Name = "headerUser6")]
        public string HeaderUser6 { get; set; }

        [DataMember(Name = "headerDate1")]
        public string HeaderDate1 { get; set; }

        [DataMember(Name = "headerDate2")]
        public string HeaderDate2 { get; set; }

        [DataMember(Name = "orderNumber")]
        public string OrderNumber { get; set; }

        [DataMember(Name = "location")]
        public string Location { get; set; }

        [DataMember(Name = "rep")]
        public string Rep { get; set; }

        [DataMember(Name = "rounding")]
        public string Rounding { get; set; }

        [DataMember(Name = "title")]
        public string Title { get; set; }

        [DataMember(Name = "reference")]
        public string Reference { get; set; }

        [DataMember(Name = "notes")]
        public string Notes { get; set; }

        /// <summary>
        /// Line items travel as an array of InvoiceLine under the contract name "lines".
        /// </summary>
        [DataMember(Name = "lines")]
        public InvoiceLine[] Lines { get; set; }
    }

   
}
