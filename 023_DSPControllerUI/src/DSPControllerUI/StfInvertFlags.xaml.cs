/*
 * Shows three groups of invert-flag checkboxes and keeps them in step with a MINVERTFLAGS record
 * exchanged through the native fnPtrCommand call. Showing or hiding the control sends the record
 * with its visible flag, and on show the boxes are redrawn from it. Each click changes one bit and
 * sends the whole record again, and each checkbox tag encodes which bitfield and bit it controls.
 */
using System.Windows.Controls;
using System.Runtime.InteropServices;
using SolreNor;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for StfInvertFlags.xaml
    /// </summary>
    public partial class StfInvertFlags : UserControl
    {
        /// <summary>
        /// Its hdev is the handle passed with every command.
        /// </summary>
        public DEVICE globaldevicedata;

        [DllImport("TGXRemoteAmpsUI", EntryPoint = "fnPtrCommand", CallingConvention = CallingConvention.StdCall)]
        private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref MINVERTFLAGS data);
        /// <summary>
        /// The one copy of the flags that both the display and the click handling use; clicks edit
        /// it in place before it is resent.
        /// </summary>
        private MINVERTFLAGS data_;

        public StfInvertFlags()
        {
            InitializeComponent();
        }

        private void Window_IsVisibleChanged(object sender, System.Windows.DependencyPropertyChangedEventArgs e)
        {
            data_.visible = (bool)e.NewValue;
            // Passed by ref, so the native side can change data_ before it is drawn.
            fnPtrCommand(globaldevicedata.hdev, CMD.STFLAGINVERT, 0, 0, ref data_);
            if (data_.visible)
                Update(ref data_);
        }

        public void UpdateStflagInvert(ref MINVERTFLAGS data)
        {
            ;
        }

        public void Update(ref MINVERTFLAGS data)
        {
            data_ = data;
            int i;
            string s;
            CheckBox chk;
            // Device bits 0 to 55 map to boxes tagged with the bit number; a bit with no matching
            // box is skipped.
            for (i = 0; i < 56; ++i)
            {
                s = i.ToString();
                chk = Main.FindCheckBox(devflags, s);
                if (chk != null)
                    chk.IsChecked = BIT.getonebit(ref data_.dev, i);
            }
            int src, dst;
            string sn;
            CheckBox csn;
            for (src = 0; src < 8; ++src)
            {
                dst = 0;
                // Source bit src uses tag 100 + src*100, so bit 2 maps to tag 300.
                sn = (100 + (src) * 100 + (dst)).ToString();
                csn = Main.FindCheckBox(srcflags, sn);
                if (csn != null)
                    csn.IsChecked = BIT.getonebit(ref data_.src, src);
            }
            int sch, ch;
            string schn;
            CheckBox cschn;
            for (sch = 0; sch < 31; ++sch)
            {
                ch = 0;
                // Channel bit sch uses tag 1000 + sch, so bit 5 maps to tag 1005.
                schn = (1000 + (ch) * 1000 + (sch)).ToString();
                cschn = Main.FindCheckBox(chnflags, schn);
                if (cschn != null)
                    cschn.IsChecked = BIT.getonebit(ref data_.chn, sch);
            }
        }

        private void CheckBox_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            CheckBox chk = sender as CheckBox;
            int n = int.Parse(chk.Tag.ToString());
            // The tag range picks the bitfield, matching the encoding in Update.
            if (n < 100)
                BIT.setonebit(ref data_.dev, n, chk.IsChecked == true);
            else if (n < 1000)
            {
                int dst = n % 100;
                // For example, tag 300 gives 300 / 100 - 1 = source bit 2.
                int src = n / 100 - 1;
                BIT.setonebit(ref data_.src, src, chk.IsChecked == true);
            }
            else
            {
                int ch = n / 1000;
                // For example, tag 1005 gives 1005 % 1000 = channel bit 5.
                int sch = n % 1000;
                BIT.setonebit(ref data_.chn, sch, chk.IsChecked == true);
            }
            data_.visible = true;
            // Sends the whole record, not just the bit that changed.
            fnPtrCommand(globaldevicedata.hdev, CMD.STFLAGINVERT, 0, 0, ref data_);
        }
    }
}
