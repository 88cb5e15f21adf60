using System;
using System.Globalization;
using System.Windows.Data;

namespace ALSALIX
{
    /// <summary>
    /// Binds a radio button to an int value: checked when the value equals the parameter, and
    /// checking passes the parameter back as the new value.
    /// </summary>
    public class EnumToCheckedConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // value must be a boxed int; another type makes the cast throw.
            if ((int)value == System.Convert.ToInt32(parameter))
            {
                return true;
            }
            return false;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (!(value is bool) || !(bool)value)
            {
                return Binding.DoNothing;
            }
            return parameter;
        }
    }
}
