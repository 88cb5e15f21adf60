using System.Windows;
using System.Windows.Controls;

namespace DSPControllerUI {
    /// <summary>
    /// Interaction logic for OutputDelayWindow.xaml
    /// </summary>
    public partial class OutputDelayWindow : UserControl {
    }
}
