using System;
using System.Globalization;
using System.Windows.Data;

namespace RCM28RemoteAmpsUINET
{
	/// <summary>
	/// Maps an int enum to a radio button's checked state: true only when the bound value equals
	/// the parameter as an int.
	/// </summary>
	public class EnumToCheckedConverter : IValueConverter
	{
		public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
		{
			if ((int)value == System.Convert.ToInt32(parameter))
			{
				return true;
			}
			return false;
		}

		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			// Returns the parameter only when the button becomes checked; unchecking writes nothing back.
			if (value is bool && (bool)value)
			{
				return parameter;
			}
			return Binding.DoNothing;
		}
	}
}
