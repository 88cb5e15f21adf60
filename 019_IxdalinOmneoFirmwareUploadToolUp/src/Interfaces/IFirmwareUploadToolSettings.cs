using System.Collections.ObjectModel;

namespace Ixdalin.Omneo.Interfaces
{
    /// <summary>
    /// Settings of the firmware upload tools that the upload engine reads (implemented by UserSettingsAccess).
    /// </summary>
    public interface IFirmwareUploadToolSettings
    {
        /// <summary>Folders searched for uploader plug-ins</summary>
        ReadOnlyCollection<string> PluginFolders { get; }

        /// <summary>Folders searched for firmware image files</summary>
        ReadOnlyCollection<string> ImageFolders { get; }

        /// <summary>Folders holding the images served to devices in failsafe mode</summary>
        ReadOnlyCollection<string> FailsafePaths { get; }

        bool IncludeImageSubDirs { get; set; }

        int MaxConcurrentUploads { get; set; }

        bool UseSecureConnection { get; set; }

        /// <summary>PSK identity used for secure connections</summary>
        string SelectedIdentity { get; }

        int NetworkInterfaceIndex { get; set; }

        void Load();

        void Store();
    }
}
