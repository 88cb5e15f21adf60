/*
 * Declares the control's bindable settings and its routed copy and paste commands. Channel selects
 * the first index into the bank arrays, NrOfEQ sets how many bands are drawn, copied and pasted,
 * and Format chooses the bank and also serves as the clipboard format name.
 */
using Microsoft.Win32;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Resources;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for MiniEQControl.xaml
    /// </summary>
    public partial class MiniEQControl : UserControl
    {
        // Channel Property
        public static readonly DependencyProperty ChannelProperty = DependencyProperty.Register("Channel", typeof(int), typeof(MiniEQControl), new FrameworkPropertyMetadata());

        /// <summary>
        /// Row used in every [Channel, band] lookup in the filter bank code, so it must be a valid
        /// channel index for the device arrays.
        /// </summary>
        public int Channel
        {
            get { return (int)GetValue(ChannelProperty); }
            set { SetValue(ChannelProperty, value); }
        }

        // NrOfEQ Property
        public static readonly DependencyProperty NrOfEQProperty = DependencyProperty.Register("NrOfEQ", typeof(int), typeof(MiniEQControl), new FrameworkPropertyMetadata(new PropertyChangedCallback(ChangeNrOfEQ)));

        /// <summary>
        /// Band count used by every loop over the bank and by the clamp in PasteEQ.
        /// </summary>
        public int NrOfEQ
        {
            get { return (int)GetValue(NrOfEQProperty); }
            set { SetValue(NrOfEQProperty, value); }
        }

        static public void ChangeNrOfEQ(DependencyObject source, DependencyPropertyChangedEventArgs e)
        {
        }

        // FilterColor Property
        public static readonly DependencyProperty FilterColorProperty = DependencyProperty.Register("FilterColor", typeof(System.Windows.Media.Color), typeof(MiniEQControl), new FrameworkPropertyMetadata(new PropertyChangedCallback(ChangeFilterColor)));

        public System.Windows.Media.Color FilterColor
        {
            get { return (System.Windows.Media.Color)GetValue(FilterColorProperty); }
            set { SetValue(FilterColorProperty, value); }
        }

        // Change the style of the the Poyline graph
        static public void ChangeFilterColor(DependencyObject source, DependencyPropertyChangedEventArgs e)
        {
            // Runs on each FilterColor change and replaces the curve's stroke with a solid brush
            // of the new colour.
            MiniEQControl control = source as MiniEQControl;
            control.psingle.Stroke = new System.Windows.Media.SolidColorBrush((System.Windows.Media.Color)e.NewValue);
        }

        // EQ Format Property  
        public static readonly DependencyProperty FormatProperty = DependencyProperty.Register("Format", typeof(string), typeof(MiniEQControl), new FrameworkPropertyMetadata("MASTEREQBANK"));

        /// <summary>
        /// The default MASTEREQBANK matches none of the names InitializeControl recognises, so the
        /// control draws only when Format is set to MASTEREQFILTERBANK, CHANNELEQFILTERBANK or
        /// LINEARRAYEQFILTERBANK.
        /// </summary>
        public string Format
        {
            get { return (string)this.GetValue(FormatProperty); }
            set { SetValue(FormatProperty, value); }
        }

        // Window EQ Copy Command
        public static RoutedCommand CopyEQFilterBankCommand = new RoutedCommand("CopyEQFilterBankCommand", typeof(MiniEQControl));

        public void CopyEQFilterBankCommandPreviewCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
        }

        public void CopyEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyEQFilterBankCommandPreviewExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        public void CopyEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        // Window EQ Paste Command
        public static RoutedCommand PasteEQFilterBankCommand = new RoutedCommand("PasteEQFilterBankCommand", typeof(MiniEQControl));

        public void PasteEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Paste is enabled only when the clipboard holds data under this control's Format
            // name, that is, data copied from a bank of the same kind.
            e.CanExecute = System.Windows.Clipboard.ContainsData(Format);
        }

        public void PasteEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            // Only marks the command as handled.
            e.Handled = true;
        }
    }
}
