/*
 * Edits ten RX job entries, each holding a JOB_CFG_RX whose PropertyChanged is raised as
 * DataChanged, and shows them in listView. SetData and GetData move id and job in list order. The
 * job number text box commits on Return or Tab and reverts on Escape. A pin button opens a modal
 * GPOBits dialog whose set and clear bits are written into the gpobits of the entry that opened
 * it. The host must call setPortConfig and set globaldevicedata before a pin button is clicked.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using SolreNor.Custom_Dialogs;
using QuasaRel;
using static DSPControllerUI.BIT;

namespace WpfApplication2
{ 
    /// <summary>
    /// Interaction logic for RXJobSetting.xaml
    /// </summary>
    public partial class RXJobSetting : UserControl
    {
        public DSPControllerUI.DEVICE globaldevicedata;
        ObservableCollection<RXTXJobEntry<JOB_CFG_RX>> Entries = new ObservableCollection<RXTXJobEntry<JOB_CFG_RX>>();
        /// <summary>
        /// Position in Entries of the entry whose pin button opened the current dialog; Gpo_Click
        /// sets it and gpochanged reads it.
        /// </summary>
        int buttontag_;
        PortConfig portconfig_;

        public RXJobSetting()
        {
            InitializeComponent();
            int tag = 0;
            for (int i = 0; i < 10; i++)
            {
                Entries.Add(new RXTXJobEntry<JOB_CFG_RX>()
                {
                    TagFromIndex = tag,
                });
                // The tag matches the entry's position, so a control's Tag can be parsed directly
                // into an Entries index.
                tag++;
            }
            listView.ItemsSource = Entries;
            // Attaching an event handler to the list items
            foreach (RXTXJobEntry<JOB_CFG_RX> re in Entries)
            {
                var selectedEntry = re.cfg;
                selectedEntry.PropertyChanged += (s, e) => OnDataChanged(e);
            }
        }
        public void SetData(List<JOB_CFG_RX> cfg)
        {
            // A list that does not have exactly ten items is ignored; otherwise id and job are
            // written into the existing cfg objects, which keeps the constructor's handlers on
            // them.
            if (cfg.Count != Entries.Count)
            {
                return;
            }
            for (int i = 0; i < cfg.Count() ; i++)
            {
                Entries[i].cfg.id = cfg[i].id;
                Entries[i].cfg.job = cfg[i].job;
            }
        }
        public List<JOB_CFG_RX> GetData()
        {
            List<JOB_CFG_RX> rlt = new List<JOB_CFG_RX>();
            foreach (RXTXJobEntry<JOB_CFG_RX> re in Entries)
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
        private void JobNo_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            TextBox ctrl = sender as TextBox;

            int i = int.Parse(ctrl.Tag.ToString());
            // Only Return and Tab commit; other keys return early so that typing goes through as
            // usual.
            if ((e.Key == Key.Return) || (e.Key == Key.Tab))
            {
                int val;
                if (int.TryParse(ctrl.Text, out val))
                {
                    // The value is clamped to 0–0xffff, so "70000" is stored as 65535 and "-5" as
                    // 0; text that does not parse leaves id unchanged.
                    if (val < 0) val = 0;
                    else if (val > 0xffff) val = 0xffff;
                    Entries[i].cfg.id = val;
                }
                e.Handled = true;
            }
            else if (e.Key == Key.Escape)
            {
                // Escape does not store anything, and the text is then restored from the stored
                // id.
                e.Handled = true;
            }
            else
            {
                return;
            }
            // Rewrites the text from the stored id, so the box always ends up showing the value
            // that was actually stored.
            JobNo_LostFocus(sender, e);
        }
        private void JobNo_LostFocus(object sender, RoutedEventArgs e)
        {
            TextBox ctrl = sender as TextBox;
            int i = int.Parse(ctrl.Tag.ToString());
            ctrl.Text = Entries[i].cfg.id.ToString();
        }
        void gpochanged(object sender, RoutedEventArgs e)
        {
            GPOBits cfg = sender as GPOBits;
            var ctrl = e as GPOBitsEventArgs;
            if ((ctrl != null) && (cfg != null))
            {
                // Works on a local copy of gpobits and assigns it back afterwards; ctrl.set
                // chooses the set mask, otherwise the clear mask is changed.
                GPOBITS gpobits = Entries[buttontag_].cfg.job.prm.gpobits;
                if (ctrl.set)
                {
                    setonebit(ref gpobits.set, ctrl.bit, ctrl.state);
                }
                else
                {
                    setonebit(ref gpobits.clr, ctrl.bit, ctrl.state);
                }
                Entries[buttontag_].cfg.job.prm.gpobits = gpobits;
            }
        }

        private void Gpo_Click(object sender, RoutedEventArgs e)
        {

            Button button = sender as Button;

            if (button != null)
            {
                // The button Tag holds the entry's position in Entries, which gpochanged later
                // uses through buttontag_.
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
                cfg.Title = "Setting GPO Pins";
                bool fpinusable = false;
                List<AMP_GPIO_PORT> ports = portconfig_.GetData();
                for (int i = 0; i < 3; i++)
                {
                    // Only ports configured as DigitalOut are offered, and every other pin is
                    // disabled in the dialog.
                    if (ports[i].mode == (AMP_GPIO_MODE.DigitalOut))
                    {
                        fpinusable = true;
                    } else {
                        cfg.DisablePin(i);
                    }
                }
                // When no pin is an output the dialog is never shown, and a warning appears
                // instead.
                if (fpinusable)
                {
                    GPOBITS gpobits = Entries[buttontag_].cfg.job.prm.gpobits;
                    cfg.Update(ref gpobits);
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
}
