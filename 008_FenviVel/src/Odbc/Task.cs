/*
 * Abstract base for ODBC tasks, adding the connection string each handler opens.
 */
using System.Runtime.Serialization;

namespace FenviVel.Odbc
{
    [DataContract]
    public abstract class Task : FenviVel.Task
    {

        [DataMember(Name = "connectionString")]
        public string ConnectionString { get; set; }
    }
}
