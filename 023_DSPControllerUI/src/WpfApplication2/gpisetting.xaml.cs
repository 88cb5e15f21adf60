/*
 * Backs the input-pin settings view, with one row per input pin and state, each holding a GPI_CFG.
 * The parent pushes configs in with SetData and reads the live objects back with GetData. Any
 * property change inside a row, including changes forwarded from its job and parameters, is raised
 * as DataChanged. The time editors parse, clamp and store milliseconds, and the GPO button opens a
 * modal dialog whose bit edits are written back into the chosen row.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Globalization;

using System.Collections.ObjectModel;



using QuasaRel;
using SolreNor.Custom_Dialogs;
namespace WpfApplication2
{
    public partial class GPISetting : UserControl
    {

        /// <summary>
        /// Upper clamp for the debounce time in seconds; 60 s is stored as 60000 ms, which fits in
        /// UInt16.
        /// </summary>
        private const float MAX_DEBOUCE_TIME = 60.0f;
        private ObservableCollection<GPIO_ENTRY<GPI_CFG>> Entries = new ObservableCollection<GPIO_ENTRY<GPI_CFG>>();
        public DSPControllerUI.DEVICE globaldevicedata;
        /// <summary>
        /// Tag of the row whose GPO button was clicked last; gpochanged uses it to find the row to
        /// edit.
        /// </summary>
        private int buttontag_;

        public GPISetting()
        {
            InitializeComponent();

            // Tags run 0, 1, 2 and so on in the order rows are added, so a control's Tag is also
            // its index in Entries.
            int tag = 0;

            // fill in listview
            for (int i = 0; i < 3; i++)
            {
                foreach (var s in EnumUtil.GetValues<GPIO_STATE>())
                {
                    Entries.Add(new GPIO_ENTRY<GPI_CFG>() { Direction = GPIO_DIRECTION.IN, Index = i,  TagFromIndex = tag , State = s});
                    tag++;
                }
            }

            listView.ItemsSource = Entries;
        
            foreach (var e in Entries)
            {
               // The PropertyChangedEventArgs are passed on unchanged, so DataChanged listeners
               // get the changed property name, such as "ms" or "gpobits".
               e.cfg.PropertyChanged += (s, ea) =>
               {
                    OnDataChanged(ea);
                };

            }
        }
    
        // called by parent to syncronize data with child control

        public void SetData(List<GPI_CFG> cfg)
        {
            // update every element
            if (cfg.Count != Entries.Count)
                return;

            // A list of another length has already been ignored without error. Only job and ms are
            // copied per row, and the ms setter also refreshes the shown seconds text.
            for (int i = 0; i < cfg.Count(); i++)
            {
                Entries[i].cfg.job = cfg[i].job;
                Entries[i].cfg.ms = cfg[i].ms;
            }
        }

        // called by parent when child commits data to AMPS device

        public List<GPI_CFG> GetData()
        {
            List<GPI_CFG> ret = new List<GPI_CFG>();

            foreach (var e in Entries)
            {
                // The rows' own GPI_CFG objects are returned, not copies, so later edits in this
                // control change them too.
                ret.Add(e.cfg);
            }

            return ret;

        }

        PortConfig portconfig_;
        /// <summary>
        /// Must be set before any GPO button is clicked, since Gpo_Click reads pin modes from it.
        /// </summary>
        public void setPortConfig(PortConfig portconfig)
        {
            portconfig_ = portconfig;
        }
        
        public event EventHandler DataChanged;
        
        protected virtual void OnDataChanged(EventArgs e)
        {
            EventHandler handler = DataChanged;
            if (handler != null)
                handler(this, e);
        }

        /// <summary>
        /// Keeps digits, '.', '-' and ',' (turned into '.'), skips spaces and stops at the first
        /// other character before parsing with the invariant culture. "1,5 s" gives 1.5. Text with
        /// no leading number leaves an empty string, so the method returns false with fval 0.
        /// </summary>
        bool GetFloatFromString(ref string s, out float fval)
        {
            fval = 0.0f;
            String res = "";

            foreach (var ch in s)
            {
                if ((ch >= '0' && ch <= '9') || (ch == '.') || (ch == ',') || (ch == '-'))
                {
                    if (ch == ',')
                        res += '.';
                    else
                        res += ch;
                }
                else if (ch == ' ')
                {
                    continue;
                }
                else
                {
                    break;
                }
            }
            return float.TryParse(res, NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign |
            NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowExponent | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out fval);
        }

        private void value_ValueDown(object sender, RoutedEventArgs e)
        {

            var c = sender as UpDownControl;
            // The control's Tag must be the row index as text; int.Parse throws otherwise.
            int tag = int.Parse(c.Tag.ToString());

            float fval;
            string s = c.Text;

            if (GetFloatFromString(ref s, out fval))
            {

                // "1.5" steps down to 1.4 and stores 1400. The + 0.5 before the cast rounds to the
                // nearest millisecond instead of truncating.
                fval -= 0.1f;
                // clamp values to 0 through MAX_DEBOUCE_TIME
                if (fval < 0.0f)
                    fval = 0.0f;
                else if (fval > MAX_DEBOUCE_TIME)
                    fval = MAX_DEBOUCE_TIME;

                // writeback to the original field to trigger value change
                Entries[tag].cfg.ms = (UInt16)((fval * 1000.0f) + 0.5f);
          }

            // The text is always rewritten from the stored ms, so unparsable input reverts to the
            // last valid value.
            value_ValueCancelled(sender, e);
        }

        private void value_ValueUp(object sender, RoutedEventArgs e)
        {

            var c = sender as UpDownControl;
            int tag = int.Parse(c.Tag.ToString());

            float fval;
            string s = c.Text;

            if (GetFloatFromString(ref s, out fval))
            {

                fval += 0.1f;
                // clamp values to 0 through MAX_DEBOUCE_TIME
                if (fval < 0.0f)
                    fval = 0.0f;
                else if (fval > MAX_DEBOUCE_TIME)
                    fval = MAX_DEBOUCE_TIME;

                // writeback to the original field to trigger value change
                Entries[tag].cfg.ms = (UInt16)((fval * 1000.0f) + 0.5f);

                
            }


            value_ValueCancelled(sender, e);
        }


        private void value_ValueChanged(object sender, RoutedEventArgs e)
        {

            var c = sender as UpDownControl;
            int tag = int.Parse(c.Tag.ToString());

            float fval;
            string s = c.Text;

            // "2.34" stores 2340 ms, and the text is then rewritten as "2.3" while ms keeps 2340.
            if (GetFloatFromString(ref s, out fval))
            {
                // clamp values to 0 through MAX_DEBOUCE_TIME
                if (fval < 0.0f)
                    fval = 0.0f;
                else if (fval > MAX_DEBOUCE_TIME)
                    fval = MAX_DEBOUCE_TIME;

                // writeback to the original field to trigger value change
                Entries[tag].cfg.ms = (UInt16)((fval * 1000.0f) + 0.5f);
            }


            value_ValueCancelled(sender, e);
        }

        private void value_ValueCancelled(object sender, RoutedEventArgs e)
        {
            var c = sender as UpDownControl;
            int tag = int.Parse(c.Tag.ToString());

            String newval = (Entries[tag].cfg.ms/1000.0f).ToString("F01", CultureInfo.InvariantCulture);

            Entries[tag].cfg.ms_as_string = newval;
        }

        private void gpochanged(object sender, RoutedEventArgs e)
        {

            var gg = sender as GPOBits;
            var gea = e as GPOBitsEventArgs;

            if ((gea != null) && (gg != null))
            { 
                var newbits = Entries[buttontag_].cfg.job.prm.gpobits;

                if(gea.set)
                    DSPControllerUI.BIT.setonebit(ref newbits.set,gea.bit,gea.state);
                else
                    DSPControllerUI.BIT.setonebit(ref newbits.clr, gea.bit, gea.state);

                // Writing back through the setter raises "gpobits". JOB_PRM's owners forward that
                // up to this row's GPI_CFG, so it leaves as DataChanged.
                Entries[buttontag_].cfg.job.prm.gpobits = newbits;   
            }
        }

        private void Gpo_Click(object sender, RoutedEventArgs e)
        {
            var b = sender as Button;

            if (b != null)
            {
                buttontag_ = int.Parse(b.Tag.ToString());
                
                GPOBits gg = new GPOBits();
                Window w = globaldevicedata.mainwindow as Window;

                gg.Owner = w;
                gg.ShowInTaskbar = false;

                // The dialog opens 50 pixels right of and below the cursor, measured from the
                // owner window's top-left corner.
                Point p = Mouse.GetPosition(gg.Owner);
                gg.Left = p.X + gg.Owner.Left + 50;
                gg.Top = p.Y + gg.Owner.Top + 50;

                gg.Resources = gg.Owner.Resources;

                gg.Title = "Setting GPO Pins";

                bool any_available = false;

                var gpiocfg = portconfig_.GetData();

                // A pin is offered only if its port is a digital output and it is not this row's
                // own pin. tag / 2 maps tags 0–1 to pin 0, 2–3 to pin 1 and 4–5 to pin 2, which
                // matches the constructor's order when GPIO_STATE has two values.
                for (int i = 0; i < 3; i++)
                {
                    if ((gpiocfg[i].mode == AMP_GPIO_MODE.DigitalOut) && (i != (buttontag_ / 2)))
                        any_available = true;
                    else
                        gg.DisablePin(i);
                }

                if (any_available)
                {
                    // read values
                    var newbits = Entries[buttontag_].cfg.job.prm.gpobits;
                    gg.Update(ref newbits);
                    gg.GPOBitsParameter += new RoutedEventHandler(gpochanged);
                    // ShowDialog blocks, so buttontag_ keeps this row for every gpochanged call
                    // the dialog makes.
                    gg.ShowDialog();
                }
                else
                {
                    MessageBox.Show("NOTE: No Pins are available to configure!", "Set GPO ",
                           MessageBoxButton.OK, MessageBoxImage.Exclamation,
                                MessageBoxResult.No,
                                MessageBoxOptions.None);
                }
            }
        }

    }
}
