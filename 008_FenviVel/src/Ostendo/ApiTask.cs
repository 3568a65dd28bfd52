using System.Runtime.Serialization;

namespace FenviVel.Ostendo
{
    /// <summary>
    /// Posts a payload to an endpoint and returns the raw reply text.
    /// </summary>
    [DataContract]
    public class ApiTask : Task
    {
        [DataMember(Name = "uri")]
        public string Uri { get; set; }

        [DataMember(Name = "data")]
        public string Data { get; set; }
    }
}
