using System.Windows.Forms;

namespace Ixdalin.Omneo.Gui.Wizard
{
	/// <summary>
	/// Start or end style wizard step control supporting the <see cref="Ixdalin.Omneo.Gui.Wizard.IWizardControl"/> interface
	/// </summary>
	/// <remarks>
	/// To be used within wizards which are based on the generic <see cref="Ixdalin.Omneo.Gui.IWizard">IWizard</see> classes. If this wizard step control
	/// is being used as a terminating control (= the last wizard step), then the next/finish button is labeled "Finish" instead of "Next"
	/// </remarks>
	public class WizardStartEndControl : UserControl, IWizardControl
	{
		private string m_headerText;
		/// <summary>
		/// False with the parameterless constructor, so such a control acts as a start step.
		/// </summary>
		private bool m_bIsEndControl;

		private System.ComponentModel.IContainer components;
		private Panel panel1;
		private Label m_lbText;
		
		/// <summary>
		/// Reads and writes the label directly; it shows the same text as the txt constructor
		/// argument.
		/// </summary>
		public string WizardText
		{
			get
			{
				return m_lbText.Text;
			}
			set
			{
				m_lbText.Text = value;
			}
		}

		/////////////////////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Create a wizard start or end style control
		/// </summary>
		public WizardStartEndControl()
		{
			InitializeComponent();
		}

		/////////////////////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Create a wizard start or end style control
		/// </summary>
		/// <param name="header">Control header</param>
		/// <param name="txt">Control user hint / instruction text</param>
		/// <param name="isEndControl">true, if this control is to be the terminating control</param>
		public WizardStartEndControl( string header, string txt, bool isEndControl )
		{
			InitializeComponent();
			m_headerText = header;
			m_lbText.Text = txt;
			m_bIsEndControl = isEndControl;
		}

		/// <summary>
		/// Always true, so Next stays enabled on both start and end steps.
		/// </summary>
		public bool NextEnabled
		{
			get
			{
				return true;
			}
		}

		public bool BackEnabled
		{
			get
			{
				// there usually is no previous control when using this on a start control,
				// so disallow going back
				return m_bIsEndControl;
			}
		}

		public bool HasFinishButton
		{
			get
			{
				// True only switches the button to the finish text. The wizard ends when
				// NextControl then returns null.
				return m_bIsEndControl;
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
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(WizardStartEndControl));
			this.panel1 = new System.Windows.Forms.Panel();
			this.m_lbText = new System.Windows.Forms.Label();
			this.SuspendLayout();
			// 
			// panel1
			// 
			resources.ApplyResources(this.panel1, "panel1");
			this.panel1.BackColor = System.Drawing.SystemColors.HotTrack;
			this.panel1.Name = "panel1";
			// 
			// m_lbText
			// 
			resources.ApplyResources(this.m_lbText, "m_lbText");
			this.m_lbText.Name = "m_lbText";
			// 
			// WizardStartEndControl
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.SystemColors.ControlLightLight;
			this.Controls.Add(this.m_lbText);
			this.Controls.Add(this.panel1);
			this.Name = "WizardStartEndControl";
			this.ResumeLayout(false);

		}

		#endregion
	}
}
