/*
 * Configures one digital input: an enabled flag, a time in milliseconds with its seconds text for
 * the edit box, and an RX_JOB. The job's change events, including those forwarded from its
 * parameters, are re-raised through NotifyAnyChanged.
 */
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.CodeDom;

namespace WpfApplication2
{
    public class GPI_CFG : BasePropertyClass
    {

        public GPI_CFG()
        {

            job = new WpfApplication2.RX_JOB();
            job.PropertyChanged += (s, e) =>
            {
                // forward notify from job to gpi_cfg
                NotifyAnyChanged(s, e.PropertyName);
            };
        }
        // double referenced parameters are used for combo/edit box pairs
        private string ms_as_string_;
        public string ms_as_string
        {
            get { return ms_as_string_; }
            set { ms_as_string_= value; NotifyPropertyChanged("ms_as_string"); }
        }

        private ushort ms_;
        public ushort ms
        {
            get { return ms_; }
            // ms 1500 gives ms_as_string "1.5". The text change is raised before "ms", while
            // setting ms_as_string alone leaves ms unchanged.
            set { ms_=value; ms_as_string = (ms_ / 1000.0f).ToString("F01", System.Globalization.CultureInfo.InvariantCulture);  NotifyPropertyChanged("ms"); }
        }

        private bool enabled_;
        public bool enabled
        {
            get { return enabled_; }
            set { enabled_ = value; NotifyPropertyChanged("enabled"); }
        }

        private RX_JOB job_;
        public RX_JOB job
        {
            get { return job_; }
            set { job_ = value; }
        }
    }
}
