/*
 * One list-task result page: string rows, first and last flags, page index.
 */
using System.Data.Odbc;

namespace FenviVel.Odbc
{
    public class ListTaskResponse : TaskResponse
    {
        public string[][] rows;
        public bool first;
        public bool last;
        public int pageNumber;
    }
}
