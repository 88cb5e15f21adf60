/*
 * Defines routed event argument types for equalizer changes and one-way WPF value converters that
 * turn a bypass flag into control state. Five of the event argument classes carry only the routed
 * event; EQParameterEventArgs also carries a DSP.EQPARAMETER in its public eq field for handlers
 * to read. Each converter casts its input to bool and maps it to an enabled flag, a visibility or
 * a caption text. ConvertBack throws in all three, so bindings that use them must be one-way.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using DSP;



namespace DSPControllerUI
{
    #region RoutedEvents


    public class EQFreqEventArgs : RoutedEventArgs
    {
        public EQFreqEventArgs(RoutedEvent e)
            : base(e)
        { }
    }

    public class EQTypeEventArgs : RoutedEventArgs
    {
        public EQTypeEventArgs(RoutedEvent e)
            : base(e)
        { }
    }

    public class EQGainEventArgs : RoutedEventArgs
    {
        public EQGainEventArgs(RoutedEvent e)
            : base(e)
        { }
    }

    public class EQQEventArgs : RoutedEventArgs
    {
        public EQQEventArgs(RoutedEvent e)
            : base(e)
        { }
    }

    public class EQBypassEventArgs : RoutedEventArgs
    {
        public EQBypassEventArgs(RoutedEvent e)
            : base(e)
        { }
    }

    public class EQParameterEventArgs : RoutedEventArgs
    {
        /// <summary>
        /// The constructor does not set this field, so it keeps its default value until whoever
        /// raises the event assigns it.
        /// </summary>
        public DSP.EQPARAMETER eq;
        public EQParameterEventArgs(RoutedEvent e)
            : base(e)
        { }
    }
    #endregion

    #region Converters

    public class BypassToEnableConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // The cast throws if the bound value is null or not a bool, so the binding source must
            // supply a real bool.
            bool bypass = (bool)value;
            // Inverting makes a bypassed filter's controls disabled and an active filter's
            // controls enabled.
            return !bypass;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }

    public class HideWhenCheckedConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            bool bypass = (bool)value;
            // Hidden rather than Collapsed keeps the element's layout space while it is bypassed,
            // so neighbouring controls do not shift.
            if (bypass)
                return Visibility.Hidden;
            return Visibility.Visible;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }

    public class BypassToCaptionConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            bool bypass = (bool)value;
            // True gives the caption BYPASS and false gives ACTIVE.
            if (bypass)
                return "BYPASS";
            else
                return "ACTIVE";
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }

    #endregion
}
