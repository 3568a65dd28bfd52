using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using FenviVel.OleDb;
using System.Data.OleDb;

namespace FenviVel.OleDb
{
    /// <summary>
    /// Runs OLE DB queries and returns rows as strings, optionally split into pages.
    /// </summary>
    public class Handler
    {
        public static void ProcessListTasks(ListTask[] oleDbListTasks, string host, string key)
        {
            for (int i = 0; i < oleDbListTasks.Length; i++)
            {
                ListTask task = oleDbListTasks[i];
                string log = "oleDbListTask " + task.ID;
                // Logged with password values masked; an unparsable string is logged as empty.
                log += "\r\n" + MaskConnectionString(task.ConnectionString);

                OleDbConnection connection = new OleDbConnection(task.ConnectionString);

                ListTaskResponse response = new ListTaskResponse();
                response.id = task.ID;
                response.type = task.Type;
                response.first = true;
                // Pages are numbered from zero; the final response carries the count of pages
                // already sent.
                int pageNumber = 0;

                try
                {
                    log += "\r\nOpening Connection";
                    connection.Open();
                    log += "\r\nOpen";

                    log += "\r\nExecuting: " + task.Query;
                    OleDbCommand command = new OleDbCommand(task.Query, connection);
                    OleDbDataReader reader = command.ExecuteReader();

                    List<string[]> rows = new List<string[]>();
                    int rowsReadCount = 0;

                    while (reader.Read())
                    {
                        // Column count follows ResponseFields, read by position, not by name; the
                        // field names themselves are never matched.
                        string[] fields = new string[task.ResponseFields.Length];
                        for (int j = 0; j < task.ResponseFields.Length; j++)
                        {
                            try
                            {
                                fields[j] = reader.GetValue(j).ToString();
                            }
                            catch (IndexOutOfRangeException)
                            {
                                // Requesting more fields than the query returns yields empty
                                // strings instead of failing.
                                fields[j] = "";
                            }
                            catch (System.Data.Odbc.OdbcException)
                            {
                                fields[j] = "";
                            }
                        }
                        rows.Add(fields);
                        rowsReadCount++;

                        // Example: Paginate 100 and 250 rows send pages 0 and 1 with 100 rows
                        // each, then a last response with 50 rows and pageNumber 2.
                        if (task.Paginate > 0 && rowsReadCount >= task.Paginate)
                        {
                            response.rows = rows.ToArray();
                            response.pageNumber = pageNumber;
                            pageNumber++;

                            Poller.SendResponse(task, response, host, key);
                            Logger.Log(log);
                            // Log is flushed per page so long queries do not build one huge log
                            // entry.
                            log = "";

                            response = new ListTaskResponse();
                            response.id = task.ID;
                            response.type = task.Type;

                            rows.Clear();
                            // If the row count is an exact multiple of the page size, the last
                            // response has no rows.
                            rowsReadCount = 0;
                        }
                    }

                    response.rows = rows.ToArray();
                    reader.Close();
                    reader.Dispose();
                }
                catch (Exception ex)
                {
                    log += "\r\n" + ex.ToString();
                    // Only the message is returned to the service; the full exception stays in the
                    // log.
                    response.error = ex.Message;
                }
                finally
                {
                    log += "\r\nClosing Connection";
                    connection.Close();
                    log += "\r\nDisposing";
                    connection.Dispose();
                    log += "\r\nDone";
                }

                response.last = true;
                response.pageNumber = pageNumber;
                Poller.SendResponse(task, response, host, key);
                Logger.Log(log);
            }
        }

        /// <summary>
        /// Replaces Password and Pwd values with asterisks for logging; the key lookup ignores
        /// case.
        /// </summary>
        private static string MaskConnectionString(string connectionString)
        {
            try
            {
                DbConnectionStringBuilder builder = new DbConnectionStringBuilder();
                builder.ConnectionString = connectionString;
                foreach (string name in new[] { "Password", "Pwd" })
                {
                    if (builder.ContainsKey(name))
                    {
                        builder[name] = "*****";
                    }
                }
                return builder.ConnectionString;
            }
            catch (ArgumentException)
            {
                // A malformed connection string logs as empty rather than stopping the task.
                return "";
            }
        }
    }
}
