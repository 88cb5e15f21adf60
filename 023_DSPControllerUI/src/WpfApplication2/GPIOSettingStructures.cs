/*
 * Holds the per-pin GPIO configuration objects behind the settings lists. GPIO_ENTRY<T> wraps one
 * config of type T, built in its constructor, together with its pin direction, index, state and
 * list tag. GPO_CFG owns a TX_JOB and GPA_CFG owns a JOB_PRM. Each subscribes to its child's
 * PropertyChanged in its constructor and re-raises those events through NotifyAnyChanged, keeping
 * the child or a deeper object as sender. A listener on the config therefore sees edits made
 * anywhere beneath it.
 */
using System;
using System.Linq;
using System.Runtime.CompilerServices;

namespace WpfApplication2
{
    public class GPIO_ENTRY<T> : BasePropertyClass where T : new()
    {
        public GPIO_DIRECTION Direction;
        public GPIO_ENTRY()
        {
            cfg = new T();
        }

        public int Index { get; set; }

        public int TagFromIndex { get; set; }

        public AMP_GPIO_MODE Type;

        public GPIO_STATE State;

        /// <summary>
        /// With Direction IN and Index 0 this gives "IN 1 " followed by the State name, since the
        /// enums are turned into text by ToString.
        /// </summary>
        public string Label { get { return Direction + " " + (Index + 1) + " " + State; } }

        public T cfg_;
        /// <summary>
        /// Replacing cfg raises no notification.
        /// </summary>
        public T cfg { get { return cfg_; } set { cfg_ = value; } }
    }

    public class GPO_CFG : BasePropertyClass
    {
        
        private bool enabled_;
        public bool enabled
        {
            get { return enabled_; }
            set { enabled_ = value; NotifyPropertyChanged("enabled"); }
        }

        private TX_JOB job_;
        public GPO_CFG()
        {

            job = new WpfApplication2.TX_JOB();
            job.PropertyChanged += (s, e) =>
            {
                // forward notify from job to gpo_cfg            
                NotifyAnyChanged(s, e.PropertyName);
            };
        }

        public TX_JOB job
        {
            get { return job_; }
            set { job_ = value; }
        }
    }

    public class GPA_CFG : BasePropertyClass
    {
        
        private GPA_CFG_FUNCTION fnct_;
        public GPA_CFG_FUNCTION fnct
        {
            get { return fnct_; }
            set { fnct_ = value; NotifyPropertyChanged("fnct"); }
        }
        // parameters for fast override match, that is devices actually support
        private byte slow_;
        public byte slow
        {
            get { return slow_; }
            set { slow_ = value; NotifyPropertyChanged("slow"); }
        }

        private JOB_PRM prm_;

        public GPA_CFG()
        {

            prm = new WpfApplication2.JOB_PRM();
            prm.PropertyChanged += (s, e) =>
            {
                // forward notify from jobparm to gpa_cfg 
                NotifyAnyChanged(s, e.PropertyName);
            };
        }

        public JOB_PRM prm
        {
            get { return prm_; }
            set { prm_ = value; }
        }
    }

}
