using System.Runtime.Serialization;
using FenviVel.QuickBooks;

namespace FenviVel.QuickBooks
{
    /// <summary>
    /// A qbXML request with the company file path and application identity used to open the
    /// session.
    /// </summary>
    [DataContract]
    public class QbxmlTask : Task
    {
        [DataMember(Name = "path")]
        public string Path { get; set; }

        [DataMember(Name = "appId")]
        public string AppID { get; set; }

        [DataMember(Name = "appName")]
        public string AppName { get; set; }

        [DataMember(Name = "data")]
        public string Data { get; set; }

        /// <summary>
        /// Zero or less disables iterator handling; any positive value enables it.
        /// </summary>
        [DataMember(Name = "paginate")]
        public int Paginate { get; set; }
    }
}
