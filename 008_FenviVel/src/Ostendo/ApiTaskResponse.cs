namespace FenviVel.Ostendo
{
    /// <summary>
    /// Always a single response, so first and last are both set together.
    /// </summary>
    public class ApiTaskResponse : TaskResponse
    {
        public string response;
        public bool first;
        public bool last;
    }
}
