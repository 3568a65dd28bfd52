/*
 * Customer-creation task naming an account and carrying an array of Field entries.
 */
using System.Runtime.Serialization;

namespace FenviVel.Infusion
{
    [DataContract]
    public class CreateCustomerTask : Task
    {

        [DataMember(Name = "account")]
        public string Account { get; set; }


        [DataMember(Name = "fields")]
        public Field[] Fields { get; set; }
    }

   
}
