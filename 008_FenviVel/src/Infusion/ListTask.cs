using System.Runtime.Serialization;

namespace FenviVel.Infusion
{
    /// <summary>
    /// A read job over one gateway database; an empty locate, filter or order is not set. The first
    /// response field is the page key, so the order must sort by it when the job is paginated.
    /// </summary>
    [DataContract]
    public class ListTask : Task
    {
        [DataMember(Name = "database")]
        public string Database { get; set; }

        [DataMember(Name = "locate")]
        public string Locate { get; set; }

        [DataMember(Name = "filter")]
        public string Filter { get; set; }

        [DataMember(Name = "order")]
        public string Order { get; set; }

        [DataMember(Name = "responseFields")]
        public string[] ResponseFields { get; set; }

        /// <summary>
        /// Number of records per page; zero or less sends all records in one reply.
        /// </summary>
        [DataMember(Name = "paginate")]
        public int Paginate { get; set; }
    }
}
