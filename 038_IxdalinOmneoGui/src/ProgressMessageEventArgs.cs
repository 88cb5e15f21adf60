using System;

namespace Ixdalin.Omneo.Gui
{
	/// <summary>
	/// A status text of a main form's initialization, shown on the splash screen. Empty ends the status.
	/// </summary>
	public class ProgressMessageEventArgs : EventArgs
	{
		public ProgressMessageEventArgs( string message )
		{
			Message = message;
		}

		public string Message { get; private set; }
	}
}
