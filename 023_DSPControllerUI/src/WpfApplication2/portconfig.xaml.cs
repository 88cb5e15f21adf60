/*
 * Holds three GPIO ports, indices 0–2, each starting as DigitalIn and off, and shows them in the
 * Ports list. A change to any port's properties is raised as DataChanged. SetData copies mode and
 * On into the existing port objects, and GetData returns the ports in index order; the GPO and RX
 * job editors read that order to decide which pins they may offer.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;

namespace WpfApplication2
{
    public partial class PortConfig : UserControl
    {
        ObservableCollection<AMP_GPIO_PORT> Entries = new ObservableCollection<AMP_GPIO_PORT>();

        public PortConfig()
        {
            InitializeComponent();
            for (int i = 0; i < 3 ; i++)
            {
                Entries.Add(new AMP_GPIO_PORT()
                {
                    mode = AMP_GPIO_MODE.DigitalIn,
                    Index = i,
                    On = false
                });
            }
            Ports.ItemsSource = Entries;
            foreach (AMP_GPIO_PORT porte in Entries)
            {
                var selectedEntry = porte;
                selectedEntry.PropertyChanged += (s, e) => OnDataChanged(e);
            }             
        }
        public void SetData(List<AMP_GPIO_PORT> cfg)
        {
            // A list of the wrong length is ignored; each port otherwise takes mode and On from
            // the same position, and Index is left as it is.
            if (cfg.Count != Entries.Count)
            {
                return;
            }
            for (int i = 0; i < cfg.Count(); i++)
            {
                Entries[i].mode = cfg[i].mode;
                Entries[i].On = cfg[i].On;
            }
        }

        public List<AMP_GPIO_PORT> GetData()
        {
            List<AMP_GPIO_PORT> rlt = new List<AMP_GPIO_PORT>();
            foreach (AMP_GPIO_PORT port in Entries)
            {
                rlt.Add(port);
            }
            return rlt;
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
    }


}
