/*
 * Read-task contract: the SQL query, the column names to copy into each row in order, and the page
 * size.
 */
using System.Data.Odbc;
using System.Runtime.Serialization;

namespace FenviVel.Odbc
{
    [DataContract]
    public class ListTask : Task
    {
        [DataMember(Name = "query")]
        public string Query { get; set; }

        [DataMember(Name = "responseFields")]
        public string[] ResponseFields { get; set; }

        /// <summary>
        /// Zero or less sends all rows in one response; a positive value sends a page every that
        /// many rows.
        /// </summary>
        [DataMember(Name = "paginate")]
        public int Paginate { get; set; }



    }
}
