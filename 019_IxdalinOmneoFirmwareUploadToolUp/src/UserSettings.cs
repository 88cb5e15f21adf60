/*
 * Serializable upload settings with defaults: firmware images under the machine-wide application
 * data folder, 20 concurrent uploads, insecure connections, an empty identity list and selection,
 * and interface index 0. Each property reads and writes its backing field with no checks.
 */
using System.Collections.Generic;
using System.Globalization;
using System;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// Firmware Upload User Settings
    /// </summary>
    [Serializable]
    public class UserSettings
    {
        private const string IMAGE_FOLDER_NAME = "Firmware";
        private const string INSTALLER_IMAGE_PATH = @"Ixdalin\OMNEO";

        /// <summary>
        /// The default PSK identity
        /// </summary>
        public static readonly string DEFAULT_PSK_ID_EXTERNAL = "default"; 
        /// <summary>
        /// The name "default" is what the user picks; UserSettingsAccess.SelectedIdentity swaps it
        /// for this host interface identity before use.
        /// </summary>
        public static readonly string DEFAULT_PSK_ID_INTERNAL = HostInterface.Interfaces.OmneoHostInterface.DefaultPskIdentity;

        private string m_imageFolder = string.Empty;
        private bool m_useSecureConnection;
        /// <summary>
        /// The setter keeps any value, zero or negative included, so callers must bound it
        /// themselves.
        /// </summary>
        private int m_maxUploads = 20;
        private List<string> m_identities = new List<string>();
        private string m_selectedIdentity = string.Empty;

        private int m_networkInterfaceIndex;

        /// <summary>
        /// Image folder.
        /// </summary>
        public string ImageFolder { 
            get { return m_imageFolder; } 
            set { m_imageFolder = value; } }

        /// <summary>
        /// Maximum concurrent uploads.
        /// </summary>
        public int MaxConcurrentUploads
        {
            get { return m_maxUploads; }
            set { m_maxUploads = value; }
        }

        /// <summary>
        /// Secure.
        /// </summary>
        public bool UserSecureConnection
        {
            get { return m_useSecureConnection; }
            set { m_useSecureConnection = value; }
        }

        /// <summary>
        /// preshared identities
        /// </summary>
        public List<string> Identities
        {
            get { return m_identities; }
            set { m_identities = value; }
        }

        /// <summary>
        /// The selected psk identity
        /// </summary>
        public string SelectedIdentity
        {
            get { return m_selectedIdentity; }
            set { m_selectedIdentity = value; }
        }

        /// <summary>
        /// The network interface index to use
        /// </summary>
        public int NetworkInterfaceIndex
        {
            get { return m_networkInterfaceIndex; }
            set { m_networkInterfaceIndex = value; }
        }

        /// <summary>
        /// constructor
        /// </summary>
        public UserSettings()
        {
            // For example, a common data folder X gives X\ followed by INSTALLER_IMAGE_PATH, then
            // \Firmware\. The path always ends with a backslash, so file names can be appended
            // directly.
            m_imageFolder = string.Format(CultureInfo.InvariantCulture, @"{0}\{1}\{2}\", 
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                INSTALLER_IMAGE_PATH,
                IMAGE_FOLDER_NAME);

        }
    }
}
