/*
 * Routed event arguments with no data of their own beyond the event.
 */
using System.Windows;
using DSP;

namespace DSPControllerUI
{
    public class AsymmetricEQQEventArgs : RoutedEventArgs
    {
        public AsymmetricEQQEventArgs(RoutedEvent e)
            : base(e)
        {
        }
    }
}
