/*
 * Shows and edits a device's warning mask as three checkbox grids: device bits, per-source bits
 * and per-channel bits. When visibility changes and on each checkbox click, the whole
 * MSTATEFLAGS_DATA goes to the native library through fnPtrCommand with CMD.WARNINGMASK. Update
 * copies a struct into data_ and repaints the boxes from it: the check state comes from stateflags
 * and the red highlight from actualstateflags. globaldevicedata must be set before the control is
 * shown, since its hdev handle is passed in every native call.
 */
using System.Windows;
using System.Windows.Controls;
using System.Runtime.InteropServices;

using TGXDSPControllerNET;
using SolreNor;

namespace DSPControllerUI
{
    public partial class WarningMaskStateFlags : UserControl
    {
        [DllImport("TGXRemoteAmpsUI", EntryPoint = "fnPtrCommand")]
        static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref MSTATEFLAGS_DATA data);

        public DEVICE globaldevicedata;
        /// <summary>
        /// The one mask copy shared by Update, the click handler and the native calls; clicks
        /// change one bit in it and send it whole.
        /// </summary>
        private MSTATEFLAGS_DATA data_;

        public WarningMaskStateFlags()
        {
            InitializeComponent();
        }

        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            data_.visible = (bool)e.NewValue;
            // The visible flag tells the native side whether the panel is shown; the struct goes
            // by ref, so the call can fill it, and Update then repaints from it.
            fnPtrCommand(globaldevicedata.hdev, CMD.WARNINGMASK, 0, 0, ref data_);
            if (data_.visible)
            {
                Update(ref data_);
            }
        }

        public void Update(ref MSTATEFLAGS_DATA data)
        {
            data_ = data;
            int b;
            string ss;
            CheckBox chk;
            // Keys 0 to 55 are device bit numbers used directly.
            for (b = 0; b < 56; b++)
            {
                ss = b.ToString();
                chk = Main.FindCheckBox(devflags, ss);
                if (chk != null)
                {
                    chk.IsChecked = BIT.getonebit(ref data_.stateflags.dev, b);
                    chk.Foreground = new System.Windows.Media.SolidColorBrush(BIT.getonebit(ref data_.actualstateflags.dev, b) ? System.Windows.Media.Colors.Red : System.Windows.Media.Colors.White);
                }
            }

            int i, j, icol;
            string s;
            for (i = 0; i < 20; ++i)
            {
                for (j = 0; j < 8; j++)
                {
                    // Source key is 100 per bit plus the source index, so bit 2 of source 5 gives
                    // 305.
                    icol = 100 + j * 100 + i;
                    s = icol.ToString();
                    chk = Main.FindCheckBox(srcflags, s);
                    if (chk != null)
                    {
                        chk.IsChecked = BIT.getonebit(ref data_.stateflags.src[i].src, j);
                        chk.BorderBrush = new System.Windows.Media.SolidColorBrush(BIT.getonebit(ref data_.actualstateflags.src[i].src, j) ? System.Windows.Media.Colors.Red : System.Windows.Media.Colors.White);
                    }
                }
            }

            int c, f;
            string ssc;
            for (c = 0; c < 8; c++)
            {
                for (f = 0; f < 31; f++)
                {
                    // Channel key is 1000 per channel plus the bit, so channel 2, bit 7 gives
                    // 3007.
                    ssc = (1000 + c * 1000 + f).ToString();
                    chk = Main.FindCheckBox(chnflags, ssc);
                    if (chk != null)
                    {
                        chk.IsChecked = BIT.getonebit(ref data_.stateflags.chn[c].chn, f);
                        chk.BorderBrush = new System.Windows.Media.SolidColorBrush(BIT.getonebit(ref data_.actualstateflags.chn[c].chn, f) ? System.Windows.Media.Colors.Red : System.Windows.Media.Colors.White);
                    }
                }
            }
        }

        void CheckBox_Click(object sender, RoutedEventArgs e)
        {
            CheckBox t = sender as CheckBox;
            int tid = int.Parse(t.Tag.ToString());
            // Decodes the tag with the key scheme built in Update: below 100 is a device bit,
            // below 1000 a source bit, otherwise a channel bit.
            if (tid < 100)
            { 
                BIT.setonebit(ref data_.stateflags.dev, tid, t.IsChecked == true);
            }
            else if (tid < 1000)
            { 
                // Tag 305 gives source 5, bit 2.
                int ch = tid % 100;
                int bit = (tid /100) - 1;
                BIT.setonebit(ref data_.stateflags.src[ch].src, bit, t.IsChecked == true);
            }
            else
            {
                // Tag 3007 gives channel 2, bit 7.
                int ch = (tid / 1000) - 1;
                int bit = tid % 1000;
                BIT.setonebit(ref data_.stateflags.chn[ch].chn, bit, t.IsChecked == true);
            }
                // Marks the panel as shown before the edited mask is sent.
                data_.visible = true;
            fnPtrCommand(globaldevicedata.hdev, CMD.WARNINGMASK, 0, 0, ref data_);
        }
    }
}
