/*
 * Edits GPO job settings as a list of entries, one for each pin index 0–2 and each GPIO_STATE
 * value, each holding a GPO_CFG whose PropertyChanged is passed on as DataChanged. A host fills
 * and reads the list through SetData and GetData. Before a pin button is clicked, the host must
 * also call setPortConfig and set globaldevicedata. The up/down controls edit a time in seconds,
 * which is stored as whole milliseconds in job.ms and then written back as text. A pin button
 * opens a modal GPOBits dialog, and its bit changes go into the gpiobits of the entry that opened
 * it.
 */
using QuasaRel;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using SolreNor.Custom_Dialogs;
using static DSPControllerUI.BIT;

namespace WpfApplication2
{ 
    /// <summary>
    /// Interaction logic for GPOSetting.xaml
    /// </summary>
    public partial class GPOSetting : UserControl
    {
        public DSPControllerUI.DEVICE globaldevicedata;
        ObservableCollection<GPIO_ENTRY<GPO_CFG>> Entries = new ObservableCollection<GPIO_ENTRY<GPO_CFG>>();
        const float MAX_DEBOUCE_TIME = 60F;
        /// <summary>
        /// Position in Entries of the entry whose pin button opened the current dialog; Gpo_Click
        /// sets it before the dialog opens and gpochanged reads it.
        /// </summary>
        int buttontag_;
        PortConfig portconfig_;

        public GPOSetting()
        {
            InitializeComponent();
            int i = 0;
            int tag = 0;
            // Builds the entries index by index, with one entry per GPIO_STATE value inside each
            // index, so entries of the same pin sit next to each other.
            for(i=0;i< 3;i++)
            {
                foreach (GPIO_STATE enumVal in EnumUtil.GetValues<GPIO_STATE>())
                {
                    Entries.Add(new GPIO_ENTRY<GPO_CFG>()
                    {   Direction = GPIO_DIRECTION.OUT,
                        Index = i,
                        TagFromIndex = tag,
                        State = enumVal
                    });
                    // The tag runs 0, 1, 2… in step with the entry's position, so handlers can
                    // parse a control's Tag straight into an Entries index.
                    tag++;
                }
            }
            listView.ItemsSource = Entries;
            // Attaching an event handler to the list items
            foreach (GPIO_ENTRY<GPO_CFG> re in Entries)
            {
                var selectedEntry = re.cfg;
                // The handler is attached to the cfg objects that exist now, so later updates must
                // write into these objects rather than replace them.
                selectedEntry.PropertyChanged += (s, e) => OnDataChanged(e);
            }
        }
        public void SetData(List<GPO_CFG> cfg)
        {
            // A list of the wrong length is ignored without any error; otherwise position i is
            // copied into entry i, so the caller's order must match the one built in the
            // constructor.
            if (cfg.Count != Entries.Count)
            {
                return;
            }
            for (int i = 0; i < cfg.Count(); i++)
            {
                Entries[i].cfg.job = cfg[i].job;
            }
        }
        public List<GPO_CFG> GetData()
        {
            List<GPO_CFG> rlt = new List<GPO_CFG>();
            foreach (GPIO_ENTRY<GPO_CFG> re in Entries)
            {
                rlt.Add(re.cfg);
            }
            return rlt;
        }

        public void setPortConfig(PortConfig portconfig)
        {
            portconfig_ = portconfig;
        }

        public event EventHandler DataChanged;

        protected virtual void OnDataChanged(EventArgs e)
        {
            // The handler is copied to a local first so that an unsubscribe between the null check
            // and the call cannot leave a null delegate.
            EventHandler handler = DataChanged;
            if (handler != null)
            {
                handler(this, e);
            }
        }


        /// <summary>
        /// Collects digits, '.', ',' and '-' up to the first other character, skips spaces and
        /// turns ',' into '.'; for example "1,5 s" becomes "1.5", and an empty result makes
        /// TryParse fail with fval 0.
        /// </summary>
        bool GetFloatFromString(ref string s, out float fval)
        {
            fval = 0; 
            string nString = "";
            char ch;
            for (int j = 0; j < s.Length; j++)
            {
                ch = s[j];
                if ((ch >= '0' && ch <= '9') || ch == '.' || ch == ',' || ch == '-')
                {
                    if (ch == ',')
                        nString = nString + '.';
                    else
                        nString = nString + ch;
                }
                else if (ch == ' ') { }
                else break;
            }
        // Invariant culture makes '.' the decimal point whatever the system locale is.
        return(System.Single.TryParse(nString, System.Globalization.NumberStyles.Float | System.Globalization.NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out fval));
        }


        private void value_ValueDown(object sender, RoutedEventArgs e)
        {
            UpDownControl ctrl = sender as UpDownControl;
            int i = int.Parse(ctrl.Tag.ToString());
            float val;
            string s1 = ctrl.Text;
            if (GetFloatFromString(ref s1, out val)) { 
                // One step is 0.1 s, which is 100 ms once stored.
                val = val - 0.1F;
                // Clamping to 0–60 s keeps the millisecond value within UInt16, since 60 s becomes
                // 60000.
                if (val < 0) val = 0;
                else if (val > MAX_DEBOUCE_TIME) val = MAX_DEBOUCE_TIME;
                // Adding 0.5 before the cast rounds to the nearest millisecond, so 1.2 s gives
                // 1200.5, which is stored as 1200.
                Entries[i].cfg_.job.ms = (UInt16)((1000F * val) + 0.5F);
            }
            // Rewrites the text from the stored value, so text that does not parse snaps back to
            // the last valid time.
            value_ValueCancelled(sender, e);
        }
        private void value_ValueUp(object sender, RoutedEventArgs e)
        {
            UpDownControl ctrl = sender as UpDownControl;
            int i = int.Parse(ctrl.Tag.ToString());
            float val;
            string s1 = ctrl.Text;
            if (GetFloatFromString(ref s1, out val)) { 
                val = val + 0.1F;
                if (val < 0) val = 0;
                else if (val > MAX_DEBOUCE_TIME) val = MAX_DEBOUCE_TIME;
                Entries[i].cfg.job.ms = (UInt16)((1000F * val) + 0.5F);
            }
            value_ValueCancelled(sender, e);
        }
        private void value_ValueChanged(object sender, RoutedEventArgs e)
        {
            UpDownControl ctrl = sender as UpDownControl;
            int i = int.Parse(ctrl.Tag.ToString());
            float val;
            string s1 = ctrl.Text;
            if (GetFloatFromString(ref s1, out val)) { 
                if (val < 0) val = 0;
                else if (val > MAX_DEBOUCE_TIME) val = MAX_DEBOUCE_TIME;
                Entries[i].cfg.job.ms = (UInt16)((1000F * val) + 0.5F);
            }
            value_ValueCancelled(sender, e);
        }
        private void value_ValueCancelled(object sender, RoutedEventArgs e)
        {
            UpDownControl ctrl = sender as UpDownControl;
            int i = int.Parse(ctrl.Tag.ToString());
            // Shows the stored milliseconds as seconds with one decimal; for example 1500 ms shows
            // as "1.5".
            string s1 = ((Entries[i].cfg.job.ms / 1000.0F)).ToString("F01", CultureInfo.InvariantCulture);
            Entries[i].cfg.job.ms_as_string = s1;
        }
        void gpochanged(object sender, RoutedEventArgs e)
        {
            GPOBits cfg = sender as GPOBits;
            var ctrl = e as GPOBitsEventArgs;
            if ((ctrl != null) && (cfg != null))
            {
                // Works on a local copy of gpiobits and assigns it back afterwards; ctrl.set picks
                // the mask row, otherwise the inv row is changed.
                GPIOBITS gpiobits = Entries[buttontag_].cfg.job.prm.gpiobits;
                if (ctrl.set)
                    setonebit(ref gpiobits.mask, ctrl.bit, ctrl.state);
                else
                    setonebit(ref gpiobits.inv, ctrl.bit, ctrl.state);
                Entries[buttontag_].cfg.job.prm.gpiobits = gpiobits;
            }
        }

        private void Gpo_Click(object sender, RoutedEventArgs e)
        {

            Button button = sender as Button;

            if (button != null)
            {
                // The button Tag holds the entry's position in Entries, which matches
                // TagFromIndex.
                buttontag_ = int.Parse(button.Tag.ToString());
                GPOBits cfg = new GPOBits();
                cfg.Owner = globaldevicedata.mainwindow;
                cfg.ShowInTaskbar = false;
                // The mouse position is relative to the owner window, so adding the owner's Left
                // and Top places the dialog 50 units right of and below the pointer.
                Point p = Mouse.GetPosition(cfg.Owner);
                cfg.Left = p.X + cfg.Owner.Left + 50;
                cfg.Top = p.Y + cfg.Owner.Top + 50;
                cfg.Resources = cfg.Owner.Resources;
                cfg.Title = "Setting GPI Mask";
                cfg.setRowTitle(0,"MASK");
                cfg.setRowTitle(1,"INV");
                bool fpinusable = false;
                List<AMP_GPIO_PORT> ports = portconfig_.GetData();
                for (int i = 0; i < 3; i++)
                {
                    // A pin can be chosen only if its port is configured as DigitalIn and it is
                    // not the pin given by buttontag_ / 2; for example tag 3 rules out pin 1.
                    if (ports[i].mode == (AMP_GPIO_MODE.DigitalIn) && 
                        i != (buttontag_ / 2)) {
                        fpinusable = true;
                    } else {
                        cfg.DisablePin(i);
                    }
                }
                // When every pin is disabled the dialog is never shown, and a warning appears
                // instead.
                if (fpinusable)
                {
                    GPIOBITS gpiobits = Entries[buttontag_].cfg.job.prm.gpiobits;
                    cfg.Update(ref gpiobits);
                    // The dialog is new for each click, so the handler is attached once per
                    // dialog, and ShowDialog blocks until it closes.
                    cfg.GPOBitsParameter += new RoutedEventHandler(gpochanged);
                    cfg.ShowDialog();
                }
                else
                {
                    MessageBox.Show("NOTE: No Pins are available to configure!", "Set GPO ", MessageBoxButton.OK, MessageBoxImage.Warning, MessageBoxResult.No);
                }

            }

        }   
    }



    public class NumericalTextBox : TextBox
    {
        public NumericalTextBox()
        {
            PreviewTextInput += TextBox1_PreviewTextInput;
            DataObject.AddPastingHandler(this, TextBoxPasting);
        }

        public int MinValue { get; set; }
        public int MaxValue { get; set; }

        private void TextBox1_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            // Marking the input handled drops any typed text that is not made only of digits.
            e.Handled = !IsTextAllowed(e.Text);
            base.OnPreviewTextInput(e);
        }

        private static bool IsTextAllowed(string text)
        {
            Regex regex = new Regex("^[0-9]+$");
            return regex.IsMatch(text);
        }

        private void TextBoxPasting(object sender, DataObjectPastingEventArgs e)
        {
            // A paste is cancelled unless it is string data made only of digits.
            if (e.DataObject.GetDataPresent(typeof(String)))
            {
                String text = (String)e.DataObject.GetData(typeof(String));
                if (!IsTextAllowed(text))
                {
                    e.CancelCommand();
                }
            }
            else
            {
                e.CancelCommand();
            }
        }
    }
}
