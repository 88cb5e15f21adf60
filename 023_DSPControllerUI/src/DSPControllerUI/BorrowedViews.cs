using System.Windows;
using System.Windows.Controls;

namespace DSPControllerUI
{
    // What SolreNor's own code asks of the views it borrows from 011 and those views lack.

    // SolreNor's Main checks the channel selector of the master EQ view (inp[c]) and of the speaker EQ
    // view (outp[c]). The 011 views it borrows carry the channel_Click handler for such buttons but no
    // buttons, so SolreNor adds them to the view's top bar on first use, one per channel (Tag = channel).

    public partial class MasterEQWindow
    {
        RadioButton[] inp_;

        public RadioButton[] inp
        {
            get { return inp_ ?? (inp_ = ChannelSelectors.Add(LayoutRoot, DEVICE.NROFINPCHAN, "In ", "inp", channel_Click)); }
        }
    }

    public partial class ChannelEQWindow
    {
        RadioButton[] outp_;

        public RadioButton[] outp
        {
            get { return outp_ ?? (outp_ = ChannelSelectors.Add(LayoutRoot, DEVICE.NROFOUTCHAN, "Out ", "outp", channel_Click)); }
        }
    }

    public partial class DynamicControl
    {
        // SolreNor's dynamics view sets AmpVisible; it shows or hides the amplifier box.
        public Visibility AmpVisible
        {
            get { return amplifier.Visibility; }
            set { amplifier.Visibility = value; }
        }
    }

    static class ChannelSelectors
    {
        /// <summary>Puts n radio buttons at the front of the first bar (a StackPanel) of the view's root grid.</summary>
        public static RadioButton[] Add(Grid root, int n, string caption, string group, RoutedEventHandler click)
        {
            StackPanel bar = (StackPanel)root.Children[0];
            RadioButton[] rb = new RadioButton[n];
            for (int c = 0; c < n; c++)
            {
                rb[c] = new RadioButton { Content = caption + (c + 1), Tag = c, GroupName = group, Margin = new Thickness(2) };
                rb[c].Click += click;
                bar.Children.Insert(c, rb[c]);
            }
            return rb;
        }
    }
}
