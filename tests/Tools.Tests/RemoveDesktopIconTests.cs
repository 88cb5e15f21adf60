/*
 * Runs RemoveDesktopIcon in-process against the all-users desktop folder and reads its log in the
 * temp folder. Every name uses a new GUID, so tests cannot clash with real desktop files.
 */
using System;
using System.IO;
using Xunit;

namespace Tools.Tests
{
    [Collection("TempLogs")]
    public class RemoveDesktopIconTests
    {
        static readonly string Log = Path.Combine(Path.GetTempPath(), "RemoveDesktopIcon.log");
        static readonly string Desktop = Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory);

        [Fact]
        public void RemovesTheLastNamedIconAndLogsIt()
        {
            string name = "icon-" + Guid.NewGuid().ToString("N") + ".lnk";
            string icon = Path.Combine(Desktop, name);
            File.WriteAllText(icon, "shortcut");

            // Only the last argument is acted on: the first name is not on the desktop and is
            // never logged.
            ProgramRunner.Main(typeof(RemoveDesktopIcon.Program), "ignored.lnk", name);

            Assert.False(File.Exists(icon));
            Assert.Contains("Removing file " + icon + ".", File.ReadAllText(Log));
        }

        [Fact]
        public void LogsWhyANameCannotBeRemoved()
        {
            string name = "folder-" + Guid.NewGuid().ToString("N");
            // A folder with that name cannot be removed as a file, so it stays and a "Cannot
            // remove" line is logged. The test then deletes the folder itself.
            Directory.CreateDirectory(Path.Combine(Desktop, name));

            ProgramRunner.Main(typeof(RemoveDesktopIcon.Program), name);

            Assert.True(Directory.Exists(Path.Combine(Desktop, name)));
            Directory.Delete(Path.Combine(Desktop, name));
            Assert.Contains("Cannot remove file " + Path.Combine(Desktop, name) + ".", File.ReadAllText(Log));
        }

        [Fact]
        public void DoesNothingWithoutArguments()
        {
            // -1 stands for no log file; equal lengths before and after mean nothing was written.
            long before = File.Exists(Log) ? new FileInfo(Log).Length : -1;

            ProgramRunner.Main(typeof(RemoveDesktopIcon.Program));

            Assert.Equal(before, File.Exists(Log) ? new FileInfo(Log).Length : -1);
        }
    }
}
