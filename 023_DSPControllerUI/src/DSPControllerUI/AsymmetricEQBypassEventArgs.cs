/*
 * Routed event arguments that carry nothing beyond the routed event they are raised for.
 */
using System.Windows;
using DSP;

namespace DSPControllerUI
{
    public class AsymmetricEQBypassEventArgs : RoutedEventArgs
    {
        public AsymmetricEQBypassEventArgs(RoutedEvent e)
            : base(e)
        {
        }
    }
}
