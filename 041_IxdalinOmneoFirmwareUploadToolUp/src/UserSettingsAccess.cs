/*
 * Implements the tool's settings interface from two sources: folder paths, version, install path
 * and the subfolder flag come from a RegistrySettings object, while the upload limit, secure flag,
 * identities and interface index come from an in-memory UserSettings. Load and Store delegate only
 * to the registry object, so neither call reads or writes the UserSettings values, which start at
 * that class's defaults. When the registry lists no plugin folders, an UploadPlugins folder beside
 * the executable is used instead. The selected identity is translated from its user-facing
 * placeholder to the host default.
 */
using System;
using System.Collections.Generic;
using Ixdalin.Omneo.Interfaces;
using System.Collections.ObjectModel;
using System.Windows.Forms;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    public class UserSettingsAccess : IFirmwareUploadToolSettings
    {
        private RegistrySettings m_registrySettings;
        /// <summary>
        /// The field initializer creates this before the constructor body runs, so its default
        /// image folder is computed here, yet ImageFolders below reads from the registry and not
        /// from this object.
        /// </summary>
        private UserSettings m_userSettings = new UserSettings();
        private const string PLUGIN_FOLDER_NAME = "UploadPlugins";
        private string m_defaultPluginFolder = string.Empty;

        public UserSettingsAccess()
        {
            // Builds the startup folder plus UploadPlugins and a trailing backslash; for example,
            // C:\Tools becomes C:\Tools\UploadPlugins\.
            m_defaultPluginFolder = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                @"{0}\{1}\",
                Application.StartupPath,
                PLUGIN_FOLDER_NAME);

            m_registrySettings = new RegistrySettings();
        }

        #region IFirmwareUploadToolSettings Members

        public ReadOnlyCollection<string> PluginFolders
        {
            get
            {
                // Assumes PluginPaths is non-null; when it is empty, a new single-item list is
                // built on each call, so callers never receive an empty plugin list.
                if (m_registrySettings.PluginPaths.Count > 0)
                {
                    return m_registrySettings.PluginPaths;
                }
                else
                {
                    var list = new List<string>();
                    list.Add(m_defaultPluginFolder);

                    return new ReadOnlyCollection<string>(list);
                }
            }
        }

        public ReadOnlyCollection<string> ImageFolders
        {
            get { return m_registrySettings.FirmwarePaths; }
        }

        public string UserImageFolder
        {
            get { return m_registrySettings.UserFirmwarePath; }
            set { m_registrySettings.UserFirmwarePath = value; }
        }

        public bool IncludeImageSubDirs
        {
            get { return m_registrySettings.IncludeSubFolders; }
            set { m_registrySettings.IncludeSubFolders = value; }
        }

        public virtual int MaxConcurrentUploads
        {
            get
            {
                return m_userSettings.MaxConcurrentUploads;
            }
            set
            {
                m_userSettings.MaxConcurrentUploads = value;
            }
        }

        public virtual bool UseSecureConnection
        {
            get
            {
                return m_userSettings.UserSecureConnection;
            }
            set
            {
                m_userSettings.UserSecureConnection = value;
            }
        }

        public virtual List<string> Identities
        {
            get
            {
                return m_userSettings.Identities;
            }
            set
            {
                m_userSettings.Identities = value;
            }
        }

        /// <summary>
        /// Returns the stored value untranslated and is the only write path for the selection,
        /// since SelectedIdentity has no setter.
        /// </summary>
        public virtual string SelectedIdentityUI
        {
            get
            {
                return m_userSettings.SelectedIdentity;
            }
            set
            {
                m_userSettings.SelectedIdentity = value;
            }
        }

        public virtual string SelectedIdentity
        {
            get
            {
                string identity = m_userSettings.SelectedIdentity;

                // Null and empty values pass through unchanged; only an exact ordinal match of the
                // placeholder, so "default" but not "Default", is replaced by the host interface's
                // default identity.
                if (!string.IsNullOrEmpty(identity) && identity.Equals(UserSettings.DEFAULT_PSK_ID_EXTERNAL))
                {
                    identity = UserSettings.DEFAULT_PSK_ID_INTERNAL;
                }

                return identity;
            }
        }

        public virtual int NetworkInterfaceIndex
        {
            get
            {
                return m_userSettings.NetworkInterfaceIndex;
            }
            set
            {
                m_userSettings.NetworkInterfaceIndex = value;
            }
        }

        public String Version
        {
            get
            {
                return m_registrySettings.Version;
            }
        }

        public String InstallPath
        {
            get
            {
                return m_registrySettings.InstallPath;
            }
        }

        public ReadOnlyCollection<string> FailsafePaths
        {
            get { return m_registrySettings.FailsafePaths; }
        }


        /// <summary>
        /// Refreshes only the registry-backed values; the upload limit, secure flag, identities and
        /// interface index are left as they are.
        /// </summary>
        public virtual void Load()
        {
            m_registrySettings.Load();
        }

        /// <summary>
        /// Persists only the registry-backed values, so changes to the UserSettings-backed
        /// properties are not written by this call.
        /// </summary>
        public virtual void Store()
        {
            m_registrySettings.Store();
        }
        #endregion
    }
}
