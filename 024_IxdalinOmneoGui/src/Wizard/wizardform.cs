using System;
using System.Windows.Forms;
using Ixdalin.Omneo.Gui.Properties;

namespace Ixdalin.Omneo.Gui.Wizard
{
	/// <summary>
	/// WizardForm implements the visual part of the generic <see cref="Ixdalin.Omneo.Gui.IWizard">IWizard</see> classes. 
	/// Various <see cref="Ixdalin.Omneo.Gui.Wizard.IWizardControl">wizard step controls</see> will be displayed here in a wizard style
	/// </summary>
	public class WizardForm : Form
	{
		private IWizard m_wizard;
		private Control m_current;
		/// <summary>
		/// Set only when the wizard runs out of steps; every other close asks for confirmation
		/// first.
		/// </summary>
		private bool m_bClose;

		//////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Create the Wizard form with an empty list of wizard steps
		/// </summary>
		/// <remarks>
		/// This constructor is internally used when displaying a WizardForm from within <see cref="Ixdalin.Omneo.Gui.WizardHelper"/>
		/// </remarks>
		public WizardForm( Form owner )
		{
			Owner = owner;
			InitializeComponent();
		}

		//////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Create the wizard form and create its wizard steps from a given class hierachy
		/// </summary>
		public WizardForm( Form owner, IWizard wizard )
		{
			Owner = owner;
			InitializeComponent();
			m_wizard = wizard;
		}

		//////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Display the next step if possible, else close the wizard form
		/// </summary>
		private void OnNextButtonClick( object sender, EventArgs e )
		{
			if ( null == m_wizard )
			{
				return;
			}
			// A null NextControl means the wizard is done, and Success picks the result.
			IWizardControl next = m_wizard.NextControl;
			if ( null != next )
			{
				m_btnBack.Enabled = true;
				ShowControl( next );
			}
			else
			{
				// wizard is done
				if ( m_wizard.Success )
				{
					DialogResult = DialogResult.OK;
				}
				else
				{
					DialogResult = DialogResult.Cancel;
				}
				// Setting DialogResult closes the modal form only after this handler returns, so
				// the flag is in place when OnFormClosing runs.
				m_bClose = true;
			}
		}

		//////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Display the previous step if possible
		/// </summary>
		private void OnBackButtonClick( object sender, EventArgs e )
		{
			if ( null == m_wizard )
			{
				return;
			}
			IWizardControl prev = m_wizard.PreviousControl;

			if ( null != prev )
			{
				ShowControl( prev );
			}
		}

		//////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Set the wizard visuals and show the start step
		/// </summary>
		private void OnFormLoad( object sender, EventArgs e )
		{
			if ( null != m_wizard )
			{
				// ShowControl replaces this title with the start step's DialogText.
				Text = m_wizard.DialogText;
				IWizardControl ctrl = m_wizard.Start;
				if ( null != ctrl )
				{
					ShowControl( ctrl );
				}
			}
		}

		//////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Prevent premature closing of the wizard, unless the wizard finished or aborted
		/// </summary>
		private void OnFormClosing( object sender, FormClosingEventArgs e )
		{
			if ( !m_bClose )
			{
				// Covers the Cancel button and the title bar close. Answering No keeps the wizard
				// open.
				if ( DialogResult.No == MessageBox.Show( Resources.ExitWizard, Resources.WizardHeader,
					MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2 ) )
				{
					e.Cancel = true;
				}
			}
		}

		//////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Swap the wizard steps
		/// </summary>
		private void ShowControl( IWizardControl ctrl )
		{
			// remove old control if it exists
			if ( null != m_current )
			{
				// The old step is only detached, not disposed.
				splitContainer1.Panel1.Controls.Remove( m_current );
			}

			m_btnNext.Text = ctrl.HasFinishButton ? Resources.WizardFinishButtonText : Resources.WizardNextButtonText;
			m_btnBack.Enabled = ctrl.BackEnabled;
			m_btnNext.Enabled = ctrl.NextEnabled;
			Text = ctrl.DialogText;

			// Steps must derive from Control. Any other IWizardControl makes this null, and the
			// lines below throw.
			m_current = ctrl as Control;
			splitContainer1.Panel1.Controls.Add( m_current );
			m_current.Dock = DockStyle.Fill;
			m_current.Location = new System.Drawing.Point(0, 0);
			m_current.Name = "m_current";
			m_current.Size = new System.Drawing.Size(626, 374);
			m_current.TabIndex = 0;
		}

		//////////////////////////////////////////////////////////////////////////////////
		protected override void Dispose( bool disposing )
		{
			if ( disposing )
			{
				if ( null != components )
				{
					components.Dispose();
				}
				if ( null != m_wizard )
				{
					// The form owns the wizard and disposes of it along with itself.
					m_wizard.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		private System.Windows.Forms.Button m_btnBack;
		private System.Windows.Forms.Button m_btnNext;
		private System.Windows.Forms.Button m_btnCancel;
		private System.Windows.Forms.SplitContainer splitContainer1;

		private System.ComponentModel.IContainer components = null;

		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(WizardForm));
			this.m_btnBack = new System.Windows.Forms.Button();
			this.m_btnNext = new System.Windows.Forms.Button();
			this.m_btnCancel = new System.Windows.Forms.Button();
			this.splitContainer1 = new System.Windows.Forms.SplitContainer();
			((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).BeginInit();
			this.splitContainer1.Panel2.SuspendLayout();
			this.splitContainer1.SuspendLayout();
			this.SuspendLayout();
			// 
			// m_btnBack
			// 
			resources.ApplyResources(this.m_btnBack, "m_btnBack");
			this.m_btnBack.Name = "m_btnBack";
			this.m_btnBack.UseVisualStyleBackColor = true;
			this.m_btnBack.Click += new System.EventHandler(this.OnBackButtonClick);
			// 
			// m_btnNext
			// 
			resources.ApplyResources(this.m_btnNext, "m_btnNext");
			this.m_btnNext.Name = "m_btnNext";
			this.m_btnNext.UseVisualStyleBackColor = true;
			this.m_btnNext.Click += new System.EventHandler(this.OnNextButtonClick);
			// 
			// m_btnCancel
			// 
			resources.ApplyResources(this.m_btnCancel, "m_btnCancel");
			this.m_btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.m_btnCancel.Name = "m_btnCancel";
			this.m_btnCancel.UseVisualStyleBackColor = true;
			// 
			// splitContainer1
			// 
			resources.ApplyResources(this.splitContainer1, "splitContainer1");
			this.splitContainer1.Name = "splitContainer1";
			// 
			// splitContainer1.Panel2
			// 
			this.splitContainer1.Panel2.Controls.Add(this.m_btnBack);
			this.splitContainer1.Panel2.Controls.Add(this.m_btnCancel);
			this.splitContainer1.Panel2.Controls.Add(this.m_btnNext);
			// 
			// WizardForm
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.CancelButton = this.m_btnCancel;
			this.Controls.Add(this.splitContainer1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "WizardForm";
			this.ShowIcon = false;
			this.ShowInTaskbar = false;
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.OnFormClosing);
			this.Load += new System.EventHandler(this.OnFormLoad);
			this.splitContainer1.Panel2.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).EndInit();
			this.splitContainer1.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion
	}
}
