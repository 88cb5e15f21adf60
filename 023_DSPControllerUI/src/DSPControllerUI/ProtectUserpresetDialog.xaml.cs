/*
 * Dialog that polls the device state once a second and sets the enabled state of the lock/unlock
 * and password buttons, the lock button's caption and a note text. It reads the online value and
 * state flag bits 20 and 21 from globaldevicedata, so StartTimer must be called after that field
 * is set. Both buttons send the typed password text to the native library, with a command chosen
 * by the button.
 */
using System;
using System.Windows;
using System.Threading;
using System.Windows.Threading;
using System.Runtime.InteropServices;
using SolreNor;
using System.Windows.Controls;


namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for ProtectUserpresetDialog.xaml
    /// </summary>
    public partial class ProtectUserpresetDialog : Window
    {
        public DEVICE globaldevicedata;
        
        [DllImport("TGXRemoteAmpsUI")]
        extern static int fnPtrCommand(Int64 h, CMD cmd, int c, int idx, string s);

        private DispatcherTimer Timer;
        /// <summary>
        /// Starts at -1, so the first worker call sees a change and writes the note text.
        /// </summary>
        private int online = -1;
        private bool bit20 = false;
        private bool bit21 = false;

        public ProtectUserpresetDialog()
        {
            InitializeComponent();
        }

        public void worker(object sender, EventArgs e)
        {
            bool update = false;
            if (online != globaldevicedata.supervision.online)
            {
                online = globaldevicedata.supervision.online;
                update = true;
            }
            if (bit20 != BIT.getonebit(ref globaldevicedata.supermeter_reading.device.stateflag, 20))
            {
                bit20 = BIT.getonebit(ref globaldevicedata.supermeter_reading.device.stateflag, 20);
                update = true;
            }
            if (bit21 != BIT.getonebit(ref globaldevicedata.supermeter_reading.device.stateflag, 21))
            {
                bit21 = BIT.getonebit(ref globaldevicedata.supermeter_reading.device.stateflag, 21);
                update = true;
            }
            // Going by the note texts below, bit 20 clear means no password is set and bit 21 set
            // means user presets are writable. Lock/unlock stays disabled without a password or
            // while offline.
            if (!bit20 || (online == 0))
            {
                lockorunlock.IsEnabled = false;
                setpassword.IsEnabled = true;
            }
            else
            {
                lockorunlock.IsEnabled = true;
                setpassword.IsEnabled = true;
                if (bit21)
                    lockorunlock.Content = "Lock Userpresets";
                else if (!bit21)
                    lockorunlock.Content = "Unlock Userpresets";
            }
            // Offline mode also disables setting a password.
            if (online == 0)
                setpassword.IsEnabled = false;
            // The buttons are refreshed on every tick, but the note is rewritten only when the
            // online value or one of the two bits has changed.
            if (update)
            {
                if (online == 0)
                    note.Text = "Note:\nIn Offline Mode Userpresets are writeable by default.";
                else if (!bit20)
                    note.Text = "Note:\nPassword not set.\nUserpresets are writable by default.";
                else if (!bit21)
                    note.Text = "Note:\nUserpresets are currently readonly.\nUse your password to unlock.";
                else
                    note.Text = "Note:\nUserpresets are currently writable";
            }
        }

        public void StartTimer()
        {
            // Runs once immediately so the dialog is correct before the first one-second tick, and
            // the timer is stopped when the window closes.
            worker(null, null);
            Timer = new DispatcherTimer();
            Timer.Tick += new EventHandler(worker);
            Timer.Interval = new TimeSpan(0, 0, 1);
            Timer.Start();
            Closed += (s, e) => Timer.Stop();
        }

        private void lockorunlock_Click(object sender, RoutedEventArgs e)
        {
            var s = password.Text;
            if (globaldevicedata.hdev != 0) 
                fnPtrCommand(globaldevicedata.hdev , lockorunlock.Content.ToString() == "Lock Userpresets" ? CMD.CONFIG_LOCK : CMD.CONFIG_UNLOCK, 0 , 0 , s);
        }

        private void setpassword_Click(object sender, RoutedEventArgs e)
        {
            var s = password.Text;
            if (globaldevicedata.hdev != 0) fnPtrCommand(globaldevicedata.hdev, CMD.OWNERPASSWORD, 0 ,0 , s);
        }
    }
}
