/*
 * Shows and changes the user-preset write protection of one device. The caller sets
 * globaldevicedata and then calls StartTimer, which runs worker at once and then every second
 * until the window closes. worker reads the online flag and state bits 20 and 21, sets the button
 * states and label, and rewrites the note when any of them changed. Both buttons pass the typed
 * password to the native fnPtrCommand.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Runtime.InteropServices;
using System.Windows.Threading;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for ProtectUserpresetDialog.xaml
    /// </summary>
    public partial class ProtectUserpresetDialog : Window
    {
        /// <summary>
        /// Takes the device handle, a command code, two integers (0 in both calls here) and the
        /// password; its return value is not read.
        /// </summary>
        [DllImport("RCM28RemoteAmpsUI", EntryPoint = "fnPtrCommand")]
        private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, string s);

        public ProtectUserpresetDialog()
        {
            InitializeComponent();
        }

        public DEVICE globaldevicedata;
        /// <summary>
        /// Starts at -1 so the first worker call sees a change and writes the note, unless the
        /// device itself reports -1.
        /// </summary>
        int online = -1;
        DispatcherTimer Timer;
        /// <summary>
        /// Cached state bits; the notes treat a clear bit 20 as no password set and a set bit 21 as
        /// writable presets.
        /// </summary>
        bool bit20 = false;
        bool bit21 = false;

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

            // Lock/unlock is enabled first; once bit 20 is clear or the device is offline, this
            // branch disables it again. Otherwise only the label is set.
            lockorunlock.IsEnabled = true;
            setpassword.IsEnabled = true;
            if (!bit20 || online==0) { 
             
                lockorunlock.IsEnabled = false;
                setpassword.IsEnabled = true;
            }
            else if (bit21)
                lockorunlock.Content = "Lock Userpresets";
            else if (!bit21)
                lockorunlock.Content = "Unlock Userpresets";

            // Offline also disables the password button, overriding the enable above.
            if (online == 0)
            {
                setpassword.IsEnabled = false;
            }

            // Only the note waits for a change; button states are reapplied on every tick.
            if (update)
            {
                if (online == 0)
                    note.Text = "Note:\n" + "In Offline Mode Userpresets are writeable by default.";
                else
                {
                    if (!bit20)
                        note.Text = "Note:\n" + "Password not set.\nUserpresets are writable by default.";
                    else
                    {
                        if (!bit21)
                            note.Text = "Note:\n" + "Userpresets are currently readonly.\nUse your password to unlock.";
                        else
                            note.Text = "Note:\n" + "Userpresets are currently writable";
                    }

                }
            }
        }


        public void StartTimer()
        {
            worker(null, null);
            Timer = new DispatcherTimer();
            Timer.Tick += new EventHandler(worker);
            Timer.Interval = new TimeSpan(0, 0, 1);
            Timer.Start();
            // Stops the ticks once the window is closed.
            Closed += (s, e) => Timer.Stop();
        }




        private void lockorunlock_Click(object sender, RoutedEventArgs e)
        {
            string pw = password.Text;
            if (globaldevicedata.hdev != 0)
            {
                // The command follows the label worker set: "Lock Userpresets" (bit 21 set) sends
                // LOCK, any other label UNLOCK.
                fnPtrCommand(globaldevicedata.hdev,
                            lockorunlock.Content.ToString() == "Lock Userpresets"? CMD.LOCK: CMD.UNLOCK,
                            0, 0, pw);
            }
        }
    

        private void setpassword_Click(object sender, RoutedEventArgs e)
        {
            // set password
            string pw = password.Text;
            // A handle of 0 means no device, so nothing is sent.
            if (globaldevicedata.hdev != 0)
            {
                fnPtrCommand(globaldevicedata.hdev,
                            CMD.OWNERPASSWORD,
                            0, 0, pw);
            }
        }
    }
}
