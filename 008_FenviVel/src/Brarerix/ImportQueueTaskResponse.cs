/*
 * Import response whose only added member is a public string data field.
 */
namespace FenviVel.Brarerix
{
    public class ImportQueueTaskResponse : TaskResponse
    {
        public string data;

    }
}
