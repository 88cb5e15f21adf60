/*
 * Shows checkboxes for three pins in two rows, each tagged pin * 10 + row. The Update overloads
 * fill the rows from set/clr or mask/inv bit fields, and a click raises the bubbling GPOBitsEvent
 * with the pin and row. DisablePin hides a pin's column and disables its boxes.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace SolreNor.Custom_Dialogs
{
    /// <summary>
    /// Interaction logic for GPOBits.xaml
    /// </summary>
    public partial class GPOBits : Window
    {
        public GPOBits()
        {
            InitializeComponent();
        }
        
        public void Update(ref WpfApplication2.GPOBITS value)
        {
            for (int i = 0; i < 3; i++)
            {
                // For pin 2 the row 0 box has tag "20" (set or mask bit 2), and the row 1 box has
                // tag "21" (clr or inv bit 2).
                int tag = i * 10;
                CheckBox c = Main.FindCheckBox(grid, tag.ToString());
                if (c != null)
                    c.IsChecked = DSPControllerUI.BIT.getonebit(ref value.set, i);
                tag = 1 + i * 10;
                c = Main.FindCheckBox(grid, tag.ToString());
                if (c != null)
                    c.IsChecked = DSPControllerUI.BIT.getonebit(ref value.clr, i);
            }
        }

        public void Update(ref WpfApplication2.GPIOBITS value)
        {
            for (int i = 0; i < 3; i++)
            {
                int tag = i * 10;
                CheckBox c = Main.FindCheckBox(grid, tag.ToString());
                if (c != null)
                    c.IsChecked = DSPControllerUI.BIT.getonebit(ref value.mask, i);
                tag = 1 + i * 10;
                c = Main.FindCheckBox(grid, tag.ToString());
                if (c != null)
                    c.IsChecked = DSPControllerUI.BIT.getonebit(ref value.inv, i);
            }
        }

        public void DisablePin(int pin)
        {
            int tag = pin + 1;
            // The column at index pin + 1 is collapsed to zero width, so pin 0 hides column 1.
            grid.ColumnDefinitions.ElementAt(tag).Width = new GridLength(0);
            CheckBox c = Main.FindCheckBox(grid, (pin * 10).ToString());
            if (c != null)
                c.IsEnabled = false;
            c = Main.FindCheckBox(grid, (pin * 10 + 1).ToString());
            if (c != null)
                c.IsEnabled = false;
        }

        public void setRowTitle(int row, string s)
        {
            switch (row)
            {
                case 0:
                    row1label.Content = s;
                    break;
                case 1:
                    row2label.Content = s;
                    break;
                default:
                    break;
            }
        }

        private void CheckBox_Click(object sender, RoutedEventArgs e)
        {
            CheckBox c = sender as CheckBox;
            int tag = int.Parse(c.Tag.ToString());
            // Tag 21 gives set = false (odd tag, row 1) and bit = 2. An indeterminate (null) check
            // state is reported as false.
            RaiseGPOBitsEvent(tag, tag % 2 == 0, tag / 10, c.IsChecked.GetValueOrDefault() && c.IsChecked.HasValue);
        }


        /// <summary>
        /// Bubbles, so handlers attached to this window or to its ancestors in the element tree
        /// receive the click.
        /// </summary>
        public static RoutedEvent GPOBitsEvent = EventManager.RegisterRoutedEvent("GPOBitsEvent", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(GPOBits));

        public event RoutedEventHandler GPOBitsParameter
        {
            add { AddHandler(GPOBitsEvent, value); }
            remove { RemoveHandler(GPOBitsEvent, value); }
        }

        void RaiseGPOBitsEvent(int tag, bool set, int bit, bool state)
        {
            GPOBitsEventArgs e = new GPOBitsEventArgs(GPOBitsEvent);
            e.set = set;
            e.bit = bit;
            e.state = state;
            this.RaiseEvent(e);
        }
    }

    public class GPOBitsEventArgs : RoutedEventArgs
    {
        /// <summary>
        /// True for row 0 (set or mask) and false for row 1 (clr or inv); bit is the pin number and
        /// state is the new check state.
        /// </summary>
        public bool set;
        public int bit;
        public bool state;

        /// <summary>
        /// Constructor to initialise the custom event object
        /// </summary>
        /// <param name="e">A routed event object that represents the desired bubbling behaviour</param>
        public GPOBitsEventArgs(RoutedEvent e) : base(e)
        {
        }
    }
}
