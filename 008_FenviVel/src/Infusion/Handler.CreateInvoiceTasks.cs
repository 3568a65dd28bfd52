/*
 * Turns each queued invoice task into an invoice through a dynamically typed connection, then
 * reports the outcome. For every task the code connects, opens and selects the customer database,
 * and positions on the task's locate value to read the account number. It then fills the header
 * fields, creates the invoice, adds its lines, totals it and ends the session. A per-task log
 * string records each step, and a response carrying the invoice number or the exception text is
 * sent before that log is written.
 */
using System;
using System.Linq;
using FenviVel;
using System.Dynamic;

namespace FenviVel.Infusion
{
    public partial class Handler
    {
        /// <summary>
        /// Tasks run one after another, each inside its own try block, so an exception in one task
        /// becomes an error response and the loop moves on to the next task.
        /// </summary>
        public static void ProcessCreateInvoiceTasks(CreateInvoiceTask[] infusionCreateInvoiceTasks, string host, string key)
        {
            for (int i = 0; i < infusionCreateInvoiceTasks.Length; i++)
            {
                CreateInvoiceTask task = infusionCreateInvoiceTasks[i];

                // Each step appends a CRLF-separated entry, so on failure the last entry names the
                // step that threw.
                string log = "infusionCreateInvoiceTask " + task.ID;

                CreateInvoiceTaskResponse response = new CreateInvoiceTaskResponse();
                response.id = task.ID;
                response.type = task.Type;
                response.gatewayVersion = GetLatestRegisteredGateway();

                // Declared outside the try so the catch can pass whatever connection exists to
                // Release; it is still null if Connect throws.
                dynamic inv = null;
                try
                {
                    log += "\r\nConnecting";
                    inv = Connect(task, log);

                    log += "\r\nOpening DB: customer";
                    // These calls report success by returning 1; any other value aborts the task
                    // with the connection's last error code and message.
                    if (1 != inv.Open("customer", "a_database_get"))
                    {
                        inv.Close("a_database_get");

                        throw new Exception("Unable to open database - " + inv.LASTERROR + ": " + inv.LASTERRORMESSAGE);
                    }

                    log += "\r\nSelecting DB";
                    if (1 != inv.Select("a_database_get"))
                    {
                        throw new Exception("Unable to select database - " + inv.LASTERROR + ": " + inv.LASTERRORMESSAGE);
                    }

                    log += "\r\nSetting locate: " + task.Locate;
                    if (1 != inv.Locate(task.Locate))
                    {
                        throw new Exception("Unable to set locate - " + inv.LASTERROR + ": " + inv.LASTERRORMESSAGE);
                    }

                    // Open, Select and Locate must all succeed, in this order, before the account
                    // field is read from the located customer.
                    log += "\r\nGetting customer ID";
                    int customerID = inv.Get("account");

                    log += "\r\nGot customer ID " + customerID;

                    log += "\r\nSetting headers";
                    // The next invoice number comes from nextinv, is converted to text and
                    // trimmed, and is later copied into the response.
                    inv.PINVNUMBER = inv.nextinv(0).ToString().Trim();

                    log += "\r\nNext INV Num: " + inv.PINVNUMBER;

                    inv.PACCOUNT = customerID;
                    inv.PNAME = task.Name;
                    inv.PADD1 = task.Address1;
                    inv.PADD2 = task.Address2;
                    inv.PADD3 = task.Address3;
                    inv.PADD4 = task.Address4;
                    inv.PPOSTCODE = task.PostCode;
                    inv.PDNAME = task.DeliveryName;
                    inv.PDADD1 = task.DeliveryAddress1;
                    inv.PDADD2 = task.DeliveryAddress2;
                    inv.PDADD3 = task.DeliveryAddress3;
                    inv.PDADD4 = task.DeliveryAddress4;
                    inv.PDPOSTCODE = task.DeliveryPostCode;
                    inv.PENTEREDBY = task.EnteredBy;
                    inv.PHDRUSER1 = task.HeaderUser1;
                    inv.PHDRUSER2 = task.HeaderUser2;
                    inv.PHDRUSER3 = task.HeaderUser3;
                    inv.PHDRUSER4 = task.HeaderUser4;
                    inv.PHDRUSER5 = task.HeaderUser5;
                    inv.PHDRUSER6 = task.HeaderUser6;
                    inv.PINVORDNUM = task.OrderNumber;
                    // Location, Date and each line's Qty are parsed without a length check, so an
                    // empty or malformed value throws a FormatException and the task ends as an
                    // error response.
                    inv.PLOCATION = int.Parse(task.Location);
                    inv.PREP = task.Rep;
                    inv.PTITLE = task.Title;
                    inv.PREF = task.Reference;
                    inv.PNOTES = task.Notes;
                    inv.PDATE = DateTime.Parse(task.Date);

                    // Optional fields are assigned only when non-empty, and parsing uses the
                    // current culture; a null field throws on Length and also ends the task
                    // through the catch.
                    if(task.DeliveryDate.Length > 0)
                    {
                        inv.PDDATE = DateTime.Parse(task.DeliveryDate);
                    }

                    if (task.Freight.Length > 0)
                    {
                        inv.PFREIGHT = Double.Parse(task.Freight);
                    }

                    if (task.HeaderDate1.Length > 0)
                    {
                        inv.PHDRDATE1 = DateTime.Parse(task.HeaderDate1);
                    }

                    if (task.HeaderDate2.Length > 0)
                    {
                        inv.PHDRDATE2 = DateTime.Parse(task.HeaderDate2);
                    }

                    if (task.Rounding.Length > 0)
                    {
                        inv.PROUNDING = Double.Parse(task.Rounding);
                    }

                    log += "\r\nCreating invoice";
                    int iReturn = inv.CreateInvoice();

                    log += "\r\nStarting Lines";
                    // A zero return from CreateInvoice skips every line, but the invoice is still
                    // totalled and the session still ended afterwards.
                    if (iReturn != 0)
                    {
                        for (int j = 0; j < task.Lines.Length; j++)
                        {
                            InvoiceLine line = task.Lines[j];

                            log += "\r\nAdding line for " + line.Code;

                            log += "\r\nResetting vars";
                            inv.varreset();

                            // Every line gets the nonzero value that CreateInvoice returned as its
                            // PLINK.
                            inv.PLINK = iReturn;
                            inv.PPCODE = line.Code;

                            if (line.CostRate.Length > 0)
                            {
                                inv.PCOSTRATE = Double.Parse(line.CostRate);
                            }

                            inv.PDESC = line.Desc;

                            if (line.Discount.Length > 0)
                            {
                                inv.PDISCOUNT = Double.Parse(line.Discount);
                            }

                            // This replaces the header notes set earlier on the same connection.
                            inv.PNOTES = line.Notes;

                            inv.PSERIAL = line.Serial;

                            inv.PQTY = Double.Parse(line.Qty);

                            if (line.Rate.Length > 0)
                            {
                                inv.PRATE = Double.Parse(line.Rate);
                            }

                            inv.PAUTOPRICE = line.AutoPrice;

                            log += "\r\nAdding line";
                            int iReturnLine = inv.InvoiceAddLine();

                            // A failed line is only logged; the loop continues, and the task can
                            // still return an invoice number with no error.
                            if (1 != iReturnLine)
                            {
                                log += "\r\nError Adding line: " + inv.LASTERROR + ": " + inv.LASTERRORMESSAGE;
                            }
                        }
                    }

                    log += "\r\nTotalling";
                    inv.totalinvoice();

                    log += "\r\nLogging out";
                    inv.Logout();

                    log += "\r\nDestroying";
                    inv.Destroy();

                    response.invoiceNumber = inv.PINVNUMBER;
                }
                catch (Exception ex)
                {
                    // Logout and Destroy are attempted here as well, so the connection is not left
                    // open when the exception was thrown.
                    log += "\r\n" + ex.ToString();

                    // The full exception text, including the stack trace, goes to the caller, and
                    // the text Release returns is appended to the log.
                    response.error = ex.ToString();
                    log += Release(inv);
                }


                // Both the success and the failure path reach this point, so a response is sent
                // for each task whether or not it failed.
                Poller.SendResponse(task, response, host, key);
                Logger.Log(log);
            }
        }
    }
}
