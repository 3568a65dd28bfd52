/*
 * Write-task response adding nothing to TaskResponse; failures show in error.
 */
using System.Data.Odbc;

namespace FenviVel.Odbc
{
    public class WriteTaskResponse : TaskResponse
    {
    }
}
