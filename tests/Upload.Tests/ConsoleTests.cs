/*
 * Checks the upload tool's console program from outside the process, plus its command-line parser
 * directly. Run copies the test's own config next to the exe, points the device list at
 * TestDevices.xml through an environment variable, and gives back the exit code and output. The
 * File helper writes a one-image container for a model id into the settings' image folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Ixdalin.CAP.OCP.Data;
using Ixdalin.Omneo.FirmwareUploadTool;
using Xunit;

namespace Upload.Tests
{
    /// <summary>The console tool's jobs, each through its start: the built exe, run as its README says, on the test devices.</summary>
    [Collection("devices")]
    public class ConsoleTests
    {
        private readonly TestSettings m_settings = new TestSettings();

        /// <summary>Runs the console exe (with the test's app settings) and returns its exit code and output.</summary>
        private static Tuple<int, string> Run(params string[] args)
        {
            string exe = Path.Combine(UploadManagerTests.Dir, "Ixdalin.Omneo.FirmwareUploadTool.Console.exe");
            // The exe reads its settings from its .config file, so copying it here gives the exe
            // the test run's settings.
            System.IO.File.Copy(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, exe + ".config", true);
            ProcessStartInfo start = new ProcessStartInfo("mono", "\"" + exe + "\" " + string.Join(" ", args.Select(a => "\"" + a + "\"")))
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
            };
            start.EnvironmentVariables["NATIVE_Devices_ListFile"] = Path.Combine(UploadManagerTests.Dir, "TestDevices.xml");
            using (Process console = Process.Start(start))
            {
                // Output is read to the end before waiting, so a full pipe cannot block the exe
                // while the test waits for it to exit.
                string output = console.StandardOutput.ReadToEnd();
                // Five minutes at most; the output is passed as the failure message.
                Assert.True(console.WaitForExit(300000), output);
                return Tuple.Create(console.ExitCode, output);
            }
        }

        private string File(ulong modelId, OcpComponent component = OcpComponent.HostProcessor)
        {
            return UploadManagerTests.Capfw(m_settings.ImageFolder, modelId, UploadManagerTests.Image(component, "3.0.0"));
        }

        [Fact]
        public void UploadsOneFileToTheNamedDevices()
        {
            // an operating system component installs without a long transfer: the console still sees the upload run
            string file = UploadManagerTests.Capfw(m_settings.ImageFolder, 101, UploadManagerTests.OsPackage());
            Assert.Equal(0, Run("/firmware", file, "/devices", "oca-dev-1", "/interface", "1").Item1);
        }

        [Fact]
        public void UploadsSeveralModelsFiles()
        {
            // ocp-boot-1 is in its updater: it takes the host processor image and comes back operational
            Tuple<int, string> result = Run("/firmware0", File(101, OcpComponent.OCP_COMPONENT_FPGA), "/devices0", "oca-dev-1", "/f1", File(102), "/d1", "ocp-dev-1", "/f2", File(103), "/d2", "ocp-boot-1", "/i", "1");
            Assert.Equal(0, result.Item1);
            Assert.Contains("Device ocp-boot-1 upload successfull", result.Item2);
        }

        [Fact]
        public void ConnectsSecurelyWithThePreSharedKey()
        {
            Assert.Equal(0, Run("/firmware", File(105, OcpComponent.OCP_COMPONENT_FPGA), "/devices", "oca-sec-1", "/secure", "true").Item1);
        }

        [Fact]
        public void FailsForADeviceThatIsNeverFound()
        {
            Tuple<int, string> result = Run("/firmware", File(102), "/devices", "ocp-dev-1,nowhere-1");
            Assert.NotEqual(0, result.Item1);
            Assert.Contains("Not all devices (nowhere-1) have been discovered in time", result.Item2);
        }

        [Fact]
        public void TakesOneFileGivenForTwoIndices()
        {
            string file = File(102);
            ConsoleCommandLineOptions options = ConsoleCommandLineOptions.Parse(new[] { "/f0", file, "/d0", "ocp-dev-1", "/f1", file, "/d1", "ocp-dev-1,oca-dev-1" });
            // The same file given at two indices gets one merged device list, and the repeated
            // ocp-dev-1 appears only once.
            Assert.Equal(new[] { "ocp-dev-1", "oca-dev-1" }, options.CapFWFileToDeviceNames[file]);
        }

        [Fact]
        public void RefusesABadCommandLine()
        {
            string file = File(102);
            // Each of these four command lines must give null: a file that does not exist,
            // /devices with no value, an empty name between commas, and no /devices at all.
            Assert.Null(ConsoleCommandLineOptions.Parse(new[] { "/firmware", Path.Combine(m_settings.ImageFolder, "missing.capfw"), "/devices", "ocp-dev-1" }));
            Assert.Null(ConsoleCommandLineOptions.Parse(new[] { "/firmware", file, "/devices" }));
            Assert.Null(ConsoleCommandLineOptions.Parse(new[] { "/firmware", file, "/devices", "ocp-dev-1,,oca-dev-1" }));
            Assert.Null(ConsoleCommandLineOptions.Parse(new[] { "/firmware", file }));
        }
    }
}
