using System;
using System.Text.RegularExpressions;
using Interop.QBXMLRP2;
using FenviVel.QuickBooks;

namespace FenviVel.QuickBooks
{
    /// <summary>
    /// Runs accounting file requests through the qbXML request processor and reports each task back
    /// to the service.
    /// </summary>
    public class Handler
    {
        /// <summary>
        /// Tasks run one after another; every task ends with exactly one response marked last, even
        /// when it fails.
        /// </summary>
        public static void ProcessQbxmlTasks(QbxmlTask[] qbxmlTasks, string host, string key)
        {
            for (int i = 0; i < qbxmlTasks.Length; i++)
            {
                QbxmlTask task = qbxmlTasks[i];
                string log = "qbxmlTask " + task.ID;
                QbxmlTaskResponse response = new QbxmlTaskResponse();
                response.id = task.ID;
                response.type = task.Type;
                // Only the first response of a task carries first = true; later pages are built
                // fresh without it.
                response.first = true;

                RequestProcessor2 requestProcessor = null;
                string session = null;
                try
                {
                    log += "\r\nCreating request processor";
                    requestProcessor = new RequestProcessor2();
                    log += "\r\nOpening session";
                    requestProcessor.OpenConnection(task.AppID, task.AppName);
                    log += "\r\nBeginning session: " + task.Path;
                    // Session and connection are closed here on success; after an exception the
                    // finally block closes them.
                    session = requestProcessor.BeginSession(task.Path, QBFileMode.qbFileOpenDoNotCare);

                    int remainingCount = 0;
                    string iteratorId = null;
                    // Loops once for unpaginated tasks; paginated tasks repeat while the returned
                    // remaining count is above zero.
                    do
                    {
                        // insert iterator attribute if task should be paginated
                        string requestData = task.Data;
                        // Paginated request text must contain the {{ iterator }} placeholder,
                        // otherwise every pass sends the same request.
                        if (task.Paginate > 0)
                        {
                            string iterator = "";
                            if (iteratorId != null)
                            {
                                // Later passes continue the iterator opened by the first response.
                                iterator = "iterator=\"Continue\" iteratorID=\"" + iteratorId + "\"";
                            }
                            else
                            {
                                iterator = "iterator=\"Start\"";
                            }
                            requestData = requestData.Replace("{{ iterator }}", iterator);
                        }

                        log += "\r\nProcessing request";
                        log += "\r\n" + requestData;
                        string responseData = requestProcessor.ProcessRequest(session, requestData);
                        log += "\r\n" + responseData;

                        response.data = responseData;

                        if (task.Paginate > 0)
                        {
                            // store iterator id
                            if (iteratorId == null)
                            {
                                // Captured only once; later responses reuse the first iterator ID.
                                Match iteratorIdMatch = Regex.Match(responseData, "iteratorID=\"([^\"]+)\"");
                                if (iteratorIdMatch.Success)
                                {
                                    iteratorId = iteratorIdMatch.Groups[1].Value;
                                }
                            }
                            response.iteratorId = iteratorId;

                            // get iterator remaining count
                            remainingCount = 0;
                            Match iteratorRemainingCountMatch = Regex.Match(responseData, "iteratorRemainingCount=\"(\\d+)\"");
                            if (iteratorRemainingCountMatch.Success)
                            {
                                // If the attribute is missing, the count stays at zero and the
                                // loop ends.
                                remainingCount = int.Parse(iteratorRemainingCountMatch.Groups[1].Value);
                            }
                            response.iteratorRemainingCount = remainingCount;

                            // send paginated response
                            if (remainingCount > 0)
                            {
                                // Intermediate pages go out immediately; the final page is sent
                                // after the loop with last = true.
                                Poller.SendResponse(task, response, host, key);

                                response = new QbxmlTaskResponse();
                                response.id = task.ID;
                                response.type = task.Type;
                            }
                        }
                    }
                    while (remainingCount > 0);

                    log += "\r\nEnding session";
                    requestProcessor.EndSession(session);
                    session = null;
                    log += "\r\nClosing connection";
                    requestProcessor.CloseConnection();
                    requestProcessor = null;
                    log += "\r\nAll done";
                }
                catch (Exception ex)
                {
                    log += "\r\n" + ex.ToString();
                    response.error = ex.ToString();
                }
                finally
                {
                    if (requestProcessor != null)
                    {
                        try
                        {
                            if (session != null)
                            {
                                requestProcessor.EndSession(session);
                            }
                            requestProcessor.CloseConnection();
                        }
                        catch (Exception cleanupEx)
                        {
                            log += "\r\n" + cleanupEx.ToString();
                        }
                    }
                }

                // Sent whether or not an exception occurred, so the service always learns the task
                // finished.
                response.last = true;
                Poller.SendResponse(task, response, host, key);
                Logger.Log(log);
            }
        }
    }
}
