using System;
using System.IO;
using System.Reflection;
using Ionic.Zip;

namespace RedistPackageMaker
{
    /// <summary>
    /// Expects exactly one argument of the form -i=folder or -u=folder.
    /// </summary>
    class Program
    {

        /// <summary>
        /// The log goes to the temp path of the current session, as a workaround for multi-session setups.
        /// Can not hardcode because it is not 100% guaranteed it will be C:\Windows\Temp. 
        /// Thus I use Path.GetTempPath() to get current session Temp path.
        /// </summary>
        private static string logFileName = String.Format("RedistPackageMaker_{0}.log", DateTime.Now.ToString("yyyy-MM-dd-HH-mm-ss"));
        private static string logFilePath = Path.Combine(Path.GetTempPath(), logFileName);
        static void Main(string[] args)
        {
            // Must be registered before any Ionic.Zip type is touched, so the bundled library can
            // be loaded from resources.
            AppDomain.CurrentDomain.AssemblyResolve += (sender, resolveArgs) =>
            {
                // For Ionic.Zip this asks for the resource named
                // "RedistPackageMaker.Ionic.Zip.dll".
                String resourceName = "RedistPackageMaker." + new AssemblyName(resolveArgs.Name).Name + ".dll";
                using (var stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName))
                {
                    if (stream == null)
                        return null;
                    byte[] data = new byte[stream.Length];
                    stream.Read(data, 0, data.Length);
                    return Assembly.Load(data);
                }
            };

            // if no argument then write to log
            if (args.Length == 0)
            {
                // The log file name carries the start time to the second, so each run writes its
                // own log.
                File.AppendAllText(logFilePath, "No command line arguments provided!");
                return;
            }

            // split key=value
            string[] kv = args[0].Split('=');
            // A value that itself contains '=' gives more than two parts and is rejected.
            if (kv.Length != 2)
            {
                File.AppendAllText(logFilePath, "Cannot parse command line arguments!");
                return;
            }

            string key = kv[0];
            string value = kv[1];

            if (key.Equals("-i") || key.Equals("-u"))
            {
                try
                {
                    ZipUser.doZipOperation(key, value);
                }
                catch (Exception e)
                {
                    // Only the message is logged, not the stack trace.
                    File.AppendAllText(logFilePath, String.Format("Catched an exception:\n{0}", e.Message));
                }
            }
            else
            {
                File.AppendAllText(logFilePath, "No valid command line argument!");
            }
        }
    }
}
