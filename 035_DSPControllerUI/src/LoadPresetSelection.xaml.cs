/*
 * Shows a window for choosing a preset. Ten buttons and their labels are reused across pages of
 * ten presets, and a radio button marked f switches between user and factory presets. Whenever the
 * page or preset type changes, ChangeButtonLabels renames the buttons and reads each preset title
 * from the device through globaldevicedata.hdev, so globaldevicedata must be set before the window
 * loads. A button click passes its text, its label by reference, and the value field to the Preset
 * delegate, which must be assigned by then.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace DSPControllerUI
{
    public class LoadPresetEventArgs : RoutedEventArgs
    {
        public string loadpreset;
        public LoadPresetEventArgs(RoutedEvent e) : base(e) { }
    }

    /// <summary>
    /// Interaction logic for LoadPresetSelection.xaml
    /// </summary>
    public partial class LoadPresetSelection : Window
    {
        public DEVICE globaldevicedata;
        public DelegateFunction Preset;
        /// <summary>
        /// Index i here lines up with label[i] and with the button's Tag, which p_Click uses to
        /// pick the label.
        /// </summary>
        private Button[] btn = new Button[COUNT];
        private Label[] label = new Label[COUNT];

        bool enable_events = false;

        public int value;

        const int COUNT = 10;

        public static RoutedEvent ParameterEvent = EventManager.RegisterRoutedEvent("Parameter", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(LoadPresetSelection));
        public event RoutedEventHandler Parameter
        {
            add { AddHandler(ParameterEvent, value); }
            remove { RemoveHandler(ParameterEvent, value); }
        }
        public LoadPresetSelection()
        {
            InitializeComponent();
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
            // Checking pg1 raises pg_Checked, which fills the labels for the first page.
            pg1.IsChecked = true;
            enable_events = true;
        }

        /// <summary>
        /// One buffer is reused for every title read and is cleared before each read.
        /// </summary>
        CharBuffer Buffer = new CharBuffer();

        void ChangeButtonLabels(int pg)
        {

            int mode = 1;
            string prefix = "U";

            // Factory presets are read with mode 2 and shown with prefix "F"; user presets use
            // mode 1 and prefix "U".
            if (f.IsChecked == true)
            {
                mode = 2;
                prefix = "F";
            }

            for (int i = 0; i < COUNT; i++)
            {
                Buffer.s = "";
                // Button numbers are 1-based, and the device index passed below is 0-based: on
                // page 2 the buttons read U21 to U30, and indices 20 to 29 are requested.
                btn[i].Content = prefix + (pg * COUNT + 1 + i).ToString("D2");
                // On a failed read the label stays empty.
                label[i].Content = "";
                if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.PRESETTITLE, mode, pg * COUNT + i, ref Buffer) == 1)
                    label[i].Content = Buffer.s;				
            }
        }

        public void SetButtons(int t)
        {
            enable_events = false;

            // t == 0 shows pages 4 to 6, so six pages of ten presets can be reached; any other
            // value leaves three pages.
            if (t == 0)
            {
                pg4.Visibility = Visibility.Visible;
                pg5.Visibility = Visibility.Visible;
                pg6.Visibility = Visibility.Visible;
            }
            else
            {
                pg4.Visibility = Visibility.Collapsed;
                pg5.Visibility = Visibility.Collapsed;
                pg6.Visibility = Visibility.Collapsed;
            }

            // If pg1 is not already checked, checking it raises pg_Checked, which refreshes the
            // labels. If it is already checked, no Checked event fires, so the labels are
            // refreshed directly.
            if (pg1.IsChecked == false)
                pg1.IsChecked = true;
            else
            {
                ChangeButtonLabels(0);
            }
            enable_events = true;
        }

        private void fu_Checked(object sender, RoutedEventArgs e)
        {
            RadioButton rb = sender as RadioButton;

            // The radio button's Tag must hold an integer, or Int32.Parse throws.
            int t = Int32.Parse(rb.Tag.ToString());

            SetButtons(t);

        }

        private void pg_Checked(object sender, RoutedEventArgs e)
        {
            RadioButton rb = sender as RadioButton;

            // The Tag gives the 0-based page number passed to ChangeButtonLabels.
            int pg = Int32.Parse(rb.Tag.ToString());
            ChangeButtonLabels(pg);
        }


        public delegate void DelegateFunction(LoadPresetSelection sender, string p, ref Label l, int tag);

        private void p_Click(object sender, RoutedEventArgs e)
        {
            Button button = sender as Button;
            int p = Int32.Parse(button.Tag.ToString());

            // The button text (for example "U05") names the preset, and the label goes by ref so
            // the handler can update the shown title.
            Preset(this, button.Content.ToString(), ref label[p], this.value);
        }
    }
}
