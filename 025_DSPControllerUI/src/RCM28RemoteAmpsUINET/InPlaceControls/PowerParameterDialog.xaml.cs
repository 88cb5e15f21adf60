/*
 * Lets the user pick one entry from ParameterList. A pick closes the dialog with a true
 * DialogResult, and the chosen position is then read through SelectedIndex.
 */
using System.Windows;
using System.Windows.Controls;

namespace RCM28RemoteAmpsUINET.InPlaceControls
{
    /// <summary>
    /// PowerParameterDialog.xaml の相互作用ロジック
    /// </summary>
    public partial class PowerParameterDialog : System.Windows.Window
    {
        int index;

        public PowerParameterDialog()
        {
            this.InitializeComponent();
        }

        public int SelectedIndex
        {
            get { return index; }

            set
            {
                ParameterList.SelectedIndex = value;
            }
        }

        private void ParameterList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Selections made before the window has loaded, including through the SelectedIndex
            // setter, neither close the dialog nor change index. The getter therefore returns 0
            // until the user picks.
            if (this.IsLoaded)
            {
                index = ParameterList.SelectedIndex;
                this.DialogResult = true;
                this.Close();
            }
        }
    }
}
