// Stands in for the Infusion accounting gateway: the COM server that its install registers under the
// ProgID IbsGateway12.Application (HKEY_CLASSES_ROOT) and that callers create by that ProgID. Each of
// its databases is a table kept as an XML file with its schema (<path>/<database>.xml) under the path
// given to setpath; a database is opened under an alias (a work area) and read through a filter and
// an order, one record at a time. Filters and locates are expressions over the fields, with text in
// square brackets ([Smith]). The P… variables (PNAME, PQTY …) carry an invoice's header and lines.
using System;
using System.Collections.Generic;
using System.Data;
using System.Dynamic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

namespace InfusionGateway
{
    [ProgId("IbsGateway12.Application"), ComVisible(true)]
    public class Gateway : DynamicObject
    {
        private class WorkArea
        {
            public DataTable Table;
            public string Filter = "", Order = "";
            public DataRow[] Rows;
            public int Position;

            public void Refresh()
            {
                Rows = Table.Select(Filter, Order);
                Position = 0;
            }

            public DataRow Row
            {
                get
                {
                    if (Position >= Rows.Length)
                    {
                        throw new InvalidOperationException("End of file in " + Table.TableName);
                    }
                    return Rows[Position];
                }
            }
        }

        public int LASTERROR;
        public string LASTERRORMESSAGE = "";

        private string path;
        private bool loggedIn;
        private int lastInvoice;
        private readonly Dictionary<string, DataTable> tables = new Dictionary<string, DataTable>();
        private readonly Dictionary<string, WorkArea> areas = new Dictionary<string, WorkArea>(StringComparer.OrdinalIgnoreCase);
        private WorkArea current;
        private readonly Dictionary<string, object> vars = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public bool setpath(string path)
        {
            if (string.IsNullOrEmpty(path) || !Directory.Exists(path))
            {
                Fail(2, "Path not found: " + path);
                return false;
            }
            this.path = path;
            return true;
        }

        public int login(string login)
        {
            if (path == null)
            {
                return Fail(3, "No path set");
            }
            if (string.IsNullOrEmpty(login))
            {
                return Fail(4, "No login given");
            }
            loggedIn = true;
            return 1;
        }

        public void Logout()
        {
            loggedIn = false;
        }

        public void Destroy()
        {
            areas.Clear();
            tables.Clear();
            current = null;
        }

        /// <summary>
        /// Opens a database under an alias and selects it.
        /// </summary>
        public int Open(string database, string alias)
        {
            if (!loggedIn)
            {
                return Fail(5, "Not logged in");
            }
            DataTable table = Table(database, false);
            if (table == null)
            {
                return Fail(6, "Database not found: " + database);
            }
            current = areas[alias] = new WorkArea { Table = table };
            current.Refresh();
            return 1;
        }

        public void Close(string alias)
        {
            WorkArea area;
            if (areas.TryGetValue(alias, out area) && areas.Remove(alias) && area == current)
            {
                current = null;
            }
        }

        public void close(string alias) { Close(alias); }

        public int Select(string alias)
        {
            return areas.TryGetValue(alias, out current) ? 1 : Fail(7, "Alias not open: " + alias);
        }

        public int setfilter(string filter)
        {
            return Set(() => current.Filter = Expression(filter));
        }

        public int setorder(string order)
        {
            return Set(() => current.Order = order);
        }

        /// <summary>
        /// Moves to the first record (under the filter) that fits the expression; 0 when none does.
        /// </summary>
        public int Locate(string expression)
        {
            if (Set(() => { }) != 1)
            {
                return 0;
            }
            try
            {
                HashSet<DataRow> found = new HashSet<DataRow>(current.Table.Select(Expression(expression)));
                current.Position = Array.FindIndex(current.Rows, r => found.Contains(r));
            }
            catch (Exception ex) when (ex is ArgumentException || ex is DataException)
            {
                return Fail(8, ex.Message);
            }
            if (current.Position < 0)
            {
                current.Position = current.Rows.Length;
                return Fail(9, "No record fits " + expression);
            }
            return 1;
        }

        public int locate(string expression) { return Locate(expression); }

        public int Reccount()
        {
            return current == null ? 0 : current.Rows.Length;
        }

        public void gotop()
        {
            current.Position = 0;
        }

        public void Skip(string alias)
        {
            areas[alias].Position++;
        }

        /// <summary>
        /// A field of the current record, or of alias.field's record; an unknown field throws ArgumentException.
        /// </summary>
        public object Get(string field)
        {
            WorkArea area = current;
            int dot = field.IndexOf('.');
            if (dot >= 0 && !areas.TryGetValue(field.Substring(0, dot), out area))
            {
                throw new ArgumentException("Alias not open: " + field);
            }
            string name = field.Substring(dot + 1);
            if (area == null || !area.Table.Columns.Contains(name))
            {
                throw new ArgumentException("No field " + field);
            }
            object value = area.Row[name];
            return value == DBNull.Value ? "" : value;
        }

        public int reclock()
        {
            return current != null && current.Position < current.Rows.Length ? 1 : Fail(10, "No record to lock");
        }

        /// <summary>
        /// Writes a field of the current record and saves its database.
        /// </summary>
        public int replace(string field, object value)
        {
            if (reclock() != 1 || !current.Table.Columns.Contains(field))
            {
                return Fail(11, "Cannot replace " + field);
            }
            current.Row[field] = value;
            Save(current.Table);
            return 1;
        }

        public int nextcust(int unused)
        {
            return Next(Table("customer", true), "account");
        }

        /// <summary>
        /// Adds a customer record with the account number; 0 when the number is taken.
        /// </summary>
        public int CreateCust(int account)
        {
            DataTable customers = Table("customer", false);
            if (customers == null || customers.Select("account=" + account).Length > 0)
            {
                return Fail(12, "Cannot create account " + account);
            }
            DataRow row = customers.NewRow();
            row["account"] = account;
            customers.Rows.Add(row);
            Save(customers);
            return 1;
        }

        public int nextinv(int unused)
        {
            return Next(Table("invoice", true), "invnumber");
        }

        public void varreset()
        {
            vars.Clear();
        }

        /// <summary>
        /// Adds an invoice from the header variables for the account in PACCOUNT; returns its link, 0 when
        /// the account is not a customer.
        /// </summary>
        public int CreateInvoice()
        {
            object account;
            DataTable customers = Table("customer", false);
            if (!vars.TryGetValue("PACCOUNT", out account) || customers == null || customers.Select("account=" + Convert.ToInt32(account)).Length == 0)
            {
                return Fail(13, "Account not found: " + account);
            }
            vars["PLINK"] = lastInvoice = Next(Table("invoice", true), "link");
            Add("invoice");
            return lastInvoice;
        }

        /// <summary>
        /// Adds a line from the line variables to the invoice that PLINK names.
        /// </summary>
        public int InvoiceAddLine()
        {
            object link, code;
            if (!vars.TryGetValue("PLINK", out link) || Table("invoice", true).Select("link=" + Convert.ToInt32(link)).Length == 0)
            {
                return Fail(14, "No invoice " + link);
            }
            if (!vars.TryGetValue("PPCODE", out code) || string.IsNullOrEmpty(code as string))
            {
                return Fail(15, "No product code");
            }
            Add("invline");
            return 1;
        }

        /// <summary>
        /// Totals the last invoice created: its lines' quantity × rate less discount, plus freight and
        /// rounding; leaves its number in PINVNUMBER and its total in PTOTAL.
        /// </summary>
        public void totalinvoice()
        {
            DataRow invoice = Table("invoice", true).Select("link=" + lastInvoice).FirstOrDefault();
            if (invoice == null)
            {
                Fail(14, "No invoice " + lastInvoice);
                return;
            }
            DataTable lines = Table("invline", true);
            double total = lines.Columns.Contains("qty") ? lines.Select("link=" + lastInvoice)
                .Sum(l => Number(l, "qty") * Number(l, "rate") * (1 - Number(l, "discount") / 100)) : 0;
            total += Number(invoice, "freight") + Number(invoice, "rounding");
            Column(invoice.Table, "total", typeof(double));
            invoice["total"] = Math.Round(total, 2);
            Save(invoice.Table);
            vars["PINVNUMBER"] = invoice["invnumber"];
            vars["PTOTAL"] = invoice["total"];
        }

        public override bool TryGetMember(GetMemberBinder binder, out object result)
        {
            return vars.TryGetValue(binder.Name, out result);
        }

        public override bool TrySetMember(SetMemberBinder binder, object value)
        {
            vars[binder.Name] = value;
            return true;
        }

        private int Fail(int code, string message)
        {
            LASTERROR = code;
            LASTERRORMESSAGE = message;
            return 0;
        }

        private int Set(Action change)
        {
            if (current == null)
            {
                return Fail(7, "No alias selected");
            }
            try
            {
                change();
                current.Refresh();
                return 1;
            }
            catch (Exception ex) when (ex is ArgumentException || ex is DataException || ex is IndexOutOfRangeException)
            {
                return Fail(8, ex.Message);
            }
        }

        /// <summary>
        /// A database's table, loaded once from its file; created empty when asked to and missing.
        /// </summary>
        private DataTable Table(string database, bool create)
        {
            DataTable table;
            string file = Path.Combine(path, database + ".xml");
            if (!tables.TryGetValue(database, out table) && (File.Exists(file) || create))
            {
                table = tables[database] = new DataTable(database);
                if (File.Exists(file))
                {
                    table.ReadXml(file);
                }
            }
            return table;
        }

        private void Save(DataTable table)
        {
            table.WriteXml(Path.Combine(path, table.TableName + ".xml"), XmlWriteMode.WriteSchema);
        }

        private static int Next(DataTable table, string column)
        {
            return table.Rows.Cast<DataRow>().Select(r => Convert.ToInt32(r[column])).DefaultIfEmpty(0).Max() + 1;
        }

        private static double Number(DataRow row, string column)
        {
            return row.Table.Columns.Contains(column) && row[column] != DBNull.Value ? Convert.ToDouble(row[column]) : 0;
        }

        private static void Column(DataTable table, string name, Type type)
        {
            if (!table.Columns.Contains(name))
            {
                table.Columns.Add(name, type);
            }
        }

        /// <summary>
        /// Adds a record whose fields are the variables without their P (PNAME goes to name).
        /// </summary>
        private void Add(string database)
        {
            DataTable table = Table(database, true);
            DataRow row = table.NewRow();
            foreach (KeyValuePair<string, object> v in vars.Where(v => v.Key.StartsWith("P", StringComparison.OrdinalIgnoreCase)))
            {
                string name = v.Key.Substring(1).ToLowerInvariant();
                Column(table, name, v.Value == null ? typeof(string) : v.Value.GetType());
                row[name] = v.Value ?? DBNull.Value;
            }
            table.Rows.Add(row);
            Save(table);
        }

        /// <summary>
        /// Text in square brackets is a string literal in the gateway's expressions.
        /// </summary>
        private static string Expression(string expression)
        {
            return Regex.Replace(expression ?? "", @"\[([^\]]*)\]", m => "'" + m.Groups[1].Value.Replace("'", "''") + "'");
        }
    }
}
