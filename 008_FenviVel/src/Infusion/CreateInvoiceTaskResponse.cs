/*
 * Invoice-creation response returning data, gateway version and invoice number strings.
 */
namespace FenviVel.Infusion
{
    public class CreateInvoiceTaskResponse : TaskResponse
    {
        public string data;
        public string gatewayVersion;
        public string invoiceNumber;
    }
}
