/*
 * Routed-event argument types for an asymmetric EQ control, one per kind of change: frequency,
 * type, gain, Q, bypass and parameter. Most only pass the routed event to the base class, so
 * handlers tell the change apart by the argument type. The parameter variant also carries an eq
 * field.
 */
using System.Windows;

namespace DSPControllerUI
{
    public class AsymmetricEQFreqEventArgs : RoutedEventArgs
    {
        public AsymmetricEQFreqEventArgs(RoutedEvent e)
            : base(e)
        {
        }
    }

    public class AsymmetricEQTypeEventArgs : RoutedEventArgs
    {
        public AsymmetricEQTypeEventArgs(RoutedEvent e)
            : base(e)
        {
        }
    }

    public class AsymmetricEQGainEventArgs : RoutedEventArgs
    {
        public AsymmetricEQGainEventArgs(RoutedEvent e)
            : base(e)
        {
        }
    }

    public class AsymmetricEQQEventArgs : RoutedEventArgs
    {
        public AsymmetricEQQEventArgs(RoutedEvent e)
            : base(e)
        {
        }
    }

    public class AsymmetricEQBypassEventArgs : RoutedEventArgs
    {
        public AsymmetricEQBypassEventArgs(RoutedEvent e)
            : base(e)
        {
        }
    }

    public class AsymmetricEQParameterEventArgs : RoutedEventArgs
    {
        public DSP.ASYMMETRICEQPARAMETER eq;       // The EQ parameter type.

        /// <summary>
        /// eq is not set here; the code raising the event sets it after construction.
        /// </summary>
        public AsymmetricEQParameterEventArgs(RoutedEvent e)
            : base(e)
        {
        }
    }
}
