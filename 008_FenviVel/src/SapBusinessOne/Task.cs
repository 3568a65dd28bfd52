using System.Runtime.Serialization;

namespace FenviVel.SapBusinessOne
{
    /// <summary>
    /// Connection settings for one task against the ERP; extends the shared task type, so ID and
    /// Type come from the base contract.
    /// </summary>
    [DataContract]
    public class Task : FenviVel.Task
    {
        [DataMember(Name = "serverType")]
        public int ServerType { get; set; }

        [DataMember(Name = "username")]
        public string UserName { get; set; }

        /// <summary>
        /// Credentials arrive in clear text inside the task and should not be written to the log.
        /// </summary>
        [DataMember(Name = "password")]
        public string Password { get; set; }

        [DataMember(Name = "database")]
        public string Database { get; set; }

        [DataMember(Name = "server")]
        public string Server { get; set; }

        [DataMember(Name = "licenseServer")]
        public string LicenseServer { get; set; }

        [DataMember(Name = "databaseUsername")]
        public string DatabaseUserName { get; set; }

        [DataMember(Name = "databasePassword")]
        public string DatabasePassword { get; set; }

        [DataMember(Name = "language")]
        public int Language { get; set; }

        /// <summary>
        /// Boolean and int members default to false and 0 when the key is absent.
        /// </summary>
        [DataMember(Name = "useTrusted")]
        public bool UseTrusted { get; set; }
    }
}
