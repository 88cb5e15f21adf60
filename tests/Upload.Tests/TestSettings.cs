/*
 * Settings for one test run, with nothing persisted: Load and Store do nothing, and each instance
 * makes its own random temp image folder.
 */
using System.Collections.ObjectModel;
using System.IO;
using Ixdalin.Omneo.Interfaces;

namespace Upload.Tests
{
    /// <summary>Settings of a test run: plug-ins from the test output's UploadPlugins folder, images from a temp folder.</summary>
    internal sealed class TestSettings : IFirmwareUploadToolSettings
    {
        public static readonly string PluginFolder = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "UploadPlugins");
        /// <summary>
        /// Each TestSettings instance creates a new folder, so tests write their images apart from
        /// each other.
        /// </summary>
        public string ImageFolder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;
        public string[] Plugins = { PluginFolder };

        /// <summary>
        /// Each get wraps the current array in a new collection, so a change to Plugins shows up on
        /// the next read.
        /// </summary>
        public ReadOnlyCollection<string> PluginFolders => new ReadOnlyCollection<string>(Plugins);
        public ReadOnlyCollection<string> ImageFolders => new ReadOnlyCollection<string>(new[] { ImageFolder });
        public ReadOnlyCollection<string> FailsafePaths => new ReadOnlyCollection<string>(new string[0]);
        public bool IncludeImageSubDirs { get; set; }
        public int MaxConcurrentUploads { get; set; } = 4;
        public bool UseSecureConnection { get; set; }
        public string SelectedIdentity { get; set; } = string.Empty;
        public int NetworkInterfaceIndex { get; set; } = 1;
        public void Load() { }
        public void Store() { }
    }
}
