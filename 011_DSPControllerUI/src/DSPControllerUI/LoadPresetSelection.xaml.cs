/*
 * Shows a window of ten preset buttons, each paired with a label, whose texts come from a
 * comma-separated title list read from the device through the native fnPtrCommand call.
 * UpdatePresetTitles fetches that list, and ChangeButtonLabels maps a page number onto button
 * texts and title indexes, with the u, f, pg1 and pg2 toggles choosing the prefix and page.
 * SetButtons shows either the full page or only the first button. A click hands the button text
 * and its label to the Preset delegate, then raises the bubbling Parameter event carrying the same
 * text.
 */
using System;
using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Controls;
using System.Text;
using System.Runtime.InteropServices;
using System.Linq;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for loadpresetselection.xaml
    /// </summary>
    public partial class LoadPresetSelection : Window
    {
        private StringBuilder Buffer = new StringBuilder(1024);
        /// <summary>
        /// Filled in the constructor so index n holds the control named with n+1 (btn[0] is p1,
        /// label[0] is pn1); p_Click uses a button's Tag as an index into label, so tags must
        /// follow this order.
        /// </summary>
        private Button[] btn = new Button[10];
        private Label[] label = new Label[10];

        /// <summary>
        /// Native entry point that writes its reply into the StringBuilder, so callers size the
        /// buffer before the call; its return value is ignored here.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI")]
        private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, StringBuilder s);

        /// <summary>
        /// Callback run on each preset click with the button text, the paired label passed by
        /// reference, and the window's value field.
        /// </summary>
        public delegate void DelegateFunction(LoadPresetSelection sender, string p, ref Label l, int tag);
        const int COUNT=10;

        public DEVICE globaldevicedata;
        public DelegateFunction Preset;
        public int value;

        /// <summary>
        /// Holds 21 empty titles until the first fetch; ChangeButtonLabels reads index pg*10+i in U
        /// mode and pg*10+i+20 in F mode, checking each index against the array length.
        /// </summary>
        public string[] presettitles = new string[] {"","","","","","","","","","",
                                                    "","","","","","","","","","",""};
        private bool enable_events;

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

        public void UpdatePresetTitles()
        {
            // With no device handle nothing is fetched, and the previous titles and labels stay.
            if (globaldevicedata.hdev != 0)
            {
                StringBuilder sb = new StringBuilder(2048);
                fnPtrCommand(globaldevicedata.hdev, CMD.PRESETTITLES, 0, 0, sb);
                // Split gives one entry per preset in device order, so index 0 is the title for
                // button U01.
                presettitles = sb.ToString().Split(',');
                // When u is checked the page follows pg1 or pg2, and if neither is checked the
                // labels are left unchanged; otherwise page 0 is shown.
                if (u.IsChecked == true)
                {
                    if (pg1.IsChecked == true)
                    {
                        ChangeButtonLabels(0);
                    }
                    else if (pg2.IsChecked == true)
                    {
                        ChangeButtonLabels(1);
                    }
                }
                else
                {
                    ChangeButtonLabels(0);
                }
            }
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // pg1 is checked before the fetch so that UpdatePresetTitles finds a page selected
            // when u is checked.
            pg1.IsChecked = true;
            UpdatePresetTitles();
            enable_events = true;
        }

        private void ChangeButtonLabels (int pg)
        {
            string l = "U";
            int i;
            Visibility v;
            // F mode relabels only the first button: pg 0 gives F01 with title 20, and pg 1 gives
            // F11 with title 30, which falls back to an empty label unless the list has more than
            // 30 entries. Visibility is left to SetButtons.
            if (f.IsChecked == true)
            {
                l = "F";
                for (i = 0; i < 1 ; i++)
                {
                    this.btn[i].Content = l + (pg * COUNT + 1 + i).ToString("D2");
                    int t = pg * COUNT + i+20;
                    this.label[i].Content = t < presettitles.Count() ?  presettitles[t] : "";
                }
            }
            else
            {
                // U mode relabels all ten buttons: pg 1 with i 3 gives button U14 and title index
                // 13, and indexes past the end of the list get an empty label.
                for (i = 0; i < COUNT; i++)
                {
                    this.btn[i].Content = l + (pg * COUNT + 1 + i).ToString("D2");
                    int t = pg * COUNT + i;
                    this.label[i].Content = t < presettitles.Count() ? presettitles[t] : "";
                    v = Visibility.Visible;
                    // On page 2 only U21 to U25 stay visible.
                    if ((pg == 2) && i >= 5) v = Visibility.Hidden;
                    this.btn[i].Visibility = this.label[i].Visibility = v;
                }
            }
        }
        
        /// <summary>
        /// fu 0 hides the page toggles and buttons 2 to 10, leaving only the first; any other value
        /// shows them all. Page 0 is selected afterwards.
        /// </summary>
        public void SetButtons (int fu)
        {
            enable_events = false;
            int i;
            if (fu == 0)
            {
                pg1.Visibility = pg2.Visibility = Visibility.Hidden;
                for (i = 1; i < COUNT; i++)
                {
                    btn[i].Visibility = Visibility.Hidden;
                    label[i].Visibility = Visibility.Hidden;
                }
            }
            else
            {
                pg1.Visibility = pg2.Visibility = Visibility.Visible;

                for (i = 1; i < COUNT; i++)
                {
                    btn[i].Visibility = Visibility.Visible;
                    label[i].Visibility = Visibility.Visible;
                }
            }
            // Setting pg1 raises its Checked event only when the value changes; when pg1 is
            // already checked no event fires, so page 0 is relabelled directly.
            if (pg1.IsChecked == false || pg1.IsChecked == null)
            {
                pg1.IsChecked = true;
            }
            else
            {
                ChangeButtonLabels(0);
            }
            enable_events = true;
        }

        /// <summary>
        /// Bubbles from this window up to its ancestors; handlers receive LoadPresetEventArgs.
        /// </summary>
        public static RoutedEvent ParameterEvent = 
            EventManager.RegisterRoutedEvent("Parameter", RoutingStrategy.Bubble, 
            typeof(RoutedEventHandler), typeof(LoadPresetSelection));

        public event RoutedEventHandler Parameter
        {
            add { AddHandler(ParameterEvent, value); }
            remove { RemoveHandler(ParameterEvent, value); }
        }

        private void fu_Checked(object sender, RoutedEventArgs e)
        {
            RadioButton rb = sender as RadioButton;
            int tag = int.Parse(rb.Tag.ToString());

            SetButtons(tag);
        }

        private void pg_Checked(object sender, RoutedEventArgs e)
        {
            RadioButton rb = sender as RadioButton;
            int tag = int.Parse(rb.Tag.ToString());

            ChangeButtonLabels(tag);
        }

        private void p_Click(object sender, RoutedEventArgs e)
        {
            Button button = sender as Button;
            // The Tag selects the paired label. Preset must be assigned before any click, since
            // invoking a null delegate throws.
            int tag = int.Parse(button.Tag.ToString());

            Preset(this, button.Content.ToString(), ref this.label[tag], value);

            // Raised after the delegate returns and carries the same button text, for example U14.
            LoadPresetEventArgs parameterEvent = new LoadPresetEventArgs(ParameterEvent);
            parameterEvent.loadpreset = button.Content.ToString();
            this.RaiseEvent(parameterEvent);

        }


    }

    /// <summary>
    /// Routed event data whose loadpreset field holds the clicked button's text.
    /// </summary>
    public class LoadPresetEventArgs : RoutedEventArgs
    {
        public string loadpreset;

        public LoadPresetEventArgs(RoutedEvent e)
            : base(e)
        {
        }
    }

}
