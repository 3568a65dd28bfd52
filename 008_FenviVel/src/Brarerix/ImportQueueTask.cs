/*
 * Serializable import task carrying connection, login and password strings, a warehouse
 * identifier, a string data payload, an integer version, and database server, name and credential
 * strings. Only the members marked DataMember are serialized, each under the lower-camel name
 * given in its attribute.
 */
using System.Runtime.Serialization;

namespace FenviVel.Brarerix
{
    [DataContract]
    public class ImportQueueTask : Task
    {

        [DataMember(Name = "connectionDetails")]
        public string ConnectionDetails { get; set; }

        [DataMember(Name = "iniFile")]
        public string IniFile { get; set; }

        [DataMember(Name = "login")]
        public string Login { get; set; }

        [DataMember(Name = "password")]
        public string Password { get; set; }

        /// <summary>
        /// The property name WarehouseID travels as "warehouseId", so both sides must use the
        /// attribute name, not the property name.
        /// </summary>
        [DataMember(Name = "warehouseId")]
        public string WarehouseID { get; set; }

        [DataMember(Name = "data")]
        public string Data { get; set; }

        [DataMember(Name = "version")]
        public int Version { get; set; }

        [DataMember(Name = "databaseServer")]
        public string DatabaseServer { get; set; }

        [DataMember(Name = "databaseName")]
        public string DatabaseName { get; set; }

        [DataMember(Name = "databaseLogin")]
        public string DatabaseLogin { get; set; }

        [DataMember(Name = "databasePassword")]
        public string DatabasePassword { get; set; }

    }
}
