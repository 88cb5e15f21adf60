using System;
using System.Windows.Forms;

namespace Ixdalin.Omneo.Gui
{
	/// <summary>
	/// Main form that <see cref="SplashScreen.RunSplashScreenApplication"/> initializes while the splash screen
	/// shows, and then runs.
	/// </summary>
	public class SplashScreenBaseMainForm : Form
	{
		/// <summary>
		/// Raised with each initialization step, for the splash screen's status text.
		/// </summary>
		public virtual event EventHandler<ProgressMessageEventArgs> ProgressMessageEvent;

		/// <summary>
		/// Builds the form. Called on the application thread while the splash screen shows.
		/// </summary>
		/// <returns>True when the form can be run, false to end the application.</returns>
		public virtual bool InitializeForm()
		{
			return true;
		}
	}
}
