namespace FenviVel.SapBusinessOne
{
    /// <summary>
    /// Carries no data; its error field is set when the sales order was not saved.
    /// </summary>
    public class CreateSalesOrderTaskResponse : TaskResponse
    {
    }
}
