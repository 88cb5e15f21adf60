using System;
using System.Drawing;
using System.Globalization;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Ixdalin.Omneo.Gui.Properties;

namespace Ixdalin.Omneo.Gui
{
	/// <summary>
	/// Shows a splash screen on its own thread while the main form initializes on the application thread, then
	/// runs the main form. Dialogs shown during initialization are owned by <see cref="SplashForm"/> and are
	/// marshalled to its thread by their callers.
	/// </summary>
	public static class SplashScreen
	{
		private static SplashScreenForm s_splashForm;
		private static Thread s_splashThread;

		/// <summary>
		/// The splash form while it shows, else null.
		/// </summary>
		public static Form SplashForm
		{
			get { return s_splashForm; }
		}

		/// <summary>
		/// Shows the splash screen, initializes the main form and, when that succeeds, runs it.
		/// </summary>
		/// <param name="applicationName">Name shown on the splash screen.</param>
		/// <param name="assembly">Assembly whose version is shown.</param>
		/// <param name="mainForm">The main form.</param>
		/// <param name="minimumDisplayTime">Milliseconds the splash screen shows at least.</param>
		/// <param name="args">The command line.</param>
		public static void RunSplashScreenApplication( string applicationName, Assembly assembly, SplashScreenBaseMainForm mainForm, int minimumDisplayTime, string[] args )
		{
			int start = Environment.TickCount;
			using ( ManualResetEvent shown = new ManualResetEvent( false ) )
			{
				s_splashThread = new Thread( () =>
				{
					s_splashForm = new SplashScreenForm( applicationName, assembly );
					s_splashForm.Shown += ( s, e ) => shown.Set();
					Application.Run( s_splashForm );
				} );
				s_splashThread.Name = "Splash screen";
				s_splashThread.IsBackground = true;
				s_splashThread.SetApartmentState( ApartmentState.STA );
				s_splashThread.Start();
				shown.WaitOne();
			}

			mainForm.ProgressMessageEvent += OnProgressMessage;
			bool initialized = mainForm.InitializeForm();
			mainForm.ProgressMessageEvent -= OnProgressMessage;

			int remaining = minimumDisplayTime - ( Environment.TickCount - start );
			if ( remaining > 0 )
			{
				Thread.Sleep( remaining );
			}
			StopSplashScreenApplication();

			if ( initialized )
			{
				Application.Run( mainForm );
			}
		}

		/// <summary>
		/// Closes the splash screen, if it shows.
		/// </summary>
		public static void StopSplashScreenApplication()
		{
			SplashScreenForm form = s_splashForm;
			if ( form != null )
			{
				s_splashForm = null;
				form.Invoke( (MethodInvoker)form.Close );
				s_splashThread.Join();
			}
		}

		private static void OnProgressMessage( object sender, ProgressMessageEventArgs e )
		{
			SplashScreenForm form = s_splashForm;
			if ( form != null )
			{
				form.BeginInvoke( (MethodInvoker)delegate { form.Status = e.Message; } );
			}
		}

		/// <summary>
		/// The splash window: key visual, application name, version and status text.
		/// </summary>
		private sealed class SplashScreenForm : Form
		{
			private readonly Label m_lbStatus;

			public SplashScreenForm( string applicationName, Assembly assembly )
			{
				FormBorderStyle = FormBorderStyle.None;
				StartPosition = FormStartPosition.CenterScreen;
				ShowInTaskbar = false;
				BackColor = Color.White;
				ClientSize = new Size( 400, 250 );
				Text = applicationName;

				Controls.Add( new PictureBox { Image = Resources.SplashScreen_OMNEO_key_visual, SizeMode = PictureBoxSizeMode.StretchImage, Bounds = new Rectangle( 0, 0, 400, 150 ) } );
				Controls.Add( new Label { Text = applicationName, Font = new Font( Font.FontFamily, 14f, FontStyle.Bold ), Bounds = new Rectangle( 10, 160, 380, 30 ) } );
				Controls.Add( new Label { Text = string.Format( CultureInfo.CurrentCulture, Resources.Version, assembly.GetName().Version ), Bounds = new Rectangle( 10, 192, 380, 20 ) } );
				m_lbStatus = new Label { Bounds = new Rectangle( 10, 220, 380, 20 ) };
				Controls.Add( m_lbStatus );
			}

			public string Status
			{
				set { m_lbStatus.Text = value; }
			}
		}
	}
}
