using System;
using System.Configuration;
using System.IO;

namespace FenviVel
{
    /// <summary>
    /// Writes time-stamped log text to the console and to the file named by the LogPath setting.
    /// </summary>
    public static class Logger
    {
        private static readonly object sync = new object();

        public static void Log(string text)
        {
            string entry = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " " + text + Environment.NewLine;
            string path = ConfigurationManager.AppSettings["LogPath"];
            lock (sync)
            {
                Console.Write(entry);
                if (!string.IsNullOrEmpty(path))
                {
                    File.AppendAllText(path, entry);
                }
            }
        }
    }
}
