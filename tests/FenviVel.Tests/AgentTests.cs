using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using Newtonsoft.Json.Linq;
using Xunit;

namespace FenviVel.Tests
{
    public class AgentTests
    {
        // Queues the tasks on a task host stand-in, polls it once and returns the responses it recorded.
        internal static JObject[] PollOnce(string tasks)
        {
            string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(dir);
            File.WriteAllText(Path.Combine(dir, "tasks.json"), tasks);
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            string address = "http://127.0.0.1:" + ((IPEndPoint)probe.LocalEndpoint).Port + "/";
            probe.Stop();

            TaskHost.Host host = new TaskHost.Host(address, "k", Path.Combine(dir, "tasks.json"), Path.Combine(dir, "responses.txt"));
            host.Start();
            new Poller(address, "k", 0).Poll();
            host.Stop();
            return File.ReadAllLines(Path.Combine(dir, "responses.txt")).Select(JObject.Parse).ToArray();
        }

        [Fact]
        public void FetchedTaskReachesItsHandlerAndItsResponseIsPostedBack()
        {
            JObject response = PollOnce("[{ \"id\": \"7\", \"type\": \"ostendoApi\", \"uri\": \"http://127.0.0.1:1/\", \"data\": \"x\" }]").Single();

            Assert.Equal("7", (string)response["id"]);
            Assert.Equal("ostendoApi", (string)response["type"]);
            Assert.True((bool)response["last"]);
            Assert.Null((string)response["error"]);
        }

        [Fact]
        public void TasksThatNoHandlerCanTakeAreAnsweredWithAnError()
        {
            JObject[] responses = PollOnce("[{ \"id\": \"1\", \"type\": \"unknown\" }, { \"id\": \"2\", \"type\": \"odbcList\", \"paginate\": \"many\" }]");

            Assert.Equal("No handler for task type unknown", (string)responses[0]["error"]);
            Assert.Equal("2", (string)responses[1]["id"]);
            Assert.NotNull((string)responses[1]["error"]);
        }
    }
}
