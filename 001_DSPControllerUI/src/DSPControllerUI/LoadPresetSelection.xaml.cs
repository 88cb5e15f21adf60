/*
 * Lets the user pick a device preset from a window of up to ten buttons, each paired with a label
 * showing the preset's title. Titles come from the device as one comma-separated string and are
 * cached in presettitles. Radio buttons choose the preset family (u/f, the latter using the "F"
 * prefix) and the page (pg1–pg3), and ChangeButtonLabels maps the family and page onto button text
 * and title indexes. A button click hands the chosen name to the Preset delegate, raises the
 * bubbling Parameter routed event, and then re-reads the titles from the device.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using DSP;
using IRISToolkit;

namespace DSPControllerUI
{
    public partial class LoadPresetSelection : Window
    {
        /// <summary>
        /// Native command entry point taking a device handle, a command, a channel, an index and a
        /// text buffer.
        /// </summary>
        [DllImport("RCM28DSPUI", EntryPoint = "fnPtrCommand")]
        private static extern Int32 fnPtrCommand(Int64 h, CMD cmd, Int32 c, Int32 idx, StringBuilder s);

        /// <summary>
        /// Bubbling routed event raised after a preset button is clicked; its arguments are
        /// LoadPresetEventArgs.
        /// </summary>
        public static RoutedEvent ParameterEvent = EventManager.RegisterRoutedEvent("Parameter", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(LoadPresetSelection));

        public DEVICE globaldevicedata;
        const Int32 COUNT = 10;
        StringBuilder Buffer = new StringBuilder(1024);
        Button[] btn = new Button[COUNT];
        Label[] label = new Label[COUNT];
        /// <summary>
        /// Cached preset titles, replaced by the split device reply in UpdatePresetTitles.
        /// </summary>
        String[] presettitles = new String[32];
        /// <summary>
        /// Callback receiving the window, the preset name (e.g. "U03"), the label beside the
        /// clicked button, and the value field.
        /// </summary>
        public delegate void DelegateFunction(LoadPresetSelection sender, String p, ref Label l, Int32 tag);
        public DelegateFunction Preset;

        public Int32 value;
        bool enable_events = false;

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


        /// <summary>
        /// Does nothing while no device handle is set. Otherwise it fetches the titles and relabels
        /// the page chosen by pg1–pg3 when u is checked, and page 0 in all other cases. If u is
        /// checked but no page is selected, the titles are cached and the labels are left as they
        /// were.
        /// </summary>
        public void UpdatePresetTitles()
        {
            if (globaldevicedata.hdev != 0)
            {
                StringBuilder sb = new StringBuilder(1024);
                fnPtrCommand(globaldevicedata.hdev, CMD.PRESETTITLES, 0, 0, sb);
                presettitles = sb.ToString().Split(',');
                if (u.IsChecked == true)
                {
                    if (pg1.IsChecked == true)
                        ChangeButtonLabels(0);
                    else if (pg2.IsChecked == true)
                        ChangeButtonLabels(1);
                    else if (pg3.IsChecked == true)
                        ChangeButtonLabels(2);
                }
                else
                    ChangeButtonLabels(0);
            }
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Selecting page 1 first lets UpdatePresetTitles find a checked page when u is
            // checked.
            pg1.IsChecked = true;
            UpdatePresetTitles();
            enable_events = true;
        }

        /// <summary>
        /// Buttons are numbered from pg * COUNT + 1 with two digits, so pg = 1 gives U11…U20.
        /// Titles are read from index pg * COUNT + i, which needs at least pg * 10 + 10 entries.
        /// </summary>
        void ChangeButtonLabels(Int32 pg)
        {
            String suffix = "U";
            Int32 i;

            // With f checked, only COUNT/5 = 2 slots are filled. For pg = 0 these are F01 and F02,
            // whose titles sit 30 entries further on, at indexes 30 and 31.
            if (f.IsChecked == true)
            {
                suffix = "F";
                for (i = 0; i < COUNT/5; i++)
                {
                    btn[i].Content = suffix + (pg * COUNT + 1 + i).ToString("D2");
        
                    label[i].Content = presettitles[pg*COUNT+i+30];
                }
                // In the F family, the second button is disabled and its label dimmed.
                p2.IsEnabled = false;
                pn2.Opacity = 0.4;
            }
            else
            {
                for (i = 0; i < COUNT; i++)
                {
                    btn[i].Content = suffix + (pg * COUNT + 1 + i).ToString("D2");

                     label[i].Content = presettitles[pg * COUNT + i];
                }
                p2.IsEnabled = true;
                pn2.Opacity = 1.0;
            }
        }

        /// <summary>
        /// fu == 0 hides the page selectors and slots 3–10, leaving two slots; any other value
        /// shows them all.
        /// </summary>
        public void SetButtons(Int32 fu)
        {
            enable_events = false;
            if (fu == 0)
            {
                pg1.Visibility = pg2.Visibility = pg3.Visibility = Visibility.Hidden;
                p3.Visibility = p4.Visibility = p5.Visibility = p6.Visibility = p7.Visibility = p8.Visibility = p9.Visibility = p10.Visibility = Visibility.Hidden;
                pn3.Visibility = pn4.Visibility = pn5.Visibility = pn6.Visibility = pn7.Visibility = pn8.Visibility = pn9.Visibility = pn10.Visibility = Visibility.Hidden;
            }
            else
            {
                pg1.Visibility = pg2.Visibility = pg3.Visibility = Visibility.Visible;
                p3.Visibility = p4.Visibility = p5.Visibility = p6.Visibility = p7.Visibility = p8.Visibility = p9.Visibility = p10.Visibility = Visibility.Visible;
                pn3.Visibility = pn4.Visibility = pn5.Visibility = pn6.Visibility = pn7.Visibility = pn8.Visibility = pn9.Visibility = pn10.Visibility = Visibility.Visible;
            }
            // Checking pg1 when it was not already checked raises its Checked handler, which
            // relabels the page. Only when pg1 was already checked does the page need relabelling
            // here.
            if (pg1.IsChecked != true)
                pg1.IsChecked = true;
            else
                ChangeButtonLabels(0);
            enable_events = true;
        }

        /// <summary>
        /// The radio button's Tag must parse as an integer, which is passed on as the fu argument
        /// of SetButtons.
        /// </summary>
        private void fu_Checked(object sender, RoutedEventArgs e)
        {
            RadioButton rb = sender as RadioButton;
            Int32 idx = Int32.Parse(rb.Tag.ToString());
            SetButtons(idx);
        }

        /// <summary>
        /// The page radio button's Tag is the zero-based page number.
        /// </summary>
        private void pg_Checked(object sender, RoutedEventArgs e)
        {
            RadioButton rb = sender as RadioButton;
            Int32 idx = Int32.Parse(rb.Tag.ToString());
            ChangeButtonLabels(idx);
        }

        public event RoutedEventHandler Parameter
        {
            add { AddHandler(ParameterEvent, value); }
            remove { RemoveHandler(ParameterEvent, value); }
        }

        /// <summary>
        /// The button Tag is the slot index into label. The delegate gets that label by ref so it
        /// can update it in place.
        /// </summary>
        private void p_Click(object sender, RoutedEventArgs e)
        {
            Button btn = sender as Button;
            Int32 idx = Int32.Parse(btn.Tag.ToString());
            Preset(this, btn.Content.ToString(), ref label[idx], value);
            LoadPresetEventArgs a = new LoadPresetEventArgs(LoadPresetSelection.ParameterEvent);
            a.loadpreset = btn.Content.ToString();
            RaiseEvent(a);
            UpdatePresetTitles();
        }
    }

    /// <summary>
    /// Carries the clicked button's text, e.g. "F02", as the preset name.
    /// </summary>
    public class LoadPresetEventArgs : RoutedEventArgs
    {
        public String loadpreset;

        public LoadPresetEventArgs(RoutedEvent e)
            : base(e)
        {

        }
    }

}
