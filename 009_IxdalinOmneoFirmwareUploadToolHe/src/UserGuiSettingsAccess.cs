using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.IO.IsolatedStorage;
using System.Security;
using System.Windows.Forms;
using System.Xml.Serialization;

using Ixdalin.Omneo.FirmwareUploadTool.Upload;
using Ixdalin.Omneo.Gui;
using Ixdalin.Omneo.Interfaces;

namespace Ixdalin.Omneo.FirmwareUploadTool.Helpers
{
    /// <summary>
    /// GUI layout and upload settings are kept in two objects and saved to two locations under the
    /// same file name.
    /// </summary>
    public class UserGuiSettingsAccess : UserSettingsAccess, IFirmwareUploadToolGuiSettings, IFirmwareUploadToolSettings
    {
        #region Constructor

        /// <summary>
        /// The name gets "64" or "86", so 32- and 64-bit builds keep separate files, e.g.
        /// FirmwareUploadToolSettingsx64.xml.
        /// </summary>
        public UserGuiSettingsAccess()
        {
            //Starting from V4 changed the file naming due to the backward incompatible changes
            //Starting from V6, file name is made unique with 32/64 bit appended
            m_settingsFilename = string.Format(CultureInfo.InvariantCulture, FILENAME, Environment.Is64BitProcess ? "64" : "86");
        }

        #endregion
        #region Properties

        /// <summary>
        /// Gets/Sets The window size of the plugin
        /// </summary>
        public Size WindowSize
        {
            get => m_guiSettings.WindowSize;
            set => m_guiSettings.WindowSize = value;
        }

        /// <summary>
        /// Gets/Sets The window start location of the plugin
        /// </summary>
        public Point WindowLocation
        {
            get => m_guiSettings.WindowLocation;
            set => m_guiSettings.WindowLocation = value;
        }

        /// <summary>
        /// Gets/Sets The window state of the plugin, can be maximised, minimised or normal.
        /// </summary>
        public FormWindowState WindowState
        {
            get => m_guiSettings.WindowState;
            set => m_guiSettings.WindowState = value;
        }

        #region IFirmwareUploadSettings

        public override int MaxConcurrentUploads
        {
            get =>
                m_userSettings.MaxConcurrentUploads;

            set => m_userSettings.MaxConcurrentUploads = value;
        }

        public override bool UseSecureConnection
        {
            // The public name differs from the stored field name UserSecureConnection, which is
            // the element name in the XML file.
            get => m_userSettings.UserSecureConnection;
            set => m_userSettings.UserSecureConnection = value;
        }

        public override List<string> Identities
        {
            get => m_userSettings.Identities;
            set => m_userSettings.Identities = value;
        }

        public override string SelectedIdentityUI
        {
            // Unlike SelectedIdentity, this returns the stored value unchanged for display.
            get => m_userSettings.SelectedIdentity;
            set => m_userSettings.SelectedIdentity = value;
        }

        public override string SelectedIdentity
        {
            get
            {
                // Only an exact match to the external default is mapped to the internal form;
                // other identities pass through as stored.
                string selectedIdentity = m_userSettings.SelectedIdentity;
                // We do not want to expose the external "/1" suffix
                // in order to remove it, the "=" from the base64 matching is removed as well.
                if (!string.IsNullOrEmpty(selectedIdentity) && selectedIdentity.Equals(UserSettings.DEFAULT_PSK_ID_EXTERNAL))
                {
                    selectedIdentity = UserSettings.DEFAULT_PSK_ID_INTERNAL;
                }
                return selectedIdentity;
            }
        }

        /// <summary>
        /// Gets/Sets The widths for each column of the device list
        /// </summary>
        public int[] ColumnWidths
        {
            get => m_guiSettings.ColumnWidths;
            set => m_guiSettings.ColumnWidths = value;
        }

        /// <summary>
        /// Gets/Sets what columns of the device list should be visible
        /// </summary>
        public bool[] ColumnsVisible
        {
            get => m_guiSettings.ColumnsVisible;
            set => m_guiSettings.ColumnsVisible = value;
        }

        /// <summary>
        /// Gets/Sets the selected network interface
        /// </summary>
        public override int NetworkInterfaceIndex
        {
            get => m_userSettings.NetworkInterfaceIndex;
            set => m_userSettings.NetworkInterfaceIndex = value;
        }

        /// <summary>
        /// Gets/Sets the sorting column in the device list
        /// </summary>
        public int ColumnSort
        {
            get => m_guiSettings.ColumnSort;
            set => m_guiSettings.ColumnSort = value;
        }

        /// <summary>
        /// Gets/Sets the sorting order for the device list
        /// </summary>
        public SortOrder SortOrder
        {
            get => m_guiSettings.SortOrder;
            set => m_guiSettings.SortOrder = value;
        }

        /// <summary>
        /// Gets/Sets the size of the available firmware var form
        /// </summary>
        public Size AvailableFirmwareWindowSize
        {
            get => m_guiSettings.AvailableFirmwareWindowSize;
            set => m_guiSettings.AvailableFirmwareWindowSize = value;
        }

        /// <summary>
        /// Gets/Sets the location of the available firmware var form
        /// </summary>
        public Point AvailableFirmwareWindowLocation
        {
            get => m_guiSettings.AvailableFirmwareWindowLocation;
            set => m_guiSettings.AvailableFirmwareWindowLocation = value;
        }

        /// <summary>
        /// Gets/Sets the width of the columns in the available firmware var list
        /// </summary>
        public int[] AvailableFirmwareColumnWidths
        {
            get => m_guiSettings.AvailableFirmwareColumnWidths;
            set => m_guiSettings.AvailableFirmwareColumnWidths = value;
        }

        /// <summary>
        /// Gets/Sets the column sort index for the available firmware var list
        /// </summary>
        public int AvailableFirmwareColumnSort
        {
            get => m_guiSettings.AvailableFirmwareColumnSort;
            set => m_guiSettings.AvailableFirmwareColumnSort = value;
        }

        /// <summary>
        /// Gets/Sets The sort order for available firmware var list
        /// </summary>
        public SortOrder AvailableFirmwareSortOrder
        {
            get => m_guiSettings.AvailableFirmwareSortOrder;
            set => m_guiSettings.AvailableFirmwareSortOrder = value;
        }

        /// <summary>
        /// Gets/Sets the size of the selected firmware var form
        /// </summary>
        public Size SelectFirmwareWindowSize
        {
            get => m_guiSettings.SelectFirmwareWindowSize;
            set => m_guiSettings.SelectFirmwareWindowSize = value;
        }

        /// <summary>
        /// Gets/Sets the location of the selected firmware var form
        /// </summary>
        public Point SelectFirmwareWindowLocation
        {
            get => m_guiSettings.SelectFirmwareWindowLocation;
            set => m_guiSettings.SelectFirmwareWindowLocation = value;
        }

        /// <summary>
        /// Gets/Sets the width of the columns in the selected firmware var list
        /// </summary>
        public int[] SelectFirmwareColumnWidths
        {
            get => m_guiSettings.SelectFirmwareColumnWidths;
            set => m_guiSettings.SelectFirmwareColumnWidths = value;
        }

        /// <summary>
        /// Gets/Sets the column sort index for the selected firmware var list
        /// </summary>
        public int SelectFirmwareColumnSort
        {
            get => m_guiSettings.SelectFirmwareColumnSort;
            set => m_guiSettings.SelectFirmwareColumnSort = value;
        }

        /// <summary>
        /// Gets/Sets the sort order for the selected firmware var list
        /// </summary>
        public SortOrder SelectFirmwareSortOrder
        {
            get => m_guiSettings.SelectFirmwareSortOrder;
            set => m_guiSettings.SelectFirmwareSortOrder = value;
        }

        #endregion IFirmwareUploadSettings

        #endregion

        #region Function

        /// <summary>
        /// Loads userSettings from the file system
        /// </summary>
        public override void Load()
        {
            // Base settings load first; the two reads below then replace the GUI and user objects
            // only if a file deserializes.
            base.Load();

            //try read user gui config file; if it doesn't exist or is broken, the defaults are kept
            IsolatedStorageFile isoFile = null;
            IsolatedStorageFileStream fs = null;

            try
            {
                // Store is per user and per assembly, so a renamed or re-signed assembly starts
                // again from the defaults.
                isoFile = IsolatedStorageFile.GetUserStoreForAssembly();
                fs = new IsolatedStorageFileStream(m_settingsFilename, FileMode.Open, FileAccess.Read, isoFile);
                XmlSerializer xs = new XmlSerializer(typeof(GuiSettings));
                // A malformed file makes Deserialize throw InvalidOperationException, which is
                // caught, so the defaults stay.
                m_guiSettings = (GuiSettings)xs.Deserialize(fs);
            }
            catch (FileNotFoundException)
            {
            }
            catch (SecurityException)
            {
            }
            catch (IsolatedStorageException)
            {
            }
            catch (InvalidOperationException)
            {
                //We want to silently ignore this and use the defaults if this happens.
            }
            finally
            {
                if (fs != null)
                    fs.Close();

                if (isoFile != null)
                    isoFile.Close();
            }

            //try read user config file; if it doesn't exist or is broken, the defaults are kept
            FileStream fileStream = null;
            try
            {
                // A missing user data folder throws DirectoryNotFoundException and leaves the
                // default user settings in place.
                fileStream = new FileStream(Path.Combine(GuiConstants.UserDataFolder, m_settingsFilename), FileMode.Open, FileAccess.Read);
                XmlSerializer xs = new XmlSerializer(typeof(UserSettings));
                // XmlSerializer leaves properties absent from an older file at their constructor
                // defaults.
                m_userSettings = (UserSettings)xs.Deserialize(fileStream);

                //Make sure the Image folder specified in the previous default location (Program Files) is not used.
                //This would happen  if we did not delete the settings file in the 5.2.0 package due to users 
                //changing settings, thus not being able to write a new file.
                if (m_userSettings != null && !String.IsNullOrEmpty(m_userSettings.ImageFolder) && m_userSettings.ImageFolder.StartsWith(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), StringComparison.OrdinalIgnoreCase))
                {
                    // A fresh instance supplies the current default image folder instead of the
                    // Program Files path.
                    m_userSettings.ImageFolder = new UserSettings().ImageFolder;
                }
            }
            catch (FileNotFoundException)
            {
            }
            catch (DirectoryNotFoundException)
            {
            }
            catch (PathTooLongException)
            {
            }
            catch (ArgumentException)
            {
            }
            catch (InvalidOperationException)
            {
            }
            catch (SecurityException)
            {
            }
            catch (UnauthorizedAccessException)
            {
            }
            catch (IOException)
            {
            }
            finally
            {
                if (fileStream != null)
                    fileStream.Close();
            }
        }

        /// <summary>
        /// First store the settings to the default storage folder, in case nothing is defined in the adapters local app.config.
        /// Also stores the settings to the user data folder, if that exists. i.e. if it's defined in the local app.config for the adapter.
        /// </summary>
        public override void Store()
        {
            // The GUI file is written only when m_userSettings is non-null, though it holds only
            // GUI layout.
            base.Store();

            if (m_userSettings != null)
            {
                IsolatedStorageFile isoFile = null;
                IsolatedStorageFileStream fs = null;
                try
                {
                    isoFile = IsolatedStorageFile.GetUserStoreForAssembly();
                    // FileMode.Create truncates the old file, so a serializer failure mid-write
                    // can leave it partial; Load then falls back to defaults.
                    fs = new IsolatedStorageFileStream(m_settingsFilename, FileMode.Create, FileAccess.Write, isoFile);

                    XmlSerializer xs = new XmlSerializer(typeof(GuiSettings));
                    xs.Serialize(fs, m_guiSettings);
                }
                catch (SecurityException)
                {
                }
                catch (IsolatedStorageException)
                {
                }
                finally
                {
                    if (fs != null)
                        fs.Close();

                    if (isoFile != null)
                        isoFile.Close();
                }

                //And then to the User data folder if exists.
                FileStream fileStream = null;                
                try
                {
                    // Errors here are swallowed, so a failed write leaves no sign to the user and
                    // the old file may be truncated.
                    fileStream = new FileStream(Path.Combine(GuiConstants.UserDataFolder, m_settingsFilename), FileMode.Create, FileAccess.Write);
                    XmlSerializer xs = new XmlSerializer(typeof(UserSettings));
                    xs.Serialize(fileStream, m_userSettings);
                }
                catch (DirectoryNotFoundException)
                {
                }
                catch (PathTooLongException)
                {
                }
                catch (ArgumentException)
                {
                }
                catch (SecurityException)
                {
                }
                catch (UnauthorizedAccessException)
                {
                }
                catch (IOException)
                {
                }
                finally
                {
                    if (fileStream != null)
                        fileStream.Close();
                }
            }
        }

        #endregion

        #region Members

        private const string FILENAME = "FirmwareUploadToolSettingsx{0}.xml";
        private string m_settingsFilename = String.Empty;
        /// <summary>
        /// Created up front so every property is usable before Load and after a failed load.
        /// </summary>
        private GuiSettings m_guiSettings = new GuiSettings();
        private UserSettings m_userSettings = new UserSettings();

        #endregion




    }
}
