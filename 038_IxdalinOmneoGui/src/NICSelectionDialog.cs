using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Ixdalin.Omneo.Gui
{
	internal class NICSelectionDialog : Form
	{
		/// <summary>
		/// A component container that is requied by the UI
		/// designer tool in Visual Studio.
		/// </summary>
		private IContainer components;
		private Label lblUserHint;
		private Label lblNIC;
		private ComboBox cbAdapter;
		private Button btnOK;
		private Dictionary<int, InterfaceData> m_ipv4Data = new Dictionary<int,InterfaceData>();
		private Dictionary<int, InterfaceData> m_ipv6Data = new Dictionary<int,InterfaceData>();
		private RadioButton rbIPv4;
		private RadioButton rbIPv6;

		/// <summary>
		/// Used by the UI designer tool in Visual Studio.
		/// </summary>
		public NICSelectionDialog()
		{
			InitializeComponent();
		}

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="title">Title for the dialog</param>
		/// <param name="userHint">Hint to display above the drop-down</param>
		/// <param name="ipv4Adapters">Information about available IPv4 NICs</param>
		/// <param name="ipv6Adapters">Information about available IPv6 NICs</param>
		public NICSelectionDialog(
			string title,
			string userHint,
			Dictionary<int, InterfaceData> ipv4Adapters,
			Dictionary<int, InterfaceData> ipv6Adapters )
		{
			// A null or empty map counts as no adapters of that family.
			bool hasIPv4 = ((null != ipv4Adapters) && (0 < ipv4Adapters.Count));
			bool hasIPv6 = ((null != ipv6Adapters) && (0 < ipv6Adapters.Count));

			// Save the NIC lists
			m_ipv4Data = ipv4Adapters;
			m_ipv6Data = ipv6Adapters;

			InitializeComponent();

			SuspendLayout();
			Text = title;

			// Check the correct radio button
			if ( hasIPv4 )
			{
				// IPv4 is preferred when both families have adapters.
				rbIPv4.Checked = true;
				rbIPv6.Checked = false;
			}
			else
			{
				rbIPv6.Checked = true;
				rbIPv4.Checked = false;
			}

			// Update the NIC drop-down list
			SetSelectedNICList();

			// Move the UI elements around as required
			Point lblUserHintLoc = lblUserHint.Location;
			Point lblNICLoc = lblNIC.Location;
			// Measured before any controls move. This is the height dropped when the radio buttons
			// are hidden.
			int radioDelta = btnOK.Location.Y - rbIPv4.Location.Y;
			if ( string.IsNullOrEmpty( userHint ) )
			{
				lblUserHint.Visible = false;

				// Savage the User Hint label and shift the rest up
				// Also, shrink the dialog
				int labelDelta = lblNICLoc.Y - lblUserHintLoc.Y;
				// Everything below the hint moves up by the gap between the two labels. For
				// example, with the hint at Y=10 and the NIC label at Y=40, controls rise 30 and
				// the dialog shrinks 30.
				lblNIC.Location = new Point( lblNICLoc.X, lblNICLoc.Y - labelDelta );
				cbAdapter.Location = new Point( cbAdapter.Location.X, cbAdapter.Location.Y - labelDelta );
				rbIPv4.Location = new Point( rbIPv4.Location.X, rbIPv4.Location.Y - labelDelta );
				rbIPv6.Location = new Point( rbIPv6.Location.X, rbIPv6.Location.Y - labelDelta );
				Size = new System.Drawing.Size( Size.Width, Size.Height - labelDelta );
			}
			else
			{
				// Save the initial label size
				System.Drawing.Size initLabelSize = lblUserHint.Size;

				// Update the label text and get the updated label size
				lblUserHint.Text = userHint;
				// The label's width is fixed at 504 with no height limit, so a long hint wraps and
				// grows only downward. For example, growing from 13 to 39 pushes the controls
				// below it down 26.
				System.Drawing.Size updatedLabelSize = lblUserHint.Size;

				// Shift the controls accordingly
				int heightDiff = updatedLabelSize.Height - initLabelSize.Height;

				if ( 0 != heightDiff )
				{
					lblNIC.Location = new Point( lblNICLoc.X, lblNICLoc.Y + heightDiff );
					cbAdapter.Location = new Point( cbAdapter.Location.X, cbAdapter.Location.Y + heightDiff );
					rbIPv4.Location = new Point( rbIPv4.Location.X, rbIPv4.Location.Y + heightDiff );
					rbIPv6.Location = new Point( rbIPv6.Location.X, rbIPv6.Location.Y + heightDiff );
					Size = new System.Drawing.Size( Size.Width, Size.Height + heightDiff );
				}
			}

			// Hide the radio buttons if we don't have both interface types
			if ( !hasIPv4 || !hasIPv6 )
			{
				// With only one family there is nothing to choose, so the radio buttons go away
				// along with their height.
				rbIPv4.Visible = false;
				rbIPv6.Visible = false;
				Size = new System.Drawing.Size( Size.Width, Size.Height - radioDelta );
			}

			ResumeLayout( true );
		}

		/// <summary>
		/// Read-write property of the selected index in the
		/// combo box
		/// </summary>
		public int SelectedIndex
		{
			get
			{ 
				// SelectedValue holds InterfaceIndex through ValueMember, not the row position.
				return ( int )cbAdapter.SelectedValue;
			}
			set
			{
				// Matches on interface index, not on row.
				cbAdapter.SelectedValue = value;
				// if there was no match, then the selection is set to -1
				// by the control; if we detect such a situation, we will
				// revert the selection back to index 0
				if ( cbAdapter.SelectedIndex < 0 )
					cbAdapter.SelectedIndex = 0;                
			}
		}

		/// <summary>
		/// Read-write property that set or get the NIC type which
		/// was chosen by the user
		/// </summary>
		public bool UseIPv6
		{
			get
			{ 
				return rbIPv6.Checked;
			}
			set
			{
				// A change in Checked already rebuilds the list through CheckedChanged; the
				// explicit call also covers an unchanged value.
				rbIPv4.Checked = !value;
				rbIPv6.Checked = value;
				SetSelectedNICList(); // Update NIC list
			}
		}

		/// <summary>
		/// Event handler for changes in the radio buttons
		/// </summary>
		private void OnIPVersionChanged( object sender, EventArgs e )
		{
			SetSelectedNICList();
		}

		/// <summary>
		/// Refresh the NIC list in the combo box when a new NIC type is selected
		/// </summary>
		private void SetSelectedNICList()
		{
			// Rows follow the dictionary's enumeration order. A fresh list on each switch drops
			// the previous selection.
			cbAdapter.DataSource = ( rbIPv4.Checked )
				? new List<InterfaceData>( m_ipv4Data.Values )
				: new List<InterfaceData>( m_ipv6Data.Values );
			cbAdapter.SelectedIndex = 0;
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		/// <param name="disposing">Whether dispose everything</param>
		protected override void Dispose( bool disposing )
		{
			if ( disposing && ( components != null ) )
			{
				components.Dispose();
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(NICSelectionDialog));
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
			resources.ApplyResources(this.lblUserHint, "lblUserHint");
			this.lblUserHint.MaximumSize = new System.Drawing.Size(504, 0);
			this.lblUserHint.MinimumSize = new System.Drawing.Size(504, 0);
			this.lblUserHint.Name = "lblUserHint";
			// 
			// lblNIC
			// 
			resources.ApplyResources(this.lblNIC, "lblNIC");
			this.lblNIC.Name = "lblNIC";
			// 
			// cbAdapter
			// 
			resources.ApplyResources(this.cbAdapter, "cbAdapter");
			this.cbAdapter.DisplayMember = "InterfaceName";
			this.cbAdapter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cbAdapter.FormattingEnabled = true;
			this.cbAdapter.Name = "cbAdapter";
			this.cbAdapter.ValueMember = "InterfaceIndex";
			// 
			// btnOK
			// 
			resources.ApplyResources(this.btnOK, "btnOK");
			this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.btnOK.Name = "btnOK";
			this.btnOK.UseVisualStyleBackColor = true;
			// 
			// rbIPv4
			// 
			resources.ApplyResources(this.rbIPv4, "rbIPv4");
			this.rbIPv4.Checked = true;
			this.rbIPv4.Name = "rbIPv4";
			this.rbIPv4.TabStop = true;
			this.rbIPv4.UseVisualStyleBackColor = true;
			this.rbIPv4.CheckedChanged += new System.EventHandler(this.OnIPVersionChanged);
			// 
			// rbIPv6
			// 
			resources.ApplyResources(this.rbIPv6, "rbIPv6");
			this.rbIPv6.Name = "rbIPv6";
			this.rbIPv6.UseVisualStyleBackColor = true;
			this.rbIPv6.CheckedChanged += new System.EventHandler(this.OnIPVersionChanged);
			// 
			// NICSelectionDialog
			// 
			this.AcceptButton = this.btnOK;
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ControlBox = false;
			this.Controls.Add(this.rbIPv6);
			this.Controls.Add(this.rbIPv4);
			this.Controls.Add(this.btnOK);
			this.Controls.Add(this.cbAdapter);
			this.Controls.Add(this.lblNIC);
			this.Controls.Add(this.lblUserHint);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "NICSelectionDialog";
			this.ShowIcon = false;
			this.ShowInTaskbar = false;
			this.TopMost = true;
			this.ResumeLayout(false);
			this.PerformLayout();

		}

		#endregion
	}
}
