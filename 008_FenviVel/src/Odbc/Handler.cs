/*
 * Runs batches of ODBC tasks. For each task it opens a connection from the task's
 * ConnectionString, runs its SQL, then closes the connection and sends the response through
 * Poller.SendResponse with the caller's host and key. A log string is built up step by step and
 * written with Logger.Log only after the response is sent. Exceptions are caught per task and
 * reported as the exception message in response.error, so one failing task does not stop the rest
 * of the batch. Write and complex tasks run all their statements in one transaction, and complex
 * tasks feed values read by earlier queries into later ones as bound parameters.
 */
using System;
using System.Data.Odbc;
using System.Collections.Generic;
using Microsoft.Win32;
using System.Linq;
using System.Text.RegularExpressions;

namespace FenviVel.Odbc
{
    public class Handler
    {
        public Handler() { }

        /// <summary>
        /// Streams each list task's result rows back as string arrays, optionally split into pages
        /// of Paginate rows, and always ends with a response flagged last.
        /// </summary>
        public static void ProcessListTasks(ListTask[] odbcListTasks, string host, string key)
        {
            for (int l = 0; l < odbcListTasks.Length; l++)
            {
                ListTask odbcListTask = odbcListTasks[l];
                // The log collects every step for this task and is written in one piece after the
                // final response is sent.
                string log = "odbcListTask " + odbcListTask.ID;

                OdbcConnection conn = new OdbcConnection(odbcListTask.ConnectionString);


                ListTaskResponse response = new ListTaskResponse();
                response.id = odbcListTask.ID;
                response.type = odbcListTask.Type;
                // Only this first response object gets first = true; the fresh objects created
                // after each page leave it at its default false.
                response.first = true;
                // Counts pages already sent; it becomes the page number of the next response.
                int pageNumber = 0;

                try
                {

                    log += "\r\nOpening Connection";
                    conn.Open();
                    log += "\r\nOpen";

                    log += "\r\nExecuting: " + odbcListTask.Query;


                    OdbcCommand cmd = new OdbcCommand(odbcListTask.Query, conn);

                    OdbcDataReader r = cmd.ExecuteReader();

                    List<string[]> rows = new List<string[]>();

                    int countRows = 0;

                    while (r.Read())
                    {

                        // One slot per requested field, in ResponseFields order, whatever columns
                        // the query actually returns.
                        string[] row = new string[odbcListTask.ResponseFields.Length];

                        for (int f = 0; f < odbcListTask.ResponseFields.Length; f++)
                        {
                            try
                            {
                                // Fields are looked up by column name; a name the reader lacks
                                // throws IndexOutOfRangeException and is sent as an empty string
                                // rather than failing the task.
                                row[f] = r[odbcListTask.ResponseFields[f]].ToString();
                            }
                            catch (IndexOutOfRangeException)
                            {
                                row[f] = "";
                            }
                            catch (OdbcException)
                            {
                                row[f] = "";
                            }
                        }

                        rows.Add(row);
                        countRows++;
                        // Paginate of zero or less disables paging. With Paginate = 2 and 5 rows,
                        // pages 0 and 1 are sent here with 2 rows each, and the final response
                        // holds 1 row as page 2. With exactly 4 rows, the final page 2 is empty
                        // but is still sent.
                        if (odbcListTask.Paginate > 0 && countRows >= odbcListTask.Paginate)
                        {
                            response.rows = rows.ToArray();
                            response.pageNumber = pageNumber;
                            pageNumber++;
                            // Intermediate pages go out with last left false; only the final
                            // response sets it.
                            Poller.SendResponse(odbcListTask, response, host, key);
                            response = new ListTaskResponse();
                            response.id = odbcListTask.ID;
                            response.type = odbcListTask.Type;
                            rows.Clear();
                            countRows = 0;
                        }

                    }

                    // Whatever is left over, fewer than Paginate rows or all rows when paging is
                    // off, goes into the final response.
                    response.rows = rows.ToArray();



                    r.Close();
                    r.Dispose();

                }
                catch (Exception ex)
                {
                    log += "\r\n" + ex.ToString();
                    // The error lands on whichever response is current; pages already sent stay
                    // sent, and a response created after a flush still has rows unset.
                    response.error = ex.Message;
                }

                log += "\r\nClosing Connection";
                conn.Close();
                log += "\r\nDisposing";
                conn.Dispose();
                log += "\r\nDone";
                conn = null;


                // The final response is sent even after an error, so a receiver can always wait
                // for last = true; its page number equals the count of pages flushed before it.
                response.last = true;
                response.pageNumber = pageNumber;

                Poller.SendResponse(odbcListTask, response, host, key);
                Logger.Log(log);


            }
        }

        /// <summary>
        /// Runs each write task's Queries as non-query statements inside one transaction; the
        /// response reports only id, type and any error.
        /// </summary>
        public static void ProcessWriteTasks(WriteTask[] odbcWriteTasks, string host, string key)
        {
            // Queries

            for (int l = 0; l < odbcWriteTasks.Length; l++)
            {
                WriteTask odbcWriteTask = odbcWriteTasks[l];
                string log = "odbcWriteTask " + odbcWriteTask.ID;

                OdbcConnection conn = new OdbcConnection(odbcWriteTask.ConnectionString);


                WriteTaskResponse response = new WriteTaskResponse();
                response.id = odbcWriteTask.ID;
                response.type = odbcWriteTask.Type;


                try
                {

                    log += "\r\nOpening Connection";
                    conn.Open();
                    log += "\r\nBeginning Transaction";
                    // Every command below must be given this transaction, because a connection
                    // with an open transaction expects its commands to be enlisted in it.
                    OdbcTransaction transaction = conn.BeginTransaction();



                    for (int f = 0; f < odbcWriteTask.Queries.Length; f++)
                    {
                        log += "\r\nExecuting: " + odbcWriteTask.Queries[f];
                        OdbcCommand cmd = new OdbcCommand(odbcWriteTask.Queries[f], conn, transaction);

                        // The affected-row count goes only to the log, not to the response.
                        int rows = cmd.ExecuteNonQuery();
                        log += "\r\nExecuted: " + rows.ToString();
                    }

                    log += "\r\nCommitting Transaction";
                    // Commit is reached only when every statement succeeded; the first exception
                    // skips the remaining statements and the commit, and becomes response.error.
                    transaction.Commit();


                }
                catch (Exception ex)
                {
                    log += "\r\n" + ex.ToString();
                    response.error = ex.Message;
                }

                log += "\r\nClosing Connection";
                conn.Close();
                log += "\r\nDisposing";
                conn.Dispose();
                log += "\r\nDone";
                conn = null;

                Poller.SendResponse(odbcWriteTask, response, host, key);
                Logger.Log(log);


            }
        }

        /// <summary>
        /// Runs each complex task's queries in order inside one transaction. Values read by one
        /// query can be bound into later queries, and selected columns are returned to the caller.
        /// </summary>
        public static void ProcessComplexTasks(ComplexTask[] odbcComplexTasks, string host, string key)
        {
            // Queries

            for (int l = 0; l < odbcComplexTasks.Length; l++)
            {
                ComplexTask odbcComplexTask = odbcComplexTasks[l];
                string log = "odbcComplexTask " + odbcComplexTask.ID;

                OdbcConnection conn = new OdbcConnection(odbcComplexTask.ConnectionString);


                ComplexTaskResponse response = new ComplexTaskResponse();
                response.id = odbcComplexTask.ID;
                response.type = odbcComplexTask.Type;


                try
                {

                    log += "\r\nOpening Connection";
                    conn.Open();
                    // Holds values read from KeepFields, shared across all queries of this task,
                    // so a later query can reference a value an earlier one read; it starts empty
                    // for each task.
                    Dictionary<string, string> keepFieldsReplace = new Dictionary<string, string>();
                    // Collects returned values across all queries; a name returned twice keeps the
                    // later query's value.
                    Dictionary<string, string> returnFields = new Dictionary<string, string>();

                    log += "\r\nBeginning Transaction";
                    OdbcTransaction transaction = conn.BeginTransaction();



                    for (int f = 0; f < odbcComplexTask.Queries.Length; f++)
                    {
                        // Filled by BindReplaceFields in the order the placeholders appear in the
                        // query.
                        List<string> parameterValues = new List<string>();
                        // Each recognised placeholder becomes a ? marker, and its value is
                        // appended to parameterValues.
                        string query = BindReplaceFields(odbcComplexTask.Queries[f].Query, odbcComplexTask.Queries[f].ReplaceFields, keepFieldsReplace, parameterValues);
                        log += "\r\nExecuting: " + query;

                        using (OdbcCommand cmd = new OdbcCommand(query, conn, transaction))
                        {
                            for (int p = 0; p < parameterValues.Count; p++)
                            {
                                // ODBC binds ? markers by position, so the list order is what
                                // matters; the generated names are only labels.
                                cmd.Parameters.AddWithValue("p" + p, parameterValues[p]);
                            }

                            // A query that must keep or return fields is read with a reader; any
                            // other query is executed as a non-query.
                            if(odbcComplexTask.Queries[f].KeepFields.Length > 0 || odbcComplexTask.Queries[f].ReturnFields.Length > 0)
                            {
                                using(OdbcDataReader dr = cmd.ExecuteReader())
                                {
                                    // Only the first row is used. If there are no rows, nothing is
                                    // kept or returned, and later placeholders naming those fields
                                    // are left untouched in their query text.
                                    if (dr.Read())
                                    {
                                        for (int g = 0; g < odbcComplexTask.Queries[f].KeepFields.Length; g++)
                                        {
                                            // An unknown column name throws here and aborts the
                                            // whole task, unlike list tasks, which substitute an
                                            // empty string.
                                            string val = dr[odbcComplexTask.Queries[f].KeepFields[g]].ToString();

                                            keepFieldsReplace[odbcComplexTask.Queries[f].KeepFields[g]] = val;
                                        }

                                        for (int g = 0; g < odbcComplexTask.Queries[f].ReturnFields.Length; g++)
                                        {
                                            string val = dr[odbcComplexTask.Queries[f].ReturnFields[g]].ToString();

                                            returnFields[odbcComplexTask.Queries[f].ReturnFields[g]] = val;
                                        }
                                    }
                                }
                            } else
                            {
                                int rows = cmd.ExecuteNonQuery();
                                log += "\r\nExecuted: " + rows.ToString();
                            }  
                               
                            

                            cmd.Dispose();
                        }

                        
                    }

                    log += "\r\nCommitting Transaction";
                    // Commit is reached only when every query succeeded; an exception skips it and
                    // is reported through response.error.
                    transaction.Commit();


                    // Set only after a successful commit; on error, returnFields stays unset.
                    response.returnFields = returnFields.ToArray();


                }
                catch (Exception ex)
                {
                    log += "\r\n" + ex.ToString();
                    response.error = ex.Message;
                }

                log += "\r\nClosing Connection";
                conn.Close();
                log += "\r\nDisposing";
                conn.Dispose();
                log += "\r\nDone";
                conn = null;

                Poller.SendResponse(odbcComplexTask, response, host, key);
                Logger.Log(log);


            }
        }

        /// <summary>
        /// Replaces "{{ name }}" placeholders, with one space inside each brace pair, with ODBC ?
        /// markers for names in replaceFields that already have a value. Names with no value yet
        /// are left as literal text.
        /// </summary>
        private static string BindReplaceFields(string query, string[] replaceFields, Dictionary<string, string> values, List<string> parameterValues)
        {
            List<string> alternatives = new List<string>();
            for (int g = 0; g < replaceFields.Length; g++)
            {
                if (values.ContainsKey(replaceFields[g]))
                {
                    // Escaping makes names containing regex metacharacters match literally.
                    string token = Regex.Escape("{{ " + replaceFields[g] + " }}");
                    // The quoted form consumes the surrounding single quotes as well, so "'{{ Id
                    // }}'" becomes a bare ? bound as a parameter instead of '?' inside a string
                    // literal.
                    alternatives.Add("'" + token + "'");
                    alternatives.Add(token);
                }
            }

            // No usable names means the query is returned unchanged and no parameters are added.
            if (alternatives.Count == 0)
                return query;

            // Each occurrence produces its own parameter, so a name used twice in one query
            // appends its value twice, in order of appearance.
            return Regex.Replace(query, string.Join("|", alternatives), m =>
            {
                string token = m.Value.Trim('\'');
                // Strips the three-character "{{ " and " }}" wrappers. For example, "'{{ CustId
                // }}'" is trimmed to "{{ CustId }}", which is 12 characters long, and Substring(3,
                // 6) yields "CustId".
                string name = token.Substring(3, token.Length - 6);
                parameterValues.Add(values[name]);
                return "?";
            });
        }

        /// <summary>
        /// Lists the value names under the current user's ODBC Data Sources registry key, which are
        /// the user DSN names, and writes each one to the console; no response is sent.
        /// </summary>
        public static void ProcessListDsnTasks()
        {
            string[] results = null;

            using (RegistryKey rk = Registry.CurrentUser)
            {
                using (RegistryKey subKey = rk.OpenSubKey("Software\\ODBC\\ODBC.INI\\ODBC Data Sources"))
                {
                    if (subKey != null)
                        results = subKey.GetValueNames();
                }
            }

            // A missing key leaves results null, so nothing is printed.
            if (results == null)
                return;

            for (int i = 0; i < results.Length; i++)
            {
                Console.WriteLine(results[i]);
                
            }
                
        }




    }
}
