// Stands in for SAP Business One's DI API (SAPbobsCOM): a company connection that hands out documents
// and keeps each added document as an XML file in the company database's folder. Server names the
// folder that holds the company databases (one folder each); a database's "users" file lists its
// users, one "name password" per line.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;

namespace SAPbobsCOM
{
    public class Company
    {
        public BoDataServerTypes DbServerType;
        public BoSuppLangs language;
        public string DbUserName, DbPassword, CompanyDB, Server, UserName, Password, LicenseServer;
        public bool UseTrusted;

        private string folder;
        private int lastErrorCode;
        private string lastErrorDescription = "";
        internal string newObjectKey = "";

        /// <summary>
        /// Returns 0 when the company database exists and knows the user with that password.
        /// </summary>
        public int Connect()
        {
            string database = Path.Combine(Server ?? "", CompanyDB ?? "");
            if (string.IsNullOrEmpty(CompanyDB) || !Directory.Exists(database))
            {
                return Fail(-111, "Company database '" + CompanyDB + "' not found on server '" + Server + "'");
            }
            string users = Path.Combine(database, "users");
            if (!File.Exists(users) || !File.ReadAllLines(users).Contains(UserName + " " + Password))
            {
                return Fail(-4008, "Wrong user name or password");
            }
            folder = database;
            return Fail(0, "");
        }

        public void Disconnect()
        {
            folder = null;
        }

        public object GetBusinessObject(BoObjectTypes type)
        {
            if (folder == null)
            {
                throw new InvalidOperationException("Not connected to a company");
            }
            return new Documents(this, Path.Combine(folder, type.ToString()));
        }

        public int GetLastErrorCode() { return lastErrorCode; }

        public string GetLastErrorDescription() { return lastErrorDescription; }

        public string GetNewObjectKey() { return newObjectKey; }

        internal int Fail(int code, string description)
        {
            lastErrorCode = code;
            lastErrorDescription = description;
            return code;
        }
    }

    public partial class Documents
    {
        private readonly Company company;
        private readonly string folder;

        internal Documents(Company company, string folder)
        {
            this.company = company;
            this.folder = folder;
        }

        /// <summary>
        /// Saves the document under the next key; it needs a business partner, a due date and, for an
        /// item document, an item code on each line.
        /// </summary>
        public int Add()
        {
            if (string.IsNullOrEmpty(CardCode))
            {
                return company.Fail(-5002, "No business partner (CardCode) given");
            }
            if (DocDueDate == default(DateTime))
            {
                return company.Fail(-5002, "No due date (DocDueDate) given");
            }
            if ((int)DocType == 0 && Lines.Items.Any(l => string.IsNullOrEmpty(((Document_Lines)l).ItemCode)))
            {
                return company.Fail(-5002, "A line has no item (ItemCode)");
            }
            Directory.CreateDirectory(folder);
            string key = (Directory.GetFiles(folder, "*.xml").Length + 1).ToString();
            ToXml().Save(Path.Combine(folder, key + ".xml"));
            company.newObjectKey = key;
            return company.Fail(0, "");
        }
    }

    /// <summary>
    /// A document or one of its parts: its fields, its collections and its user-defined fields.
    /// </summary>
    public abstract class Record
    {
        public UserFields UserFields = new UserFields();

        internal virtual IEnumerable<Record> Items { get { return new[] { this }; } }

        /// <summary>
        /// Each field that was set becomes an attribute; each filled row of a collection an element.
        /// </summary>
        internal XElement ToXml()
        {
            XElement element = new XElement(GetType().Name);
            foreach (FieldInfo field in GetType().GetFields())
            {
                object value = field.GetValue(this);
                if (value is Record)
                {
                    element.Add(((Record)value).Items.Select(r => r.ToXml()).Where(x => x.HasAttributes || x.HasElements));
                }
                else if (value is UserFields)
                {
                    element.Add(((UserFields)value).Fields.items.Select(f => new XElement("UserField", new XAttribute("key", f.Key), new XAttribute("value", f.Value.Value ?? ""))));
                }
                else if (value != null && !value.Equals(field.FieldType.IsValueType ? Activator.CreateInstance(field.FieldType) : null))
                {
                    element.Add(new XAttribute(field.Name, value));
                }
            }
            return element;
        }
    }

    /// <summary>
    /// A collection that is filled one current row at a time; Add keeps the row and starts a new one.
    /// </summary>
    public abstract class Rows : Record
    {
        private readonly List<Record> rows = new List<Record>();

        internal override IEnumerable<Record> Items { get { return rows.Concat(new[] { (Record)this }); } }

        public void Add()
        {
            rows.Add((Record)MemberwiseClone());
            foreach (FieldInfo field in GetType().GetFields())
            {
                field.SetValue(this, field.FieldType == typeof(string) ? null : Activator.CreateInstance(field.FieldType));
            }
        }
    }

    public class UserFields
    {
        public Fields Fields = new Fields();
    }

    public class Fields
    {
        internal readonly Dictionary<string, Field> items = new Dictionary<string, Field>();

        /// <summary>
        /// User-defined fields are named U_…; no other name is a user field of the table.
        /// </summary>
        public Field Item(object index)
        {
            string key = index as string;
            if (key == null || !key.StartsWith("U_"))
            {
                throw new ArgumentException("No user-defined field " + index);
            }
            Field field;
            if (!items.TryGetValue(key, out field))
            {
                items[key] = field = new Field();
            }
            return field;
        }
    }

    public class Field
    {
        public object Value;
    }
}
