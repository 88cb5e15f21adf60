using System;
using System.Configuration;
using System.IO;

namespace Ixdalin.Omneo.Gui
{
	/// <summary>
	/// Values shared by the tools' user interfaces.
	/// </summary>
	public static class GuiConstants
	{
		/// <summary>
		/// Folder for user data files: the "UserDataFolder" key in the program's app.config (appSettings)
		/// where it sets one, else the tool's folder Ixdalin\OMNEO\FirmwareUploadTool in the user's
		/// application data folder. The folder is created when it does not exist yet.
		/// </summary>
		public static string UserDataFolder
		{
			get
			{
				string folder = ConfigurationManager.AppSettings["UserDataFolder"] ??
					Path.Combine( Environment.GetFolderPath( Environment.SpecialFolder.ApplicationData ), "Ixdalin", "OMNEO", "FirmwareUploadTool" );
				Directory.CreateDirectory( folder );
				return folder;
			}
		}
	}
}
