/*
 * Processes a batch of customer-creation tasks in order, each through its own dynamic session:
 * connect, open and select the customer database, take the next account number, create that
 * account, then locate and lock the new record and write each typed field into it. Each task
 * builds a response with its ID, type and gateway version, plus either the new account number or
 * the exception text. That response goes out through Poller.SendResponse, and then the step log
 * accumulated for the task is written. A failure is caught inside the loop, so the remaining tasks
 * still run.
 */
using System;
using System.Data;

using Newtonsoft.Json;


namespace FenviVel.Infusion
{
    public partial class Handler
    {
        /// <summary>
        /// The tasks array must be non-null; host and key are only forwarded to Poller.SendResponse
        /// for each response.
        /// </summary>
        public static void ProcessCreateCustomerTasks(CreateCustomerTask[] infusionCreateCustomerTasks, string host, string key)
        {
            for (int i = 0; i < infusionCreateCustomerTasks.Length; i++)
            {
                var infusionCreateCustomerTask = infusionCreateCustomerTasks[i];
                // The log collects every step for this task and is written in one call after the
                // response is sent.
                var log = "infusionCreateCustomerTask " + infusionCreateCustomerTask.ID;

                CreateCustomerTaskResponse response = new CreateCustomerTaskResponse();
                response.id = infusionCreateCustomerTask.ID;
                response.type = infusionCreateCustomerTask.Type;
                response.gatewayVersion = GetLatestRegisteredGateway();

                // Declared outside the try so the catch block can hand it to Release; it is still
                // null if Connect throws.
                dynamic s = null;
                try
                {
                    log += "\r\nConnecting";
                    s = Connect(infusionCreateCustomerTask, log);
                    log += "\r\nOpening DB: customer";

                    // Open and Select signal success by returning 1; on failure the handle is
                    // closed before throwing.
                    if (1 != s.Open("customer", "a_database_get"))
                    {
                        s.Close("a_database_get");

                        throw new Exception("Unable to open database - " + s.LASTERROR + ": " + s.LASTERRORMESSAGE);
                    }

                    log += "\r\nSelecting DB";
                    if (1 != s.Select("a_database_get"))
                    {
                        throw new Exception("Unable to select database - " + s.LASTERROR + ": " + s.LASTERRORMESSAGE);
                    }

                    log += "\r\nGetting next available account number";
                    int nextCust = s.nextcust(0);
                    log += "\r\nNew Account Number: " + nextCust;
                    int addRes = s.CreateCust(nextCust);
                    log += "\r\nNew Account Creation Result: " + addRes;

                    // Fields are written only when CreateCust returns 1.
                    if (addRes == 1)
                    {
                        log += "\r\nOpen Customer Add";
                        s.Open("customer", "a_customer_add");
                        log += "\r\nLocate New Account";
                        s.locate("account=" + nextCust);
                        int locked = s.reclock();
                        log += "\r\nLock Result: " + locked;
                        log += "\r\nProcessing Fields: " + infusionCreateCustomerTask.Fields.Length;

                        foreach (Field field in infusionCreateCustomerTask.Fields)
                        {
                            log += "\r\nSetting Property " + field.Name + " with type: " + field.Type + " = " + field.Value;

                            // A type not listed here is skipped; a value that fails to parse, such
                            // as "abc" for "int", throws and abandons the remaining fields.
                            // "decimal" is parsed as Double.
                            switch (field.Type)
                            {
                                case "int":
                                    s.replace(field.Name, int.Parse(field.Value));
                                    break;
                                case "string":
                                    s.replace(field.Name, field.Value);
                                    break;
                                case "decimal":
                                    s.replace(field.Name, Double.Parse(field.Value));
                                    break;
                                case "boolean":
                                    s.replace(field.Name, Boolean.Parse(field.Value));
                                    break;
                                case "datetime":
                                    s.replace(field.Name, DateTime.Parse(field.Value));
                                    break;
                            }
                        }

                        log += "\r\nUnlock Record";
                        log += "\r\nClose Customer Add";
                        s.close("a_customer_add");
                    }

                    log += "\r\nLogging out";
                    s.Logout();
                    log += "\r\nDestroying";
                    s.Destroy();

                    // Reached only when no step threw, so a failed task leaves account unset.
                    response.account = nextCust.ToString();
                }
                catch (Exception ex)
                {
                    log += "\r\n" + ex.ToString();
                    // The full exception text, including the stack trace, goes back in the
                    // response.
                    response.error = ex.ToString();
                    log += Release(s);
                }

                // Runs for success and failure alike, before the log is written.
                Poller.SendResponse(infusionCreateCustomerTask, response, host, key);
                Logger.Log(log);
            }
        }
    }
}
