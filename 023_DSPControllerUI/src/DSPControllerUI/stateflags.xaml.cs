/*
 * Shows a device's state flags as checkboxes and lets the user change them, using each checkbox's
 * numeric Tag to pick the flag group, chip and bit. Update copies a flag structure into data_,
 * ticks each box from stateflags and colours it red where actualstateflags has the same bit set. A
 * click decodes the tag, sets that bit in data_ and sends the whole structure through fnPtrCommand
 * with the handle in globaldevicedata. Becoming visible or hidden sends the structure the same
 * way, and becoming visible also redraws the boxes.
 */
namespace DSPControllerUI
{
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Ink;
    using System.Windows.Media;
    using System.Windows.Media.Animation;
    using System.Runtime.InteropServices;
    using SolreNor;

    /// <summary>
    /// Interaction logic for StateFlags.xaml
    /// </summary>
    public partial class StateFlags : UserControl
    {
        public DEVICE globaldevicedata;
        /// <summary>
        /// Holds the last flags shown or edited; clicks change this copy and send all of it, not
        /// just the changed bit.
        /// </summary>
        MSTATEFLAGS_DATA data_;

        [DllImport("TGXRemoteAmpsUI")]
        static extern Int32 fnPtrCommand(Int64 h, CMD cmd, Int32 c, Int32 idx, ref MSTATEFLAGS_DATA data);

        public StateFlags()
        {
            InitializeComponent();
        }

        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            data_.visible=(bool)e.NewValue;
            // data_ goes by reference, so Update shows whatever the call leaves in it.
            fnPtrCommand(globaldevicedata.hdev, CMD.STATEFLAGS_DATA, 0, 0, ref data_);
            if (data_.visible)
            {
                Update(ref data_);
            }
        }

        public void Update(ref MSTATEFLAGS_DATA data)
        {
            data_ = data;

            for (int i = 0; i < 56; i++)
            {
                string tag = i.ToString();
                CheckBox cb = SolreNor.Main.FindCheckBox(devflags, tag);
                if (cb != null)
                {
                    cb.IsChecked = BIT.getonebit(ref data_.stateflags.dev, i);
                    // Device flags show the actual state in the text colour, while the source and
                    // channel groups below use the border.
                    cb.Foreground = new SolidColorBrush(BIT.getonebit(ref data_.actualstateflags.dev, i) ? Colors.Red : Colors.White);
                }
            }

            for (int chip = 0; chip < 20; chip++)
            {
                for (int i = 0; i < 8; i++)
                {
                    // Tags are 100 times (bit + 1) plus chip, so bit 2 of chip 5 is 305;
                    // CheckBox_Click reverses this.
                    int idx = 100 + i * 100 + chip;
                    string tag = idx.ToString();
                    CheckBox cb = SolreNor.Main.FindCheckBox(srcflags, tag);
                    if (cb != null)
                    {
                        cb.IsChecked = BIT.getonebit(ref data_.stateflags.src[chip].src, i);
                        cb.BorderBrush = new SolidColorBrush(BIT.getonebit(ref data_.actualstateflags.src[chip].src, i) ? Colors.Red : Colors.White);
                    }
                }
            }

            for (int chip = 0; chip < 8; chip++)
            {
                for (int i = 0; i < 31; i++)
                {
                    // Tags are 1000 times (chip + 1) plus bit, so bit 7 of chip 2 is 3007.
                    string tag = (1000 + chip * 1000 + i).ToString();
                    CheckBox cb = SolreNor.Main.FindCheckBox(chnflags, tag);
                    if (cb!=null)
                    {
                        cb.IsChecked = BIT.getonebit(ref data_.stateflags.chn[chip].chn, i);
                        cb.BorderBrush = new SolidColorBrush(BIT.getonebit(ref data_.actualstateflags.chn[chip].chn, i) ? Colors.Red : Colors.White);
                    }
                }
            }

        }

        private void CheckBox_Click(object sender, RoutedEventArgs e)
        {
            CheckBox cb = sender as CheckBox;
            int tag = Int32.Parse(cb.Tag.ToString());
            // Tags below 100 are device bits, 100 to 999 source bits, and 1000 and up channel
            // bits.
            if (tag < 100)
            {
                BIT.setonebit(ref data_.stateflags.dev,tag, cb.IsChecked==true);
            }
            else if (tag < 1000)
            {
                int i = tag % 100;
                int s = (tag / 100) - 1;
                BIT.setonebit(ref data_.stateflags.src[i].src,s, cb.IsChecked == true);
            }
            else
            {
                int chip = (tag / 1000) - 1;    // which chip
                int i = tag % 1000;             // which channel

                BIT.setonebit(ref data_.stateflags.chn[chip].chn, i, cb.IsChecked == true);
            }
            // Marked visible because a click can only come from a shown control.
            data_.visible = true;
            fnPtrCommand(globaldevicedata.hdev, CMD.STATEFLAGS_DATA, 0, 0, ref data_);
        }
    }
}
