using System.Runtime.Serialization;

namespace FenviVel.Infusion
{
    /// <summary>
    /// One invoice line; numbers arrive as text, and an empty cost rate, discount or rate is left unset.
    /// </summary>
    [DataContract]
    public class InvoiceLine
    {
        [DataMember(Name = "code")]
        public string Code { get; set; }

        [DataMember(Name = "desc")]
        public string Desc { get; set; }

        [DataMember(Name = "qty")]
        public string Qty { get; set; }

        [DataMember(Name = "rate")]
        public string Rate { get; set; }

        [DataMember(Name = "costRate")]
        public string CostRate { get; set; }

        [DataMember(Name = "discount")]
        public string Discount { get; set; }

        [DataMember(Name = "notes")]
        public string Notes { get; set; }

        [DataMember(Name = "serial")]
        public string Serial { get; set; }

        [DataMember(Name = "autoPrice")]
        public bool AutoPrice { get; set; }
    }
}
