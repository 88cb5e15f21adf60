/*
 * Defines job configuration entries keyed by a numeric id. IdBasedPropertyClass keeps id and its
 * text form in step. JOB_CFG_RX and JOB_CFG_TX each create an RX_JOB or a TX_JOB and forward its
 * change events, with the original sender, through NotifyAnyChanged. RXTXJobEntry<T> pairs a
 * freshly created config with a list tag but raises no notifications itself.
 */
using System;
using System.Linq;
using System.CodeDom;

namespace WpfApplication2
{
    public class IdBasedPropertyClass : BasePropertyClass
    {
        private int id_;
        public int id
        {
            get { return id_; }
            // id 42 sets id_as_string to "42" first, so both notifications fire; writing
            // id_as_string leaves id alone.
            set { id_ = value; id_as_string = id_.ToString(); NotifyPropertyChanged("id"); }
        }

        private string id_as_string_;
        public String id_as_string
        {
            get { return id_as_string_; }
            set { id_as_string_ = value; NotifyPropertyChanged("id_as_string"); }
        }
    }

    public class JOB_CFG_RX : IdBasedPropertyClass
    {

        private RX_JOB job_;
        public JOB_CFG_RX()
        {

            job = new WpfApplication2.RX_JOB();
            job.PropertyChanged += (s, e) =>
            {
                // forward notify from rx to jobconfig           
                NotifyAnyChanged(s, e.PropertyName);
            };


        }
        public RX_JOB job
        {
            get { return job_; }
            set { job_ = value; }
        }

    }

    public class JOB_CFG_TX : IdBasedPropertyClass
    {

        private TX_JOB job_;
        public JOB_CFG_TX()
        {

            job = new WpfApplication2.TX_JOB();
            job.PropertyChanged += (s, e) =>
            {
                // forward notify from tx to jobconfig
                NotifyAnyChanged(s, e.PropertyName);
            };
        }
        public TX_JOB job
        {
            get { return job_; }
            set { job_ = value; }
        }
    }


    public class RXTXJobEntry<T> where T : new()
    {

        public RXTXJobEntry()
        {
            cfg = new T();
        }

        public T cfg_;
        public T cfg { get { return cfg_; } set { cfg_ = value; } }
        public int TagFromIndex { get; set; }
    }
}
