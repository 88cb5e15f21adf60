using System.Windows;
using System.Windows.Controls;

namespace RCM28RemoteAmpsUINET.InPlaceControls
{
    /// <summary>
    /// Pick list of the GPI/RX-job functions or the GPO/TX-job conditions (CFG.function,
    /// CFG.condition), shaped like PresetParameterDialog: a pick closes the dialog with true.
    /// </summary>
    public partial class FunctionDialog : System.Windows.Window
    {
        int index;

        public FunctionDialog()
        {
            this.InitializeComponent();
        }

        public void AddFunctions(string[] names)
        {
            foreach (string s in names)
                functionList.Items.Add(s);
        }

        public int SelectedIndex
        {
            get { return index; }
            set { functionList.SelectedIndex = value; }
        }

        private void FunctionList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The preselection made before the window loads does not close it.
            if (this.IsLoaded)
            {
                index = functionList.SelectedIndex;
                this.DialogResult = true;
                this.Close();
            }
        }
    }
}
