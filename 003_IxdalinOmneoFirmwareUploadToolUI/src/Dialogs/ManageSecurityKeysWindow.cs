/*
 * Shows the existing pre-shared key identities in a list and records each add, edit and delete as
 * a pending change in three collections, without touching any key store itself. Add and Edit open
 * a PSKEditWindow, while Delete first asks for confirmation. Keys added in this session are
 * handled specially: editing one updates its pending passphrase, and deleting one simply drops it.
 * The caller reads DeletedKeys, AddedKeys and ChangedKeys after the dialog closes. Closing any way
 * other than OK with pending entries asks for confirmation first.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Windows.Forms;

using Ixdalin.Omneo.FirmwareUploadTool.UI.Properties;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Dialogs
{
    /// <summary>
    /// Lists the pre-shared key identities and lets the user add, change and delete keys with the
    /// <see cref="PSKEditWindow"/>. Nothing is stored here: the caller applies DeletedKeys, AddedKeys and
    /// ChangedKeys (identity to passphrase) after OK.
    /// </summary>
    public class ManageSecurityKeysWindow : Form
    {
        private readonly ListBox m_lbIdentities;
        private readonly Button m_btnEdit;
        private readonly Button m_btnDelete;
        private readonly List<string> m_deletedKeys = new List<string>();
        private readonly Dictionary<string, string> m_addedKeys = new Dictionary<string, string>();
        /// <summary>
        /// Both dictionaries map an identity to its passphrase. An identity added in this session
        /// is never moved into m_changedKeys when it is edited, so the caller sees it only as an
        /// addition.
        /// </summary>
        private readonly Dictionary<string, string> m_changedKeys = new Dictionary<string, string>();

        public ManageSecurityKeysWindow(ReadOnlyCollection<string> identities)
        {
            Text = "Manage security keys";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            ClientSize = new Size(400, 250);

            m_lbIdentities = new ListBox { Bounds = new Rectangle(12, 12, 280, 226) };
            foreach (string identity in identities)
            {
                m_lbIdentities.Items.Add(identity);
            }
            // Edit and Delete need a selected identity, so their enabled state follows every
            // change of selection.
            m_lbIdentities.SelectedIndexChanged += (s, e) => UpdateButtons();

            Button add = new Button { Text = "Add...", Bounds = new Rectangle(305, 12, 83, 23) };
            m_btnEdit = new Button { Text = "Edit...", Bounds = new Rectangle(305, 41, 83, 23) };
            m_btnDelete = new Button { Text = "Delete", Bounds = new Rectangle(305, 70, 83, 23) };
            Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Bounds = new Rectangle(305, 186, 83, 23) };
            Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Bounds = new Rectangle(305, 215, 83, 23) };
            add.Click += OnAddClicked;
            m_btnEdit.Click += OnEditClicked;
            m_btnDelete.Click += OnDeleteClicked;
            Controls.AddRange(new Control[] { m_lbIdentities, add, m_btnEdit, m_btnDelete, ok, cancel });
            AcceptButton = ok;
            CancelButton = cancel;
            FormClosing += OnFormClosing;
            // No item is selected yet, so this call disables Edit and Delete until the user picks
            // one.
            UpdateButtons();
        }

        /// <summary>Identities whose keys are to be removed.</summary>
        public ReadOnlyCollection<string> DeletedKeys
        {
            get { return m_deletedKeys.AsReadOnly(); }
        }

        /// <summary>New identities with their passphrases.</summary>
        public IDictionary<string, string> AddedKeys
        {
            // The live dictionary is returned rather than a copy, so a caller that changes it
            // changes this dialog's pending state.
            get { return m_addedKeys; }
        }

        /// <summary>Existing identities with their new passphrases.</summary>
        public IDictionary<string, string> ChangedKeys
        {
            get { return m_changedKeys; }
        }

        private string SelectedIdentity
        {
            get { return m_lbIdentities.SelectedItem as string; }
        }

        private void UpdateButtons()
        {
            m_btnEdit.Enabled = SelectedIdentity != null;
            m_btnDelete.Enabled = SelectedIdentity != null;
        }

        private void OnAddClicked(object sender, EventArgs e)
        {
            // The current list, including identities added but not yet saved and excluding deleted
            // ones, is handed to the editor as the existing names.
            List<string> names = new List<string>();
            foreach (string name in m_lbIdentities.Items)
            {
                names.Add(name);
            }

            using (PSKEditWindow edit = new PSKEditWindow(names.AsReadOnly()))
            {
                if (DialogResult.OK == edit.ShowDialog(this))
                {
                    // The indexer assignment overwrites any earlier pending passphrase stored
                    // under the same identity instead of throwing.
                    m_addedKeys[edit.Identity] = edit.Passphrase;
                    m_lbIdentities.Items.Add(edit.Identity);
                }
            }
        }

        private void OnEditClicked(object sender, EventArgs e)
        {
            string identity = SelectedIdentity;
            using (PSKEditWindow edit = new PSKEditWindow(identity))
            {
                if (DialogResult.OK == edit.ShowDialog(this))
                {
                    // For example, if "A" was added and is then edited, only m_addedKeys["A"]
                    // changes, and "A" never appears in ChangedKeys.
                    if (m_addedKeys.ContainsKey(identity))
                    {
                        m_addedKeys[identity] = edit.Passphrase;
                    }
                    else
                    {
                        m_changedKeys[identity] = edit.Passphrase;
                    }
                }
            }
        }

        private void OnDeleteClicked(object sender, EventArgs e)
        {
            string identity = SelectedIdentity;
            // Button2 makes No the default answer, so pressing Enter does not delete.
            if (DialogResult.Yes == MessageBox.Show(this, Resources.ConfirmKeyDeletion, Resources.Confirm, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2))
            {
                // Remove returns true only for an identity added in this session; that entry is
                // discarded and no deletion is recorded. Otherwise any pending change is dropped
                // and the identity is queued for deletion.
                if (!m_addedKeys.Remove(identity))
                {
                    m_changedKeys.Remove(identity);
                    m_deletedKeys.Add(identity);
                }
                m_lbIdentities.Items.Remove(identity);
                UpdateButtons();
            }
        }

        /// <summary>
        /// Cancelling with pending changes asks first.
        /// </summary>
        private void OnFormClosing(object sender, FormClosingEventArgs e)
        {
            // Pending work of any kind counts, including a deletion of an identity that was never
            // re-added.
            bool changed = m_deletedKeys.Count + m_addedKeys.Count + m_changedKeys.Count > 0;
            if (DialogResult != DialogResult.OK && changed &&
                DialogResult.No == MessageBox.Show(this, Resources.ConfirmPSKEditCancel, Resources.Confirm, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2))
            {
                // Answering No cancels the close and keeps the dialog open with its pending
                // changes intact.
                e.Cancel = true;
            }
        }
    }
}
