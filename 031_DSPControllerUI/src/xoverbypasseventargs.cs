/*
 * Routed event arguments with no payload, so only the routed event identifies the notification.
 */
using System.Windows;

namespace DSPControllerUI
{
    public class XOverBypassEventArgs : RoutedEventArgs
    {
        public XOverBypassEventArgs(RoutedEvent e) : base(e)
        {
        }
    }
}
