using System.Runtime.Serialization;

namespace FenviVel.Infusion
{
    /// <summary>
    /// One customer field to write: its name, its type (int, string, decimal, boolean or datetime) and
    /// its value as text.
    /// </summary>
    [DataContract]
    public class Field
    {
        [DataMember(Name = "name")]
        public string Name { get; set; }

        [DataMember(Name = "type")]
        public string Type { get; set; }

        [DataMember(Name = "value")]
        public string Value { get; set; }
    }
}
