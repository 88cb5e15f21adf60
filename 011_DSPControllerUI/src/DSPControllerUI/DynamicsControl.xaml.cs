/*
 * Routed event argument types that carry a dynamics parameter set in dynmaics or an amplifier name
 * to handlers.
 */
using System.Windows;

namespace DSPControllerUI
{
    public class DynamicsParameterEventArgs : RoutedEventArgs
    {
        public DSP.MDYNAMICS dynmaics;
        public DynamicsParameterEventArgs(RoutedEvent e) : base(e) { }
    }

    public class DynamicsAmplifierEventArgs : RoutedEventArgs
    {
        public string amplifier;
        public DynamicsAmplifierEventArgs(RoutedEvent e) : base(e) { }
    }
}
