/*
 * Edits a table of ten transmit job rows, each holding a job id, a time kept in milliseconds and a
 * set of GPIO mask and invert bits. Rows are created in the constructor and bound to listView, and
 * every row's cfg PropertyChanged is re-raised as DataChanged. Control handlers find their row by
 * parsing the sender's Tag as an index into Entries, write clamped values into that row's cfg,
 * then rewrite the shown text from the stored value. The GPO dialog reads port modes from the
 * PortConfig given to setPortConfig and needs globaldevicedata for its owner window.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using QuasaRel;

using SolreNor.Custom_Dialogs;

namespace WpfApplication2
{
    public partial class TXJobSetting : UserControl
    {
        //
        // Private Properties
        //
        private const float MAX_DEBOUCE_TIME = 60; // 60 seconds

        ObservableCollection<RXTXJobEntry<JOB_CFG_TX>> Entries = new ObservableCollection<RXTXJobEntry<JOB_CFG_TX>>();

        public TXJobSetting()
        {
            InitializeComponent();

            int i, index;

            index = 0;
            for(i=0; i<10; i++)
            {
                // TagFromIndex follows the row position, so control Tags parse back to that same
                // Entries index, 0 to 9.
                Entries.Add(new RXTXJobEntry<JOB_CFG_TX>() { TagFromIndex = index });
                index++;
            }

            listView.ItemsSource = Entries;

            // The forwarded arguments are the PropertyChangedEventArgs of the changed cfg.
            foreach(var entry in Entries)
            {
                entry.cfg.PropertyChanged += (s, e) => OnDataChanged(e);
            }
        }

        public void SetData(List<JOB_CFG_TX> cfg)
        {
            // A list of a different length is ignored entirely; nothing is partly copied.
            if (cfg.Count != Entries.Count) return;

            for(int index=0; index<cfg.Count();index++)
            {
                // Only id and job are copied into the existing cfg objects, so their
                // PropertyChanged subscriptions stay attached.
                Entries[index].cfg.id = cfg[index].id;
                Entries[index].cfg.job = cfg[index].job;
            }
        }


        public List<JOB_CFG_TX> GetData()
        {
            List<JOB_CFG_TX> data = new List<JOB_CFG_TX>();

            foreach (var e in Entries)
            {
                data.Add(e.cfg);
            }

            return data;
        }

        public void setPortConfig(PortConfig portconfig)
        {
            // Kept for Gpo_Click, which reads the first three port modes from it.
            portconfig_ = portconfig;
        }

        //
        // Events overwrites
        //
        public event EventHandler DataChanged;

        protected virtual void OnDataChanged(EventArgs e)
        {
            EventHandler handler = DataChanged;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        //
        // Private Methods
        //

        // Debounce value
        private bool GetFloatFromString(ref string s, out float fval)
        {
            // set default return value:
            fval = 0.0f;

            // filter input
            string numstr = "";
            // Keeps digits, '.', '-' and ',' (turned into '.'), skips spaces, and stops at the
            // first other character. "1,5 s" becomes "1.5" and parses as 1.5, and "1,000" becomes
            // "1.000" and parses as 1. If nothing is kept, parsing fails and fval is 0.
            foreach (char c in s)
            {
                if ((c >= '0' && c <= '9') || c == '.' || c == ',' || c == '-')
                {
                    if (c == ',')
                        numstr += '.';
                    else
                        numstr += c;
                }
                else if (c == ' ')
                {
                    continue;
                }
                else break;
            }
            return (float.TryParse(numstr,
                                   System.Globalization.NumberStyles.Float | System.Globalization.NumberStyles.AllowThousands,
                                   System.Globalization.CultureInfo.InvariantCulture,
                                   out fval));
        }


        private void value_ValueDown(object sender, RoutedEventArgs e)
        {
            UpDownControl SetControl = (UpDownControl)sender;

            int index = int.Parse(SetControl.Tag.ToString());

            float fval;
            string sval = SetControl.Text;
            if (GetFloatFromString(ref sval, out fval))
            {
                // Steps down one second, then clamps to 0..60 s.
                fval -= 1;
                if (fval < 0.0f)
                    fval = 0;
                if (fval > MAX_DEBOUCE_TIME)
                    fval = MAX_DEBOUCE_TIME;

                // Stored in whole milliseconds with rounding: 1.5 s gives (ushort)1500.5 = 1500,
                // and 60 s gives 60000, which fits a ushort.
                Entries[index].cfg.job.ms = (ushort)(1000.0f * fval + 0.5f);
            }

            // Update display
            value_ValueCancelled(sender, e);
        }

        private void value_ValueUp(object sender, RoutedEventArgs e)
        {
            UpDownControl SetControl = (UpDownControl)sender;

            int index = int.Parse(SetControl.Tag.ToString());

            float fval;
            string sval = SetControl.Text;
            if (GetFloatFromString(ref sval, out fval))
            {
                // Steps up one second, clamped the same way.
                fval += 1;
                if (fval < 0.0f)
                    fval = 0;
                if (fval > MAX_DEBOUCE_TIME)
                    fval = MAX_DEBOUCE_TIME;

                Entries[index].cfg.job.ms = (ushort)(1000.0f * fval + 0.5f);
            }

            // Update display
            value_ValueCancelled(sender, e);

        }

        private void value_ValueChanged(object sender, RoutedEventArgs e)
        {
            UpDownControl SetControl = (UpDownControl)sender;

            int index = int.Parse(SetControl.Tag.ToString());

            float fval;
            string sval = SetControl.Text;
            if (GetFloatFromString(ref sval, out fval))
            {
                // A typed value is only clamped, not stepped; unparsable text leaves ms unchanged.
                if (fval < 0.0f)
                    fval = 0;
                if (fval > MAX_DEBOUCE_TIME)
                    fval = MAX_DEBOUCE_TIME;

                Entries[index].cfg.job.ms = (ushort)(1000.0f * fval + 0.5f);
            }

            // Update display
            value_ValueCancelled(sender, e);
        }

        private void value_ValueCancelled(object sender, RoutedEventArgs e)
        {
            UpDownControl SetControl = (UpDownControl)sender;

            int index = int.Parse(SetControl.Tag.ToString());

            // Update Display
            string str = (Entries[index].cfg.job.ms / 1000.0f).ToString("F01", CultureInfo.InvariantCulture);
            // Rewrites the text from the stored ms with one decimal, so a clamped or rejected
            // entry shows the value actually kept: 1500 gives "1.5".
            Entries[index].cfg.job.ms_as_string = str;
        }

        #region JOB

        private void JobNo_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            TextBox value = sender as TextBox;
            int index = int.Parse(value.Tag.ToString());

            // Return or Tab commits the text and Escape discards it; both are marked handled. Any
            // other key returns early so typing proceeds normally.
            if ((e.Key == Key.Return) || (e.Key == Key.Tab))
            {
                // Read Value
                int j;
                if (int.TryParse(value.Text, out j))
                {
                    if (j < 0) j = 0;
                    // The id is clamped to 0..65535; non-numeric text keeps the old id.
                    if (j > 0xFFFF) j = 0xFFFF;

                    Entries[index].cfg.id = j;
                }

                e.Handled = true;
            }
            else if (e.Key == Key.Escape)
            {
                e.Handled = true;
            }
            else return;

            // Update Display
            JobNo_LostFocus(sender, e);
        }

        private void JobNo_LostFocus(object sender, RoutedEventArgs e)
        {
            TextBox value = sender as TextBox;
            int index = int.Parse(value.Tag.ToString());

            // Update Display
            value.Text = Entries[index].cfg.id.ToString();
        }
        #endregion JOB

        #region GPIO

        /// <summary>
        /// Remembers the row whose GPO dialog is open, linking Gpo_Click to gpochanged.
        /// </summary>
        int buttontag_ = 0;

        private PortConfig portconfig_ = null;

        private void gpochanged(object sender, RoutedEventArgs e)
        {
            GPOBits obj = sender as GPOBits;
            GPOBitsEventArgs gargs = e as GPOBitsEventArgs;

            if ((gargs != null) && (obj != null))
            {
                // The row's bits are read into val, one bit is changed, then val is written back;
                // set true edits mask, set false edits inv.
                GPIOBITS val = Entries[buttontag_].cfg.job.prm.gpiobits;

                if (gargs.set)
                {
                    DSPControllerUI.BIT.setonebit(ref val.mask, gargs.bit, gargs.state);
                }
                else
                {
                    DSPControllerUI.BIT.setonebit(ref val.inv, gargs.bit, gargs.state);
                }

                Entries[buttontag_].cfg.job.prm.gpiobits = val;
            }
        }

        public DSPControllerUI.DEVICE globaldevicedata;

        private void Gpo_Click(object sender, RoutedEventArgs e)
        {
            Button obj = sender as Button;

            if (obj != null)
            {
                buttontag_ = int.Parse(obj.Tag.ToString());

                // Create dialog for configuration
                GPOBits control = new GPOBits();

                control.Owner = globaldevicedata.mainwindow;
                control.ShowInTaskbar = false;

                // Places the dialog 50 px right of and below the mouse, converting the
                // owner-relative position to screen coordinates with the owner's Left and Top.
                System.Windows.Point mp = Mouse.GetPosition(control.Owner);
                control.Left = mp.X + control.Owner.Left + 50;
                control.Top = mp.Y + control.Owner.Top + 50;
                control.Resources = control.Owner.Resources;
                control.Title = "Setting GPI Mask";
                control.setRowTitle(0, "MASK");
                control.setRowTitle(1, "INV");

                bool allfine = false;

                List<AMP_GPIO_PORT> portdata = portconfig_.GetData();

                // Needs at least three ports; pins whose mode is not DigitalIn are disabled, and
                // the dialog opens only if at least one is DigitalIn.
                for (int i = 0; i < 3; i++)
                {
                    if (portdata[i].mode == AMP_GPIO_MODE.DigitalIn)
                    {
                        allfine = true;
                    }
                    else
                    {
                        control.DisablePin(i);
                    }
                }

                if (allfine)
                {
                    // The dialog starts from the row's current bits, and edits arrive through
                    // gpochanged while ShowDialog blocks.
                    GPIOBITS gpi_IH = Entries[buttontag_].cfg.job.prm.gpiobits;
                    control.Update(ref gpi_IH);

                    // Subscribe to the event
                    control.GPOBitsParameter += new RoutedEventHandler(gpochanged);

                    // Show dialog to edit the GPI mask
                    control.ShowDialog();
                }
                else
                {
                    System.Windows.MessageBox.Show("NOTE: No Pins are available to configure!", "Set GPO ", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning, System.Windows.MessageBoxResult.No, System.Windows.MessageBoxOptions.None);
                }
            }
        }
        #endregion GPIO
    }
}
