using System.Runtime.Serialization;
using System.Net.Sockets;
using Newtonsoft.Json.Linq;

namespace FenviVel.Infusion
{
    /*
        Now we need to extend the base classes to contain the appropriate data here for your integration
    */

    [DataContract]
    public abstract class Task : FenviVel.Task
    {
        [DataMember(Name = "path")]
        public string Path { get; set; }

        [DataMember(Name = "login")]
        public string Login { get; set; }
    }


    public class ListTaskResponse : TaskResponse
    {
        public string[][] rows;
        public bool first;
        public bool last;
    }

}
