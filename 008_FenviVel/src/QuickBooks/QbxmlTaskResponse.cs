using FenviVel.QuickBooks;

namespace FenviVel.QuickBooks
{
    /// <summary>
    /// One page of qbXML output; iteratorId starts empty rather than null.
    /// </summary>
    public class QbxmlTaskResponse : TaskResponse
    {
        public string data;
        public bool first;
        public bool last;
        public int iteratorRemainingCount;
        public string iteratorId = "";
    }
}
