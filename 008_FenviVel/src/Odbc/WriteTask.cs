/*
 * Write-task contract: SQL statements executed in order within one transaction.
 */
using System.Data.Odbc;
using System.Runtime.Serialization;

namespace FenviVel.Odbc
{
    [DataContract]
    public class WriteTask : Task
    {

        [DataMember(Name = "queries")]
        public string[] Queries { get; set; }

    }
}
