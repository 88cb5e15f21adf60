/*
 * Text box that can restrict typing to digits and that, after every text change, strips the
 * characters the system rejects in paths, keeping the caret at the same distance from the end of
 * the text.
 */
using System;
using System.Windows.Forms;
using System.ComponentModel;
using System.IO;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Controls
{
    public class EXTextBox : TextBox
    {
        private bool m_bNumericalOnly;

        [Category("Behavior"),
        Description("Only numerical values are accepted")]
        public bool NumericalOnly
        {
            get { return m_bNumericalOnly; }
            set { m_bNumericalOnly = value; }
        }

        private string m_ignoredCharacters = new string(Path.GetInvalidPathChars());

        public EXTextBox()
            : base()
        {
        }

        /// <summary>
        /// Control characters such as backspace always pass. With NumericalOnly set, any other key
        /// passes only if that single character parses as an int, so '-' or '.' is rejected.
        /// base.OnKeyPress is not called, so KeyPress handlers on this control are not raised.
        /// </summary>
        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            bool bNumericCharacter = true;
            if (m_bNumericalOnly && !char.IsControl(e.KeyChar))
            {
                int dummy = 0;
                bNumericCharacter = int.TryParse(e.KeyChar.ToString(), out dummy);
            }
            // Handled = true if this is NOT an acceptable character
            e.Handled = !bNumericCharacter;
        }

        protected override void OnTextChanged(EventArgs e)
        {
            // Distance of the caret from the end: length 5 with the caret at 3 gives 2; after one
            // character is removed the length is 4, and the caret goes back to position 2.
            int selectionPosition = Text.Length - SelectionStart;

            // Remove any characters that are not valid for a path in Windows
            foreach (char c in m_ignoredCharacters)
            {
                Text = Text.Replace(c.ToString(), "");
            }

            // Skips the move when it would give a negative position.
            if (Text.Length - selectionPosition >= 0)
            {
                SelectionStart = Text.Length - selectionPosition;
            }

            base.OnTextChanged(e);
        }
    }
}
