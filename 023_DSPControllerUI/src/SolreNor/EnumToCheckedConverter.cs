using System;
using System.Windows.Data;

namespace SolreNor
{
/// <summary>
/// Binds an integer enum value to a checked state. Checked is true only when the value equals the
/// parameter converted to int.
/// </summary>
public class EnumToCheckedConverter : IValueConverter 
{
    public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
	{
		// The value must box an int or an int-based enum, otherwise the cast throws.
		if (((int)value)== System.Convert.ToInt32(parameter))
		{
		    return true;
		}
		return false;
	}

    /// <summary>
    /// Checking a radio button writes the parameter back as the new value. Unchecking writes nothing
    /// back.
    /// </summary>
    public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
	{
        if (!(value is bool) || !(bool)value)
        {
            return Binding.DoNothing;
        }
        return parameter;
    }
}
} //End of namespace
