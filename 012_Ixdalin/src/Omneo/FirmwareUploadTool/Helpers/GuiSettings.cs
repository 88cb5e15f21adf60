using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.IO.IsolatedStorage;
using System.Linq;
using System.Security;
using System.Windows.Forms;

using System.Xml.Serialization;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;
using Ixdalin.Omneo.Gui;
using Ixdalin.Omneo.Interfaces;

namespace Ixdalin.Omneo.FirmwareUploadTool.Helpers
{
    /// <summary>
    /// Administration settings container.
    /// </summary>
    [Serializable]
    public class GuiSettings
    {
        #region Member Variables

        /// <summary>
        /// Defaults used on first run or when the saved settings cannot be read.
        /// </summary>
        private Size m_windowSize = new Size(1000, 750);
        private Point m_windowLocation = new Point(100, 100);
        private FormWindowState m_windowState;
        /// <summary>
        /// Widths and visibility are indexed by list column; both arrays hold twelve entries and
        /// should stay the same length.
        /// </summary>
        private int[] m_columnWidths = new int[] { 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100 };
        private bool[] m_columnsVisible = new bool[] { true, false, false, false, false, false, false, false, true, true, true, true };

        #region Properties

        /// <summary>
        /// Property to Gets or sets the preferred window size.
        /// </summary>
        public Size WindowSize
        {
            get { return m_windowSize; }
            set { m_windowSize = value; }
        }

        /// <summary>
        /// Property to Gets or sets the preferred window location.
        /// </summary>
        public Point WindowLocation
        {
            get { return m_windowLocation; }
            set { m_windowLocation = value; }
        }

        /// <summary>
        /// Property to Gets or sets the preferred window state.
        /// </summary>
        public FormWindowState WindowState
        {
            get { return m_windowState; }
            set { m_windowState = value; }
        }

        /// <summary>
        /// Property to Gets or sets the preferred ditribution list columns widths.
        /// </summary>
        public int[] ColumnWidths
        {
            get { return m_columnWidths; }
            set { m_columnWidths = value; }
        }

        /// <summary>
        /// Property to Gets or sets the preferred ditribution list columns visibility.
        /// </summary>
        public bool[] ColumnsVisible
        {
            get { return this.m_columnsVisible; }
            set { this.m_columnsVisible = value; }
        }
        #endregion
        #endregion
    }

    /// <summary>
    /// Keeps window and list layout in isolated storage and upload options in an XML file in the
    /// user data folder; both use the same file name.
    /// </summary>
    public class UserGuiSettingsAccess : UserSettingsAccess, IFirmwareUploadToolGuiSettings
    {
        #region Static strings

        /// <summary>
        /// {0} becomes "64" or "86", so 64-bit and 32-bit processes keep separate settings files,
        /// for example FirmwareUploadToolSettingsx64.xml.
        /// </summary>
        private const string FILENAME = "FirmwareUploadToolSettingsx{0}.xml";

        #endregion

        #region Member Variables

        private string m_settingsFilename = string.Empty;
        private GuiSettings m_guiSettings = new GuiSettings();
        private UserSettings m_userSettings = new UserSettings();

        #endregion

        #region Constructors
        /// <summary>
        /// Constructor.
        /// </summary>
        public UserGuiSettingsAccess()
        {
            m_settingsFilename = string.Format(System.Globalization.CultureInfo.InvariantCulture, FILENAME,
                                                     Environment.Is64BitProcess ? "64" : "86");
        }
        #endregion

        #region Properties

        #region IFirmwareUploadToolGuiSettings interface

        /// <summary>
        /// Gets or sets the preferred window size.
        /// </summary>
        public Size WindowSize
        {
            get { return m_guiSettings.WindowSize; }
            set { m_guiSettings.WindowSize = value; }
        }

        /// <summary>
        /// Gets or sets the preferred window location.
        /// </summary>
        public Point WindowLocation
        {
            get { return m_guiSettings.WindowLocation; }
            set { m_guiSettings.WindowLocation = value; }
        }

        /// <summary>
        /// Gets or sets the preferred window state.
        /// </summary>
        public FormWindowState WindowState
        {
            get { return m_guiSettings.WindowState; }
            set { m_guiSettings.WindowState = value; }
        }

        /// <summary>
        /// Gets or sets the maximum concurrent uploads.
        /// </summary>
        public override int MaxConcurrentUploads
        {
            get { return m_userSettings.MaxConcurrentUploads; }
            set { m_userSettings.MaxConcurrentUploads = value; }
        }

        /// <summary>
        /// Gets or sets to use secure connection for uploads or not.
        /// </summary>
        public override bool UseSecureConnection
        {
            // The public name UseSecureConnection maps to the stored field UserSecureConnection.
            get { return m_userSettings.UserSecureConnection; }
            set { m_userSettings.UserSecureConnection = value; }
        }

        /// <summary>
        /// Gets identities list.
        /// </summary>
        public override List<string> Identities
        {
            get { return m_userSettings.Identities; }
            set { m_userSettings.Identities = value; }
        }

        /// <summary>
        /// Gets or sets the selected PSK identity, for UI version 
        /// </summary>
        public override string SelectedIdentityUI
        {
            get { return m_userSettings.SelectedIdentity; }
            set { m_userSettings.SelectedIdentity = value; }
        }

        /// <summary>
        /// Gets the selected PSK identity, for uploader.
        /// </summary>
        public override string SelectedIdentity
        {
            get
            {
                // The UI keeps the external identity as selected, but the uploader gets the
                // internal identity in its place; every other value passes through unchanged.
                string identity = this.m_userSettings.SelectedIdentity;
                // if user has selected the external identity, load the embedded variant instead
                if (!string.IsNullOrEmpty(identity) && identity.Equals(UserSettings.DEFAULT_PSK_ID_EXTERNAL))
                {
                    identity = UserSettings.DEFAULT_PSK_ID_INTERNAL;
                }
                return identity;
            }
            // there is no setter, as it should use UI version to set the selection
        }

        /// <summary>
        /// Gets or sets the ditribution list columns widths.
        /// </summary>
        public int[] ColumnWidths
        {
            get { return m_guiSettings.ColumnWidths; }
            set { m_guiSettings.ColumnWidths = value; }
        }

        /// <summary>
        /// Gets or sets the ditribution list columns visibility.
        /// </summary>
        public bool[] ColumnsVisible
        {
            get { return this.m_guiSettings.ColumnsVisible; }
            set { this.m_guiSettings.ColumnsVisible = value; }
        }

        /// <summary>
        /// Gets or sets the network interface selected for uploading.
        /// </summary>
        public override int NetworkInterfaceIndex
        {
            get { return m_userSettings.NetworkInterfaceIndex;} 
            set { m_userSettings.NetworkInterfaceIndex = value; }
        }
        #endregion

        #endregion

        #region Methods

        #region UserSettingsAccess

        /// <summary>
        /// Load settings object from isolated storage.
        /// </summary>
        public override void Load()
        {
            // load base settings
            base.Load();

            // load GUI settings
            // *************************************
            // Load Windows settings from Isolated Storage

            IsolatedStorageFile isolStore = null;
            IsolatedStorageFileStream stream = null;
            try
            {
                // Isolated storage is per user and per assembly, so window layout is kept
                // separately for each user.
                isolStore = IsolatedStorageFile.GetUserStoreForAssembly();
                stream = new IsolatedStorageFileStream(m_settingsFilename, FileMode.Open, FileAccess.Read, isolStore);
                XmlSerializer x = new XmlSerializer(typeof(GuiSettings));
                // A missing, unreadable or malformed file leaves the defaults from the field
                // initializer in place; the exceptions below are caught for that reason.
                m_guiSettings = (GuiSettings)x.Deserialize(stream);
            }
            catch(FileNotFoundException)
            {
                // Do nothing.
            }
            catch(SecurityException)
            {
                // Do nothing.                
            }
            catch(IsolatedStorageException)
            {
                // Do nothing.
            }
            catch (InvalidOperationException)
            {
                // Do nothing.
            }
            finally
            {
                // Close the stream and the store
                if (stream != null)
                {
                    stream.Close();
                    stream = null;
                }

                if (isolStore != null)
                {
                    isolStore.Close();
                    isolStore.Dispose();
                    isolStore = null;
                }
            }

            // load additional settings from xml file settings
            FileStream fs = null;
            try
            {
                // The same file name is used here in the user data folder, but this file holds
                // UserSettings and is read separately from the isolated-storage copy.
                fs = new FileStream(System.IO.Path.Combine(GuiConstants.UserDataFolder, m_settingsFilename), FileMode.Open, FileAccess.Read);

                XmlSerializer xFr = new XmlSerializer(typeof(UserSettings));

                // Any failure below leaves the default UserSettings created by the field
                // initializer, so settings are never null after a failed load.
                m_userSettings = (UserSettings)xFr.Deserialize(fs);

                // Previously we defaulted to the INSTALLDIR, but this causes problems in x64 environments and on Win8 where
                // UAC UI Virtualization can redirect file writes to an invisible location. Use the new default, or load
                // the setting saved by the user.
                if (m_userSettings != null && !string.IsNullOrEmpty(m_userSettings.ImageFolder) &&
                    m_userSettings.ImageFolder.StartsWith(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), StringComparison.OrdinalIgnoreCase))
                {
                    // A new UserSettings instance supplies the default image folder.
                    UserSettings currentSettings = new UserSettings();
                    m_userSettings.ImageFolder = currentSettings.ImageFolder;
                }
            }
            catch (FileNotFoundException)
            {
                // Do nothing.
            }
            catch (DirectoryNotFoundException)
            {
                // Do nothing.
            }
            catch(PathTooLongException)
            {
                // Do nothing.
            }
            catch(ArgumentException)
            {
                // Do nothing.
            }
            catch (InvalidOperationException)
            {
                // Do nothing.
            }
            catch (SecurityException)
            {
                // Do nothing.
            }
            catch (UnauthorizedAccessException)
            {
                // Do nothing.
            }
            catch (IOException)
            {
                // Do nothing.
            }
            finally
            {
                // Close the file
                if (fs != null)
                {
                    fs.Close();
                    fs.Dispose();
                    fs = null;
                }
            }
        }

        /// <summary>
        /// Store settings object in isolated storage.
        /// </summary>
        public override void Store()
        { 
            // store base settings
            base.Store();

            // store GUI settings
            if (m_userSettings != null)
            {
                // Write user-settings to XML file
                // *************************************
                // If there's nothing to save, why save nothing?

                // Write Windows settings to Isolated Storage

                IsolatedStorageFile isolStore = null;
                IsolatedStorageFileStream stream = null;
                try
                {
                    isolStore = IsolatedStorageFile.GetUserStoreForAssembly();
                    // Create overwrites the previous file, so a failed serialize part-way through
                    // can leave a truncated file; the next load then treats it as unreadable and
                    // falls back to defaults.
                    stream = new IsolatedStorageFileStream(m_settingsFilename, FileMode.Create, FileAccess.Write, isolStore);
                    XmlSerializer x = new XmlSerializer(typeof(GuiSettings));
                    x.Serialize(stream, m_guiSettings);
                }
                catch (SecurityException)
                {
                    // Do nothing.
                }
                catch (IsolatedStorageException)
                {
                    // Do nothing.
                }
                finally
                {
                    // Close the stream and the store
                    if (stream != null)
                    {
                        stream.Close();
                        stream = null;
                    }

                    if (isolStore != null)
                    {
                        isolStore.Close();
                        isolStore.Dispose();
                        isolStore = null;
                    }
                }

                // store additional settings
                FileStream fs = null;
                try
                {
                    // Only the exceptions listed are caught; an InvalidOperationException from
                    // serialization is not caught here and reaches the caller.
                    fs = new FileStream(System.IO.Path.Combine(GuiConstants.UserDataFolder, m_settingsFilename), FileMode.Create, FileAccess.Write);

                    // save settings
                    XmlSerializer xFw = new XmlSerializer(typeof(UserSettings));
                    xFw.Serialize(fs, m_userSettings);
                }
                catch (DirectoryNotFoundException)
                {
                    // Do nothing.
                }
                catch (PathTooLongException)
                {
                    // Do nothing.
                }
                catch (ArgumentException)
                {
                    // Do nothing.
                }
                catch (SecurityException)
                {
                    // Do nothing.
                }
                catch (UnauthorizedAccessException)
                {
                    // Do nothing.
                }
                catch (IOException)
                {
                    // Do nothing.
                }
                finally
                {
                    // Close the file
                    if (fs != null)
                    {
                        fs.Close();
                        fs.Dispose();
                        fs = null;
                    }
                }
            }
        }

        #endregion
        #endregion
    }
}
