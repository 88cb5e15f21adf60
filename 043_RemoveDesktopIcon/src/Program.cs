/*
 * Deletes a named file from the all-users desktop folder and appends a success or failure line to
 * a log file in the temp directory.
 */
using System;
using System.IO;

namespace RemoveDesktopIcon
{
    class Program
    {
        static void Main(string[] args)
        {
            string tempLogFile = Path.Combine(Path.GetTempPath(), "RemoveDesktopIcon.log");

            // With no arguments it exits without logging anything.
            if (args.Length == 0)
            {
                return;
            }

            // Only the last argument is used as the file name; any earlier ones are ignored.
            string iconName = args[args.Length - 1];

            try
            {
                string commonDesktop = Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory);
                File.Delete(Path.Combine(commonDesktop, iconName));

                // File.Delete does not throw for a missing file, so this entry is also written
                // when nothing was there.
                File.AppendAllText(tempLogFile, string.Format("Removing file {0}." + Environment.NewLine, Path.Combine(commonDesktop, iconName)));
            }
            catch (Exception ex)
            {
                // The folder is looked up again because the try block's variable is out of scope
                // here.
                string commonDesktop = Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory);
                // The error text ends with a newline, so the next entry starts on its own line.
                File.AppendAllText(tempLogFile, string.Format("Cannot remove file {0}." + Environment.NewLine + "{1}" + Environment.NewLine, Path.Combine(commonDesktop, iconName), ex.Message));
            }
        }
    }
}
