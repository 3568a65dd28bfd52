/*
 * Customer-creation response returning data, gateway version and account strings.
 */
namespace FenviVel.Infusion
{
    public class CreateCustomerTaskResponse : TaskResponse
    {
        public string data;
        public string gatewayVersion;
        public string account;
    }
}
