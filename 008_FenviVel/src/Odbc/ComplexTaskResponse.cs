/*
 * Complex-task response carrying the name/value pairs the queries read back.
 */
using System.Data.Odbc;
using System.Collections.Generic;

namespace FenviVel.Odbc
{
    public class ComplexTaskResponse : TaskResponse
    {
        /// <summary>
        /// Built from a dictionary, so each field name appears once, holding the value read by the
        /// last query that returned it.
        /// </summary>
        public KeyValuePair<string, string>[] returnFields;
    }
}
