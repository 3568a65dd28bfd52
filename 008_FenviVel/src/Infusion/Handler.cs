/*
 * Picks the highest-numbered gateway ProgID registered under HKEY_CLASSES_ROOT and creates that
 * COM object late-bound. It then sets the object's path and logs in with a task's values before
 * handing it back, and Release later logs out and destroys such an object. Failures in Connect
 * surface as exceptions carrying the gateway's last error code and message.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace FenviVel.Infusion
{
    public partial class Handler
    {


        #region Infusion Helpers
        /// <summary>
        /// The prefix match ignores case, so every subkey starting with "ibsgateway" is returned,
        /// whether versioned or not.
        /// </summary>
        private static List<string> GetRegisteredGateways()
        {
            return Microsoft.Win32.Registry.ClassesRoot.GetSubKeyNames().Where(x => x.StartsWith("ibsgateway", StringComparison.InvariantCultureIgnoreCase)).ToList<string>();
        }
        public static string GetLatestRegisteredGateway()
        {
            string result = string.Empty;

            var foundGateways = GetRegisteredGateways();

            var gateways = new Dictionary<int, string>();

            string log = "Found Gateways: ";

            foreach (var g in foundGateways)
            {
                // Every matching key is logged, including ones whose version cannot be parsed.
                log += $"\r\n{g}";
                // Example: "IBSGateway12.Application" gives "IBSGateway12", which is upper-cased
                // and split on the prefix to leave "12", parsed as version 12. A bare prefix or a
                // non-numeric suffix yields no version and is skipped.
                var parts = g.Split('.');
                if (parts.Count() > 0)
                {
                    var versionPart = parts[0].ToUpper().Split(new string[] { "IBSGATEWAY" }, StringSplitOptions.RemoveEmptyEntries);
                    if (versionPart.Count() > 0)
                    {
                        int version = 0;
                        if (int.TryParse(versionPart[0], out version))
                        {
                            // When two entries share a version, the first one enumerated is kept.
                            if (!gateways.ContainsKey(version))
                            {
                                gateways.Add(version, g);
                            }
                        }
                    }
                }
            }

            if (gateways.Count > 0)
            {
                // The highest version wins. The result stays empty when nothing parsed, which
                // Connect treats as failure.
                result = gateways.OrderByDescending(x => x.Key).FirstOrDefault().Value;

                log += $"\r\nChosen Gateway: {result}";
            }

            Logger.Log(log);

            return result;
        }

        public static dynamic Connect(Task task, string log)
        {

            var gateway = GetLatestRegisteredGateway();

            if (string.IsNullOrWhiteSpace(gateway))
            {
                throw new Exception("A registered gateway could not be found");
            }

            // Members called below are resolved only at run time.
            dynamic gw = Microsoft.VisualBasic.Interaction.CreateObject(gateway);

            log += $"\r\nSetting path: {task.Path}";
            if (!gw.setpath(task.Path))
            {
                throw new Exception("Unable to set path - " + gw.LASTERROR + ": " + gw.LASTERRORMESSAGE);
            }

            log += $"\r\nLogging in: {task.Login}";
            // Only a return value of 1 counts as success.
            int result = gw.login(task.Login);
            if (1 != result)
            {
                throw new Exception("Unable to login - " + gw.LASTERROR + ": " + gw.LASTERRORMESSAGE);
            }

            return gw;
        }

        /// <summary>
        /// Logs out of and destroys the gateway that a failed task connected, if it got that far;
        /// returns what went wrong doing so as log text instead of throwing.
        /// </summary>
        private static string Release(object gateway)
        {
            if (gateway == null)
            {
                // An empty string means there is nothing to report, both here and after a clean
                // logout.
                return "";
            }
            try
            {
                dynamic connected = gateway;
                connected.Logout();
                connected.Destroy();
                return "";
            }
            catch (Exception cleanupEx)
            {
                return "\r\n" + cleanupEx.ToString();
            }
        }
        #endregion
    }
}
