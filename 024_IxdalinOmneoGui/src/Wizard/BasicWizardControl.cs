using System.Windows.Forms;

namespace Ixdalin.Omneo.Gui.Wizard
{
	/// <summary>
	/// Basic wizard step control supporting the <see cref="Ixdalin.Omneo.Gui.Wizard.IWizardControl"/> interface
	/// </summary>
	public class BasicWizardControl : UserControl, IWizardControl
	{
		/// <summary>
		/// Null when built with the parameterless constructor; returned as DialogText.
		/// </summary>
		private string m_headerText;

		private System.ComponentModel.IContainer components;
		private Panel panel1;
		private Label m_lbStep;

		/////////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Create a basic wizard step instance
		/// </summary>
		public BasicWizardControl()
		{
			InitializeComponent();
		}

		/////////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Create a basic wizard step instance
		/// </summary>
		/// <param name="header">Control header text</param>
		/// <param name="stepText">Instruction text</param>
		public BasicWizardControl( string header, string stepText )
		{
			InitializeComponent();
			m_headerText = header;
			m_lbStep.Text = stepText;
		}

		/// <summary>
		/// WizardForm reads this each time the step is shown. Override it to block Next or Back.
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
		/// Never a finish step, so WizardForm always shows the Next text for it.
		/// </summary>
		public bool HasFinishButton
		{
			get
			{
				// this is not a terminating control
				// use WizardStartEndControl instead
				return false;
			}
		}

		public string DialogText
		{
			get 
			{
				return m_headerText;
			}
		}

		protected override void Dispose( bool disposing )
		{
			if ( disposing && ( null != components ) )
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
