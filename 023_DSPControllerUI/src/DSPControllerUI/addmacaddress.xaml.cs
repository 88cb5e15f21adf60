/*
 * Lets the user type a MAC address into six two-digit hex boxes and, on Add, raises the bubbling
 * routed event MacAddressEvent carrying the six parsed bytes; listeners attach through the
 * MacAddressParameter event. Key handlers keep each box to hex input of at most two characters. A
 * parse failure shows a message instead of raising the event.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using TGXRemoteAmps;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for AddMacAddress.xaml
    /// </summary>
    public partial class AddMacAddress : Window
    {
        /// <summary>
        /// The event bubbles, so handlers on elements up the tree, or ones added through
        /// MacAddressParameter, receive it.
        /// </summary>
        public static System.Windows.RoutedEvent MacAddressEvent = EventManager.RegisterRoutedEvent("MacAddressEvent", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(AddMacAddress));

        public AddMacAddress()
        {
            InitializeComponent();
            // The first box starts selected so typing replaces its text.
            byte1.SelectAll();
        }

        public event RoutedEventHandler MacAddressParameter
        {
            add { AddHandler(MacAddressEvent, value); }
            remove { RemoveHandler(MacAddressEvent, value); }
        }

        private void byte_PreviewKeyUp(object sender, KeyEventArgs e)
        {
            TextBox tb = sender as TextBox;

            string s = tb.Text;
            // Runs after the key has been applied: a third character is cut, e.g. 1A2 becomes 1A,
            // and an emptied box becomes 00, selected so the next key overwrites it.
            if (s.Length > 2)
            {
                tb.Text = s.Substring(0, 2);
            }
            else if (s.Length == 0)
            {
                tb.Text = "00";
                tb.SelectAll();
            }
        }

        private void byte_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Tab || e.Key == Key.Back || e.Key == Key.Clear || e.Key == Key.Delete || e.Key == Key.Left || e.Key == Key.Right)
            {

            }
            else if (e.Key >= Key.D0 && e.Key <= Key.F)
            {

            }
            else if (e.Key >= Key.NumPad0 && e.Key <= Key.NumPad9)
            {

            }
            else
            {
                // Marking every other key handled keeps it out of the box.
                e.Handled = true;
            }
        }

        private void add_Click(object sender, RoutedEventArgs e)
        {
            RaiseMacAddressEvent();
        }

        void RaiseMacAddressEvent()
        {
            MacAddressEventArgs args = new MacAddressEventArgs(MacAddressEvent);
            try
            {
                // Each box is read as base 16, so 1A gives 26.
                args.macaddress.b[0] = Convert.ToByte(byte1.Text, 16);
                args.macaddress.b[1] = Convert.ToByte(byte2.Text, 16);
                args.macaddress.b[2] = Convert.ToByte(byte3.Text, 16);
                args.macaddress.b[3] = Convert.ToByte(byte4.Text, 16);
                args.macaddress.b[4] = Convert.ToByte(byte5.Text, 16);
                args.macaddress.b[5] = Convert.ToByte(byte6.Text, 16);
            }
            catch (Exception ex)
            {
                // Only parse errors are reported to the user and stop the event; other exceptions
                // propagate.
                if (!(ex is FormatException || ex is OverflowException || ex is ArgumentException))
                    throw;
                MessageBox.Show(this, "Invalid MAC address. Each byte must be a hexadecimal value from 00 to FF.");
                return;
            }
            RaiseEvent(args);       // fire the event
        }

        private void byte_GotFocus(object sender, RoutedEventArgs e)
        {
            TextBox tb = sender as TextBox;
            tb.SelectAll();
        }
    }

    public class MacAddressEventArgs : RoutedEventArgs
    {
        public MACADDESS macaddress;
        public MacAddressEventArgs(RoutedEvent e) : base(e)
        {
            // Allocates the six-byte array that RaiseMacAddressEvent fills.
            macaddress.b = new byte[6];
        }
    }
}
