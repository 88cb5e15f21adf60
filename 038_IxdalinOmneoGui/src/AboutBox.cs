using System.Drawing;
using System.Globalization;
using System.Reflection;
using System.Windows.Forms;
using Ixdalin.Omneo.Gui.Properties;

namespace Ixdalin.Omneo.Gui
{
	/// <summary>
	/// About dialog: key visual, tool name, version and copyright of the given assembly.
	/// </summary>
	public class AboutBox : Form
	{
		public AboutBox( string toolName, Assembly assemblyInfo )
		{
			Text = toolName;
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MaximizeBox = false;
			MinimizeBox = false;
			ShowInTaskbar = false;
			StartPosition = FormStartPosition.CenterParent;
			ClientSize = new Size( 400, 260 );

			AssemblyCopyrightAttribute copyright = (AssemblyCopyrightAttribute)System.Attribute.GetCustomAttribute( assemblyInfo, typeof( AssemblyCopyrightAttribute ) );
			// Setting DialogResult to OK makes the button close a modal dialog with that result;
			// making it the AcceptButton lets Enter press it.
			Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Bounds = new Rectangle( 310, 225, 80, 25 ) };

			Controls.Add( new PictureBox { Image = Resources.AboutBox_OMNEO_key_visual, SizeMode = PictureBoxSizeMode.StretchImage, Bounds = new Rectangle( 0, 0, 400, 130 ) } );
			Controls.Add( new Label { Text = toolName, Font = new Font( Font.FontFamily, 12f, FontStyle.Bold ), Bounds = new Rectangle( 10, 140, 380, 25 ) } );
			// Resources.Version serves as a composite format string whose only argument is the
			// assembly version.
			Controls.Add( new Label { Text = string.Format( CultureInfo.CurrentCulture, Resources.Version, assemblyInfo.GetName().Version ), Bounds = new Rectangle( 10, 170, 380, 20 ) } );
			Controls.Add( new Label { Text = copyright != null ? copyright.Copyright : string.Empty, Bounds = new Rectangle( 10, 195, 380, 20 ) } );
			Controls.Add( ok );
			AcceptButton = ok;
		}
	}
}
