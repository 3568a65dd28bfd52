using System.Runtime.Serialization;

namespace FenviVel
{
    /// <summary>
    /// Base of every job that the task host hands out; Type names the handler that runs it.
    /// </summary>
    [DataContract]
    public class Task
    {
        [DataMember(Name = "id")]
        public string ID { get; set; }

        [DataMember(Name = "type")]
        public string Type { get; set; }
    }
}
