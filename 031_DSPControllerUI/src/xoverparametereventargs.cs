/*
 * Routed event arguments that pass an XOVEREXPARAMETER value to handlers in the public xover
 * field.
 */
using System.Windows;

using DSP;

namespace DSPControllerUI
{
    public class XOverParameterEventArgs : RoutedEventArgs
    {
        public XOVEREXPARAMETER xover;

        public XOverParameterEventArgs(RoutedEvent e) : base(e)
        {
        }
    }
}
