/*
 * Exercises the tool's non-public Program type through reflection: command-line parsing into
 * CommandLineOptions, the usage message shown for a bad command line, and the message shown when a
 * copy is already running. Main and ParseCommandLineSettings are non-public statics, so the
 * helpers look them up by name and invoke them. The single-instance test starts the tool
 * executable under mono as a separate process, then calls Main in this process and reads the
 * message box it raises.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using Ixdalin.Omneo.FirmwareUploadTool;
using Ixdalin.Omneo.FirmwareUploadTool.Helpers;
using Xunit;

namespace FirmwareUploadTool.Tests
{
    /// <summary>Program.Main: command line, usage box, one running copy.</summary>
    public class ProgramTests
    {
        /// <summary>
        /// Looked up by full name on the assembly holding FirmwareUploadFactory, because Program is
        /// not public. If the name does not match, GetType returns null and every helper below
        /// fails.
        /// </summary>
        private static readonly Type Program = typeof(FirmwareUploadFactory).Assembly.GetType("Ixdalin.Omneo.FirmwareUploadTool.Program");

        private static CommandLineOptions Parse(params string[] args)
        {
            // The args array is wrapped in an object[] so reflection passes it as the one string[]
            // parameter instead of spreading its elements. Exceptions from the parser arrive
            // wrapped in TargetInvocationException.
            return (CommandLineOptions)Program.GetMethod("ParseCommandLineSettings", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { args });
        }

        private static void Main(params string[] args)
        {
            // Main can open a modal message box, so tests call this through CatchMessageBox, which
            // closes the box and returns its text.
            Program.GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { args });
        }

        [Fact]
        public void CommandLineOptionsAreReadAndBadLinesRejected()
        {
            // Switches and values alternate. Comma-separated lists are split and trimmed, so
            // "amp-1, amp-2" becomes two names.
            CommandLineOptions options = Parse("/advanced", "true", "/devices", "amp-1, amp-2", "/modelIds", "201,202", "/pskIdentity", "site");
            Assert.True(options.AdvancedMode);
            Assert.Equal(new[] { "amp-1", "amp-2" }, options.DeviceNames);
            Assert.Equal(new ulong[] { 201, 202 }, options.ModelIds);
            Assert.Equal("site", options.PskIdentity);
            Assert.False(Parse().AdvancedMode);

            // Each of these lines yields null: a switch with no value, an unknown switch, a model
            // id list with a non-number, and an unreadable boolean.
            Assert.Null(Parse("/a"));
            Assert.Null(Parse("/x", "1"));
            Assert.Null(Parse("/m", "201,x"));
            Assert.Null(Parse("/a", "maybe"));

            // Options stored to a file load back through /optionsFileName. Combining the file with
            // /d or /a is rejected.
            string file = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".xml");
            new CommandLineOptions { DeviceNames = new[] { "amp-9" }, PskIdentity = "p" }.Store(file);
            Assert.Equal(new[] { "amp-9" }, Parse("/optionsFileName", file).DeviceNames);
            Assert.Null(Parse("/o", file, "/d", "amp-1"));
            Assert.Null(Parse("/o", file, "/a", "t"));
            File.Delete(file);
        }

        [Fact]
        public void BadCommandLineShowsTheUsage()
        {
            // "/devices" has no value, so Main shows the usage text instead of starting.
            Assert.StartsWith("Usage:", WinFormsDriver.CatchMessageBox(() => Main("/devices")));
        }

        [Fact]
        public void SecondCopySaysItIsAlreadyRunning()
        {
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Ixdalin.Omneo.FirmwareUploadTool.exe");
            string noDevices = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".xml");
            File.WriteAllText(noDevices, "<Devices />");
            ProcessStartInfo start = new ProcessStartInfo("mono", "\"" + exe + "\"") { UseShellExecute = false };
            // The launched process gets the path of a device list with no devices through this
            // environment variable.
            start.EnvironmentVariables["NATIVE_Devices_ListFile"] = noDevices;
            using (Process first = Process.Start(start))
            {
                try
                {
                    // Gives the first process four seconds to start before this process calls
                    // Main.
                    System.Threading.Thread.Sleep(4000);
                    Assert.Contains("already running", WinFormsDriver.CatchMessageBox(() => Main()));
                }
                finally
                {
                    // Killing and waiting for exit keeps the tool from still running when later
                    // tests start.
                    first.Kill();
                    first.WaitForExit();
                    File.Delete(noDevices);
                }
            }
        }
    }
}
