using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Windows.Forms;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Dialogs
{
    public partial class PSKEditWindow : Form
    {
        /// <summary>
        /// Gets the PSK identity.
        /// </summary>
        /// <value>The identity.</value>
        public string Identity
        {
            get { return m_tbName.Text; }
        }

        /// <summary>
        /// Gets the PSK passphrase.
        /// </summary>
        /// <value>The passphrase.</value>
        public string Passphrase
        {
            get { return m_tbPassword.Text; }
        }

        /// <summary>
        /// Empty by default, so the duplicate-name check never blocks OK in the constructors that
        /// do not pass a list.
        /// </summary>
        private ReadOnlyCollection<string> m_identityNames = new ReadOnlyCollection<string>(new List<string>());

        #region Constructors

        /// <summary>Constructs an instance of the PSKEditWindow class with
        /// empty overridable fields</summary>
        public PSKEditWindow()
        {
            InitializeComponent();
        }

        /// <summary>Constructs an instance of the PSKEditWindow class that
        /// allows user to edit an existing PSK identity. The identity overridable
        /// field is disabled. Only the passpharse can be edited.
        /// 
        /// </summary>
        /// <param name="identityName">The name of the identity that will be
        /// edited.</param>
        public PSKEditWindow(string identityName)
        {
            InitializeComponent();
            m_tbName.Text = identityName;
            // The name is fixed, and because the name list stays empty, the existing name does not
            // count as a duplicate.
            m_tbName.Enabled = false;
            // Sets the initial OK state before any typing; with an empty passphrase, OK starts
            // disabled.
            EnableDisableOK(null, EventArgs.Empty);
        }

        /// <summary>Constructs an instance of the PSKEditWindow class that
        /// allows user to add a new PSK identity. Overridable fields are reset to
        /// blank like defaultconstructed object. The identity is available for
        /// input. 
        /// 
        /// </summary>
        /// <param name="identityNames">The names of the identities that already exist.</param>
        public PSKEditWindow(ReadOnlyCollection<string> identityNames)
        {
            InitializeComponent();
            // The check uses exact, case-sensitive matching, so "Dev" is not blocked by "dev".
            m_identityNames = identityNames;
            EnableDisableOK(null, EventArgs.Empty);
        } 
        #endregion

        /// <summary>
        /// Runs on every text change of the name, passphrase and confirm fields.
        /// </summary>
        private void EnableDisableOK(object sender, EventArgs e)
        {
            if (!string.IsNullOrEmpty(m_tbPassword.Text))
            {
                // Red only while a passphrase is entered and the confirmation differs, e.g. "abc"
                // against "ab".
                if (!m_tbPassword.Text.Equals(m_tbConfirmPW.Text))
                {
                    m_tbConfirmPW.BackColor = Color.Red;
                }
                else
                {
                    m_tbConfirmPW.BackColor = Color.White;
                }
            }
            else
            {
                m_tbConfirmPW.BackColor = Color.White;
            }
            // OK is enabled only when all three fields are filled, the name is new, and both
            // passphrases match exactly.
            m_btnOK.Enabled = !string.IsNullOrEmpty(m_tbName.Text) && !string.IsNullOrEmpty(m_tbPassword.Text) &&
                              !string.IsNullOrEmpty(m_tbConfirmPW.Text) && !m_identityNames.Contains(m_tbName.Text) &&
                              m_tbPassword.Text.Equals(m_tbConfirmPW.Text);

        }
    }
}
