using System.Runtime.Serialization;
using FenviVel.OleDb;

namespace FenviVel.OleDb
{
    /// <summary>
    /// Query task for an OLE DB source; ResponseFields sets the column count per row.
    /// </summary>
    [DataContract]
    public class ListTask : Task
    {
        [DataMember(Name = "connectionString")]
        public string ConnectionString { get; set; }

        [DataMember(Name = "query")]
        public string Query { get; set; }

        [DataMember(Name = "responseFields")]
        public string[] ResponseFields { get; set; }

        /// <summary>
        /// Page size in rows; zero or less returns all rows in the final response.
        /// </summary>
        [DataMember(Name = "paginate")]
        public int Paginate { get; set; }
    }
}
