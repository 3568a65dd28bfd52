// Stands in for the Ostendo API that Ostendo tasks post to: a small HTTP server that keeps each JSON
// object posted to a path (a collection such as /api/customers) under the next id and answers with the
// stored object; a body that is not a JSON object, or another method than POST, is answered with an
// error status and a JSON error. Usage: Ostendo.exe [prefix]   (default http://127.0.0.1:8090/)
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Ostendo
{
    public class Server
    {
        private readonly HttpListener listener = new HttpListener();
        private readonly Dictionary<string, List<JObject>> collections = new Dictionary<string, List<JObject>>();

        public static void Main(string[] args)
        {
            Server server = new Server(args.Length > 0 ? args[0] : "http://127.0.0.1:8090/");
            Console.WriteLine("Ostendo stand-in listening");
            server.Run();
        }

        public Server(string prefix)
        {
            listener.Prefixes.Add(prefix);
            listener.Start();
        }

        public void Run()
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = listener.GetContext();
                }
                catch (HttpListenerException)
                {
                    return;
                }
                int status;
                JToken reply = Answer(context.Request, out status);
                Console.WriteLine(context.Request.HttpMethod + " " + context.Request.Url.AbsolutePath + " -> " + status);
                byte[] body = Encoding.UTF8.GetBytes(reply.ToString(Formatting.None));
                context.Response.StatusCode = status;
                context.Response.ContentType = "application/json";
                context.Response.OutputStream.Write(body, 0, body.Length);
                context.Response.Close();
            }
        }

        public void Stop()
        {
            listener.Stop();
        }

        private JToken Answer(HttpListenerRequest request, out int status)
        {
            if (request.HttpMethod != "POST")
            {
                status = 405;
                return new JObject { ["error"] = "Only POST is answered" };
            }
            JObject item;
            try
            {
                using (StreamReader reader = new StreamReader(request.InputStream, Encoding.UTF8))
                {
                    item = JObject.Parse(reader.ReadToEnd());
                }
            }
            catch (JsonReaderException ex)
            {
                status = 400;
                return new JObject { ["error"] = "The body is not a JSON object: " + ex.Message };
            }
            List<JObject> items;
            string path = request.Url.AbsolutePath.TrimEnd('/');
            if (!collections.TryGetValue(path, out items))
            {
                collections[path] = items = new List<JObject>();
            }
            item["id"] = items.Count + 1;
            items.Add(item);
            status = 201;
            return item;
        }
    }
}
