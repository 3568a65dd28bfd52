using System;
using System.IO;
using System.Net;
using FenviVel.Ostendo;

namespace FenviVel.Ostendo
{
    public class Handler
    {
        /// <summary>
        /// Each task gets exactly one response, carrying either the reply body or an error.
        /// </summary>
        public static void ProcessApiTasks(ApiTask[] OstendoApiTasks, string host, string key)
        {
            for (int i = 0; i < OstendoApiTasks.Length; i++)
            {
                // ostendo prepare
                ApiTask task = OstendoApiTasks[i];
                string log = "ostendoApiTask " + task.ID;
                ApiTaskResponse response = new ApiTaskResponse();
                response.id = task.ID;
                response.type = task.Type;
                response.first = true;

                try
                {
                    // ostendo request
                    string result = "";
                    // HTTP error statuses are not failures here: the error body is returned as the
                    // response with no error set.
                    try
                    {
                        using (WebClient client = new WebClient())
                        {
                            log += "\r\nUri: " + task.Uri;
                            log += "\r\nData: " + task.Data;
                            result = client.UploadString(task.Uri, task.Data);
                            log += "\r\nResponse: " + result;
                        }
                    }
                    catch (WebException e)
                    {
                        // With no response, such as a connection failure, the result stays an
                        // empty string and no error is reported.
                        if (e.Response != null)
                        {
                            Stream stream = e.Response.GetResponseStream();
                            if (stream != null)
                            {
                                using (StreamReader reader = new StreamReader(stream))
                                {
                                    result = reader.ReadToEnd();
                                }
                            }
                        }
                    }

                    // ostendo response
                    response.response = result;

                }
                catch (Exception ex)
                {
                    // Other exceptions, including null or malformed URIs, become the task error.
                    log += "\r\n" + ex.ToString();
                    response.error = ex.ToString();
                }

                response.last = true;
                Poller.SendResponse(task, response, host, key);
                Logger.Log(log);
            }
        }
    }
}
