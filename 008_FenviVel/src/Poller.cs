using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace FenviVel
{
    /// <summary>
    /// Fetches the pending tasks from the task host, hands each to its type's handler and polls
    /// again after a pause until the program is stopped. Handlers post their replies through SendResponse.
    /// </summary>
    public partial class Poller
    {
        private readonly string host;
        private readonly string key;
        private readonly int pause;
        private readonly Dictionary<string, Action<List<JObject>>> routes = new Dictionary<string, Action<List<JObject>>>();

        public Poller()
            : this(ConfigurationManager.AppSettings["TaskHost"], ConfigurationManager.AppSettings["TaskHostKey"],
                   int.Parse(ConfigurationManager.AppSettings["PollPause"]))
        {
        }

        /// <summary>
        /// host is the task host's base address ending in a slash; pause is in milliseconds.
        /// </summary>
        public Poller(string host, string key, int pause)
        {
            this.host = host;
            this.key = key;
            this.pause = pause;

            Route<Odbc.ListTask>("odbcList", Odbc.Handler.ProcessListTasks);
            Route<Odbc.WriteTask>("odbcWrite", Odbc.Handler.ProcessWriteTasks);
            Route<Odbc.ComplexTask>("odbcComplex", Odbc.Handler.ProcessComplexTasks);
            Route<OleDb.ListTask>("oleDbList", OleDb.Handler.ProcessListTasks);
            Route<QuickBooks.QbxmlTask>("qbxml", QuickBooks.Handler.ProcessQbxmlTasks);
            Route<SapBusinessOne.CreateSalesOrderTask>("sapBusinessOneCreateSalesOrder", SapBusinessOne.Handler.ProcessCreateSalesOrderTasks);
            Route<Infusion.ListTask>("infusionList", Infusion.Handler.ProcessListTasks);
            Route<Infusion.CreateCustomerTask>("infusionCreateCustomer", Infusion.Handler.ProcessCreateCustomerTasks);
            Route<Infusion.CreateInvoiceTask>("infusionCreateInvoice", Infusion.Handler.ProcessCreateInvoiceTasks);
            Route<Ostendo.ApiTask>("ostendoApi", Ostendo.Handler.ProcessApiTasks);
            RouteCalvefen();
        }

        partial void RouteCalvefen();

        /// <summary>
        /// The tasks of one type go to their handler together, as one array.
        /// </summary>
        private void Route<T>(string type, Action<T[], string, string> handler) where T : Task
        {
            routes[type] = tasks => handler(tasks.Select(task => task.ToObject<T>()).ToArray(), host, key);
        }

        /// <summary>
        /// Polls until the program is stopped (Ctrl+C).
        /// </summary>
        public void Start()
        {
            Logger.Log("Polling " + host);
            while (true)
            {
                Poll();
                Thread.Sleep(pause);
            }
        }

        /// <summary>
        /// One round, in the host's order. A failure to reach the host is logged and the next round
        /// tries again; tasks with no handler, or whose handler stopped, are answered with the error.
        /// </summary>
        public void Poll()
        {
            JArray tasks;
            try
            {
                using (WebClient client = new WebClient { Encoding = Encoding.UTF8 })
                {
                    tasks = JArray.Parse(client.DownloadString(host + "tasks?key=" + Uri.EscapeDataString(key)));
                }
            }
            catch (Exception ex)
            {
                Logger.Log("Fetching tasks from " + host + " failed\r\n" + ex.Message);
                return;
            }

            foreach (IGrouping<string, JObject> group in tasks.Cast<JObject>().GroupBy(task => (string)task["type"] ?? ""))
            {
                Action<List<JObject>> route;
                if (!routes.TryGetValue(group.Key, out route))
                {
                    foreach (JObject task in group) Answer(task, "No handler for task type " + group.Key);
                    continue;
                }
                try
                {
                    route(group.ToList());
                }
                catch (Exception ex)
                {
                    Logger.Log("Tasks of type " + group.Key + " stopped\r\n" + ex);
                    foreach (JObject task in group) Answer(task, ex.Message);
                }
            }
        }

        private void Answer(JObject task, string error)
        {
            try
            {
                Task failed = task.ToObject<Task>();
                SendResponse(failed, new TaskResponse { id = failed.ID, type = failed.Type, error = error }, host, key);
            }
            catch (Exception ex)
            {
                Logger.Log("Answering task " + task["id"] + " failed\r\n" + ex.Message);
            }
        }

        /// <summary>
        /// Posts one reply as JSON; a failure throws to the handler that sent it.
        /// </summary>
        public static void SendResponse(Task task, TaskResponse response, string host, string key)
        {
            using (WebClient client = new WebClient { Encoding = Encoding.UTF8 })
            {
                client.Headers[HttpRequestHeader.ContentType] = "application/json";
                client.UploadString(host + "responses?key=" + Uri.EscapeDataString(key), JsonConvert.SerializeObject(response));
            }
        }
    }
}
