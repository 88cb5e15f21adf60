/*
 * Represents a transmit job: a TX_JOB_FUNCTION, an inverse flag, a time in milliseconds mirrored
 * as seconds text, and a JOB_PRM whose change events are re-raised with their original sender.
 */
using System;
using System.Linq;
using System.Collections.Generic;

namespace WpfApplication2
{
    public class TX_JOB : BasePropertyClass
    {
        public TX_JOB()
        {
            
            prm = new WpfApplication2.JOB_PRM();
            prm.PropertyChanged += (s, e) =>
            {
                // forward notify from jobparm to the job itself
                NotifyAnyChanged(s, e.PropertyName);
            };       

        }

        private TX_JOB_FUNCTION fnct_;
        public TX_JOB_FUNCTION fnct
        {
            get { return fnct_; }
            set { fnct_ = value; NotifyPropertyChanged("fnct"); }
        }

        private bool inverse_;
        public bool inverse
        {
            get { return inverse_; }
            set { inverse_ = value; NotifyPropertyChanged("inverse"); }
        }

        private ushort ms_;
        public ushort ms
        {
            get { return ms_; }
            set
            {
                ms_ = value;
                // ms 1500 becomes "1.5", and the largest ushort, 65535, shows as "65.5". The
                // invariant culture keeps the '.' separator whatever the system locale.
                ms_as_string = (ms_ / 1000.0f).ToString("F01", System.Globalization.CultureInfo.InvariantCulture);
                NotifyPropertyChanged("ms");
            }
        }

        private JOB_PRM prm_;
        public JOB_PRM prm
        {
            get { return prm_; }
            // Replacing prm raises no notification.
            set { prm_ = value; }
        }

        private string ms_as_string_;
        public String ms_as_string
        {
            get { return ms_as_string_; }
            // Setting the text alone leaves ms unchanged; only the ms setter keeps the two in
            // step.
            set { ms_as_string_ = value; NotifyPropertyChanged("ms_as_string"); }
        }



        public static IEnumerable<TX_JOB_FUNCTION> Functions { get { return EnumUtil.GetValues<TX_JOB_FUNCTION>(); } }
    }
}
