namespace FenviVel
{
    public class Program
    {
        /// <summary>
        /// Polls the task host until Ctrl+C; with --list-dsn it only prints the ODBC data source names.
        /// </summary>
        public static void Main(string[] args)
        {
            if (args.Length > 0 && args[0] == "--list-dsn")
            {
                Odbc.Handler.ProcessListDsnTasks();
                return;
            }

            new Poller().Start();
        }
    }
}
