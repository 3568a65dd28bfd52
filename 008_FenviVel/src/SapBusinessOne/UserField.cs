using System.Runtime.Serialization;
using FenviVel.SapBusinessOne;

namespace FenviVel.SapBusinessOne
{
    /// <summary>
    /// Single user-defined field; both key and value stay strings whatever the field's underlying
    /// type.
    /// </summary>
    [DataContract]
    public class UserField
    {
        [DataMember(Name = "key")]
        public string Key { get; set; }

        [DataMember(Name = "value")]
        public string Value { get; set; }
    }
}
