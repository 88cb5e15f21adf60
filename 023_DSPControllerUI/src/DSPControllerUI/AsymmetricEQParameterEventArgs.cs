/*
 * Routed event arguments carrying a DSP.ASYMMETRICEQPARAMETER in eq, which stays at its default
 * until whoever raises the event sets it.
 */
using System.Windows;
using DSP;

namespace DSPControllerUI
{
    public class AsymmetricEQParameterEventArgs : RoutedEventArgs
    {
        public DSP.ASYMMETRICEQPARAMETER eq;
        public AsymmetricEQParameterEventArgs(RoutedEvent e)
            : base(e)
        {
        }

    }
}
