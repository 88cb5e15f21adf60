using System.Windows.Forms;

namespace Ixdalin.Omneo.Gui.Wizard
{
	/// <summary>
	/// Summary description for BasicWizardControl.
	/// </summary>
	public class BasicWizardControl : UserControl, IWizardControl
	{
		private string m_headerText;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components;
		private Panel panel1;
		private Label m_lbStep;

		/// <summary>
		/// For the designer only. DialogText stays null here.
		/// </summary>
		public BasicWizardControl()
		{
			InitializeComponent();
		}

		public BasicWizardControl(string hdr, string stepText)
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
			m_headerText = hdr;
			m_lbStep.Text = stepText;
		}

		#region IWizardControl Implementation
		/// <summary>
		/// Default for pages that never block navigation; derived pages override to gate Next.
		/// </summary>
		public virtual bool NextEnabled
		{
			get
			{
				return true;
			}
		}

		public virtual bool BackEnabled
		{
			get
			{
				return true;
			}
		}

		/// <summary>
		/// Not virtual, so derived pages cannot show a Finish button through this member.
		/// </summary>
		public bool HasFinishButton
		{
			get
			{
				return false;
			}
		}

		/// <summary>
		/// Returns the header passed to the constructor, not the step label text.
		/// </summary>
		public string DialogText
		{
			get
			{
				return m_headerText;
			}
		}
		#endregion

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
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
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(BasicWizardControl));
			this.panel1 = new System.Windows.Forms.Panel();
			this.m_lbStep = new System.Windows.Forms.Label();
			this.panel1.SuspendLayout();
			this.SuspendLayout();
			// 
			// panel1
			// 
			resources.ApplyResources(this.panel1, "panel1");
			this.panel1.BackColor = System.Drawing.SystemColors.ControlLightLight;
			this.panel1.Controls.Add(this.m_lbStep);
			this.panel1.Name = "panel1";
			// 
			// m_lbStep
			// 
			resources.ApplyResources(this.m_lbStep, "m_lbStep");
			this.m_lbStep.Name = "m_lbStep";
			// 
			// BasicWizardControl
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.panel1);
			this.Name = "BasicWizardControl";
			this.panel1.ResumeLayout(false);
			this.panel1.PerformLayout();
			this.ResumeLayout(false);
		}

		#endregion
	}
}
