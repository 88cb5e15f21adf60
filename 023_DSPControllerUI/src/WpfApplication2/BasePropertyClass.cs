using System;
using System.ComponentModel;
using System.Linq;
using System.Collections.Generic;

#pragma warning disable 1720

namespace WpfApplication2
{

    /// <summary>
    /// Helper for filling drop-down lists with every value of an enum, in declaration order.
    /// </summary>
    public static class EnumUtil
    {
        public static IEnumerable<T> GetValues<T>()
        {
            return Enum.GetValues(typeof(T)).Cast<T>();
        }
    }

    public class BasePropertyClass : INotifyPropertyChanged
    {
        // Base property changed implementation, inherited by the three specialized classes to implement the sub types reused for specify
        // types for the RX and TX jobs as well as the AMPS and GPIO interfaces
        public event PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged(String propertyName = "")
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
        /// <summary>
        /// Re-raises a child's change with the child as sender so the host sees which object
        /// changed; skipped when the sender is this object, since NotifyPropertyChanged already
        /// covers that.
        /// </summary>
        protected void NotifyAnyChanged(object sender ,string changedProperty)
        {
            if ((sender != this) && (PropertyChanged != null))
            {
                PropertyChanged(sender, new PropertyChangedEventArgs(changedProperty));
            }
        }
    }    
}
