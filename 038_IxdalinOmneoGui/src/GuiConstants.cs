using System.Configuration;

namespace Ixdalin.Omneo.Gui
{
	/// <summary>
	/// Values shared by the tools' user interfaces.
	/// </summary>
	public static class GuiConstants
	{
		/// <summary>
		/// Folder for user data files, set by the "UserDataFolder" key in the program's app.config
		/// (appSettings); null when it sets none, and callers then keep to their default storage.
		/// </summary>
		public static string UserDataFolder
		{
			get { return ConfigurationManager.AppSettings["UserDataFolder"]; }
		}
	}
}
