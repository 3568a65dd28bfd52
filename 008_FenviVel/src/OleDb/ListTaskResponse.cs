using FenviVel.OleDb;

namespace FenviVel.OleDb
{
    /// <summary>
    /// One page of string rows; a null database value becomes an empty string.
    /// </summary>
    public class ListTaskResponse : TaskResponse
    {
        public string[][] rows;
        public bool first;
        public bool last;
        public int pageNumber;
    }
}
