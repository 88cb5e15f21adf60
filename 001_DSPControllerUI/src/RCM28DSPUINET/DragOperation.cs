using System;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;

using DSP;

namespace RCM28DSPUINET
{
    /// <summary>
    /// Per-gesture drag state. Only one of X, Y or value is relevant to a given event.
    /// </summary>
    public class DragOperation
    {
        /// <summary>
        /// -1 means no filter; 0 to 7 selects a filter. It is not reset during a drag, so it keeps
        /// the last hovered filter.
        /// </summary>
        public int mouseover;   //-1=not over indicator, 0-7=filter number. Not used in DRAG operation so it will keep last mouseover filter number;
        public int chan;        //output channel
        public int tag;     //to indicate what is the target for button/wheel scroll this can be random
        public double Y, X, value;      //onlu one on mouse move will be used, the rest for button and wheel
    }

    /// <summary>
    /// Binds an integer to a radio button: checked when the value equals the integer in the
    /// converter parameter.
    /// </summary>
    public class EnumToCheckedConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // value must be an int (or boxed enum of int), or the cast throws; the parameter may
            // be a string such as "2".
            if ((int)value == System.Convert.ToInt32(parameter))
            {
                return true;
            }
            return false;
        }

        public object ConvertBack(object value, Type targetType, object parameter,
            System.Globalization.CultureInfo culture)
        {
            // Returns the parameter only when checked; unchecking a button leaves the source as is.
            if (value is bool && (bool)value)
            {
                return parameter;
            }
            return Binding.DoNothing;
        }
    }
}
