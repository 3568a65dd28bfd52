namespace FenviVel
{
    /// <summary>
    /// Routes the platform's tasks; built together with CalvefenIntegration.
    /// </summary>
    public partial class Poller
    {
        partial void RouteCalvefen()
        {
            Route<CalvefenIntegration.CreateObjectTask>("calvefenCreateObject", CalvefenIntegration.Handler.ProcessCreateObjectTasks);
        }
    }
}
