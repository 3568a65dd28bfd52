// Stands in for QuickBooks' qbXML request processor (Interop.QBXMLRP2.RequestProcessor2). The company
// file named by BeginSession's path is an XML file whose child elements are the company's records
// (<CustomerRet>, <ItemServiceRet>, <InvoiceRet> …). It answers each query request (<XxxQueryRq>) with
// the <XxxRet> records that match the query's elements, MaxReturned at a time through an iterator.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Interop.QBXMLRP2
{
    public enum QBFileMode
    {
        qbFileOpenSingleUser,
        qbFileOpenMultiUser,
        qbFileOpenDoNotCare
    }

    public class RequestProcessor2
    {
        private static readonly string[] QueryOptions = { "MaxReturned", "IncludeRetElement", "OwnerID", "ActiveStatus" };

        private string application;
        private readonly Dictionary<string, XElement> sessions = new Dictionary<string, XElement>();
        private readonly Dictionary<string, Queue<XElement>> iterators = new Dictionary<string, Queue<XElement>>();

        public void OpenConnection(string appID, string appName)
        {
            if (string.IsNullOrEmpty(appName))
            {
                throw new ArgumentException("An application name is needed to connect");
            }
            application = appName;
        }

        /// <summary>
        /// Opens the company file and returns the session's ticket.
        /// </summary>
        public string BeginSession(string qbFileName, QBFileMode reqFileMode)
        {
            if (application == null)
            {
                throw new InvalidOperationException("OpenConnection must be called before BeginSession");
            }
            if (!File.Exists(qbFileName))
            {
                throw new FileNotFoundException("Could not open the company file " + qbFileName, qbFileName);
            }
            string ticket = Guid.NewGuid().ToString("B");
            sessions[ticket] = XElement.Load(qbFileName);
            return ticket;
        }

        public string ProcessRequest(string ticket, string inputRequest)
        {
            XElement company;
            if (ticket == null || !sessions.TryGetValue(ticket, out company))
            {
                throw new InvalidOperationException("No open session for ticket " + ticket);
            }
            XElement request = XDocument.Parse(inputRequest).Root.Element("QBXMLMsgsRq");
            XElement answers = new XElement("QBXMLMsgsRs");
            foreach (XElement rq in request.Elements())
            {
                answers.Add(Answer(company, rq));
            }
            return new XDocument(new XDeclaration("1.0", null, null), new XElement("QBXML", answers)).ToString();
        }

        private XElement Answer(XElement company, XElement rq)
        {
            string name = rq.Name.LocalName;
            string kind = name.EndsWith("QueryRq") ? name.Substring(0, name.Length - "QueryRq".Length) : null;
            XElement rs = new XElement(name.EndsWith("Rq") ? name.Substring(0, name.Length - 2) + "Rs" : name, rq.Attribute("requestID"));
            if (kind == null)
            {
                return Status(rs, 3250, "Error", "This request is not supported: " + name);
            }

            string iterator = (string)rq.Attribute("iterator");
            string iteratorID = (string)rq.Attribute("iteratorID");
            Queue<XElement> records;
            if (iterator == "Continue")
            {
                if (iteratorID == null || !iterators.TryGetValue(iteratorID, out records))
                {
                    return Status(rs, 3170, "Error", "There is no iterator with the ID " + iteratorID);
                }
            }
            else
            {
                // Every query element that names a field of the record must equal it.
                var conditions = rq.Elements().Where(e => !QueryOptions.Contains(e.Name.LocalName)).ToList();
                records = new Queue<XElement>(company.Elements(kind + "Ret")
                    .Where(r => conditions.All(c => r.Element(c.Name) == null || r.Element(c.Name).Value == c.Value)));
                if (iterator == "Start")
                {
                    iteratorID = Guid.NewGuid().ToString("B");
                    iterators[iteratorID] = records;
                }
            }

            int max = (int?)rq.Element("MaxReturned") ?? int.MaxValue;
            int count = 0;
            while (records.Count > 0 && count++ < max)
            {
                rs.Add(new XElement(records.Dequeue()));
            }
            if (iterator != null)
            {
                rs.SetAttributeValue("iteratorRemainingCount", records.Count);
                rs.SetAttributeValue("iteratorID", iteratorID);
                if (records.Count == 0)
                {
                    iterators.Remove(iteratorID);
                }
            }
            return rs.HasElements ? Status(rs, 0, "Info", "Status OK") : Status(rs, 1, "Info", "A query request did not find a matching object");
        }

        private static XElement Status(XElement rs, int code, string severity, string message)
        {
            rs.SetAttributeValue("statusCode", code);
            rs.SetAttributeValue("statusSeverity", severity);
            rs.SetAttributeValue("statusMessage", message);
            return rs;
        }

        public void EndSession(string ticket)
        {
            sessions.Remove(ticket);
        }

        public void CloseConnection()
        {
            application = null;
        }
    }
}
