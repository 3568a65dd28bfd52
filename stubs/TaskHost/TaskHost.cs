// Stand-in for the remote task host that the FenviVel agent polls. It hands out the tasks queued in
// a JSON file (an array of task objects) named at its start, each once, on GET /tasks?key=KEY, and
// records every response POSTed to /responses?key=KEY, one line each, to a file and the console.
// Usage: TaskHost.exe <address, e.g. http://127.0.0.1:8085/> <key> <task file> <response file>
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;
using Newtonsoft.Json.Linq;

namespace TaskHost
{
    public class Host
    {
        private readonly HttpListener listener = new HttpListener();
        private readonly string key;
        private readonly string responseFile;
        private readonly Queue<JToken> tasks;

        public Host(string address, string key, string taskFile, string responseFile)
        {
            listener.Prefixes.Add(address);
            this.key = key;
            this.responseFile = responseFile;
            tasks = new Queue<JToken>(JArray.Parse(File.ReadAllText(taskFile)));
        }

        public void Start()
        {
            listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        public void Stop()
        {
            listener.Close();
        }

        private void Serve()
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = listener.GetContext();
                }
                catch (Exception)
                {
                    return;
                }
                string reply = "";
                string path = context.Request.Url.AbsolutePath;
                if (context.Request.QueryString["key"] != key)
                {
                    context.Response.StatusCode = 403;
                }
                else if (context.Request.HttpMethod == "GET" && path == "/tasks")
                {
                    JArray pending = new JArray();
                    while (tasks.Count > 0)
                    {
                        pending.Add(tasks.Dequeue());
                    }
                    reply = pending.ToString();
                }
                else if (context.Request.HttpMethod == "POST" && path == "/responses")
                {
                    string body = new StreamReader(context.Request.InputStream, Encoding.UTF8).ReadToEnd();
                    Console.WriteLine("response: " + body);
                    File.AppendAllText(responseFile, body + Environment.NewLine);
                }
                else
                {
                    context.Response.StatusCode = 404;
                }
                byte[] bytes = Encoding.UTF8.GetBytes(reply);
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                context.Response.Close();
            }
        }

        public static void Main(string[] args)
        {
            Host host = new Host(args[0], args[1], args[2], args[3]);
            host.Start();
            Console.WriteLine("Task host on " + args[0] + " with " + host.tasks.Count + " tasks queued; Ctrl+C stops it.");
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
