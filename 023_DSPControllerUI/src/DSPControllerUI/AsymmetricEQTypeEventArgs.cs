/*
 * Routed event arguments holding no fields; the constructor only passes the event to its base.
 */
using System.Windows;
using DSP;

namespace DSPControllerUI
{
    public class AsymmetricEQTypeEventArgs : RoutedEventArgs
    {

        public AsymmetricEQTypeEventArgs(RoutedEvent e)
            : base(e)
        {
        }

    }
}
