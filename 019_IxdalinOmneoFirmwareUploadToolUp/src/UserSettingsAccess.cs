using System.Collections.Generic;
using System.Globalization;
using Ixdalin.Omneo.Interfaces;
using System.Collections.ObjectModel;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// Firmware Upload User Settings Access
    /// </summary>
    public class UserSettingsAccess : IFirmwareUploadToolSettings
    {
        private const string PLUGIN_FOLDER_NAME = "UploadPlugins";
        private RegistrySettings m_registrySettings;
        private string m_defaultPluginFolder = string.Empty;
        /// <summary>
        /// Upload count, secure flag, identities and network interface index live only in this
        /// in-memory object; Load and Store touch just the registry settings, so these values are
        /// not persisted here.
        /// </summary>
        private UserSettings m_userSettings = new UserSettings();


        /// <summary>
        /// constructor
        /// </summary>
        public UserSettingsAccess()
        {
            // Fallback plugin folder beside the executable, with a trailing backslash, used only
            // when the registry lists no plugin paths.
            m_defaultPluginFolder = string.Format(
                    CultureInfo.InvariantCulture, @"{0}\{1}\",
                    System.Windows.Forms.Application.StartupPath,
                    PLUGIN_FOLDER_NAME);

            m_registrySettings = new RegistrySettings();
        }

        /// <summary>
        /// Plugin folders.
        /// </summary>
        public ReadOnlyCollection<string> PluginFolders
        {
            get
            {
                // Registry paths take priority; the default folder is returned only when that list
                // is empty, so callers always get at least one folder.
                if (m_registrySettings.PluginPaths.Count > 0)
                {
                    return m_registrySettings.PluginPaths;
                }
                else
                {
                    // A new collection is built on every read, so callers should not compare
                    // instances.
                    return new ReadOnlyCollection<string>(new List<string> { m_defaultPluginFolder });
                }
            }
        }

        /// <summary>
        /// Image folders.
        /// </summary>
        public ReadOnlyCollection<string> ImageFolders
        {
            get { return m_registrySettings.FirmwarePaths; }
        }

        /// <summary>
        /// Image folder entered by the user
        /// </summary>
        public string UserImageFolder
        {
            get { return m_registrySettings.UserFirmwarePath; }
            set { m_registrySettings.UserFirmwarePath = value; }
        }

        /// <summary>
        /// Include subfolders.
        /// </summary>
        public bool IncludeImageSubDirs
        {
            get { return m_registrySettings.IncludeSubFolders; }
            set { m_registrySettings.IncludeSubFolders = value; }
        }

        /// <summary>
        /// Maximum concurrent uploads.
        /// </summary>
        public virtual int MaxConcurrentUploads
        {
            get { return m_userSettings.MaxConcurrentUploads; }
            set { m_userSettings.MaxConcurrentUploads = value; }
        }
        
        /// <summary>
        /// Secure.
        /// </summary>
        public virtual bool UseSecureConnection
        {
            get { return m_userSettings.UserSecureConnection; }
            set { m_userSettings.UserSecureConnection = value; }
        }

        /// <summary>
        /// Get/Set the list of identities
        /// </summary>
        public virtual List<string> Identities
        {
            get { return m_userSettings.Identities; }
            set { m_userSettings.Identities = value; }
        }

        /// <summary>
        /// The psk Identity to use for secure connections (this is for displaying in the UI)
        /// </summary>
        public virtual string SelectedIdentityUI
        {
            // Returns the raw stored name, including "default", for display; connection code
            // should read SelectedIdentity instead.
            get { return m_userSettings.SelectedIdentity; }
            set { m_userSettings.SelectedIdentity = value; }
        }

        /// <summary>
        /// The psk Identity to use for secure connection
        /// </summary>
        public virtual string SelectedIdentity
        {
            get
            {
                string selectedIdentity = m_userSettings.SelectedIdentity;
                // Maps the external "default" name to the host interface's internal identity. The
                // comparison is ordinal and case-sensitive, so "Default" is passed through
                // unchanged. Null or empty values are returned as they are.
                if ((!string.IsNullOrEmpty(selectedIdentity)) &&
                    (selectedIdentity.Equals(UserSettings.DEFAULT_PSK_ID_EXTERNAL)))
                {
                    selectedIdentity = UserSettings.DEFAULT_PSK_ID_INTERNAL;
                }
                return selectedIdentity;
            }
        }

        /// <summary>
        /// The network interface index to use for uploads
        /// </summary>
        public virtual int NetworkInterfaceIndex
        {
            get { return m_userSettings.NetworkInterfaceIndex; }
            set { m_userSettings.NetworkInterfaceIndex = value; }
        }

        /// <summary>
        /// Get the plugin version
        /// </summary>
        public string Version { get { return m_registrySettings.Version; } }
        /// <summary>
        /// Get the install path
        /// </summary>
        public string InstallPath { get { return m_registrySettings.InstallPath; } }
        /// <summary>
        /// Get the fail safe paths
        /// </summary>
        public ReadOnlyCollection<string> FailsafePaths { get { return m_registrySettings.FailsafePaths; } }

        /// <summary>
        /// Load user settings.
        /// </summary>
        public virtual void Load()
        {
            // Refreshes only the registry-backed values: plugin, image and failsafe paths, user
            // image folder, subfolder flag, version and install path.
            m_registrySettings.Load();
        }

        /// <summary>
        /// Store user settings.
        /// </summary>
        public virtual void Store()
        {
            // Writes only the registry-backed values; changes to the upload settings above are not
            // saved by this call.
            m_registrySettings.Store();
        }
    }
}
