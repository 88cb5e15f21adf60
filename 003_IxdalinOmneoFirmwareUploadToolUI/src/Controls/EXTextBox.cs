using System;
using System.IO;
using System.Windows.Forms;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Controls
{
	///<summary>
	/// The class is used to control the text that the developer and customer can add to
	/// the textbox.
	///</summary>
	public class EXTextBox : TextBox
	{
		private bool m_bNumericalOnly;
		/// <summary>
		/// Taken once per instance from Path.GetInvalidPathChars; these characters are stripped
		/// after every change, including pasted text.
		/// </summary>
		private string m_ignoredCharacters = new string(Path.GetInvalidPathChars());

		/// <summary>
		/// The property returns if the numbers only can be added
		/// to the textbox.
		/// </summary>
		[System.ComponentModel.Description("Only numerical values are accepted")]
		[System.ComponentModel.Category("Behavior")]
		public bool NumericalOnly
		{
			get
			{
				return m_bNumericalOnly;
			}
			set
			{
				m_bNumericalOnly = value;
			}
		}

		/// <summary>
		/// The constructor for the class with no previously existing filename.
		/// </summary>
		public EXTextBox(): base()
		{
		}

		/// <summary>
		/// Method that is called when a key is pressed on the textbox.
		/// We see if the key pressed is to stop the developer or customer
		/// from adding any characters they should not.
		/// </summary>
		/// <param name="e">The key pressed by the user.</param>
		protected override void OnKeyPress(KeyPressEventArgs e)
		{
			if(e != null)
			{
				bool bIsValidChar = true;
				// Control characters such as Backspace are always allowed, so editing still works
				// in numeric mode.
				if(m_bNumericalOnly && !char.IsControl(e.KeyChar))
				{
					int result = 0;
					// Each key is parsed on its own, so only single digits 0-9 are accepted; a
					// sign or a decimal point is refused.
					bIsValidChar = int.TryParse(e.KeyChar.ToString(), out result);
				}
				e.Handled = !bIsValidChar;
				base.OnKeyPress(e);
			}
		}

		/// <summary>
		/// Method that is called when the text within the textbox changes.
		/// We see if the text within the textbox contains any invalid characters.
		/// </summary>
		/// <param name="e"></param>
		protected override void OnTextChanged(EventArgs e)
		{
			// The caret is stored as its distance from the end, so it stays beside the same text
			// after characters before it are removed.
			int pos = this.Text.Length - this.SelectionStart;
			foreach(char ch in m_ignoredCharacters)
			{
				// Setting Text raises TextChanged again and re-enters this method; the second pass
				// finds nothing to remove and then stops.
				this.Text = this.Text.Replace(ch.ToString(), "");
			}

			// Guarded because removing characters after the caret can make the restored position
			// negative.
			if((this.Text.Length - pos) >= 0)
			{
				this.SelectionStart =  this.Text.Length - pos;
			}
			base.OnTextChanged(e);
		}
	}
}
