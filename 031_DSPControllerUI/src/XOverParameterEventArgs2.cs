/*
 * Routed event arguments that carry an FIR header together with bypass, mute and trim values for a
 * handler.
 */
using System.Windows;

using DSP;

namespace DSPControllerUI
{
    public class XOverParameterEventArgs2 : RoutedEventArgs
    {
        public FIRHEADER firheader;
        public bool bypass;
        public bool mute;
        public float trim;

        public XOverParameterEventArgs2(RoutedEvent e) : base(e)
        {
        }
    }
}
