/*
 * Edits the upload tool's options through properties that read and write the dialog's controls
 * directly, so the caller sets them before ShowDialog and reads them back afterwards. The
 * secure-connection checkbox drives whether the key-management button and the identity list can be
 * used. Closing with OK is refused while the image folder text names a directory that does not
 * exist. The key-management button opens ManageSecurityKeysWindow on the current identity list and
 * applies its deletions, additions and changes to the PSK store of OcfHostInterface.Instance. It
 * then writes the resulting names back into Identities.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.IO;
using System.Management;
using System.Windows.Forms;

using Ixdalin.Omneo.Cryptography;
using Ixdalin.Omneo.FirmwareUploadTool.UI.Properties;

using Oca.HostInterface.Interfaces;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Dialogs
{
    /// <summary>
    /// Dialog for editing the application options.
    /// </summary>
    public partial class OptionsWindow : Form
    {
        /// <summary>
        /// Name under which the default identity is shown, and the separate name under which its
        /// PSK is stored; only the ChangedKeys pass of OnButtonManageKeysClick uses them, to
        /// redirect a change of the shown name to the stored one.
        /// </summary>
        private string  m_defaultIdentityExternal;
        private string  m_defaultIdentityInternal;

        /// <summary>
        /// Gets or sets the image folder.
        /// </summary>
        /// <value>The image folder.</value>
        public string ImageFolder
        {
            get { return m_tbImageFolder.Text; }
            set { m_tbImageFolder.Text = value; }
        }

        /// <summary>
        /// Gets or sets a value indicating whether sub dirs are being searched for image files.
        /// </summary>
        /// <value>
        ///     <c>true</c> if sub directories are searched; otherwise, <c>false</c>.
        /// </value>
        public bool IncludeImageSubDirs
        {
            get { return m_cbImageSubFolders.Checked; }
            set { m_cbImageSubFolders.Checked = value; }
        }

        /// <summary>
        /// Gets or sets the maximum concurrent uploads.
        /// </summary>
        public int MaxConcurrentUploads
        {
            get { return (int)m_numMaxUploads.Value; }
            // NumericUpDown rejects values outside its Minimum..Maximum range (1 to 65536 in the
            // designer) with ArgumentOutOfRangeException, so callers must pass a value in that
            // range.
            set { m_numMaxUploads.Value = value; }
        }

        /// <summary>
        /// Gets or sets a value indicating whether to use secure connection or not.
        /// </summary>
        public bool UseSecureConnection
        {
            get { return m_cbUseSecureConnection.Checked; }
            set
            {
                // Enabled is left to OnSecureConnectionCheckedChanged, which runs only when
                // Checked actually changes; assigning the value it already has only refreshes the
                // two TabStop flags below.
                m_cbUseSecureConnection.Checked = value;
                m_btnManageKeys.TabStop = m_cbUseSecureConnection.Checked;
                m_cbSelectedIdentity.TabStop = m_cbUseSecureConnection.Checked;
            }
        }


        /// <summary>
        /// Gets the identities.
        /// </summary>
        public ReadOnlyCollection<string> Identities
        {
            get
            {
                // Builds a snapshot copy of the combo items as strings, so later edits to the
                // combo box do not show up in a collection returned earlier.
                List<string> identities = new List<string>();
                foreach (var i in m_cbSelectedIdentity.Items)
                {
                    identities.Add(i.ToString());
                }
                return new ReadOnlyCollection<string>(identities);
            }
            set
            {
                // Replaces all items and selects the first one when the new list is not empty; an
                // empty list leaves no selection at all.
                m_cbSelectedIdentity.Items.Clear();
                foreach (var i in value)
                {
                    m_cbSelectedIdentity.Items.Add(i);
                }
                if (m_cbSelectedIdentity.Items.Count > 0)
                {
                    m_cbSelectedIdentity.SelectedIndex = 0;
                }
            }
        }


        /// <summary>
        /// Gets or sets the selected identity.
        /// </summary>
        public string SelectedIdentity
        {
            // SelectedItem is null while the list is empty, so this getter needs at least one
            // identity to have been loaded.
            get { return m_cbSelectedIdentity.SelectedItem.ToString(); }
            set
            {
                // Contains compares with Equals, so only an exact name match is selected; an
                // unknown name falls back to the first item, and with no items the selection is
                // left unchanged.
                if (m_cbSelectedIdentity.Items.Contains(value))
                {
                    m_cbSelectedIdentity.SelectedItem = value;
                }
                else
                {
                    if (m_cbSelectedIdentity.Items.Count > 0)
                    {
                        m_cbSelectedIdentity.SelectedIndex = 0;
                    }
                }
            }
        }


        /// <summary>
        /// Initializes a new instance of the <see cref="OptionsWindow"/> class.
        /// </summary>
        /// <param name="defaultIdentityExternal">The default identity.</param>
        /// <param name="defaultIdentityInternal">The default identity internal.</param>
        public OptionsWindow(string defaultIdentityExternal, string defaultIdentityInternal)
        {
            InitializeComponent();
            m_defaultIdentityExternal = defaultIdentityExternal;
            m_defaultIdentityInternal = defaultIdentityInternal;
        }

        /// <summary>
        /// Update the image folder text on button-click.
        /// </summary>
        private void OnChangeImageFolderClicked(object sender, EventArgs e)
        {
            // The using block disposes the browser dialog on every path; the current text is used
            // as the starting folder only when it is non-empty, and cancelling keeps the old text.
            using (FolderBrowserDialog browserDialog = new FolderBrowserDialog())
            {
                if (!string.IsNullOrEmpty(m_tbImageFolder.Text))
                {
                    browserDialog.SelectedPath = m_tbImageFolder.Text;
                }

                if (DialogResult.OK == browserDialog.ShowDialog())
                {
                    m_tbImageFolder.Text = browserDialog.SelectedPath;
                }
            }
        }


        /// <summary>
        /// Wired to CheckedChanged in the designer; keeps Enabled and TabStop of the key button and
        /// the identity list in step with the checkbox.
        /// </summary>
        private void OnSecureConnectionCheckedChanged(object sender, EventArgs e)
        {
            m_btnManageKeys.Enabled = m_cbUseSecureConnection.Checked;
            m_btnManageKeys.TabStop = m_cbUseSecureConnection.Checked;
            m_cbSelectedIdentity.Enabled = m_cbUseSecureConnection.Checked;
            m_cbSelectedIdentity.TabStop = m_cbUseSecureConnection.Checked;
        }

        private void OptionsWindow_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Only an OK close is checked; Cancel or Escape closes without validation. An empty
            // folder is accepted, while a non-existent one shows a warning and sets e.Cancel, so
            // the dialog stays open for correction.
            if (this.DialogResult == DialogResult.OK)
            {
                if (!string.IsNullOrEmpty(m_tbImageFolder.Text))
                {
                    if (!Directory.Exists(m_tbImageFolder.Text))
                    {
                        ShowWarning(Resources.DirectoryNotExists, m_tbImageFolder.Text);
                        e.Cancel = true;
                        return;
                    }
                }
            }
        }

        private void OnButtonManageKeysClick(object sender, EventArgs e)
        {
            // Working copy of the names; after the dialog, deletions, additions and changes are
            // applied to it in that order before it replaces Identities.
            List<string> idList = new List<string>(Identities);
            ManageSecurityKeysWindow manager = new ManageSecurityKeysWindow(new ReadOnlyCollection<string>(idList));
            if (DialogResult.OK == manager.ShowDialog())
            {
                byte[] psk;
                // A deleted name that has no stored PSK is simply dropped from the list; if
                // removal of an existing PSK fails, the name stays listed and a warning is logged.
                foreach (string name in manager.DeletedKeys)
                {
                    psk = OcfHostInterface.Instance.GetPsk(name);
                    if (psk != null)
                    {
                        if (OcfHostInterface.Instance.RemovePsk(name, OcfHostInterface.Instance.GetPsk(name)))
                        {
                            idList.Remove(name);
                        }
                        else
                        {
                            OcfHostInterface.LogWarning("Failed to remove PSK for identity {0}", name);
                        }
                    }
                    else
                    {
                        idList.Remove(name);
                    }
                }

                byte[] newPsk;
                // Each added passphrase is turned into a PSK of OcfHostInterface.MaximumPskLength
                // bytes. A name that is already listed has its old PSK removed and its entry
                // dropped first, so if AddPsk then fails, continue skips the re-add. Example:
                // adding "svc" while "svc" is listed, with AddPsk failing, leaves "svc" out of the
                // list.
                foreach (var item in manager.AddedKeys)
                {
                    newPsk =
                        CryptoUtilities.DerivePskFromPassword(item.Value, OcfHostInterface.MaximumPskLength);
                    if (idList.Contains(item.Key))
                    {
                        // before replacing an identity, delete the old one.
                        byte[]old = OcfHostInterface.Instance.GetPsk(item.Key);
                        if (old != null)
                        {
                            if (!OcfHostInterface.Instance.RemovePsk(item.Key,
                                                                     OcfHostInterface.Instance.GetPsk(item.Key)))
                            {
                                OcfHostInterface.LogWarning("Failed to remove PSK for identity {0}", item.Key);
                            }
                        }
                        idList.Remove(item.Key);
                    }
                    if (!OcfHostInterface.Instance.AddPsk(item.Key, newPsk))
                    {
                        OcfHostInterface.LogWarning("Failed to add PSK for identity {0}", item.Key);
                        continue;
                    }
                    idList.Add(item.Key);
                }

                byte[] oldPsk;
                byte[] changedPsk;
                // Changed keys replace the stored PSK without touching the name list. A change to
                // the shown default name is applied under the internal name instead. A missing old
                // PSK is only logged, and the new PSK is still added.
                foreach (var item in manager.ChangedKeys)
                {
                    if (item.Key.Equals(m_defaultIdentityExternal))
                    {
                        oldPsk =
                            OcfHostInterface.Instance.GetPsk(m_defaultIdentityInternal);
                        if (oldPsk != null)
                        {
                            if (!OcfHostInterface.Instance.RemovePsk(m_defaultIdentityInternal,
                                oldPsk))
                            {
                                OcfHostInterface.LogWarning("Failed to remove PSK for identity {0}",
                                m_defaultIdentityInternal);
                            }
                        }
                        else
                        {
                            OcfHostInterface.LogWarning("Failed to get PSK for identity {0} ({1})",
                                m_defaultIdentityExternal, m_defaultIdentityInternal);
                        }

                        changedPsk =
                            CryptoUtilities.DerivePskFromPassword(item.Value, OcfHostInterface.MaximumPskLength);

                        if (!OcfHostInterface.Instance.AddPsk(m_defaultIdentityInternal, changedPsk))
                        {
                            OcfHostInterface.LogWarning("Failed to add PSK for identity {0} ({1})",
                                m_defaultIdentityExternal, m_defaultIdentityInternal);
                        }

                    }
                    else
                    {
                        oldPsk =
                            OcfHostInterface.Instance.GetPsk(item.Key);
                        if (oldPsk != null)
                        {
                            if (!OcfHostInterface.Instance.RemovePsk(item.Key,
                                oldPsk))
                            {
                                OcfHostInterface.LogWarning("Failed to remove PSK for identity {0}",
                                item.Key);
                            }
                        }
                        else
                        {
                            OcfHostInterface.LogWarning("Failed to get PSK for identity {0}", item.Key);
                        }

                        changedPsk =
                            CryptoUtilities.DerivePskFromPassword(item.Value, OcfHostInterface.MaximumPskLength);
                            
                        if (!OcfHostInterface.Instance.AddPsk(item.Key, changedPsk))
                        {
                            OcfHostInterface.LogWarning("Failed to add PSK for identity {0}", item.Key);
                        }
                    }
                }
                // Assigning through the property refills the combo box and selects its first
                // entry, so the earlier selection is not kept.
                Identities = new ReadOnlyCollection<string>(idList);
            }

            // Runs whether or not the manager was confirmed.
            manager.Dispose();
        }

        /// <summary>
        /// Determines whether the folder is located on a network drive.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")]
        private static bool IsFolderOnNetworkDrive(string folder)
        {
            bool isNetDrive = false;

            // A path starting with two backslashes (a UNC path such as \\server\share) counts as
            // network without a WMI query.
            if (folder.StartsWith("\\\\", StringComparison.Ordinal))
            {
                isNetDrive = true;
            }
            else
            {
                // For a path such as Z:\firmware the first segment "Z:" is the drive name; single
                // quotes are escaped so the name fits inside the quoted WQL literal.
                string[] folderParts = folder.Split('\\');
                if (folderParts.Length > 0)
                {
                    String drive = folderParts[0].Replace("'", "\\'");

                    // Win32_LogicalDisk reports DriveType 4 for network drives, so any row
                    // returned means the drive is networked. A relative path like fw\img yields
                    // "fw", which matches no disk and gives false.
                    String drivetypequery = String.Format(CultureInfo.InvariantCulture, 
                                                          "select drivetype from win32_logicaldisk " +
                                                          "where drivetype=4 and name='{0}'", drive);
                    // An ArgumentException from building or running the query leaves the result
                    // false.
                    try
                    {
                        SelectQuery query = new SelectQuery(drivetypequery);
                        ManagementObjectSearcher searcher = new ManagementObjectSearcher(query);
                        isNetDrive = searcher.Get().Count > 0;
                    }
                    catch (ArgumentException)
                    {
                        // fail through
                    }
                }
            }

            return isNetDrive;
        }

        /// <summary>
        /// Show a warning message to the user.
        /// </summary>
        private void ShowWarning(string message, params object[] args)
        {
            // The message is a format string taking the arguments, formatted with the current
            // culture, for example the missing folder path; the form's title is used as the
            // caption.
            MessageBox.Show(string.Format(CultureInfo.CurrentCulture, message, args),
                this.Text,
                MessageBoxButtons.OK,
                MessageBoxIcon.Exclamation,
                MessageBoxDefaultButton.Button1,
                0);
        }
    }
}
