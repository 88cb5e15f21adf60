/*
 * Modal dialog whose result is read from its public fields after it closes; confirm becomes true
 * only through OK, and only then is allamplifiers taken from the checkbox.
 */
using System.Collections.Generic;
using System.Windows;

namespace SolreNor
{
    /// <summary>
    /// Interaction logic for SamplerateDialog.xaml
    /// </summary>
    public partial class SamplerateDialog : Window
    {
        public bool allamplifiers;
        public bool confirm;
        public SamplerateDialog()
        {
            InitializeComponent();
        }
        private void OkButton_Clicked(object sender, RoutedEventArgs e)
        {
            // An indeterminate (null) checkbox counts as false.
            allamplifiers = allamplifiersctrl.IsChecked.GetValueOrDefault() && allamplifiersctrl.IsChecked.HasValue;
            confirm = true;
            Close();
        }

        private void CancelButton_Clicked(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }
}
