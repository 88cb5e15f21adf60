using System;
using System.Threading;
using System.Windows.Forms;
using System.ComponentModel;

namespace Ixdalin.Omneo.Gui
{
	/////////////////////////////////////////////////////////////////////////////////////////////
	/// <summary>
	/// Helper class, a dialog which invokes a command asynchronously while 
	/// giving the user feedback via a progress indicator
	/// </summary>
	public class ProgressForm : Form, IProgress
	{
		/// <summary>
		/// Milliseconds Ready(string) waits so the last text stays visible before closing.
		/// </summary>
		private const int READYTIMEOUT = 500;

		private Thread m_thWorker;
		private object[] m_oWorkerArgs;
		private bool m_isReady;
		private bool m_canStop;
		private bool m_bAborted;
		private object m_data;
		private ProgressWorkerFunction m_userFunction;

		/////////////////////////////////////////////////////////////////////////////////////////
		public ProgressForm()
		{
			InitializeComponent();
		}

		/////////////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Construction 
		/// </summary>
		/// <param name="header">Dialog header</param>
		/// <param name="text">Dialog text</param>
		/// <param name="canStop">true, for display of a "Cancel" button</param>
		/// <param name="userFunction">Pointer to a user-defined method to be executed</param>
		/// <param name="args">Parameters being past to the user-defined method</param>
		/// <seealso cref="Ixdalin.Omneo.Gui.ProgressWorkerFunction"/>
		public ProgressForm( string header, string text, bool canStop, ProgressWorkerFunction userFunction, params object[] args )
		{
			InitializeComponent();

			this.Text = header;
			m_lbText.Text = text;

			m_btnCancel.Enabled = canStop;
			m_canStop = canStop;

			m_userFunction = userFunction;
			m_oWorkerArgs = args;
		}

		/////////////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Invokes the user method
		/// </summary>
		private void OnFormload( object sender, EventArgs e )
		{
			// Started on Load, so the form's handle exists before the user function can call back
			// through Invoke.
			m_thWorker = new Thread( this.ExecuteThread );
			m_thWorker.Name = "ProgressForm worker";
			m_thWorker.Start( m_oWorkerArgs );
			m_thWorker.IsBackground = true;
		}

		/////////////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Triggered as soon as the user method finishes
		/// </summary>
		/// <remarks>
		/// Class <see cref="Ixdalin.Omneo.Gui.WorkerHelper"/> calls method <see cref="Ixdalin.Omneo.Gui.ProgressForm.Ready"/> at the end of
		/// his task, and this method will close the window. In case of a cancellation, this method is 
		/// called from the cancellation button method, ensuring that a 'dead' helper method can still gracefully shutdown and clean up
		/// </remarks>
		private void OnFormClosing( object sender, FormClosingEventArgs e )
		{
			// User may call Close (for whatever reason)
			if ( !m_isReady && !m_canStop )
			{
				// Without a Cancel button the form stays open until the worker calls Ready.
				e.Cancel = true;
				return;
			}

			// Worker finished properly
			if ( m_isReady )
			{
				// Ready sets m_isReady before Close, so a finished run always ends as OK.
				DialogResult = DialogResult.OK;
				return;
			}

			// Worker got cancelled
			DialogResult = DialogResult.Cancel;
			// Only a flag. The worker keeps running until the user function checks Aborted and
			// returns.
			m_bAborted = true;
		}

		/////////////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Clean-up receiver, currently there are no resources to clean up
		/// </summary>
		private void OnFormClosed( object sender, FormClosedEventArgs e )
		{
		}

		/////////////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Triggered from the "Cancel" button
		/// </summary>
		private void OnCancelClicked( object sender, EventArgs e )
		{
			// Setting DialogResult closes the modal form, which runs OnFormClosing.
			if ( m_isReady )
			{
				DialogResult = DialogResult.OK;
				return;
			}
			
			m_bAborted = true;
			DialogResult = DialogResult.Cancel;
		}

		/////////////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Thread handler, invokes the user-provided method
		/// </summary>
		private void ExecuteThread( object o )
		{
			// Receives the same array as o, taken again from the field.
			m_userFunction( this, m_oWorkerArgs );
		}

		#region IProgress implementation
		/////////////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Close the dialog and indicate readyness
		/// </summary>
		public void Ready()
		{
			// Invoke blocks the worker until the UI thread has run Ready.
			if ( InvokeRequired )
			{
				this.Invoke(new MethodInvoker( () => 
				{
					Ready();
				} )); 
				return;
			}

			m_isReady = true;
			Close();
		}

		/////////////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Close the dialog (with a short delay) with an additional error text, holding text field
		/// </summary>
		public void Ready( string txt )
		{
			// SetAction only queues the text update. This thread then waits READYTIMEOUT, e.g. 500
			// ms, before closing.
			SetAction( txt );
			// Delay a little bit so the text update becomes visible
			Thread.Sleep( READYTIMEOUT );

			// Avoid "This window is not accessible" exceptions which may be cause if proper care is not taken
			if ( InvokeRequired )
			{
				Invoke( new MethodInvoker( () => 
					{
						Ready();
					} )); 
				return;
			}

			Ready();
		}

		/////////////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Set another action text
		/// </summary>
		public void SetAction( string action )
		{
			// BeginInvoke, so the worker does not wait for the UI thread.
			if ( InvokeRequired )
			{
				this.BeginInvoke(new MethodInvoker( () => 
				{
					SetAction( action );
				} )); 
				return;
			}

			m_lbText.Text = action;
		}

		/////////////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Error text can be picked up here, useful to catch method failures
		/// </summary>
		public string ErrorText
		{
			get
			{
				// Holds the last text set by SetAction or Ready(string), which is why failures are
				// read from here.
				return m_lbText.Text;
			}
		}

		/////////////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// So somebody can verify if the user aborted the operation
		/// </summary>
		public bool Aborted
		{
			get
			{
				return m_bAborted;
			}
		}

		/////////////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Return value can be picked up here, when the thread function sets it via property <see cref="Ixdalin.Omneo.Gui.ProgressForm.ReturnValue"/> 
		/// </summary>
		public object ReturnValue
		{
			get
			{
				return m_data;
			}
			set
			{
				// Set by the worker and read by the caller after the dialog has closed.
				m_data = value;
			}
		}
		#endregion

		/////////////////////////////////////////////////////////////////////////////////////////
		protected override void Dispose( bool disposing )
		{
			if ( disposing )
			{
				if ( null != m_thWorker )
				{
					// Waits at most one second; a worker still running after that carries on by
					// itself.
					m_thWorker.Join( 1000 );
				}

				// if the action was still in progress, the thread will self-destroy at some stage
				// as we're no longer accessing this object.

				if ( null != components )
				{
					components.Dispose();
				}
			}

			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		private System.Windows.Forms.ProgressBar m_progressBar;
		private System.Windows.Forms.Button m_btnCancel;
		private System.Windows.Forms.Label m_lbText;
		private System.ComponentModel.IContainer components;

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
	}
}
