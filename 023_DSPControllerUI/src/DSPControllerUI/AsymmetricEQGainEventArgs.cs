/*
 * Payload-free routed event arguments; the constructor forwards the event unchanged to
 * RoutedEventArgs.
 */
using System.Windows;
using DSP;

namespace DSPControllerUI
{
    public class AsymmetricEQGainEventArgs : RoutedEventArgs
    {
        public AsymmetricEQGainEventArgs(RoutedEvent e)
            : base(e)
        {
        }
    }
}
