/*
 * Lets the user pick a network adapter from IPv4 or IPv6 candidates keyed by interface index, in a
 * top-most dialog. The constructor stores both dictionaries, checks the IPv4 radio button when
 * IPv4 entries exist, fills the combo box from the checked family, then moves controls and resizes
 * the form to hide an empty hint or an unneeded family switch. Every refill resets the selection
 * to the first entry, so callers set UseIPv6 before SelectedIndex.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Ixdalin.Omneo.Gui
{
	/// <summary>
	/// Dialog for selecting the NIC
	/// </summary>
	internal class NICSelectionDialog : Form
	{
		private IContainer components;
		private Label lblUserHint;
		private Label lblNIC;
		private ComboBox cbAdapter;
		private Button btnOK;
		private RadioButton rbIPv4;
		private RadioButton rbIPv6;
		private Dictionary<int, InterfaceData> m_ipv4Data = new Dictionary<int, InterfaceData>();
		private Dictionary<int, InterfaceData> m_ipv6Data = new Dictionary<int, InterfaceData>();

		/// <summary>
		/// Dialog construction with default text / default settings
		/// </summary>
		public NICSelectionDialog()
		{
			InitializeComponent();
		}

		//////////////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Dialog construction with user-defined text and settings
		/// </summary>
		/// <param name="title">Text shown in the dialog header</param>
		/// <param name="userHint">User-defined hint string (maybe null)</param>
		/// <param name="ipv4Adapters">List of IPv4 interface(s). Default index is the first list entry (must not be null)</param>
		/// <param name="ipv6Adapters">List of IPv6 interface(s). Default index is the first list entry (must not be null)</param>
		public NICSelectionDialog( string title, string userHint, Dictionary<int, InterfaceData> ipv4Adapters, Dictionary<int, InterfaceData> ipv6Adapters )
		{
			bool bHasIPv4 = ( null != ipv4Adapters ) && ( 0 < ipv4Adapters.Count );
			bool bHasIPv6 = ( null != ipv6Adapters ) && ( 0 < ipv6Adapters.Count );

			// Assigned before InitializeComponent and the radio changes below, because checking
			// rbIPv6 raises CheckedChanged, which reads these dictionaries through
			// SetSelectedNICList.
			m_ipv4Data = ipv4Adapters;
			m_ipv6Data = ipv6Adapters;

			InitializeComponent();
			SuspendLayout();
			this.Text = title;

			if ( bHasIPv4 )
			{
				rbIPv4.Checked = true;
				rbIPv6.Checked = false;
			}
			else
			{
				rbIPv6.Checked = true;
				rbIPv4.Checked = false;
			}

			// Called directly since checking an already checked rbIPv4 raises no event, which
			// would leave the combo box unfilled.
			SetSelectedNICList();

			Point originalPoint = lblUserHint.Location;
			Point originalNICLocation = lblNIC.Location;
			// Taken before rbIPv4 is shifted below, so it holds the original radio-to-OK distance
			// used when the family switch is hidden.
			int nOriginalIPToOKDelta = btnOK.Location.Y - rbIPv4.Location.Y;

			// adjust the layout, as some parts are only displayed if available/wanted
			if ( String.IsNullOrEmpty( userHint ) )
			{
				lblUserHint.Visible = false;
				// Shifts up by the gap from hint to NIC label, e.g. hint at Y=12 and label at Y=60
				// moves label, combo box and radio buttons 48 pixels up and makes the form 48
				// pixels shorter.
				int delta = originalNICLocation.Y - originalPoint.Y;

				lblNIC.Location = new Point( originalNICLocation.X, originalNICLocation.Y - delta );
				cbAdapter.Location = new Point( cbAdapter.Location.X, cbAdapter.Location.Y - delta );
				rbIPv4.Location = new Point( rbIPv4.Location.X, rbIPv4.Location.Y - delta );
				rbIPv6.Location = new Point( rbIPv6.Location.X, rbIPv6.Location.Y - delta );
				this.Size = new System.Drawing.Size( this.Size.Width, this.Size.Height - delta );
			}
			else
			{
				Size originalLblUserHintSize = lblUserHint.Size;
				lblUserHint.Text = userHint;
				// Height change caused by the new text on the fixed-width label, e.g. 13 growing
				// to 39 gives 26, which moves the controls below down and grows the form by 26.
				int nDelta = lblUserHint.Size.Height - originalLblUserHintSize.Height;

				if ( 0 != nDelta )
				{
					lblNIC.Location = new Point( originalNICLocation.X, originalNICLocation.Y + nDelta );
					cbAdapter.Location = new Point( cbAdapter.Location.X, cbAdapter.Location.Y + nDelta );
					rbIPv4.Location = new Point( rbIPv4.Location.X, rbIPv4.Location.Y + nDelta );
					rbIPv6.Location = new Point( rbIPv6.Location.X, rbIPv6.Location.Y + nDelta );
					this.Size = new System.Drawing.Size( this.Size.Width, this.Size.Height + nDelta );
				}
			}

			// With only one family available the switch has no use, so both radio buttons are
			// hidden and the form loses their strip.
			if ( !bHasIPv4 || !bHasIPv6 )
			{
				this.rbIPv4.Visible = false;
				this.rbIPv6.Visible = false;
				this.Size = new System.Drawing.Size( this.Size.Width, this.Size.Height - nOriginalIPToOKDelta );
			}

			ResumeLayout( true );
		}

		//////////////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Get/Set the selected list entry index
		/// </summary>
		public int SelectedIndex
		{
			get
			{
				// SelectedValue is the InterfaceIndex of the chosen entry, the combo box's
				// ValueMember, not its list position.
				return (int)cbAdapter.SelectedValue;
			}
			set
			{
				cbAdapter.SelectedValue = value;
				// A value matching no entry leaves the combo box without a selection, so it falls
				// back to the first entry.
				if ( 0 > cbAdapter.SelectedIndex )
				{
					cbAdapter.SelectedIndex = 0;
				}
			}
		}

		//////////////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Get/Set selected current mode
		/// </summary>
		public bool UseIPv6
		{
			get
			{
				return rbIPv6.Checked;
			}
			set
			{
				rbIPv4.Checked = !value;
				rbIPv6.Checked = value;
				// Refilled directly because the assignments raise no event when the state is
				// unchanged.
				SetSelectedNICList();
			}
		}

		//////////////////////////////////////////////////////////////////////////////////////////
		private void OnIPVersionChanged( object sender, EventArgs e )
		{
			SetSelectedNICList();
		}

		//////////////////////////////////////////////////////////////////////////////////////////
		private void SetSelectedNICList()
		{
			// A new list of the chosen dictionary's values is bound, and position 0 selects its
			// first entry.
			cbAdapter.DataSource = rbIPv4.Checked ? new List<InterfaceData>( m_ipv4Data.Values ) : new List<InterfaceData>( m_ipv6Data.Values );
			cbAdapter.SelectedIndex = 0;
		}

		//////////////////////////////////////////////////////////////////////////////////////////
		protected override void Dispose( bool disposing )
		{
			if ( disposing && ( null != components ) )
			{
				components.Dispose();
			}

			base.Dispose( disposing );
		}

		//////////////////////////////////////////////////////////////////////////////////////////
		#region Windows Form Designer generated code

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager( typeof( NICSelectionDialog ) );
			this.lblUserHint = new System.Windows.Forms.Label();
			this.lblNIC = new System.Windows.Forms.Label();
			this.cbAdapter = new System.Windows.Forms.ComboBox();
			this.btnOK = new System.Windows.Forms.Button();
			this.rbIPv4 = new System.Windows.Forms.RadioButton();
			this.rbIPv6 = new System.Windows.Forms.RadioButton();
			this.SuspendLayout();
			//
			// lblUserHint
			//
			resources.ApplyResources( this.lblUserHint, "lblUserHint" );
			this.lblUserHint.MaximumSize = new System.Drawing.Size( 504, 0 );
			this.lblUserHint.MinimumSize = new System.Drawing.Size( 504, 0 );
			this.lblUserHint.Name = "lblUserHint";
			//
			// lblNIC
			//
			resources.ApplyResources( this.lblNIC, "lblNIC" );
			this.lblNIC.Name = "lblNIC";
			//
			// cbAdapter
			//
			resources.ApplyResources( this.cbAdapter, "cbAdapter" );
			this.cbAdapter.DisplayMember = "InterfaceName";
			this.cbAdapter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cbAdapter.FormattingEnabled = true;
			this.cbAdapter.Name = "cbAdapter";
			this.cbAdapter.ValueMember = "InterfaceIndex";
			//
			// btnOK
			//
			resources.ApplyResources( this.btnOK, "btnOK" );
			this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.btnOK.Name = "btnOK";
			this.btnOK.UseVisualStyleBackColor = true;
			//
			// rbIPv4
			//
			resources.ApplyResources( this.rbIPv4, "rbIPv4" );
			this.rbIPv4.Checked = true;
			this.rbIPv4.Name = "rbIPv4";
			this.rbIPv4.TabStop = true;
			this.rbIPv4.UseVisualStyleBackColor = true;
			this.rbIPv4.CheckedChanged += new System.EventHandler( this.OnIPVersionChanged );
			//
			// rbIPv6
			//
			resources.ApplyResources( this.rbIPv6, "rbIPv6" );
			this.rbIPv6.Name = "rbIPv6";
			this.rbIPv6.UseVisualStyleBackColor = true;
			this.rbIPv6.CheckedChanged += new System.EventHandler( this.OnIPVersionChanged );
			//
			// NICSelectionDialog
			//
			this.AcceptButton = this.btnOK;
			resources.ApplyResources( this, "$this" );
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ControlBox = false;
			this.Controls.Add( this.rbIPv6 );
			this.Controls.Add( this.rbIPv4 );
			this.Controls.Add( this.btnOK );
			this.Controls.Add( this.cbAdapter );
			this.Controls.Add( this.lblNIC );
			this.Controls.Add( this.lblUserHint );
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "NICSelectionDialog";
			this.ShowIcon = false;
			this.ShowInTaskbar = false;
			this.TopMost = true;
			this.ResumeLayout( false );
			this.PerformLayout();

		}
		#endregion
	}
}
