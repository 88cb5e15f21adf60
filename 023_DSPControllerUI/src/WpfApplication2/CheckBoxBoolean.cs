using System.Collections.Generic;

namespace WpfApplication2
{
    public class CheckBoxBoolean : BasePropertyClass
    {
        // simple helper class to store check box states and render as check boxes through styling
        private bool BinaryFlag_;
        public bool BinaryFlag
        {
            get { return BinaryFlag_; }
            set { BinaryFlag_ = value; NotifyPropertyChanged("BinaryFlag"); }
        }

        public CheckBoxBoolean() { }

        public CheckBoxBoolean(bool flag) { BinaryFlag = flag; }

        /// <summary>
        /// Every flag starts true, so a fresh channel mask has all channels selected.
        /// </summary>
        public static List<CheckBoxBoolean> Create(int count)
        {
            // create a new list with 'count' instances, all set to true
            // used in jobdata channel mask
            List<CheckBoxBoolean> ret = new List<CheckBoxBoolean>();
            for (int i = 0; i < count; i++)
            {
                ret.Add(new CheckBoxBoolean(true));
            }
            return ret;
        }
    }
}
