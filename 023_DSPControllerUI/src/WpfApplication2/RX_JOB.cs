/*
 * Represents a receive job: a selected RX_JOB_FUNCTION plus a JOB_PRM whose change events are
 * re-raised with their original sender, so owners such as GPI_CFG see parameter edits. Functions
 * lists every function value for a drop-down.
 */
using System.Linq;
using System.Collections.Generic;

namespace WpfApplication2
{
    public class RX_JOB : BasePropertyClass
    {
        public RX_JOB()
        {
            prm = new WpfApplication2.JOB_PRM();
            prm.PropertyChanged += (s, e) =>
            {
                // forward notify from jobparm to the job itself
                NotifyAnyChanged(s, e.PropertyName);
            };                    
        }

        private RX_JOB_FUNCTION fnct_;
        public RX_JOB_FUNCTION fnct
        {
            get { return fnct_; }
            set { fnct_ = value; NotifyPropertyChanged("fnct"); }
        }

        private JOB_PRM prm_;
        public JOB_PRM prm
        {
            get { return prm_; }
            set { prm_ = value; }
        }

        public static IEnumerable<RX_JOB_FUNCTION> Functions { get { return EnumUtil.GetValues<RX_JOB_FUNCTION>(); } }
        
    }
}
