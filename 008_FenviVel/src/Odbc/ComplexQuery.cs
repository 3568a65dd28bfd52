using System.Runtime.Serialization;

namespace FenviVel.Odbc
{
    /// <summary>
    /// Query definition with field lists for keeping, replacing and returning values; only the
    /// contract itself is defined here.
    /// </summary>
    [DataContract]
    public class ComplexQuery
    {
        [DataMember(Name = "query")]
        public string Query { get; set; }

        /// <summary>
        /// Arrays are null when their keys are absent from the payload.
        /// </summary>
        [DataMember(Name = "keepFields")]
        public string[] KeepFields { get; set; }

        [DataMember(Name = "replaceFields")]
        public string[] ReplaceFields { get; set; }

        [DataMember(Name = "returnFields")]
        public string[] ReturnFields { get; set; }
    }
}
