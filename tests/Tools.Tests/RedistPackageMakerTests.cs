/*
 * Runs the RedistPackageMaker console program in-process through ProgramRunner and checks its
 * effects on a temp folder and on its log file. The tests in the TempLogs collection do not run in
 * parallel, so the newest matching log in the temp folder is the one this run wrote.
 */
using System;
using System.IO;
using System.Linq;
using Xunit;

namespace Tools.Tests
{
    [Collection("TempLogs")]
    public class RedistPackageMakerTests
    {
        static string NewFolder()
        {
            string folder = Path.Combine(Path.GetTempPath(), "redist-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            return folder;
        }

        static string LastLogText()
        {
            // The newest file by write time is taken, because earlier runs leave their logs
            // behind.
            return File.ReadAllText(new DirectoryInfo(Path.GetTempPath()).GetFiles("RedistPackageMaker_*.log")
                .OrderBy(f => f.LastWriteTimeUtc).Last().FullName);
        }

        [Fact]
        public void InstallExtractsTheArchiveOverwritingAndUninstallRemovesIt()
        {
            string folder = NewFolder();
            Directory.CreateDirectory(Path.Combine(folder, "bin"));
            // An existing file is written first, so the install must overwrite it with the
            // archive's copy.
            File.WriteAllText(Path.Combine(folder, "bin", "readme.txt"), "old");

            ProgramRunner.Main(typeof(RedistPackageMaker.Program), "-i=" + folder);

            Assert.StartsWith("Redistributable", File.ReadAllText(Path.Combine(folder, "bin", "readme.txt")));
            Assert.True(File.Exists(Path.Combine(folder, "lib", "runtime", "settings.txt")));

            // A file the archive did not contain must survive the uninstall, which removes only
            // what it installed.
            File.WriteAllText(Path.Combine(folder, "lib", "keep.txt"), "not from the archive");
            ProgramRunner.Main(typeof(RedistPackageMaker.Program), "-u=" + folder);

            Assert.False(Directory.Exists(Path.Combine(folder, "bin")));
            Assert.False(Directory.Exists(Path.Combine(folder, "lib", "runtime")));
            Assert.True(File.Exists(Path.Combine(folder, "lib", "keep.txt")));
        }

        [Theory]
        [InlineData(new string[0], "No command line arguments provided!")]
        [InlineData(new[] { "-i" }, "Cannot parse command line arguments!")]
        [InlineData(new[] { "-x=folder" }, "No valid command line argument!")]
        public void LogsALineItCannotUse(string[] args, string logged)
        {
            ProgramRunner.Main(typeof(RedistPackageMaker.Program), args);

            // The message must be the end of the log, so it is the last thing the program wrote.
            Assert.EndsWith(logged, LastLogText());
        }
    }
}
