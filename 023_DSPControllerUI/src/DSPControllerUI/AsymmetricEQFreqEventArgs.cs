/*
 * Routed event arguments with no payload; handlers learn only which event fired.
 */
using System.Windows;
using DSP;

namespace DSPControllerUI
{
    public class AsymmetricEQFreqEventArgs : RoutedEventArgs
    {

        public AsymmetricEQFreqEventArgs(RoutedEvent e)
            : base(e)
        {
        }

    }
}
