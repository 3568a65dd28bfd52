using System;
using System.Data;
using System.Data.Odbc;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Microsoft.Win32;
using Newtonsoft.Json.Linq;
using Xunit;

namespace FenviVel.Tests
{
    // Runs each handler job through the agent's poll (or the handler itself) against the task host
    // stand-in. Needs: unixodbc + libsqliteodbc (driver SQLite3), and the Infusion gateway's ProgID
    // IbsGateway12.Application registered in Mono's registry (see the README).
    public class HandlerTests
    {
        private readonly string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        private readonly string odbc;

        public HandlerTests()
        {
            Directory.CreateDirectory(dir);
            odbc = "Driver=SQLite3;Database=" + Path.Combine(dir, "odbc.db");
        }

        private static string FreeAddress()
        {
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return "http://127.0.0.1:" + port + "/";
        }

        // Queues the tasks on the task host stand-in, polls once (or runs the handler given) and returns
        // the responses that the host recorded.
        private JObject[] Run(object[] tasks, Action<string, string> handler = null)
        {
            string address = FreeAddress(), responses = Path.Combine(dir, "responses.txt");
            File.WriteAllText(Path.Combine(dir, "tasks.json"), JArray.FromObject(tasks).ToString());
            TaskHost.Host host = new TaskHost.Host(address, "k", Path.Combine(dir, "tasks.json"), responses);
            host.Start();
            try
            {
                (handler ?? ((h, k) => new Poller(h, k, 0).Poll()))(address, "k");
            }
            finally
            {
                host.Stop();
            }
            return File.ReadAllLines(responses).Select(JObject.Parse).ToArray();
        }

        private object Sql(params string[] statements)
        {
            using (OdbcConnection connection = new OdbcConnection(odbc))
            {
                connection.Open();
                object result = null;
                foreach (string statement in statements)
                {
                    result = new OdbcCommand(statement, connection).ExecuteScalar();
                }
                return result;
            }
        }

        private static string Rows(JObject[] responses)
        {
            return string.Join("|", responses.SelectMany(r => r["rows"]).Select(row => string.Join(",", row)));
        }

        [Fact]
        public void OdbcListSendsEveryRowInPages()
        {
            Sql("create table items (code text, qty integer)", "insert into items values ('a', 1), ('b', 2), ('c', 3), ('d', 4), ('e', 5)");

            JObject[] r = Run(new object[] { new { id = "1", type = "odbcList", connectionString = odbc, query = "select code, qty from items order by code",
                responseFields = new[] { "code", "qty", "missing" }, paginate = 2 } });

            Assert.Equal(new[] { 0, 1, 2 }, r.Select(x => (int)x["pageNumber"]));
            Assert.Equal(new[] { true, false, false }, r.Select(x => (bool)x["first"]));
            Assert.Equal(new[] { false, false, true }, r.Select(x => (bool)x["last"]));
            Assert.Equal("a,1,|b,2,|c,3,|d,4,|e,5,", Rows(r));
        }

        [Fact]
        public void OdbcWriteCommitsAllStatementsOrNone()
        {
            Sql("create table items (code text)");

            JObject[] r = Run(new object[] {
                new { id = "1", type = "odbcWrite", connectionString = odbc, queries = new[] { "insert into items values ('a')", "insert into items values ('b')" } },
                new { id = "2", type = "odbcWrite", connectionString = odbc, queries = new[] { "insert into items values ('c')", "insert into nowhere values (1)" } } });

            Assert.Null((string)r[0]["error"]);
            Assert.Contains("nowhere", (string)r[1]["error"]);
            Assert.Equal("ab", Sql("select group_concat(code, '') from items"));
        }

        [Fact]
        public void OdbcComplexPassesKeptValuesToLaterQueries()
        {
            Sql("create table customers (id integer, name text)", "insert into customers values (7, 'Ann'), (8, 'Bob')", "create table orders (customer integer)");
            string[] none = new string[0], id = { "id" };

            JObject[] r = Run(new object[] { new { id = "1", type = "odbcComplex", connectionString = odbc, queries = new[] {
                new { query = "select id from customers where name = 'Bob'", keepFields = id, replaceFields = none, returnFields = id },
                new { query = "insert into orders values ('{{ id }}')", keepFields = none, replaceFields = id, returnFields = none },
                new { query = "select count(*) as n from orders where customer = {{ id }}", keepFields = none, replaceFields = id, returnFields = new[] { "n" } } } } });

            Assert.Null((string)r[0]["error"]);
            Assert.Equal("id=8 n=1", string.Join(" ", r[0]["returnFields"].Select(f => f["Key"] + "=" + f["Value"])));
            Assert.Equal(8, Convert.ToInt32(Sql("select customer from orders")));
        }

        [Fact]
        public void OdbcListDsnPrintsTheUsersDataSources()
        {
            const string sources = @"Software\ODBC\ODBC.INI\ODBC Data Sources";
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(sources))
            {
                key.SetValue("FenviVelHandlerTest", "SQLite3");
            }
            StringWriter output = new StringWriter();
            TextWriter console = Console.Out;
            Console.SetOut(output);
            try
            {
                Odbc.Handler.ProcessListDsnTasks();
            }
            finally
            {
                Console.SetOut(console);
                Registry.CurrentUser.CreateSubKey(sources).DeleteValue("FenviVelHandlerTest");
            }

            Assert.Contains("FenviVelHandlerTest", output.ToString().Split('\n').Select(l => l.Trim()));
        }

        [Fact]
        public void QuickBooksPagesThroughTheIteratorUntilItRunsOut()
        {
            string company = Path.Combine(dir, "company.qbw");
            File.WriteAllText(company, "<Company>" + string.Concat("Ann Bob Cid Dan Eve".Split(' ').Select(n => "<CustomerRet><Name>" + n + "</Name></CustomerRet>"))
                + "<ItemServiceRet><Name>Fee</Name></ItemServiceRet></Company>");
            string query = "<?xml version=\"1.0\"?><?qbxml version=\"13.0\"?><QBXML><QBXMLMsgsRq onError=\"stopOnError\">"
                + "<CustomerQueryRq requestID=\"1\" {{ iterator }}><MaxReturned>2</MaxReturned></CustomerQueryRq></QBXMLMsgsRq></QBXML>";

            JObject[] r = Run(new object[] {
                new { id = "1", type = "qbxml", path = company, appId = "", appName = "FenviVel", data = query, paginate = 1 },
                new { id = "2", type = "qbxml", path = Path.Combine(dir, "missing.qbw"), appId = "", appName = "FenviVel", data = query, paginate = 1 } });

            Assert.Equal(new[] { 3, 1, 0 }, r.Take(3).Select(x => (int)x["iteratorRemainingCount"]));
            Assert.Equal(new[] { false, false, true }, r.Take(3).Select(x => (bool)x["last"]));
            Assert.Equal("Ann Bob|Cid Dan|Eve", string.Join("|", r.Take(3).Select(x =>
                string.Join(" ", System.Xml.Linq.XDocument.Parse((string)x["data"]).Descendants("CustomerRet").Select(c => c.Element("Name").Value)))));
            Assert.True((bool)r[3]["last"]);
            Assert.Contains("missing.qbw", (string)r[3]["error"]);
        }

        // A task with every text "" and every list empty, as the handler expects them.
        private static T Blank<T>()
        {
            return (T)Blank(typeof(T));
        }

        private static object Blank(Type type)
        {
            object o = Activator.CreateInstance(type);
            foreach (var p in type.GetProperties().Where(p => p.CanWrite))
            {
                if (p.PropertyType == typeof(string)) p.SetValue(o, "");
                else if (p.PropertyType.IsArray) p.SetValue(o, Array.CreateInstance(p.PropertyType.GetElementType(), 0));
                else if (p.PropertyType.IsClass) p.SetValue(o, Blank(p.PropertyType));
            }
            return o;
        }

        [Fact]
        public void SapBusinessOneCreatesTheSalesOrder()
        {
            string server = Path.Combine(dir, "sap");
            Directory.CreateDirectory(Path.Combine(server, "SBODEMO"));
            File.WriteAllText(Path.Combine(server, "SBODEMO", "users"), "manager secret\n");
            SapBusinessOne.CreateSalesOrderTask order = Blank<SapBusinessOne.CreateSalesOrderTask>(), wrongPassword, noCustomer;
            order.ID = "1"; order.Server = server; order.Database = "SBODEMO"; order.UserName = "manager"; order.Password = "secret";
            order.CardCode = "C001"; order.DocDueDate = "2026-12-31";
            SapBusinessOne.SalesOrderLine line = Blank<SapBusinessOne.SalesOrderLine>(), line2 = Blank<SapBusinessOne.SalesOrderLine>();
            line.ItemCode = "A1"; line.Quantity = "2"; line2.ItemCode = "B2"; line2.Quantity = "5";
            order.Lines = new[] { line, line2 };
            SapBusinessOne.SalesOrderExpense expense = Blank<SapBusinessOne.SalesOrderExpense>();
            expense.ExpenseCode = "1"; expense.DeductibleTaxSum = "1.5";
            order.Expenses = new[] { expense };
            order.UserFields = new[] { new SapBusinessOne.UserField { Key = "U_Ref", Value = "R9" } };
            wrongPassword = Blank<SapBusinessOne.CreateSalesOrderTask>();
            wrongPassword.ID = "2"; wrongPassword.Server = server; wrongPassword.Database = "SBODEMO"; wrongPassword.UserName = "manager"; wrongPassword.Password = "guess";
            noCustomer = Blank<SapBusinessOne.CreateSalesOrderTask>();
            noCustomer.ID = "3"; noCustomer.Server = server; noCustomer.Database = "SBODEMO"; noCustomer.UserName = "manager"; noCustomer.Password = "secret";

            JObject[] r = Run(new object[0], (h, k) => SapBusinessOne.Handler.ProcessCreateSalesOrderTasks(new[] { order, wrongPassword, noCustomer }, h, k));

            Assert.Null((string)r[0]["error"]);
            var saved = System.Xml.Linq.XElement.Load(Path.Combine(server, "SBODEMO", "oOrders", "1.xml"));
            Assert.Equal("C001", (string)saved.Attribute("CardCode"));
            Assert.Equal("A1:2 B2:5", string.Join(" ", saved.Elements("Document_Lines").Select(l => l.Attribute("ItemCode").Value + ":" + l.Attribute("Quantity").Value)));
            Assert.Equal("1.5", (string)saved.Element("DocumentsAdditionalExpenses").Attribute("DeductibleTaxSum"));
            Assert.Equal("R9", (string)saved.Element("UserField").Attribute("value"));
            Assert.Contains("-4008: Wrong user name or password", (string)r[1]["error"]);
            Assert.Contains("-5002: No business partner", (string)r[2]["error"]);
            Assert.Single(Directory.GetFiles(Path.Combine(server, "SBODEMO", "oOrders")));
        }

        private void Customers()
        {
            DataTable customers = new DataTable("customer");
            customers.Columns.Add("account", typeof(int));
            customers.Columns.Add("name", typeof(string));
            customers.Columns.Add("balance", typeof(double));
            foreach (string name in "Ann Bob Cid Dan Eve".Split(' '))
            {
                customers.Rows.Add(customers.Rows.Count + 1, name, 0.0);
            }
            customers.WriteXml(Path.Combine(dir, "customer.xml"), XmlWriteMode.WriteSchema);
        }

        private DataTable Table(string database)
        {
            DataTable table = new DataTable();
            table.ReadXml(Path.Combine(dir, database + ".xml"));
            return table;
        }

        [Fact]
        public void InfusionListSendsPagesSplitByTheFirstField()
        {
            Customers();

            JObject[] r = Run(new object[] { new { id = "1", type = "infusionList", path = dir, login = "admin", database = "customer", locate = "",
                filter = "name<>[Cid]", order = "account", responseFields = new[] { "account", "name", "missing" }, paginate = 2 },
                new { id = "2", type = "infusionList", path = dir, login = "admin", database = "customer", locate = "",
                filter = "", order = "balance", responseFields = new[] { "balance", "name" }, paginate = 2 } });
            JObject[] byAccount = r.Where(x => (string)x["id"] == "1").ToArray();

            Assert.Equal("1,Ann,|2,Bob,|4,Dan,|5,Eve,", Rows(byAccount));
            Assert.Equal(new[] { true, false }, byAccount.Select(x => (bool)x["first"]));
            Assert.Equal(new[] { false, true }, byAccount.Select(x => (bool)x["last"]));
            // Every balance is 0, so each page boundary falls inside a run of equal split values.
            Assert.Equal("0,Ann|0,Bob|0,Cid|0,Dan|0,Eve", Rows(r.Where(x => (string)x["id"] == "2").ToArray()));
        }

        [Fact]
        public void InfusionCreateCustomerWritesItsFieldsToTheNextAccount()
        {
            Customers();

            JObject[] r = Run(new object[] {
                new { id = "1", type = "infusionCreateCustomer", path = dir, login = "admin", account = "", fields = new[] {
                    new { name = "name", type = "string", value = "Zed" }, new { name = "balance", type = "decimal", value = "12.5" } } },
                new { id = "2", type = "infusionCreateCustomer", path = Path.Combine(dir, "missing"), login = "admin", account = "", fields = new object[0] } });

            Assert.Equal("6", (string)r[0]["account"]);
            Assert.Equal("ibsgateway12.application", ((string)r[0]["gatewayVersion"]).ToLowerInvariant());
            DataRow added = Table("customer").Select("account=6").Single();
            Assert.Equal("Zed", added["name"]);
            Assert.Equal(12.5, added["balance"]);
            Assert.Contains("Unable to set path", (string)r[1]["error"]);
        }

        [Fact]
        public void InfusionCreateInvoiceAddsItsLinesAndTotalsIt()
        {
            Customers();
            string[] empty = { "deliveryDate", "headerDate1", "headerDate2", "rounding" };
            JObject task = JObject.FromObject(new { id = "1", type = "infusionCreateInvoice", path = dir, login = "admin", locate = "name=[Bob]",
                name = "Bob", location = "1", date = "2026-12-01", freight = "2.5", lines = new[] {
                    new { code = "A1", desc = "Widget", qty = "2", rate = "10", costRate = "", discount = "10", autoPrice = false },
                    new { code = "B2", desc = "Fee", qty = "1", rate = "5", costRate = "", discount = "", autoPrice = false } } });
            foreach (string name in empty) task[name] = "";

            JObject[] r = Run(new object[] { task });

            Assert.Null((string)r[0]["error"]);
            Assert.Equal("1", (string)r[0]["invoiceNumber"]);
            DataRow invoice = Table("invoice").Rows[0];
            Assert.Equal(2, invoice["account"]);
            Assert.Equal(25.5, invoice["total"]);
            Assert.Equal("A1 B2", string.Join(" ", Table("invline").Rows.Cast<DataRow>().Select(l => l["pcode"])));
        }

        [Fact]
        public void OstendoReturnsTheApisReplyErrorsIncluded()
        {
            string address = FreeAddress();
            global::Ostendo.Server api = new global::Ostendo.Server(address);
            new Thread(api.Run) { IsBackground = true }.Start();
            try
            {
                JObject[] r = Run(new object[] {
                    new { id = "1", type = "ostendoApi", uri = address + "api/customers", data = "{ \"name\": \"Ann\" }" },
                    new { id = "2", type = "ostendoApi", uri = address + "api/customers", data = "not json" } });

                Assert.Equal(1, (int)JObject.Parse((string)r[0]["response"])["id"]);
                Assert.Equal("Ann", (string)JObject.Parse((string)r[0]["response"])["name"]);
                Assert.StartsWith("The body is not a JSON object", (string)JObject.Parse((string)r[1]["response"])["error"]);
                Assert.Null((string)r[1]["error"]);
            }
            finally
            {
                api.Stop();
            }
        }
    }
}
