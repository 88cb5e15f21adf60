/*
 * Shows preset slots as ten numbered buttons per page, with the page chosen by radio buttons and a
 * user or factory switch. Choosing a page renumbers the buttons and reads each slot's title from
 * the device through DeviceInterface.DeviceMessage. Clicking a button passes its text, its
 * matching label and the value field to the Preset delegate. Titles appear only when
 * globaldevicedata is set.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace DSPControllerUI
{
    public class LoadPresetEventArgs : System.Windows.RoutedEventArgs
    {
        public string loadpreset;
        public LoadPresetEventArgs(System.Windows.RoutedEvent e)
            : base(e)
        {
        }
    }

    /// <summary>
    /// Interaction logic for LoadPresetSelection.xaml
    /// </summary>
    public partial class LoadPresetSelection : Window
    {
        /// <summary>
        /// Handlers receive the window, the button text such as "U05", the label beside that button
        /// by reference, and the window's value field.
        /// </summary>
        public delegate void DelegateFunction(LoadPresetSelection sender, string p, ref Label l,int tag);

        public static RoutedEvent ParameterEvent = EventManager.RegisterRoutedEvent("Parameter", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(LoadPresetSelection));

        // Provide CLR accessors for the event 
        public event RoutedEventHandler Parameter
        {
            add { AddHandler(ParameterEvent, value); }
            remove { RemoveHandler(ParameterEvent, value); }
        }

        public DEVICE globaldevicedata;
        public LoadPresetSelection.DelegateFunction Preset;
        private const int COUNT = 10;
        public int value;
        private CharBuffer Buffer = new CharBuffer();

        Button[] btn = new Button[COUNT];
        Label[] label = new Label[COUNT];
        bool enable_events = false;

        public LoadPresetSelection()
        {
            InitializeComponent();
            // btn and label share indexes, so a button's Tag picks its label in p_Click.
            btn[0] = p1;
            label[0] = pn1;
            btn[1] = p2;
            label[1] = pn2;
            btn[2] = p3;
            label[2] = pn3;
            btn[3] = p4;
            label[3] = pn4;
            btn[4] = p5;
            label[4] = pn5;
            btn[5] = p6;
            label[5] = pn6;
            btn[6] = p7;
            label[6] = pn7;
            btn[7] = p8;
            label[7] = pn8;
            btn[8] = p9;
            label[8] = pn9;
            btn[9] = p10;
            label[9] = pn10;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            pg1.IsChecked=true;
            enable_events = true;
        }


        private void ChangeButtonLabels(int pg)
        {
            // The device read gets 1 with prefix U, or 2 with prefix F when f is checked; a null
            // IsChecked counts as unchecked.
            int start = 1;
            string fu = "U";
            if (f.IsChecked == true) { start=2; fu = "F"; }

            for (int i = 0; i < COUNT; i++)
            {
                Buffer.s = "";
                // Numbers are one-based and zero-padded: page 2, button 4 shows U25, while the
                // read below asks for slot index 24.
                btn[i].Content = fu +((pg * COUNT) + 1 + i).ToString("D2");
                // The title is shown only when the read returns 1. On any other result, or with no
                // device, the label stays empty.
                label[i].Content = "";
                if ((globaldevicedata!=null) && (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.PRESETTITLE, start, (pg * COUNT) + i, ref Buffer) == 1))
                    label[i].Content = Buffer.s;
            }
        }

        public void SetButtons(int t)
        {
            enable_events = false;
            // Tag 0 shows pages 4 to 6 and any other tag hides them; at ten buttons a page, six
            // pages cover 60 slots and three cover 30.
            if (t == 0)
            {
                pg4.Visibility = pg5.Visibility = pg6.Visibility = Visibility.Visible;
            }
            else
            {
                pg4.Visibility = pg5.Visibility = pg6.Visibility = Visibility.Hidden;

            }

            // Assigning true to a radio button that is already checked raises no Checked event, so
            // in that case page 0 is relabelled directly.
            if ((pg1.IsChecked == null) || (pg1.IsChecked == false)) { pg1.IsChecked = true; } else {ChangeButtonLabels(0); }
            enable_events = true;
        }

        private void fu_Checked(object sender, RoutedEventArgs e)
        {
            RadioButton r = sender as RadioButton;
            // Int32.Parse throws if the Tag is not an integer string.
            int t = Int32.Parse(r.Tag.ToString());
            SetButtons(t);
        }

        private void pg_Checked(object sender, RoutedEventArgs e)
        {
            RadioButton r = sender as RadioButton;
            int t = Int32.Parse(r.Tag.ToString());
            ChangeButtonLabels(t);
        }

        private void p_Click(object sender, RoutedEventArgs e)
        {
            Button r = sender as Button;
            int tag = Int32.Parse(r.Tag.ToString());
            // The last argument is value, not the button's tag; the tag only chooses which label
            // is passed by reference.
            Preset(this, r.Content.ToString(), ref label[tag], value);
        }
    }
}
