namespace FenviVel
{
    /// <summary>
    /// Base of every reply posted to the task host; error stays null when the job succeeded.
    /// </summary>
    public class TaskResponse
    {
        public string id;
        public string type;
        public string error;
    }
}
