using System;
using System.Windows.Forms;
using System.ComponentModel;
using System.Threading;

namespace Ixdalin.Omneo.Gui
{
	/// <summary>
	/// Portable version of ProgressForm
	/// </summary>
	public class ProgressForm : Form, IProgress
	{
		/// <summary>
		/// Milliseconds that Ready(string) keeps the final text visible before closing.
		/// </summary>
		private const int READYTIMEOUT = 500;
		private bool			m_bCanStop;
		private bool			m_bAborted;
		private Thread			m_thWorker;
		private object []		m_oWorkerArgs;
		private bool			m_bReady;
		/// <summary>
		/// Called with this form as its progress sink. It has to call Ready, or the form stays open
		/// when cancel is not allowed.
		/// </summary>
		private ThWorkerFunction m_userFunction;
		/// <summary>
		/// Result of the user's function. There is no easy way to get back the results
		/// of calling a thread function, so to avoid exposing the thread object it is
		/// stored here; it is only assigned by the user function. This way the controller
		/// can ask for the results of the user's function without exposing the thread object.
		/// </summary>
		private object			m_data;

		/// <summary>
		/// required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components;
		private ProgressBar m_progressBar;
		private Button m_btnCancel;
		private Label m_lbText;

		/// <summary>
		/// Default c'tor, resets the form!
		/// </summary>
		public ProgressForm()
		{
			//
			// call desiner initializer, not in base!
			//
			InitializeComponent();
		}

		/// <summary>
		/// User interface to initialize a progress form.
		/// </summary>
		/// <param name="header"> </param>
		/// <param name="text"></param>
		/// <param name="bCanStop"></param>
		/// <param name="userFunction"></param>
		/// <param name="args">User function argument list</param>
		public ProgressForm(string header, string text, bool bCanStop, ThWorkerFunction userFunction, params object [] args)
		{
			//
			// call desiner initializer, not in base!
			//
			InitializeComponent();
			//
			// overwrite the text and captions
			//
			this.Text = header;
			m_lbText.Text = text;
			m_btnCancel.Enabled = bCanStop;
			m_bCanStop = bCanStop;
			m_userFunction = userFunction;
			m_oWorkerArgs = args;
		}

		/// <summary>
		/// The master thread is calling the user's function in
		/// the context of another thread (to prevent blocking/freezing in GUI)
		/// </summary>
		/// <param name="o"></param>
		private void ExecuteThread(object o)
		{
			// The thread start argument is ignored; the arguments come from the field.
			m_userFunction( this, m_oWorkerArgs );
		}

		/// <summary>
		/// Marks the work as done and closes the form.
		/// </summary>
		public void Ready()
		{
			if (InvokeRequired)
			{
				// Invoke is synchronous, so the form is closed before the worker's Ready call
				// returns.
				Invoke( new MethodInvoker( delegate { Ready(); } ) );
				return;
			}
			m_bReady = true;
			Close();
		}

		public void Ready(string txt)
		{
			// Posted asynchronously. Called from the worker, the UI thread shows the text during
			// the sleep below; called on the UI thread, the text appears only after the sleep.
			SetAction(txt);
			//
			// Show the text for about half a second before closing.
			//
			Thread.Sleep(READYTIMEOUT);

			if (InvokeRequired)
			{
				Invoke( new MethodInvoker( delegate { Ready(); } ) );
				return;
			}
			Ready();			
		}

		public void SetAction(string action)
		{
			if (InvokeRequired)
			{
				// BeginInvoke, so progress text never makes the worker wait for the UI thread.
				BeginInvoke( new MethodInvoker( delegate { SetAction( action ); } ) );
				return;
			}
			m_lbText.Text = action;
		}
		/// <summary>
		/// Text currently shown in the form
		/// </summary>
		public string ErrorText
		{
			get { return m_lbText.Text; }
		}

		/// <summary>
		/// Enables a controller to ask if the user aborted
		/// </summary>
		public bool Aborted
		{
			get { return m_bAborted; }
		}

		public object ReturnValue
		{
			get { return m_data; }
			set { m_data = value; }
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				// Dispose blocks until the user function returns.
				// Messages keep being handled meanwhile, so the worker's Invoke calls can complete.
				if (m_thWorker!=null)
					while (!m_thWorker.Join(50))
						Application.DoEvents();

				if(components != null)
				{
					components.Dispose();
				}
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
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ProgressForm));
			this.m_progressBar = new System.Windows.Forms.ProgressBar();
			this.m_btnCancel = new System.Windows.Forms.Button();
			this.m_lbText = new System.Windows.Forms.Label();
			this.SuspendLayout();
			// 
			// m_progressBar
			// 
			resources.ApplyResources(this.m_progressBar, "m_progressBar");
			this.m_progressBar.MarqueeAnimationSpeed = 10;
			this.m_progressBar.Name = "m_progressBar";
			this.m_progressBar.Step = 1;
			this.m_progressBar.Style = System.Windows.Forms.ProgressBarStyle.Marquee;
			// 
			// m_btnCancel
			// 
			resources.ApplyResources(this.m_btnCancel, "m_btnCancel");
			this.m_btnCancel.Name = "m_btnCancel";
			this.m_btnCancel.UseVisualStyleBackColor = true;
			this.m_btnCancel.Click += new System.EventHandler(this.OnCancelClicked);
			// 
			// m_lbText
			// 
			resources.ApplyResources(this.m_lbText, "m_lbText");
			this.m_lbText.Name = "m_lbText";
			// 
			// ProgressForm
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.m_lbText);
			this.Controls.Add(this.m_btnCancel);
			this.Controls.Add(this.m_progressBar);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "ProgressForm";
			this.ShowIcon = false;
			this.ShowInTaskbar = false;
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.OnFormClosing);
			this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.OnFormClosed);
			this.Load += new System.EventHandler(this.OnFormload);
			this.ResumeLayout(false);
		}

		#endregion

		void OnFormload( object sender, EventArgs e )
		{
			// Work begins only once the form loads, so it always runs while the form is showing.
			m_thWorker = new Thread( ExecuteThread );
			m_thWorker.Name = "ProgressForm worker";
			m_thWorker.Start( m_oWorkerArgs );
			m_thWorker.IsBackground = true;
		}
		void OnFormClosing( object sender, FormClosingEventArgs e )
		{
			// While work is running and cancelling is not allowed, every close request is refused.
			if (!m_bReady && !m_bCanStop)
			{
				e.Cancel = true;
				return;
			}
			if (m_bReady)
			{
				DialogResult = DialogResult.OK;
				return;
			}
			// Only a flag. The worker is not stopped and must poll Aborted itself.
			DialogResult = DialogResult.Cancel;
			m_bAborted = true;
		}

		private void OnFormClosed( object sender, FormClosedEventArgs e )
		{
		}

		void OnCancelClicked( object sender, EventArgs e )
		{
			if (m_bReady)
			{
				DialogResult = DialogResult.OK;
				return;
			}
			m_bAborted = true;
			// Setting DialogResult on a modal form closes it, which runs OnFormClosing again.
			DialogResult = DialogResult.Cancel;
		}		
	}
}
