/*
 * Task holding an ordered array of ComplexQuery steps run in sequence.
 */
using System.Data.Odbc;
using System.Runtime.Serialization;

namespace FenviVel.Odbc
{
    [DataContract]
    public class ComplexTask : Task
    {
        [DataMember(Name = "queries")]
        public ComplexQuery[] Queries { get; set; }

    }
}
