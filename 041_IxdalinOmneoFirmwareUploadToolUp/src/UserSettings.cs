/*
 * Holds the tool's UI choices as a serializable object: the image folder, the upload limit, the
 * secure-connection flag, the known pre-shared key identities, the selected identity and the
 * network interface index. Each property is a plain get/set over a private field with no
 * validation, so any value, including null or a negative number, is stored exactly as given. The
 * two identity constants pair a user-facing name with the host interface's default identity, and
 * UserSettingsAccess.SelectedIdentity translates from the first to the second.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using Ixdalin.Omneo.HostInterface.Interfaces;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// This class is used for serializing the UI selections to a stream or file so that
    /// they can be restored the next time the UI is run
    /// </summary>
    [SerializableAttribute]
    public class UserSettings
    {
        /// <summary>
        /// User-visible placeholder for the built-in identity; it is matched with ordinal,
        /// case-sensitive equality, so only this exact lowercase text gets translated.
        /// </summary>
        public static readonly string DEFAULT_PSK_ID_EXTERNAL = "default";
        [SuppressMessage(
            "Microsoft.Security",
            "CA2104:DoNotDeclareReadOnlyMutableReferenceTypes",
            Justification = "Ok in this case since the reference type is in our control to not allow changes when assigned to anything on some class that has get access")]
        public static readonly string DEFAULT_PSK_ID_INTERNAL = OmneoHostInterface.DefaultPskIdentity;
        /// <summary>
        /// The constructor joins this with INSTALLER_IMAGE_PATH to form the default image folder.
        /// </summary>
        private const string IMAGE_FOLDER_NAME = "Firmware";
        private bool m_useSecureConnection;
        private int m_networkInterfaceIndex = 0;
        private string m_imageFolder = string.Empty;
        /// <summary>
        /// The default upload limit is 20, and the setter enforces no upper or lower bound.
        /// </summary>
        private int m_maxUploads = 20;
        /// <summary>
        /// Starts as an empty list rather than null, and the Identities getter hands out this same
        /// list, so callers that add to it change the stored settings directly.
        /// </summary>
        private List<string> m_identities = new List<string>();
        private string m_selectedIdentity = String.Empty;
        private const string INSTALLER_IMAGE_PATH = @"Ixdalin\OMNEO";

        /// <summary>
        /// Builds the default image folder under the machine-wide application data folder, ending
        /// in a backslash, for example C:\ProgramData\Ixdalin\OMNEO\Firmware\ on a typical
        /// install.
        /// </summary>
        public UserSettings()
        {
            m_imageFolder = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                @"{0}\{1}\{2}\",
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                INSTALLER_IMAGE_PATH,
                IMAGE_FOLDER_NAME);
        }

        /// <summary>
        /// The setter checks nothing: it does not add a trailing separator or test that the folder
        /// exists, whereas the constructor's default always ends in a backslash.
        /// </summary>
        public string ImageFolder
        {
            get
            {
                return m_imageFolder;
            }
            set
            {
                m_imageFolder = value;
            }
        }

        public int MaxConcurrentUploads
        {
            get
            {
                    return m_maxUploads;
            }
            set
            {
                m_maxUploads = value;
            }
        }

        public bool UserSecureConnection
        {
            get
            {
                return m_useSecureConnection;
            }
            set
            {
                m_useSecureConnection = value;
            }
        }

        public List<string> Identities
        {
            get
            {
                return m_identities;
            }
            set
            {
                m_identities = value;
            }
        }

        public string SelectedIdentity
        {
            get
            {
                return m_selectedIdentity;
            }
            set
            {
                m_selectedIdentity = value;
            }
        }

        public int NetworkInterfaceIndex
        {
            get
            {
                return m_networkInterfaceIndex;
            }
            set
            {
                m_networkInterfaceIndex = value;
            }
        }
    }
}
