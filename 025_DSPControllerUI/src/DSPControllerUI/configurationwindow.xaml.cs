/*
 * Shows a device's configuration and status and lets the user edit it, keeping the data in the
 * shared globaldevicedata record and sending edits to the device through the native fnPtrCommand
 * and fnIntCommand entry points. Four nested row classes each wrap one slot of the gpicfg, rxjobs,
 * gpocfg or txjobs arrays by index. They decode packed bit fields and parameter byte blocks into
 * strings for the list views, and encode edits back into the same arrays. Their
 * NotifyPropertyChanged refreshes the binding and, while enable_events is true and hdev is
 * nonzero, also sends the whole slot to the device. The Set* methods display fresh device data
 * with enable_events cleared, so refreshing the screen does not send values back. Text cells
 * commit on Return or Tab and revert on Escape or lost focus; the function, condition, invert and
 * parameter cells open modal dialogs or toggle values in place.
 */
using System;
using System.CodeDom.Compiler;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;
using System.Windows.Media;
using QuasaRel;
using System.Linq;
using InPlaceControls = RCM28RemoteAmpsUINET.InPlaceControls;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for ConfigurationWindow.xaml
    /// </summary>
    public partial class ConfigurationWindow : UserControl, IComponentConnector, IStyleConnector
    {
        /// <summary>
        /// Shared device state read and written by this control and by every row wrapper through
        /// its w field. A zero hdev means there is no device handle, and each send path checks it
        /// before calling into the native library.
        /// </summary>
        public DEVICE globaldevicedata;

        /// <summary>
        /// Gates sending to the device. It is false until Loaded finishes, and the Set* methods
        /// clear it while they repaint from device data, so binding refreshes are not sent back as
        /// edits.
        /// </summary>
        private bool enable_events;
        private StringBuilder sb = new StringBuilder("");
        private CharBuffer chBuffer = new CharBuffer();
        private ASCIIEncoding enc = new ASCIIEncoding();

        /// <summary>
        /// Filled in the constructor with the two name boxes per direction, so
        /// SetDeviceSettingsParameter can loop over channels 0 and 1 by index.
        /// </summary>
        private TextBox[] inputname = new TextBox[2];
        private TextBox[] outputname = new TextBox[2];
        private UpDownControl[] inputgain = new UpDownControl[2];

        /// <summary>
        /// Read-only views over the backing collections, for XAML binding. The items are created
        /// once in UserControl_Loaded and then only have their properties refreshed.
        /// </summary>
        public ObservableCollection<RXJob> RXJobs
        { 
            get { return rxjobs; } 
        }
        public ObservableCollection<TXJob> TXJobs
        {
            get { return txjobs; }
        }
        public ObservableCollection<GPOCFG> GPOCFGs
        {
            get { return gpocfgs; }
        }
        /// <summary>
        /// Unlike the other three properties, this one also has a setter. Assigning it replaces the
        /// backing collection without raising any change notification.
        /// </summary>
        public ObservableCollection<GPICFG> GPICFGs
        {
            get { return gpicfgs; }
            set { gpicfgs = value; }
        }
        /// <summary>
        /// Backing stores for the four grids. Each item holds an idx into the matching
        /// globaldevicedata array, so the position of an item in its collection and its idx agree
        /// only because Loaded adds them in order.
        /// </summary>
        private ObservableCollection<RXJob> rxjobs = new ObservableCollection<RXJob>();
        private ObservableCollection<TXJob> txjobs = new ObservableCollection<TXJob>();
        private ObservableCollection<GPOCFG> gpocfgs = new ObservableCollection<GPOCFG>();
        private ObservableCollection<GPICFG> gpicfgs = new ObservableCollection<GPICFG>();

        /// <summary>
        /// Native entry point, overloaded by the type of the record passed by reference. Each call
        /// passes the device handle, a command code, a channel or sub-index c, a slot index idx and
        /// the record, which is marshalled as ANSI. The bool result is ignored by every caller in
        /// this control.
        /// </summary>
        [DllImport("RCM28RemoteAmpsUI", CharSet = CharSet.Ansi)]
        private static extern bool fnPtrCommand(long h, CMD cmd, int c, int idx, ref MCONFIGURATIONDLGDATA cfg);
        [DllImport("RCM28RemoteAmpsUI", CharSet = CharSet.Ansi)]
        private static extern bool fnPtrCommand(long h, CMD cmd, int c, int idx, ref DEVICESETTING ds);
        [DllImport("RCM28RemoteAmpsUI", CharSet = CharSet.Ansi)]
        private static extern bool fnPtrCommand(long h, CMD cmd, int c, int idx, ref DSPControllerUI.GPICFG p);
        [DllImport("RCM28RemoteAmpsUI", CharSet = CharSet.Ansi)]
        private static extern bool fnPtrCommand(long h, CMD cmd, int c, int idx, ref RXJOB p);
        [DllImport("RCM28RemoteAmpsUI", CharSet = CharSet.Ansi)]
        private static extern bool fnPtrCommand(long h, CMD cmd, int c, int idx, ref DSPControllerUI.GPOCFG p);
        [DllImport("RCM28RemoteAmpsUI", CharSet = CharSet.Ansi)]
        private static extern bool fnPtrCommand(long h, CMD cmd, int c, int idx, ref TXJOB p);
        [DllImport("RCM28RemoteAmpsUI", CharSet = CharSet.Ansi)]
        private static extern bool fnPtrCommand(long h, CMD cmd, int c, int idx, ref float p);

        /// <summary>
        /// Native entry point for commands whose payload is a single integer. Here it is used for
        /// the audio input and break-in selections.
        /// </summary>
        [DllImport("RCM28RemoteAmpsUI", CharSet = CharSet.Ansi)]
        private static extern bool fnIntCommand(long h, CMD cmd, int c, int idx, int val);
        #region manual controls
        /// <summary>
        /// Binding wrapper for one general purpose input slot, globaldevicedata.gpicfg[idx]. It
        /// holds no values of its own: every getter decodes the slot and every setter writes into
        /// it. time10_fcnt6 packs a debounce time in bits 0–9 and a function number in bits 10–15,
        /// and prm is a raw parameter block whose layout depends on that function.
        /// </summary>
        public class GPICFG : INotifyPropertyChanged
        {
            public event PropertyChangedEventHandler PropertyChanged;
            /// <summary>
            /// Raises PropertyChanged for the UI and then sends the entire gpicfg slot with
            /// CMD.GPICFG. A setter that fires several notifications therefore sends the slot once
            /// per notification while events are enabled.
            /// </summary>
            public void NotifyPropertyChanged(string propertyName)
            {
                if (PropertyChanged != null)
                    PropertyChanged(this, new PropertyChangedEventArgs(propertyName));

                // Skipped while Set* methods repaint from device data, and while there is no open
                // device, so that displaying values never sends them.
                if (w.enable_events && w.globaldevicedata.hdev != 0)
                    ConfigurationWindow.fnPtrCommand(w.globaldevicedata.hdev, CMD.GPICFG, 0, idx, ref w.globaldevicedata.gpicfg[idx]);
            }

            /// <summary>
            /// Slot index into globaldevicedata.gpicfg and the owning control. Both are assigned in
            /// Loaded and must be set before any property is read, because every accessor
            /// dereferences w.
            /// </summary>
            public int idx;
            public ConfigurationWindow w;
            /// <summary>
            /// Fixed row caption assigned in Loaded. It is not stored in the device record.
            /// </summary>
            public string Label { get; set; }
            /// <summary>
            /// Display name of the function. The number is taken from bits 10–15 and looked up in
            /// CFG.function, so that table must have an entry for every 6-bit value the device may
            /// report.
            /// </summary>
            public string Function
            {
                get
                {
                    // Example: time10_fcnt6 = 0x0C32 gives (0x0C32 >> 10) & 0x3f = 3, so the name
                    // comes from CFG.function[3]; the low 10 bits, 0x032 = 50, are the debounce
                    // field.
                    int f = (w.globaldevicedata.gpicfg[idx].time10_fcnt6 >> 10) & 0x3f;
                    return CFG.function[f];
                }
                // Assigning the name does not change the slot. It only re-notifies the three
                // dependent columns, and the real change goes through FunctionIdx.
                set
                {        
                    NotifyPropertyChanged("Function");
                    NotifyPropertyChanged("Parameter");
                    NotifyPropertyChanged("Value");
                }

            }
            /// <summary>
            /// Function number as an integer, used by the function dialog and by the Value and
            /// Parameter logic to pick a byte layout.
            /// </summary>
            public int FunctionIdx
            {
                get
                {
                    return (w.globaldevicedata.gpicfg[idx].time10_fcnt6 >> 10) & 0x3f;
                }
                set
                {
                    // Keeps only the low 10 debounce bits of the old word and puts value & 0x3f in
                    // bits 10–15. Example: old 0x0C32 and value 5 give 0x0032 | 0x1400 = 0x1432.
                    w.globaldevicedata.gpicfg[idx].time10_fcnt6 = (w.globaldevicedata.gpicfg[idx].time10_fcnt6 & 0x3ff) | ((value & 0x3f) << 10);
                    // The prm block is interpreted according to the function, so it is zeroed to
                    // keep stale bytes of the previous function from being read under the new
                    // layout.
                    for (int i = 0; i < w.globaldevicedata.gpicfg[idx].prm.Length; i++)
                        w.globaldevicedata.gpicfg[idx].prm[i] = 0;
                    NotifyPropertyChanged("Function");
                    NotifyPropertyChanged("Parameter");
                    NotifyPropertyChanged("Value");
                }
            }
            /// <summary>
            /// Human-readable summary of prm, produced by CFG.GetGpiParameter for the current
            /// function. The block is passed by ref directly from the shared slot.
            /// </summary>
            public string Parameter
            {
                get
                {
                    return CFG.GetGpiParameter((CFG.FUNCTION)this.FunctionIdx, ref w.globaldevicedata.gpicfg[idx].prm);
                }

                // Setting only re-notifies Parameter and Value. Parameter bytes are changed by
                // Parameter_MouseDown, not through this setter.
                set
                {
                    NotifyPropertyChanged("Parameter");
                    NotifyPropertyChanged("Value");
                }
            }
            /// <summary>
            /// Shows a value for functions 2, 3 and 4 only, and returns an empty string for every
            /// other function. It also returns an empty string when prm[3] is 5.
            /// </summary>
            public string Value
            {
                get
                {
                    if(FunctionIdx == 2)
                    {
                        // When prm[3] is 5 the value bytes are not decoded, and the method falls
                        // through to the empty result.
                        if (w.globaldevicedata.gpicfg[idx].prm[3] != 5)
                        {
                            // Reinterprets the raw prm bytes as a GPIOPRM_PRM structure to reach
                            // its value field.
                            GPIOPRM_PRM gpi = DEVICE.CopyFromByteArray<GPIOPRM_PRM>(w.globaldevicedata.gpicfg[idx].prm);
                            // For function 2 the value field holds ASCII text. Trailing NUL
                            // padding is trimmed, so "12.5\0\0\0" shows as "12.5".
                            string s = Encoding.ASCII.GetString(gpi.value);
                            return s.TrimEnd('\0');
                        }
                    } 
                    else if ((FunctionIdx == 3)||(FunctionIdx == 4))
                    {
                        if (w.globaldevicedata.gpicfg[idx].prm[3] != 5)
                        {
                            GPIOPRM_PRM gpi = DEVICE.CopyFromByteArray<GPIOPRM_PRM>(w.globaldevicedata.gpicfg[idx].prm);
                            // For functions 3 and 4 the first bytes of the value field are read as
                            // a float and shown with one decimal in invariant culture, so 3.14159
                            // shows as "3.1".
                            float f = (float)DEVICE.CopyFromByteArray<float>(gpi.value);
                            return f.ToString("F01", CultureInfo.InvariantCulture);
                        }
                    }

                    return "";
                }

                // Parses the typed text as an invariant-culture float. On failure the bytes stay
                // unchanged. Value is re-notified either way, which also sends the slot to the
                // device when events are enabled.
                set
                {
                    if (FunctionIdx == 2)
                    {
                        GPIOPRM_PRM gpi = DEVICE.CopyFromByteArray<GPIOPRM_PRM>(w.globaldevicedata.gpicfg[idx].prm);
                        float f = 0f;
                        // Thousands separators are accepted, so "1,000.5" parses as 1000.5. A
                        // comma is therefore never read as a decimal separator here.
                        if (float.TryParse(value, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out f))
                        {
                            // Function 2 stores the normalised number as text. Example: "1,000.50"
                            // becomes "1000.5" and is written one byte per character, and the rest
                            // of the field is padded with zeros. Text longer than the field is cut
                            // at its length.
                            string s = f.ToString(CultureInfo.InvariantCulture);
                            for (int i=0;i<gpi.value.Length;i++)
                            {
                                if (i < s.Length)
                                    gpi.value[i] = (byte)s[i];
                                else
                                    gpi.value[i] = 0;

                            }
                            // Writes the modified structure back over the shared prm bytes.
                            // Without this step the edit would only exist in the local copy.
                            DEVICE.CopyToByteArray<GPIOPRM_PRM>(gpi, w.globaldevicedata.gpicfg[idx].prm);
                        }
                    }
                    // Functions 3 and 4 store the number as raw float bytes at the start of the
                    // value field instead of as text.
                    if ((FunctionIdx == 3)||(FunctionIdx == 4))
                    {
                        GPIOPRM_PRM gpi = DEVICE.CopyFromByteArray<GPIOPRM_PRM>(w.globaldevicedata.gpicfg[idx].prm);
                        float f = 0f;
                        if (float.TryParse(value, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out f))
                        {
                            DEVICE.CopyToByteArray<float>(f, gpi.value);
                            DEVICE.CopyToByteArray<GPIOPRM_PRM>(gpi, w.globaldevicedata.gpicfg[idx].prm);
                        }
                    }                   

                    // Always re-notified, so an input that fails to parse still makes the cell
                    // reload and show the stored value.
                    NotifyPropertyChanged("Value");
                }
            }
            /// <summary>
            /// Debounce field in bits 0–9, formatted by CFG.DebounceTime.
            /// </summary>
            public string DebounceTime
            {
                get
                {
                    return CFG.DebounceTime(w.globaldevicedata.gpicfg[idx].time10_fcnt6 & 0x3ff);
                }

                set
                {
                    int t = 0;
                    // The string overload of CFG.DebounceTime parses the text into t and reports
                    // success. Only on success are bits 0–9 replaced. t is combined as returned,
                    // so only values up to 0x3ff stay inside the debounce field.
                    if (CFG.DebounceTime(value, ref t))
                        w.globaldevicedata.gpicfg[idx].time10_fcnt6 = (w.globaldevicedata.gpicfg[idx].time10_fcnt6 & ~0x3ff) | t;
                    NotifyPropertyChanged("DebounceTime");
                }
            }
        }

        /// <summary>
        /// Binding wrapper for one receive job slot, globaldevicedata.rxjobs[idx]. It uses the same
        /// function encoding in bits 10–15 of time10_fcnt6 and the same function list as the input
        /// rows, and adds a job number.
        /// </summary>
        public class RXJob : INotifyPropertyChanged
        {
            public event PropertyChangedEventHandler PropertyChanged;

            /// <summary>
            /// Same pattern as the input rows: notify the UI, then send the whole rxjobs slot with
            /// CMD.RXJOBCFG when events are enabled and a device is open.
            /// </summary>
            public void NotifyPropertyChanged(string propertyName)
            {
                if (PropertyChanged != null)
                    PropertyChanged(this, new PropertyChangedEventArgs(propertyName));

                if (w.enable_events && w.globaldevicedata.hdev != 0)
                    ConfigurationWindow.fnPtrCommand(w.globaldevicedata.hdev, CMD.RXJOBCFG, 0, idx, ref w.globaldevicedata.rxjobs[idx]);
            }

            public int idx;
            public ConfigurationWindow w;
            /// <summary>
            /// Job number shown as decimal text.
            /// </summary>
            public string JobNo
            {
                get
                {
                    return w.globaldevicedata.rxjobs[idx].id.ToString();
                }

                set
                {
                    int nv;
                    // Non-numeric text leaves the id unchanged, and negative numbers are clamped
                    // to 0, so "-5" stores 0. JobNo is re-notified in every case, which also sends
                    // the slot when events are enabled.
                    if (int.TryParse(value, out nv))
                    {
                        if (nv < 0)
                            nv = 0;
                        w.globaldevicedata.rxjobs[idx].id = nv;
                    }
                    NotifyPropertyChanged("JobNo");
                }
            }

            /// <summary>
            /// Same decoding as the input rows: bits 10–15 index CFG.function.
            /// </summary>
            public string Function
            {
                get
                {
                    int f = (w.globaldevicedata.rxjobs[idx].time10_fcnt6 >> 10) & 0x3f;
                    return CFG.function[f];
                }
                set
                {
                    NotifyPropertyChanged("Function");
                    NotifyPropertyChanged("Parameter");
                    NotifyPropertyChanged("Value");
                }

            }
            public int FunctionIdx
            {
                get
                {
                    return (w.globaldevicedata.rxjobs[idx].time10_fcnt6 >> 10) & 0x3f;
                }
                set
                {
                    // Same word update as for inputs: only the low 10 bits of the old word are
                    // kept and the new function goes into bits 10–15. prm is then cleared because
                    // its layout depends on the function.
                    w.globaldevicedata.rxjobs[idx].time10_fcnt6 = (w.globaldevicedata.rxjobs[idx].time10_fcnt6 & 0x3ff) | ((value & 0x3f) << 10);
                    for (int i = 0; i < w.globaldevicedata.rxjobs[idx].prm.Length; i++)
                        w.globaldevicedata.rxjobs[idx].prm[i] = 0;
                    
                    NotifyPropertyChanged("Function");
                    NotifyPropertyChanged("Parameter");
                    NotifyPropertyChanged("Value");
                }
            }

            public string Parameter
            {
                get
                {
                    // Receive jobs use the same parameter formatter as general purpose inputs,
                    // since both are driven by the FUNCTION list.
                    return CFG.GetGpiParameter((CFG.FUNCTION)this.FunctionIdx, ref w.globaldevicedata.rxjobs[idx].prm);
                }

                set
                {
                    NotifyPropertyChanged("Parameter");
                }
            }

            /// <summary>
            /// For functions 2–4 the value lives at byte offset 4 of prm, and prm[3] chooses how it
            /// is read. Other functions show an empty string.
            /// </summary>
            public string Value
            {
                get
                {
                    if ((FunctionIdx == 2)||(FunctionIdx == 3)||(FunctionIdx == 4))
                    {
                        if (w.globaldevicedata.rxjobs[idx].prm[3] == 5)
                        {
                            // When prm[3] is 5, exactly one byte at offset 4 is decoded and shown
                            // as a single character.
                            return Encoding.UTF8.GetString(w.globaldevicedata.rxjobs[idx].prm, 4, 1);
                        }
                        else
                        {
                            // Otherwise four bytes from offset 4 are read as a float and shown
                            // with one decimal, so 0.25 shows as "0.3" or "0.2" depending on float
                            // rounding.
                            float f = (float)DEVICE.CopyFromByteArray<float>(w.globaldevicedata.rxjobs[idx].prm, 4);
                            return f.ToString("F01", CultureInfo.InvariantCulture);
                        }
                    }

                    return "";
                }

                // Mirrors the getter. prm[3] selects between a character encoding and a float at
                // offset 4.
                set
                {
                    if ((FunctionIdx == 2)||(FunctionIdx == 3)||(FunctionIdx == 4))
                    {
                        if (w.globaldevicedata.rxjobs[idx].prm[3] == 5)
                        {

                            int Val = 0;
                            // The text must parse as an integer, but its ASCII characters are
                            // stored, not the number. Example: "7" writes '7' at prm[4] and a
                            // terminating 0 at prm[5]. "12" writes two bytes, although the getter
                            // shows only the first.
                            if(int.TryParse(value, out Val))
                            {
                                byte[] ba = Encoding.ASCII.GetBytes(value);
                                Array.Copy(ba, 0, w.globaldevicedata.rxjobs[idx].prm, 4, ba.Length);
                                // The terminating zero is written only when there is room after
                                // the copied bytes.
                                if (4 + ba.Length < w.globaldevicedata.rxjobs[idx].prm.Length)
                                    w.globaldevicedata.rxjobs[idx].prm[4 + ba.Length] = 0;
                            }
                        }
                        else
                        {
                            // The current float is read first, but TryParse overwrites f, and the
                            // bytes are replaced only when parsing succeeds.
                            float f = (float)DEVICE.CopyFromByteArray<float>(w.globaldevicedata.rxjobs[idx].prm, 4);
                            if (float.TryParse(value, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out f))
                            {
                                DEVICE.CopyToByteArray<float>(f, w.globaldevicedata.rxjobs[idx].prm, 4);
                            }
                        }
                    }

                    NotifyPropertyChanged("Value");
                }
            }
        }

        /// <summary>
        /// Binding wrapper for one general purpose output slot, globaldevicedata.gpocfg[idx].
        /// time10_fcnt6_inv_sync packs debounce in bits 0–9, a condition number in bits 10–15 and
        /// an invert flag in bit 16. prm holds condition-specific bytes.
        /// </summary>
        public class GPOCFG : INotifyPropertyChanged
        {
            public event PropertyChangedEventHandler PropertyChanged;

            /// <summary>
            /// Notifies the UI and then sends the whole gpocfg slot with CMD.GPOCFG when events are
            /// enabled and a device is open.
            /// </summary>
            public void NotifyPropertyChanged(string propertyName)
            {
                if (PropertyChanged != null)
                    PropertyChanged(this, new PropertyChangedEventArgs(propertyName));

                if (w.enable_events && w.globaldevicedata.hdev != 0)
                    ConfigurationWindow.fnPtrCommand(w.globaldevicedata.hdev, CMD.GPOCFG, 0, idx, ref w.globaldevicedata.gpocfg[idx]);
            }

            public int idx;
            public ConfigurationWindow w;
            public string Label { get; set; }
            /// <summary>
            /// Condition name from bits 10–15, looked up in CFG.condition instead of the function
            /// table used for inputs.
            /// </summary>
            public string Condition
            {
                get
                {
                    int f = (w.globaldevicedata.gpocfg[idx].time10_fcnt6_inv_sync >> 10) & 0x3f;
                    return CFG.condition[f];
                }
                // Only re-notifies the dependent columns. The actual change is made through
                // ConditionIdx.
                set
                {
                    NotifyPropertyChanged("Condition");
                    NotifyPropertyChanged("Parameter");
                    NotifyPropertyChanged("Value");
                }

            }
            /// <summary>
            /// Condition number used by the dialogs and by Value to choose a byte layout.
            /// </summary>
            public int ConditionIdx
            {
                get
                {
                    return (w.globaldevicedata.gpocfg[idx].time10_fcnt6_inv_sync >> 10) & 0x3f;
                }
                set
                {
                    // Clears only bits 10–15 before inserting the new condition, so the debounce
                    // time, the invert bit and any higher bits are kept. Example: 0x00010032 with
                    // condition 4 becomes 0x00011032.
                    w.globaldevicedata.gpocfg[idx].time10_fcnt6_inv_sync = (w.globaldevicedata.gpocfg[idx].time10_fcnt6_inv_sync & ~(0x3f << 10)) | ((value & 0x3f) << 10);
                    // Parameter bytes are zeroed because their meaning changes with the condition.
                    for (int i = 0; i < w.globaldevicedata.gpocfg[idx].prm.Length; i++)
                        w.globaldevicedata.gpocfg[idx].prm[i] = 0;
                    NotifyPropertyChanged("Condition");
                    NotifyPropertyChanged("Parameter");
                    NotifyPropertyChanged("Value");
                }
            }
            public string Parameter
            {
                get
                {
                    // Formatted by CFG.GetGpoParameter using the CONDITION enum.
                    return CFG.GetGpoParameter((CFG.CONDITION)this.ConditionIdx, ref w.globaldevicedata.gpocfg[idx].prm);
                }

                set
                {
                    NotifyPropertyChanged("Parameter");
                    NotifyPropertyChanged("Value");
                }
            }
            /// <summary>
            /// Condition 2 shows a float, condition 4 a VU level in dB, and condition 8 a preset
            /// state word. Any other condition shows an empty string.
            /// </summary>
            public string Value
            {
                get
                {
                    if (ConditionIdx == 2)
                    {
                        GPIOPRM_PRM gpi = DEVICE.CopyFromByteArray<GPIOPRM_PRM>(w.globaldevicedata.gpocfg[idx].prm);
                        // Condition 2 reads the first bytes of the GPIOPRM_PRM value field as a
                        // float, shown with one decimal.
                        float f = (float)DEVICE.CopyFromByteArray<float>(gpi.value);
                        return f.ToString("F01", CultureInfo.InvariantCulture);
                    }
                    else if (ConditionIdx == 4)
                    {
                        GPOPRM_VU vu = DEVICE.CopyFromByteArray<GPOPRM_VU>(w.globaldevicedata.gpocfg[idx].prm);
                        // Condition 4 shows the signed byte db with a " dB" suffix, so -12 shows
                        // as "-12 dB".
                        return vu.db.ToString(CultureInfo.InvariantCulture) + " dB";
                    }
                    else if (ConditionIdx == 8)
                    {
                        GPOPRM_PRESET preset = DEVICE.CopyFromByteArray<GPOPRM_PRESET>(w.globaldevicedata.gpocfg[idx].prm);
                        // Condition 8 shows "unchanged" when the dirty byte is 0 and "dirty" for
                        // any other value.
                        if (preset.dirty == 0)
                            return "unchanged";
                        else
                            return "dirty";
                    }
                    

                    return "";
                }

                // Each branch decodes the matching structure, changes one field, and writes it
                // back only when the input is accepted.
                set
                {
                    if (ConditionIdx == 2)
                    {
                        GPIOPRM_PRM gpi = DEVICE.CopyFromByteArray<GPIOPRM_PRM>(w.globaldevicedata.gpocfg[idx].prm);
                        float f = 0f;
                        if (float.TryParse(value, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out f))
                        {
                            DEVICE.CopyToByteArray<float>(f, gpi.value);
                            DEVICE.CopyToByteArray<GPIOPRM_PRM>(gpi, w.globaldevicedata.gpocfg[idx].prm);
                        }
                    }
                    else if (ConditionIdx == 4)
                    {
                        GPOPRM_VU vu = DEVICE.CopyFromByteArray<GPOPRM_VU>(w.globaldevicedata.gpocfg[idx].prm);
                        // The text must fit a signed byte, from -128 to 127, so "-130" is
                        // rejected. On failure the decoded copy is discarded and the bytes stay
                        // unchanged.
                        if (sbyte.TryParse(value, out vu.db))
                            DEVICE.CopyToByteArray<GPOPRM_VU>(vu, w.globaldevicedata.gpocfg[idx].prm);
                    }
                    else if (ConditionIdx == 8)
                    {
                        GPOPRM_PRESET preset = DEVICE.CopyFromByteArray<GPOPRM_PRESET>(w.globaldevicedata.gpocfg[idx].prm);
                        // Only the first character counts: 'd' sets the dirty byte, 'u' clears it,
                        // and any other first character keeps the current state but still writes
                        // the structure back. Empty text is ignored.
                        if (value.Length > 0)
                        {
                            if (value[0] == 'd')
                                preset.dirty = 1;
                            else if (value[0] == 'u')
                                preset.dirty = 0;
                            DEVICE.CopyToByteArray<GPOPRM_PRESET>(preset, w.globaldevicedata.gpocfg[idx].prm);
                        }
                    }


                    NotifyPropertyChanged("Value");
                }
            }
            /// <summary>
            /// Same debounce encoding in bits 0–9 as the input rows.
            /// </summary>
            public string DebounceTime
            {
                get
                {
                    return CFG.DebounceTime(w.globaldevicedata.gpocfg[idx].time10_fcnt6_inv_sync & 0x3ff);
                }

                set
                {
                    int t = 0;
                    // On a successful parse, bits 0–9 are replaced and bits 10 and up are kept.
                    if (CFG.DebounceTime(value, ref t))
                        w.globaldevicedata.gpocfg[idx].time10_fcnt6_inv_sync = (w.globaldevicedata.gpocfg[idx].time10_fcnt6_inv_sync & ~0x3ff) | t;
                    NotifyPropertyChanged("DebounceTime");
                }
            }
            /// <summary>
            /// Invert flag in bit 16, shown as "X" when set and as a run of spaces when clear.
            /// </summary>
            public string Invert
            {
                get
                {
                    if ((w.globaldevicedata.gpocfg[idx].time10_fcnt6_inv_sync & 0x00010000) != 0)
                        return "X";
                    else
                        return "                    ";
                }
                set
                {
                    // "X" sets bit 16. Any other text ANDs the word with 0x0002ffff, which clears
                    // bit 16 and every bit above 17 while keeping bits 0–15 and bit 17.
                    if (value == "X")
                        w.globaldevicedata.gpocfg[idx].time10_fcnt6_inv_sync |= 0x00010000;
                    else
                        w.globaldevicedata.gpocfg[idx].time10_fcnt6_inv_sync &= 0x0002ffff;
                    NotifyPropertyChanged("Invert");
                }
            }
        }

        /// <summary>
        /// Binding wrapper for one transmit job slot, globaldevicedata.txjobs[idx]. It combines a
        /// job number with the output-side condition encoding: debounce in bits 0–9, condition in
        /// bits 10–15 and invert in bit 16 of time10_fcnt6_inv.
        /// </summary>
        public class TXJob : INotifyPropertyChanged
        {
            public event PropertyChangedEventHandler PropertyChanged;

            /// <summary>
            /// Notifies the UI and then sends the whole txjobs slot with CMD.TXJOBCFG when events
            /// are enabled and a device is open.
            /// </summary>
            public void NotifyPropertyChanged(string propertyName)
            {
                if (PropertyChanged != null)
                    PropertyChanged(this, new PropertyChangedEventArgs(propertyName));

                if (w.enable_events && w.globaldevicedata.hdev != 0)
                    ConfigurationWindow.fnPtrCommand(w.globaldevicedata.hdev, CMD.TXJOBCFG, 0, idx, ref w.globaldevicedata.txjobs[idx]);
            }

            public int idx;
            public ConfigurationWindow w;
            /// <summary>
            /// Job number text. As for receive jobs, invalid text keeps the id and negative numbers
            /// become 0.
            /// </summary>
            public string JobNo
            {
                get
                {
                    return w.globaldevicedata.txjobs[idx].id.ToString();
                }

                set
                {
                    int nv;
                    if (int.TryParse(value, out nv))
                    {
                        if (nv < 0)
                            nv = 0;
                        w.globaldevicedata.txjobs[idx].id = nv;
                    }
                    NotifyPropertyChanged("JobNo");
                }
            }

            /// <summary>
            /// Condition name from bits 10–15, using the same CFG.condition table as the outputs.
            /// </summary>
            public string Condition
            {
                get
                {
                    int f = (w.globaldevicedata.txjobs[idx].time10_fcnt6_inv >> 10) & 0x3f;
                    return CFG.condition[f];
                }
                set
                {
                    NotifyPropertyChanged("Condition");
                    NotifyPropertyChanged("Parameter");
                    NotifyPropertyChanged("Value");
                }

            }
            public int ConditionIdx
            {
                get
                {
                    return (w.globaldevicedata.txjobs[idx].time10_fcnt6_inv >> 10) & 0x3f;
                }
                set
                {
                    // Clears only bits 10–15 before inserting the new condition, then zeroes prm
                    // because its layout follows the condition.
                    w.globaldevicedata.txjobs[idx].time10_fcnt6_inv = (w.globaldevicedata.txjobs[idx].time10_fcnt6_inv & ~(0x3f << 10)) | ((value & 0x3f) << 10);
                    for(int i=0;i<w.globaldevicedata.txjobs[idx].prm.Length;i++)
                        w.globaldevicedata.txjobs[idx].prm[i] = 0;
                    NotifyPropertyChanged("Condition");
                    NotifyPropertyChanged("Parameter");
                    NotifyPropertyChanged("Value");
                }
            }
            public string Parameter
            {
                get
                {
                    // Uses the output-side formatter, because transmit jobs are keyed by CONDITION
                    // and not by FUNCTION.
                    return CFG.GetGpoParameter((CFG.CONDITION)this.ConditionIdx, ref w.globaldevicedata.txjobs[idx].prm);
                }

                set
                {
                    NotifyPropertyChanged("Parameter");
                    NotifyPropertyChanged("Value");
                }
            }
            /// <summary>
            /// Same cases as the output rows, except that condition 8 shows its dirty state only
            /// when a preset bit is selected.
            /// </summary>
            public string Value
            {
                get
                {
                    if (ConditionIdx == 2)
                    {
                        GPIOPRM_PRM gpi = DEVICE.CopyFromByteArray<GPIOPRM_PRM>(w.globaldevicedata.txjobs[idx].prm);
                        float f = (float)DEVICE.CopyFromByteArray<float>(gpi.value);
                        return f.ToString("F01", CultureInfo.InvariantCulture);
                    }
                    else if (ConditionIdx == 4)
                    {
                        GPOPRM_VU vu = DEVICE.CopyFromByteArray<GPOPRM_VU>(w.globaldevicedata.txjobs[idx].prm);
                        return vu.db.ToString(CultureInfo.InvariantCulture) + " dB";
                    }
                    else if (ConditionIdx == 8)
                    {
                        GPOPRM_PRESET preset = DEVICE.CopyFromByteArray<GPOPRM_PRESET>(w.globaldevicedata.txjobs[idx].prm);
                        // The state is shown only if at least one bit is set in the factory or
                        // user preset masks, that is, findonebitset returns an index of 0 or more.
                        // With no preset selected the cell is empty.
                        if ((BIT.findonebitset(ref preset.factory, preset.factory.Length) > -1) || (BIT.findonebitset(ref preset.user, preset.user.Length) > -1))
                        {
                            if (preset.dirty == 0)
                                return "unchanged";
                            else
                                return "dirty";
                        }
                    }


                    return "";
                }

                // Same parsing rules as the output rows for conditions 2, 4 and 8.
                set
                {
                    if (ConditionIdx == 2)
                    {
                        GPIOPRM_PRM gpi = DEVICE.CopyFromByteArray<GPIOPRM_PRM>(w.globaldevicedata.txjobs[idx].prm);
                        float f = 0f;
                        if (float.TryParse(value, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out f))
                        {
                            DEVICE.CopyToByteArray<float>(f, gpi.value);
                            DEVICE.CopyToByteArray<GPIOPRM_PRM>(gpi, w.globaldevicedata.txjobs[idx].prm);
                        }
                    }
                    else if (ConditionIdx == 4)
                    {
                        GPOPRM_VU vu = DEVICE.CopyFromByteArray<GPOPRM_VU>(w.globaldevicedata.txjobs[idx].prm);
                        if (sbyte.TryParse(value, out vu.db))
                            DEVICE.CopyToByteArray<GPOPRM_VU>(vu, w.globaldevicedata.txjobs[idx].prm);
                    }
                    else if (ConditionIdx == 8)
                    {
                        GPOPRM_PRESET preset = DEVICE.CopyFromByteArray<GPOPRM_PRESET>(w.globaldevicedata.txjobs[idx].prm);
                        if (value.Length > 0)
                        {
                            if (value[0] == 'd')
                                preset.dirty = 1;
                            else if (value[0] == 'u')
                                preset.dirty = 0;

                            DEVICE.CopyToByteArray<GPOPRM_PRESET>(preset, w.globaldevicedata.txjobs[idx].prm);
                        }
                    }


                    NotifyPropertyChanged("Value");
                }
            }
            /// <summary>
            /// Debounce in bits 0–9, parsed and formatted by CFG.DebounceTime.
            /// </summary>
            public string DebounceTime
            {
                get
                {
                    return CFG.DebounceTime(w.globaldevicedata.txjobs[idx].time10_fcnt6_inv & 0x3ff);
                }

                set
                {
                    int t = 0;
                    if (CFG.DebounceTime(value, ref t))
                        w.globaldevicedata.txjobs[idx].time10_fcnt6_inv = (w.globaldevicedata.txjobs[idx].time10_fcnt6_inv & ~0x3ff) | t;
                    NotifyPropertyChanged("DebounceTime");
                }
            }
            /// <summary>
            /// Invert flag in bit 16 of time10_fcnt6_inv.
            /// </summary>
            public string Invert
            {
                get
                {
                    if ((w.globaldevicedata.txjobs[idx].time10_fcnt6_inv & 0x00010000) != 0)
                        return "X";
                    else
                        return "                    ";
                }
                set
                {
                    // "X" sets bit 16. Any other text ANDs the word with 0x0000ffff, which clears
                    // bit 16 and all higher bits and keeps debounce and condition.
                    if (value == "X")
                        w.globaldevicedata.txjobs[idx].time10_fcnt6_inv |= 0x00010000;
                    else
                        w.globaldevicedata.txjobs[idx].time10_fcnt6_inv &= 0x0000ffff;
                    NotifyPropertyChanged("Invert");
                }
            }
        }
        #endregion
        
        /// <summary>
        /// InitializeComponent must run first, because it creates the named text boxes that are
        /// then copied into the channel arrays.
        /// </summary>
        public ConfigurationWindow()
        {
            InitializeComponent();

            // Index 0 and 1 match the channel numbers used in devicesetting.ic and
            // devicesetting.oc.
            inputname[0] = inputname1;
            inputname[1] = inputname2;
            outputname[0] = outputname1;
            outputname[1] = outputname2;
        }

        /// <summary>
        /// Builds the row wrappers and then enables sending. Each collection is filled only while
        /// empty, so a second Loaded, for example after the control is re-shown, does not add
        /// duplicate rows.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            sb.Capacity = 128;
            if (gpicfgs.Count == 0)
            {
                // Four input rows map to gpicfg slots 0–3, and the labels give an off and an on
                // slot for each of two inputs.
                this.gpicfgs.Add(new GPICFG() { w = this, idx=0, Label = "IN 1 OFF" });
                this.gpicfgs.Add(new GPICFG() { w = this, idx=1, Label = "IN 1 ON" });
                this.gpicfgs.Add(new GPICFG() { w = this, idx=2, Label = "IN 2 OFF" });
                this.gpicfgs.Add(new GPICFG() { w = this, idx=3, Label = "IN 2 ON" });

                // Repaints each new row from the device data. SetGPICFG clears enable_events
                // around the notifications, so nothing is sent.
                for (int i = 0; i < gpicfgs.Count; i++)
                {
                    SetGPICFG(i);
                }
            }
            if (rxjobs.Count == 0)
            {
                // Five receive job rows map to rxjobs slots 0–4.
                rxjobs.Add(new RXJob() { w = this, idx = 0 });
                rxjobs.Add(new RXJob() { w = this, idx = 1 });
                rxjobs.Add(new RXJob() { w = this, idx = 2 });
                rxjobs.Add(new RXJob() { w = this, idx = 3 });
                rxjobs.Add(new RXJob() { w = this, idx = 4 });

                for (int i = 0; i < rxjobs.Count; i++)
                {
                    SetRXJOB(i);
                }

            }
            if (gpocfgs.Count == 0)
            {
                // Four output rows map to gpocfg slots 0–3, labelled as off and on slots for two
                // outputs.
                this.gpocfgs.Add(new GPOCFG() { w = this, idx = 0, Label = "OUT 1 OFF" });
                this.gpocfgs.Add(new GPOCFG() { w = this, idx = 1, Label = "OUT 1 ON" });
                this.gpocfgs.Add(new GPOCFG() { w = this, idx = 2, Label = "OUT 2 OFF" });
                this.gpocfgs.Add(new GPOCFG() { w = this, idx = 3, Label = "OUT 2 ON" });

                for (int i = 0; i < gpocfgs.Count; i++)
                {
                    SetGPOCFG(i);
                }

            }
            if (txjobs.Count == 0)
            {
                // Five transmit job rows map to txjobs slots 0–4.
                txjobs.Add(new TXJob() { w = this, idx = 0 });
                txjobs.Add(new TXJob() { w = this, idx = 1 });
                txjobs.Add(new TXJob() { w = this, idx = 2 });
                txjobs.Add(new TXJob() { w = this, idx = 3 });
                txjobs.Add(new TXJob() { w = this, idx = 4 });
            }


            // From here on, binding changes and edits in the row wrappers reach the device.
            enable_events = true;
        }

        /// <summary>
        /// Updates the status labels from a newly received configuration record. Each label is
        /// rewritten only when its field differs from the copy stored in globaldevicedata. The new
        /// record is then stored, so the next call compares against it.
        /// </summary>
        public void SetParameter(ref MCONFIGURATIONDLGDATA configuration)
        {
            enable_events = false;
            if (globaldevicedata.configuration.devicetype != configuration.devicetype)
                modellabel.Content = configuration.devicetype;
            if (!globaldevicedata.configuration.ip.SequenceEqual(configuration.ip))
                ipaddresslabel.Content = configuration.ip[0] + "." + configuration.ip[1] + "." + configuration.ip[2] + "." + configuration.ip[3];
            // The six MAC bytes are shown as two-digit uppercase hex joined by dashes, so 0x0A
            // shows as "0A".
            if (!globaldevicedata.configuration.mac.SequenceEqual(configuration.mac))
                maclabel.Content = configuration.mac[0].ToString("X02") + "-" + configuration.mac[1].ToString("X02") + "-" + configuration.mac[2].ToString("X02") + "-" + configuration.mac[3].ToString("X02") + "-" + configuration.mac[4].ToString("X02") + "-" + configuration.mac[5].ToString("X02");
            if (globaldevicedata.configuration.revision != configuration.revision)
            {
                // Only the second space-separated word is shown, so "Rev 1.04 build" shows "1.04".
                // A revision without a space leaves the label unchanged.
                string[] s = configuration.revision.Split(' ');
                if (s.Count() > 1)
                    revisionlabel.Content = s[1];
            }
            if (globaldevicedata.configuration.atmel != configuration.atmel)
                amplifierfirmwarelabel.Content = configuration.atmel;
            if (globaldevicedata.configuration.uptime != configuration.uptime)
            {
                // Uptime in seconds is split into days, hours, minutes and seconds. Example: 90061
                // gives s = 1, then 1501 minutes, m = 1, then 25 hours, h = 1, and d = 1, which
                // shows "1d 01h 01m 01s".
                long ut = configuration.uptime;
                long s = ut % 60;
                ut = (ut - s) / 60;
                long m = ut % 60;
                ut = (ut - m) / 60;
                long h = ut % 24;
                ut = (ut - h) / 24;
                long d = ut;
                uptimelabel.Content = d.ToString() + "d " + h.ToString("D02") + "h " + m.ToString("D02") + "m " + s.ToString("D02") + "s";
            }
            if (globaldevicedata.configuration.aessamplerate != configuration.aessamplerate)
            {
                // The rate is divided by 1000 and shown with no decimals, so 48000 shows "48 kHz"
                // and 44100 shows "44 kHz".
                sampleratelabel.Content = (configuration.aessamplerate / 1000f).ToString("F00", CultureInfo.InvariantCulture) + " kHz";
            }
            if (globaldevicedata.configuration.aeslocked != configuration.aeslocked)
                lockedled.IsChecked = configuration.aeslocked != 0;
            if (globaldevicedata.configuration.aeserror != configuration.aeserror)
                errorled.IsChecked = configuration.aeserror != 0;
            if (globaldevicedata.configuration.powerdelay != configuration.powerdelay)
                powerdelay.Text = configuration.powerdelay.ToString(CultureInfo.InvariantCulture) + " ms";
            // Either value changing rewrites the label, which shows both as "config (setting)".
            if ((globaldevicedata.configuration.cbpconfig != configuration.cbpconfig) | (globaldevicedata.configuration.cbpsetting != configuration.cbpsetting))
                breakerlabel.Content = configuration.cbpconfig.ToString() + " (" + configuration.cbpsetting.ToString() + ")";
            // The auto-switch indicator is checked when aesinput is 0.
            if (globaldevicedata.configuration.aesinput != configuration.aesinput)
                autoswitchenableled.IsChecked = (configuration.aesinput == 0);
            // Stored last, because every comparison above needs the previous values.
            globaldevicedata.configuration = configuration;
            enable_events = true;
        }
        /// <summary>
        /// Chooses the LED style from the set checkbox: the red/green style when it is checked,
        /// otherwise the offline style. enable_events is true on exit whatever it was on entry.
        /// </summary>
        private void SetAutoSwitchEnabledStyle()
        {
            enable_events = false;
            if (set.IsChecked == true)
                autoswitchenableled.Style = (Style)this.FindResource("RedGreenLedCheckBoxStyle");
            else
            {
                autoswitchenableled.Style = (Style)this.FindResource("OfflineLedCheckBoxStyle");
            }
            enable_events = true;
        }
        /// <summary>
        /// Only updates the selection. Sending happens in breakin_DropDownClosed, so this does not
        /// send anything to the device.
        /// </summary>
        public void SetBreakIn()
        {
            this.breakin.SelectedIndex = globaldevicedata.breakin;
        }
        /// <summary>
        /// Repaints the name fields, the audio input selection and the set checkbox from
        /// devicesetting with sending suppressed. It expects ic and oc to hold at least two
        /// channels each.
        /// </summary>
        public void SetDeviceSettingsParameter()
        {
            enable_events = false;
            this.devicename.Text = globaldevicedata.devicesetting.name;
            for (int i = 0; i < 2; i++)
                inputname[i].Text = globaldevicedata.devicesetting.ic[i].name;
            for (int i = 0; i < 2; i++)
                outputname[i].Text = globaldevicedata.devicesetting.oc[i].name;
            // Bits 4–5 of devicebits choose the audio input entry, so devicebits 0x20 selects
            // index 2.
            this.audioinput.SelectedIndex = (int)(globaldevicedata.devicesetting.devicebits >> 4) & 0x3;
            // Bit 0 of audioaesbits drives the set checkbox. set_Click writes bits 0 and 1
            // together.
            this.set.IsChecked = (globaldevicedata.devicesetting.audio_aes.audioaesbits & 0x1) != 0x0;
            SetAutoSwitchEnabledStyle();          
            enable_events = true;
        }

        /// <summary>
        /// Refreshes the bound columns of one input row without sending, because enable_events is
        /// false during the notifications.
        /// </summary>
        public void SetGPICFG(int idx)
        {
            enable_events = false;
            this.gpicfgs[idx].NotifyPropertyChanged("Function");
            this.gpicfgs[idx].NotifyPropertyChanged("Parameter");
            this.gpicfgs[idx].NotifyPropertyChanged("Value");
            this.gpicfgs[idx].NotifyPropertyChanged("DebounceTime");
            enable_events = true;
        }

        /// <summary>
        /// Refreshes one receive job row without sending. The debounce column is not part of this
        /// refresh.
        /// </summary>
        public void SetRXJOB(int idx)
        {
            enable_events = false;
            this.rxjobs[idx].NotifyPropertyChanged("JobNo");
            this.rxjobs[idx].NotifyPropertyChanged("Function");
            this.rxjobs[idx].NotifyPropertyChanged("Parameter");
            this.rxjobs[idx].NotifyPropertyChanged("Value");
            enable_events = true;
        }

        /// <summary>
        /// Refreshes every column of one output row, including invert, without sending.
        /// </summary>
        public void SetGPOCFG(int idx)
        {
            enable_events = false;
            this.gpocfgs[idx].NotifyPropertyChanged("Condition");
            this.gpocfgs[idx].NotifyPropertyChanged("Parameter");
            this.gpocfgs[idx].NotifyPropertyChanged("Value");
            this.gpocfgs[idx].NotifyPropertyChanged("DebounceTime");
            this.gpocfgs[idx].NotifyPropertyChanged("Invert");
            enable_events = true;
        }

        /// <summary>
        /// Refreshes every column of one transmit job row without sending.
        /// </summary>
        public void SetTXJOB(int idx)
        {
            enable_events = false;
            this.txjobs[idx].NotifyPropertyChanged("JobNo");
            this.txjobs[idx].NotifyPropertyChanged("Condition");
            this.txjobs[idx].NotifyPropertyChanged("Parameter");
            this.txjobs[idx].NotifyPropertyChanged("Value");
            this.txjobs[idx].NotifyPropertyChanged("DebounceTime");
            this.txjobs[idx].NotifyPropertyChanged("Invert");
            enable_events = true;
        }

        /// <summary>
        /// Updates the live status labels from the latest meter reading. Mode, routing and ground
        /// labels change only when their state bit disagrees with the label's current text.
        /// </summary>
        public void SetSupermeterParameter()
        {
            this.enable_events = false;
            // Bit 9 of the device state flags selects between "BRIDGED" and "NORMAL". The XOR is
            // true when the bit and the "label shows BRIDGED" check differ, that is, when the
            // label is out of date.
            if ((BIT.getonebit(ref globaldevicedata.supermeter_reading.device.stateflag, 9) ^ (operatingmodelabel.Content == "BRIDGED")))
            {
                if (BIT.getonebit(ref globaldevicedata.supermeter_reading.device.stateflag, 9))
                    operatingmodelabel.Content = "BRIDGED";
                else
                    operatingmodelabel.Content = "NORMAL";
            }
            // Bit 10 selects between "PARALLEL" and "DUAL", using the same XOR test.
            if ((BIT.getonebit(ref globaldevicedata.supermeter_reading.device.stateflag, 10) ^ (amproutinglabel.Content == "PARALLEL")))
            {
                if (BIT.getonebit(ref globaldevicedata.supermeter_reading.device.stateflag, 10))
                    amproutinglabel.Content = "PARALLEL";
                else
                    amproutinglabel.Content = "DUAL";
            }
            // Bit 11 selects between "UNGROUNDED" and "GROUNDED", using the same XOR test.
            if ((BIT.getonebit(ref globaldevicedata.supermeter_reading.device.stateflag, 11) ^ (groundliftlabel.Content == "UNGROUNDED")))
            {
                if (BIT.getonebit(ref globaldevicedata.supermeter_reading.device.stateflag, 11))
                    groundliftlabel.Content = "UNGROUNDED";
                else
                    groundliftlabel.Content = "GROUNDED";
            }
            // Mains voltage and current are shown in invariant culture as "230 V, 1.2 A", and the
            // label is rewritten only when the text changes.
            string s = globaldevicedata.supermeter_reading.device.mains_u.ToString(CultureInfo.InvariantCulture) + " V, " + globaldevicedata.supermeter_reading.device.main_i.ToString(CultureInfo.InvariantCulture) + " A";
            if (mainsvoltagelabel.Content.ToString() != s)
                mainsvoltagelabel.Content = s;
            enable_events = true;

            // Only input 0 is read. Its low two bits select the sensitivity text: 0 gives "35 dB",
            // 1 gives "32 dB", 2 gives "0 dBu", and 3 leaves the text empty.
            int ic1s = (int)(globaldevicedata.supermeter_reading.input[0].sens_audioin_dummy8[0] & 0x3);
            string s2 = "";
            switch(ic1s)
            {
                case 0:
                    s2 = "35 dB";
                    break;
                case 1:
                    s2 = "32 dB";
                    break;
                case 2:
                    s2 = "0 dBu";
                    break;
            }
            if (sensitivitylabel.Content.ToString() != s2)
                sensitivitylabel.Content = s2;
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
        }

        #region controls
        private void audioinput_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
        }

        /// <summary>
        /// The audio input is sent only when the drop-down closes, not on every selection change,
        /// and only while events are enabled and a device is open.
        /// </summary>
        private void audioinput_DropDownClosed(object sender, EventArgs e)
        {
            if (enable_events)
            {
                int idx = audioinput.SelectedIndex;
                if (globaldevicedata.hdev != 0)
                    fnIntCommand(globaldevicedata.hdev, CMD.AUDIOINPUT, 0, 0, audioinput.SelectedIndex);
            }
        }

        /// <summary>
        /// Stores the break-in index in the shared record before sending, so SetBreakIn later shows
        /// the value the user chose.
        /// </summary>
        private void breakin_DropDownClosed(object sender, EventArgs e)
        {
            if (enable_events)
            {
                globaldevicedata.breakin = breakin.SelectedIndex;
                if (globaldevicedata.hdev != 0)
                    fnIntCommand(globaldevicedata.hdev, CMD.BREAKIN, 0, 0, breakin.SelectedIndex);
            }
        }
        private void breakin_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
        }

        /// <summary>
        /// Return or Tab stores the typed name and sends the whole devicesetting record. Escape
        /// restores the stored name. Other keys pass through to the TextBox.
        /// </summary>
        private void devicename_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if ((e.Key == Key.Return) || (e.Key == Key.Tab))
            {
                // Marking the key handled keeps the TextBox from also processing Return or Tab.
                e.Handled = true;
                globaldevicedata.devicesetting.name = devicename.Text;
                if (globaldevicedata.hdev != 0)
                    fnPtrCommand(globaldevicedata.hdev, CMD.DEVICESETTING, 0, 0, ref globaldevicedata.devicesetting);
                return;
            }
            else if (e.Key == Key.Escape)
            {
                e.Handled = true;
                devicename.Text = globaldevicedata.devicesetting.name;
            }
        }
        /// <summary>
        /// Leaving the box always shows the stored name, so text that was typed but not committed
        /// with Return or Tab is dropped.
        /// </summary>
        private void devicename_LostFocus(object sender, RoutedEventArgs e)
        {
            TextBox tb = sender as TextBox;
            tb.Text = globaldevicedata.devicesetting.name;
        }
        /// <summary>
        /// Handles both input name boxes. The channel comes from the box's Tag, which must hold an
        /// integer string, otherwise int.Parse throws.
        /// </summary>
        private void input_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            TextBox tb = sender as TextBox;           
            int idx = int.Parse(tb.Tag.ToString());
            if ((e.Key == Key.Return) || (e.Key == Key.Tab))
            {
                e.Handled = true;
                globaldevicedata.devicesetting.ic[idx].name = ((TextBox)sender).Text;
                // The channel is passed as the c argument with the whole devicesetting record.
                // Output names use CMD.OUTPUTNAME in the same way.
                if (globaldevicedata.hdev != 0)
                    fnPtrCommand(globaldevicedata.hdev, CMD.INPUTNAME, idx, 0, ref globaldevicedata.devicesetting);
                return;
            }
            else if (e.Key == Key.Escape)
            {
                e.Handled = true;
                tb.Text = globaldevicedata.devicesetting.ic[idx].name;
            }

        }

        /// <summary>
        /// Restores the stored channel name on focus loss. The null check covers the time before
        /// devicesetting has received its channel arrays.
        /// </summary>
        private void inputname_LostFocus(object sender, RoutedEventArgs e)
        {
            if (globaldevicedata.devicesetting.ic != null)
            {
                TextBox tb = sender as TextBox;
                int idx = int.Parse((sender as TextBox).Tag.ToString());
                tb.Text = globaldevicedata.devicesetting.ic[idx].name;
            }
        }
        /// <summary>
        /// Same commit and revert rules as the input names, applied to devicesetting.oc.
        /// </summary>
        private void output_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            int idx = int.Parse((sender as TextBox).Tag.ToString());
            if ((e.Key == Key.Return) || (e.Key == Key.Tab))
            {
                e.Handled = true;
                globaldevicedata.devicesetting.oc[idx].name = ((TextBox)sender).Text;
                if (globaldevicedata.hdev != 0)
                    fnPtrCommand(globaldevicedata.hdev, CMD.OUTPUTNAME, idx, 0, ref globaldevicedata.devicesetting);
                return;
            }
            else if (e.Key == Key.Escape)
            {
                e.Handled = true;
                ((TextBox)sender).Text = globaldevicedata.devicesetting.oc[idx].name;
            }
        }

        /// <summary>
        /// Restores the stored output name on focus loss once the channel array exists.
        /// </summary>
        private void outputname_LostFocus(object sender, RoutedEventArgs e)
        {
            if (globaldevicedata.devicesetting.oc != null)
            {
                TextBox tb = sender as TextBox;
                int idx = int.Parse((sender as TextBox).Tag.ToString());
                tb.Text = globaldevicedata.devicesetting.oc[idx].name;
            }
        }
        /// <summary>
        /// Formats a preset number: values above 30 are factory presets counted from 31, values
        /// 1–30 are user presets, and 0 or less gives "-". Examples: 31 gives "F01", 5 gives "U05",
        /// 30 gives "U30".
        /// </summary>
        private string GetPresetFromIndex(int idx)
        {
            if (idx > 30)
            {
                return "F" + (idx - 30).ToString("D02");
            }
            else if (idx > 0)
            {
                return "U" + idx.ToString("D02");
            }
            return "-";
        }
        #endregion

        /// <summary>
        /// Extracts a number from a text such as "250 ms". Digits, '.', ',' and '-' are kept, with
        /// ',' turned into '.'. Spaces are skipped, and the first other character stops the scan.
        /// </summary>
        private bool GetGainFromString(ref string s, out float fval)
        {
            fval = 0f;
            string r = "";
            // Example: "12,5 ms" collects "12.5", skips the space and stops at 'm', so fval is
            // 12.5. Text with no digits leaves r empty or unparsable and returns false.
            foreach (char c in s)
            {
                if ((c >= '0' && c <= '9') || (c == '.' || c == ',' || c == '-'))
                {
                    if (c == ',')
                        r += '.';
                    else
                        r += c;
                }
                else if (c == ' ')
                    continue;
                else
                    break;
            }
            return Single.TryParse(r, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out fval);
        }

        /// <summary>
        /// The style is updated before the bits change. Checking sets bits 0 and 1 of audioaesbits,
        /// unchecking clears both, and the whole devicesetting record is then sent if a device is
        /// open.
        /// </summary>
        private void set_Click(object sender, RoutedEventArgs e)
        {
            SetAutoSwitchEnabledStyle();
            if (set.IsChecked == true)
                globaldevicedata.devicesetting.audio_aes.audioaesbits |= 0x3;
            else
                globaldevicedata.devicesetting.audio_aes.audioaesbits = (short)(globaldevicedata.devicesetting.audio_aes.audioaesbits & 0xfffc);
            if (globaldevicedata.hdev != 0)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.DEVICESETTING, 0, 0, ref globaldevicedata.devicesetting);
            }
        }
        /// <summary>
        /// Rounds to a whole number, shows it with " ms" and stores it as the configured power
        /// delay. Math.Round rounds halves to even, so 12.5 becomes 12 and 13.5 becomes 14.
        /// </summary>
        private void powerdelay1(float fval)
        {
            fval = (float)Math.Round((double)fval, 0);
            ((TextBox)powerdelay).Text = fval.ToString("F00", CultureInfo.InvariantCulture) + " ms";
            globaldevicedata.configuration.powerdelay = fval;
        }
        /// <summary>
        /// Reads the current text, steps down by 1 ms, clamps to 0–120000, shows and stores the
        /// result, then sends it. Unreadable text just restores the stored value.
        /// </summary>
        private void powerdelay_ValueDown(object sender, RoutedEventArgs e)
        {
            float fval;
            string sval = ((TextBox)powerdelay).Text;
            if (GetGainFromString(ref sval, out fval))
            {
                // Example: "250 ms" becomes 249. "0 ms" would become -1 and is clamped back to 0.
                fval--;
                if (fval < 0f) fval = 0f;
                else if (fval > 120000f) fval = 120000f;
                powerdelay1(fval);
                // The float is passed by reference from the shared record, after powerdelay1 has
                // updated it.
                if ((enable_events) && (globaldevicedata.hdev != 0))
                    fnPtrCommand(globaldevicedata.hdev, CMD.POWERDELAY, 0, 0, ref globaldevicedata.configuration.powerdelay);
            }
            else
                powerdelay1(globaldevicedata.configuration.powerdelay);
        }

        /// <summary>
        /// Same as ValueDown, but steps up by 1 ms. 120000 stays at 120000 after clamping.
        /// </summary>
        private void powerdelay_ValueUp(object sender, RoutedEventArgs e)
        {
            float fval;
            string sval = ((TextBox)powerdelay).Text;
            if (GetGainFromString(ref sval, out fval))
            {
                fval++;
                if (fval < 0f) fval = 0f;
                else if (fval > 120000f) fval = 120000f;
                powerdelay1(fval);
                if ((enable_events) && (globaldevicedata.hdev != 0))
                    fnPtrCommand(globaldevicedata.hdev, CMD.POWERDELAY, 0, 0, ref globaldevicedata.configuration.powerdelay);
            }
            else
                powerdelay1(globaldevicedata.configuration.powerdelay);
        }

        /// <summary>
        /// Accepts a typed value, clamps it to 0–120000 and rounds it, so "500000" is stored and
        /// sent as 120000 and "12.7" as 13.
        /// </summary>
        private void powerdelay_ValueChanged(object sender, RoutedEventArgs e)
        {
            float fval;
            string sval = ((TextBox)powerdelay).Text;
            if (GetGainFromString(ref sval, out fval))
            {
                if (fval < 0f) fval = 0f;
                else if (fval > 120000f) fval = 120000f;
                powerdelay1(fval);
                if ((enable_events) && (globaldevicedata.hdev != 0))
                    fnPtrCommand(globaldevicedata.hdev, CMD.POWERDELAY, 0, 0, ref globaldevicedata.configuration.powerdelay);
            }
            else
                powerdelay1(globaldevicedata.configuration.powerdelay);
        }

        /// <summary>
        /// Discards the edit and shows the stored delay again.
        /// </summary>
        private void powerdelay_ValueCancelled(object sender, RoutedEventArgs e)
        {
            powerdelay1(globaldevicedata.configuration.powerdelay);
        }

        /// <summary>
        /// Finds which column of the gpicfg grid a horizontal position falls in by adding up column
        /// widths from the left. It fills rc.X and rc.Width for that column and returns its index,
        /// or -1 if none matches.
        /// </summary>
        private int GetColumn(Point pt, ref Rect rc)
        {
            GridView gv = (GridView)gpicfg.View;
            int col = -1;
            double x0 = 0;
            double x1 = 0;
            for (int i = 0; i < gv.Columns.Count; i++)
            {
                x1 += gv.Columns[i].ActualWidth;
                // Bounds are strict, so a point exactly on a column edge matches no column.
                // Example: widths 100 and 50 with pt.X = 120 give column 1, rc.X = 100, width 50.
                if (pt.X > x0 && pt.X < x1)
                {
                    rc.X = x0;
                    rc.Width = x1 - x0;
                    col = i;
                    break;
                }
                x0 = x1;
            }
            return col;
        }

        /// <summary>
        /// Finds the row of the gpicfg list at a vertical position by adding up item container
        /// heights from the first item down. It fills rc.Y and rc.Height and returns -1 when no row
        /// matches.
        /// </summary>
        private int GetRow(Point pt, ref Rect rc)
        {
            int row = -1;
            double y0 = 0;
            double y1 = 0;
            for (int i = 0; i < gpicfg.Items.Count; i++)
            {
                // Every item must already have a generated container, because its ActualHeight is
                // read directly.
                ListViewItem lvi = (ListViewItem)gpicfg.ItemContainerGenerator.ContainerFromIndex(i);
                y1 += lvi.ActualHeight;
                if (pt.Y > y0 && pt.Y < y1)
                {
                    rc.Y = y0;
                    rc.Height = y1 - y0;
                    row = i;
                    break;
                }
                y0 = y1;
            }
            return row;
        }

        /// <summary>
        /// Depth-first search of the visual tree for the first element whose runtime type equals
        /// type exactly. Derived types do not match. Returns null when nothing is found or element
        /// is null.
        /// </summary>
        public static Visual GetDescendantByType(Visual element, Type type)
        {

            if (element == null) return null;

            if (element.GetType() == type) return element;


            Visual foundElement = null;

            // Applying the template first makes sure templated children exist before they are
            // counted.
            if (element is FrameworkElement)
                (element as FrameworkElement).ApplyTemplate();

            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(element); i++)
            {

                Visual visual = VisualTreeHelper.GetChild(element, i) as Visual;

                foundElement = GetDescendantByType(visual, type);

                if (foundElement != null)

                    break;

            }



            return foundElement;

        }


        /// <summary>
        /// Reloads the job number text from the stored id, discarding uncommitted typing. While
        /// events are enabled this notification also sends the job slot to the device.
        /// </summary>
        private void JobNo_LostFocus(object sender, RoutedEventArgs e)
        {
            TextBox tb = sender as TextBox;
            if (tb.DataContext.GetType() == typeof(RXJob))
            {
                RXJob job = (RXJob)(tb.DataContext);
                job.NotifyPropertyChanged("JobNo");

            }
            else if (tb.DataContext.GetType() == typeof(TXJob))
            {
                TXJob job = (TXJob)(tb.DataContext);
                job.NotifyPropertyChanged("JobNo");
            }

        }
        /// <summary>
        /// Return or Tab commits the text through the JobNo setter, which parses, clamps and sends.
        /// Escape only reloads the stored number.
        /// </summary>
        private void JobNo_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            TextBox tb = sender as TextBox;
            if ((e.Key == Key.Return) || (e.Key == Key.Tab))
            {

                e.Handled = true;
                if (tb.DataContext.GetType() == typeof(RXJob))
                {
                    RXJob job = (RXJob)(tb.DataContext);
                    job.JobNo = tb.Text;
                }
                else if (tb.DataContext.GetType() == typeof(TXJob))
                {
                    TXJob job = (TXJob)(tb.DataContext);
                    job.JobNo = tb.Text;
                }

            }
            else if (e.Key == Key.Escape)
            {
                e.Handled = true;
                if (tb.DataContext.GetType() == typeof(RXJob))
                {
                    RXJob job = (RXJob)(tb.DataContext);
                    job.NotifyPropertyChanged("JobNo");
                }
                else if (tb.DataContext.GetType() == typeof(TXJob))
                {
                    TXJob job = (TXJob)(tb.DataContext);
                    job.NotifyPropertyChanged("JobNo");
                }
            }
        }
        /// <summary>
        /// Shared lost-focus handler for the Value cells of all four grids. It picks the row type
        /// from the DataContext and reloads Value from the stored bytes, which also sends the row
        /// while events are enabled.
        /// </summary>
        private void OptVal_LostFocus(object sender, RoutedEventArgs e)
        {
            TextBox tb = sender as TextBox;
            if (tb.DataContext.GetType() == typeof(GPICFG))
            {
                GPICFG gpi = (GPICFG)(tb.DataContext);
                gpi.NotifyPropertyChanged("Value");

            }
            else if (tb.DataContext.GetType() == typeof(RXJob))
            {
                RXJob gpi = (RXJob)(tb.DataContext);
                gpi.NotifyPropertyChanged("Value");
            }
            else if (tb.DataContext.GetType() == typeof(GPOCFG))
            {
                GPOCFG gpi = (GPOCFG)(tb.DataContext);
                gpi.NotifyPropertyChanged("Value");
            }
            else if (tb.DataContext.GetType() == typeof(TXJob))
            {
                TXJob gpi = (TXJob)(tb.DataContext);
                gpi.NotifyPropertyChanged("Value");
            }

        }

        /// <summary>
        /// Return or Tab passes the text to the row's Value setter, which parses and encodes it.
        /// Escape reloads the stored value. DataContext must be one of the four row types,
        /// otherwise nothing happens.
        /// </summary>
        private void OptVal_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            TextBox tb = sender as TextBox;
            if ((e.Key == Key.Return) || (e.Key == Key.Tab))
            {

                e.Handled = true;
                if (tb.DataContext.GetType() == typeof(GPICFG))
                {
                    GPICFG gpi = (GPICFG)(tb.DataContext);
                    gpi.Value = tb.Text;
                }
                else if (tb.DataContext.GetType() == typeof(RXJob))
                {
                    RXJob gpi = (RXJob)(tb.DataContext);
                    gpi.Value = tb.Text;
                }
                else if (tb.DataContext.GetType() == typeof(GPOCFG))
                {
                    GPOCFG gpi = (GPOCFG)(tb.DataContext);
                    gpi.Value = tb.Text;
                }
                else if (tb.DataContext.GetType() == typeof(TXJob))
                {
                    TXJob gpi = (TXJob)(tb.DataContext);
                    gpi.Value = tb.Text;
                }

            }
            else if (e.Key == Key.Escape)
            {
                e.Handled = true;
                if (tb.DataContext.GetType() == typeof(GPICFG))
                {
                    GPICFG gpi = (GPICFG)(tb.DataContext);
                    gpi.NotifyPropertyChanged("Value");
                }
                else if (tb.DataContext.GetType() == typeof(RXJob))
                {
                    RXJob gpi = (RXJob)(tb.DataContext);
                    gpi.NotifyPropertyChanged("Value");
                }
                else if (tb.DataContext.GetType() == typeof(GPOCFG))
                {
                    GPOCFG gpi = (GPOCFG)(tb.DataContext);
                    gpi.NotifyPropertyChanged("Value");
                }
                else if (tb.DataContext.GetType() == typeof(TXJob))
                {
                    TXJob gpi = (TXJob)(tb.DataContext);
                    gpi.NotifyPropertyChanged("Value");
                }
            }
        }
        /// <summary>
        /// Reloads the debounce text from the stored bits for whichever row type owns the cell.
        /// </summary>
        private void DebounceTime_LostFocus(object sender, RoutedEventArgs e)
        {
            TextBox tb = sender as TextBox;
            if (tb.DataContext.GetType() == typeof(GPICFG))
            {
                GPICFG gpi = (GPICFG)(tb.DataContext);
                gpi.NotifyPropertyChanged("DebounceTime");
            }
            else if (tb.DataContext.GetType() == typeof(RXJob))
            {
                RXJob gpi = (RXJob)(tb.DataContext);
                gpi.NotifyPropertyChanged("DebounceTime");
            }
            else if (tb.DataContext.GetType() == typeof(GPOCFG))
            {
                GPOCFG gpi = (GPOCFG)(tb.DataContext);
                gpi.NotifyPropertyChanged("DebounceTime");
            }
            else if (tb.DataContext.GetType() == typeof(TXJob))
            {
                TXJob gpi = (TXJob)(tb.DataContext);
                gpi.NotifyPropertyChanged("DebounceTime");
            }
        }
        /// <summary>
        /// Return or Tab commits the debounce text for input, output and transmit job rows. Escape
        /// reloads it for all four row types.
        /// </summary>
        private void DebounceTime_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            TextBox tb = sender as TextBox;
            if ((e.Key == Key.Return) || (e.Key == Key.Tab))
            {

                e.Handled = true;
                if (tb.DataContext.GetType() == typeof(GPICFG))
                {
                    GPICFG gpi = (GPICFG)(tb.DataContext);
                    gpi.DebounceTime = tb.Text;
                }
                else if (tb.DataContext.GetType() == typeof(GPOCFG))
                {
                    GPOCFG gpi = (GPOCFG)(tb.DataContext);
                    gpi.DebounceTime = tb.Text;
                }
                else if (tb.DataContext.GetType() == typeof(TXJob))
                {
                    TXJob gpi = (TXJob)(tb.DataContext);
                    gpi.DebounceTime = tb.Text;
                }

            }
            else if (e.Key == Key.Escape)
            {
                e.Handled = true;
                if (tb.DataContext.GetType() == typeof(GPICFG))
                {
                    GPICFG gpi = (GPICFG)(tb.DataContext);
                    gpi.NotifyPropertyChanged("DebounceTime");
                }
                else if (tb.DataContext.GetType() == typeof(RXJob))
                {
                    RXJob gpi = (RXJob)(tb.DataContext);
                    gpi.NotifyPropertyChanged("DebounceTime");
                }
                else if (tb.DataContext.GetType() == typeof(GPOCFG))
                {
                    GPOCFG gpi = (GPOCFG)(tb.DataContext);
                    gpi.NotifyPropertyChanged("DebounceTime");
                }
                else if (tb.DataContext.GetType() == typeof(TXJob))
                {
                    TXJob gpi = (TXJob)(tb.DataContext);
                    gpi.NotifyPropertyChanged("DebounceTime");
                }
            }
        }
        /// <summary>
        /// Opens the function or condition picker at the mouse position. Inputs and receive jobs
        /// offer CFG.function, outputs and transmit jobs offer CFG.condition, and the current
        /// number is preselected.
        /// </summary>
        private void FunctionCondition_MouseDown(object sender, MouseButtonEventArgs e)
        {
            InPlaceControls.FunctionDialog d = new InPlaceControls.FunctionDialog();
            d.Owner = (Window)globaldevicedata.mainwindow;
            d.Resources = d.Owner.Resources;
            d.ShowInTaskbar = false;

            // The mouse position is relative to the owner window, so the owner's Left and Top are
            // added to turn it into screen coordinates for the dialog.
            Point pt = Mouse.GetPosition(d.Owner);
            d.Left = pt.X + d.Owner.Left;
            d.Top = pt.Y + d.Owner.Top;

            TextBlock tb = sender as TextBlock;
            if (tb.DataContext.GetType() == typeof(GPICFG))
            {
                d.AddFunctions(CFG.function);
                GPICFG gpi = (GPICFG)(tb.DataContext);
                d.SelectedIndex = gpi.FunctionIdx;

            }
            else if (tb.DataContext.GetType() == typeof(RXJob))
            {
                d.AddFunctions(CFG.function);
                RXJob job = (RXJob)(tb.DataContext);
                d.SelectedIndex = job.FunctionIdx;

            }
            else if (tb.DataContext.GetType() == typeof(GPOCFG))
            {
                d.AddFunctions(CFG.condition);
                GPOCFG gpo = (GPOCFG)(tb.DataContext);
                d.SelectedIndex = gpo.ConditionIdx;
            }
            else if (tb.DataContext.GetType() == typeof(TXJob))
            {
                d.AddFunctions(CFG.condition);
                TXJob job = (TXJob)(tb.DataContext);
                d.SelectedIndex = job.ConditionIdx;
            }


            // Only an OK result changes anything. The index setters also zero the parameter bytes
            // and re-notify, which sends the row while events are enabled.
            if (d.ShowDialog() == true)
            {
                if (tb.DataContext.GetType() == typeof(GPICFG))
                {
                    GPICFG gpi = (GPICFG)(tb.DataContext);
                    gpi.FunctionIdx = d.SelectedIndex;
                }
                else if (tb.DataContext.GetType() == typeof(RXJob))
                {
                    RXJob job = (RXJob)(tb.DataContext);
                    job.FunctionIdx = d.SelectedIndex;
                }
                else if (tb.DataContext.GetType() == typeof(GPOCFG))
                {
                    GPOCFG gpo = (GPOCFG)(tb.DataContext);
                    gpo.ConditionIdx = d.SelectedIndex;
                }
                else if (tb.DataContext.GetType() == typeof(TXJob))
                {
                    TXJob job = (TXJob)(tb.DataContext);
                    job.ConditionIdx = d.SelectedIndex;
                }
            }
        }

        /// <summary>
        /// Toggles the invert flag of output or transmit job rows. "X" becomes an empty string,
        /// which the setter treats as clear, and anything else becomes "X".
        /// </summary>
        private void Invert_MouseDown(object sender, MouseButtonEventArgs e)
        {
            TextBlock tb = sender as TextBlock;
            if (tb.DataContext.GetType() == typeof(GPOCFG))
            {
                GPOCFG gpo = (GPOCFG)(tb.DataContext);
                gpo.Invert = (gpo.Invert == "X") ? "" : "X";
            }
            else if (tb.DataContext.GetType() == typeof(TXJob))
            {
                TXJob job = (TXJob)(tb.DataContext);
                job.Invert = (job.Invert == "X") ? "" : "X";
            }

        }

        /// <summary>
        /// Moves a window up when its bottom edge would pass the primary screen height. Example:
        /// Top 900, Height 300 and screen 1080 give an overflow of 120, so Top becomes 780.
        /// </summary>
        private void CheckWindowPosition(Window w)
        {
            double mh = w.Top + w.Height - SystemParameters.PrimaryScreenHeight;
            if (mh > 0)
                w.Top = w.Top - mh;
        }

        /// <summary>
        /// Opens the parameter editor that fits the row's current function or condition. Each case
        /// decodes the slot's prm bytes into the matching structure, shows a modal dialog owned by
        /// the main window at the mouse position, and on OK encodes the result back and re-notifies
        /// Parameter. Numbers without a case open nothing.
        /// </summary>
        private void Parameter_MouseDown(object sender, MouseButtonEventArgs e)
        {
            TextBlock tb = sender as TextBlock;
            if (tb.DataContext.GetType() == typeof(GPICFG))
            {
                GPICFG gpi = (GPICFG)(tb.DataContext);
                switch ((CFG.FUNCTION)gpi.FunctionIdx)
                {
                    // The power parameter is a single switch byte, which maps directly to the
                    // dialog's selected index.
                    case CFG.FUNCTION.Power:
                        InPlaceControls.PowerParameterDialog ppd = new InPlaceControls.PowerParameterDialog();
                        ppd.Owner = (Window)globaldevicedata.mainwindow;
                        ppd.Resources = ppd.Owner.Resources;
                        ppd.ShowInTaskbar = false;
                        Point pt = Mouse.GetPosition(ppd.Owner);
                        ppd.Left = pt.X + ppd.Owner.Left;
                        ppd.Top = pt.Y + ppd.Owner.Top;

                        // Reads straight from the shared slot of this row through its own w and
                        // idx.
                        GPIPRM_POWER powerprm = DEVICE.CopyFromByteArray<GPIPRM_POWER>(gpi.w.globaldevicedata.gpicfg[gpi.idx].prm);
                        ppd.SelectedIndex = (int)powerprm.swtch;

                        if (ppd.ShowDialog() == true)
                        {
                            powerprm.swtch = (byte)ppd.SelectedIndex;
                            DEVICE.CopyToByteArray<GPIPRM_POWER>(powerprm, gpi.w.globaldevicedata.gpicfg[gpi.idx].prm);
                            gpi.NotifyPropertyChanged("Parameter");
                        }
                        break;

                    // Absolute, relative and toggle share one DSP command editor, which is given
                    // the input, output and device command tables from CFG.
                    case CFG.FUNCTION.Absolute:
                    case CFG.FUNCTION.Relative:
                    case CFG.FUNCTION.Toggle:
                        InPlaceControls.DSPParameterDialog dspd = new InPlaceControls.DSPParameterDialog();
                        dspd.Owner = (Window)globaldevicedata.mainwindow;
                        dspd.Resources = dspd.Owner.Resources;
                        dspd.ShowInTaskbar = false;
                        Point pt2 = Mouse.GetPosition(dspd.Owner);
                        dspd.Left = pt2.X + dspd.Owner.Left;
                        dspd.Top = pt2.Y + dspd.Owner.Top;

                        GPIOPRM_PRM dspprm = DEVICE.CopyFromByteArray<GPIOPRM_PRM>(gpi.w.globaldevicedata.gpicfg[gpi.idx].prm);
                        dspd.SetParameter(ref CFG.szinputdspcmd, ref CFG.szoutputdspcmd, ref CFG.szdevicecmd, ref dspprm);

                        if (dspd.ShowDialog() == true)
                        {
                            dspprm = dspd.GetParameter();

                            DEVICE.CopyToByteArray<GPIOPRM_PRM>(dspprm, gpi.w.globaldevicedata.gpicfg[gpi.idx].prm);
                            gpi.NotifyPropertyChanged("Parameter");
                        }
                        break;
                    // The preset parameter is a single index byte, which is edited as the dialog's
                    // selected index.
                    case CFG.FUNCTION.Preset:
                        InPlaceControls.PresetParameterDialog ppapd = new InPlaceControls.PresetParameterDialog();
                        ppapd.Owner = (Window)globaldevicedata.mainwindow;
                        ppapd.Resources = ppapd.Owner.Resources;
                        ppapd.ShowInTaskbar = false;
                        Point pt3 = Mouse.GetPosition(ppapd.Owner);
                        ppapd.Left = pt3.X + ppapd.Owner.Left;
                        ppapd.Top = pt3.Y + ppapd.Owner.Top;

                        GPIPRM_PRESET ppaprm = DEVICE.CopyFromByteArray<GPIPRM_PRESET>(gpi.w.globaldevicedata.gpicfg[gpi.idx].prm);
                        ppapd.SelectedIndex = (int)ppaprm.index;

                        if (ppapd.ShowDialog() == true)
                        {
                            ppaprm.index = (byte)ppapd.SelectedIndex;
                            DEVICE.CopyToByteArray<GPIPRM_POWER>(ppaprm, gpi.w.globaldevicedata.gpicfg[gpi.idx].prm);
                            gpi.NotifyPropertyChanged("Parameter");
                        }
                        break;
                    // Memo flag parameters go to a dedicated dialog and come back as a whole
                    // structure through GetParameter.
                    case CFG.FUNCTION.Memoflag:
                        InPlaceControls.MemoFlagParameter mfd = new InPlaceControls.MemoFlagParameter();
                        mfd.Owner = (Window)globaldevicedata.mainwindow;
                        mfd.Resources = mfd.Owner.Resources;
                        mfd.ShowInTaskbar = false;
                        Point pt4 = Mouse.GetPosition(mfd.Owner);
                        mfd.Left = pt4.X + mfd.Owner.Left;
                        mfd.Top = pt4.Y + mfd.Owner.Top;

                        GPIPRM_MEMO mfdprm = DEVICE.CopyFromByteArray<GPIPRM_MEMO>(gpi.w.globaldevicedata.gpicfg[gpi.idx].prm);
                        mfd.SetParameter(ref mfdprm);

                        if (mfd.ShowDialog() == true)
                        {
                            mfdprm = mfd.GetParameter();

                            DEVICE.CopyToByteArray<GPIPRM_MEMO>(mfdprm, gpi.w.globaldevicedata.gpicfg[gpi.idx].prm);
                            gpi.NotifyPropertyChanged("Parameter");
                        }
                        break;

                    // Measurement parameters are decoded as GPIPRM_MEAS, edited, and encoded back
                    // over prm on OK.
                    case CFG.FUNCTION.Measurement:
                        InPlaceControls.MeasurementParameter mea = new InPlaceControls.MeasurementParameter();
                        mea.Owner = (Window)globaldevicedata.mainwindow;
                        mea.Resources = mea.Owner.Resources;
                        mea.ShowInTaskbar = false;
                        Point pt5 = Mouse.GetPosition(mea.Owner);
                        mea.Left = pt5.X + mea.Owner.Left;
                        mea.Top = pt5.Y + mea.Owner.Top;

                        GPIPRM_MEAS meaprm = DEVICE.CopyFromByteArray<GPIPRM_MEAS>(gpi.w.globaldevicedata.gpicfg[gpi.idx].prm);
                        mea.SetParameter(ref meaprm);

                        if (mea.ShowDialog() == true)
                        {
                            meaprm = mea.GetParameter();

                            DEVICE.CopyToByteArray<GPIPRM_MEAS>(meaprm, gpi.w.globaldevicedata.gpicfg[gpi.idx].prm);
                            gpi.NotifyPropertyChanged("Parameter");
                        }
                        break;

                    // Test generator parameters are decoded as GPIPRM_TESTGEN, edited, and encoded
                    // back over prm on OK.
                    case CFG.FUNCTION.Testgenerator:
                        InPlaceControls.TestgeneratorParameter tgd = new InPlaceControls.TestgeneratorParameter();
                        tgd.Owner = (Window)globaldevicedata.mainwindow;
                        tgd.Resources = tgd.Owner.Resources;
                        tgd.ShowInTaskbar = false;
                        Point pt6 = Mouse.GetPosition(tgd.Owner);
                        tgd.Left = pt6.X + tgd.Owner.Left;
                        tgd.Top = pt6.Y + tgd.Owner.Top;

                        GPIPRM_TESTGEN tgprm = DEVICE.CopyFromByteArray<GPIPRM_TESTGEN>(gpi.w.globaldevicedata.gpicfg[gpi.idx].prm);
                        tgd.SetParameter(ref tgprm);

                        if (tgd.ShowDialog() == true)
                        {
                            tgprm = tgd.GetParameter();
                            DEVICE.CopyToByteArray<GPIPRM_TESTGEN>(tgprm, gpi.w.globaldevicedata.gpicfg[gpi.idx].prm);
                            gpi.NotifyPropertyChanged("Parameter");
                        }
                        break;
                }
            }
            else if (tb.DataContext.GetType() == typeof(RXJob))
            {
                // Receive jobs use the same function editors as the inputs, but read and write
                // rxjobs[job.idx].prm.
                RXJob job = (RXJob)(tb.DataContext);
                switch ((CFG.FUNCTION)job.FunctionIdx)
                {
                    case CFG.FUNCTION.Power:
                        InPlaceControls.PowerParameterDialog ppd = new InPlaceControls.PowerParameterDialog();
                        ppd.Owner = (Window)globaldevicedata.mainwindow;
                        ppd.Resources = ppd.Owner.Resources;
                        ppd.ShowInTaskbar = false;
                        Point pt = Mouse.GetPosition(ppd.Owner);
                        ppd.Left = pt.X + ppd.Owner.Left;
                        ppd.Top = pt.Y + ppd.Owner.Top;

                        GPIPRM_POWER powerprm = DEVICE.CopyFromByteArray<GPIPRM_POWER>(job.w.globaldevicedata.rxjobs[job.idx].prm);
                        ppd.SelectedIndex = (int)powerprm.swtch;

                        if (ppd.ShowDialog() == true)
                        {
                            powerprm.swtch = (byte)ppd.SelectedIndex;
                            DEVICE.CopyToByteArray<GPIPRM_POWER>(powerprm, job.w.globaldevicedata.rxjobs[job.idx].prm);
                            job.NotifyPropertyChanged("Parameter");
                        }
                        break;

                    case CFG.FUNCTION.Absolute:
                    case CFG.FUNCTION.Relative:
                    case CFG.FUNCTION.Toggle:
                        InPlaceControls.DSPParameterDialog dspd = new InPlaceControls.DSPParameterDialog();
                        dspd.Owner = (Window)globaldevicedata.mainwindow;
                        dspd.Resources = dspd.Owner.Resources;
                        dspd.ShowInTaskbar = false;
                        Point pt2 = Mouse.GetPosition(dspd.Owner);
                        dspd.Left = pt2.X + dspd.Owner.Left;
                        dspd.Top = pt2.Y + dspd.Owner.Top;
                        GPIOPRM_PRM dspprm = DEVICE.CopyFromByteArray<GPIOPRM_PRM>(job.w.globaldevicedata.rxjobs[job.idx].prm);
                        dspd.SetParameter(ref CFG.szinputdspcmd, ref CFG.szoutputdspcmd, ref CFG.szdevicecmd, ref dspprm);

                        if (dspd.ShowDialog() == true)
                        {
                            dspprm = dspd.GetParameter();

                            DEVICE.CopyToByteArray<GPIOPRM_PRM>(dspprm, job.w.globaldevicedata.rxjobs[job.idx].prm);
                            job.NotifyPropertyChanged("Parameter");

                        }
                        break;

                    case CFG.FUNCTION.Preset:
                        InPlaceControls.PresetParameterDialog ppapd = new InPlaceControls.PresetParameterDialog();
                        ppapd.Owner = (Window)globaldevicedata.mainwindow;
                        ppapd.Resources = ppapd.Owner.Resources;
                        ppapd.ShowInTaskbar = false;
                        Point pt3 = Mouse.GetPosition(ppapd.Owner);
                        ppapd.Left = pt3.X + ppapd.Owner.Left;
                        ppapd.Top = pt3.Y + ppapd.Owner.Top;

                        GPIPRM_PRESET ppaprm = DEVICE.CopyFromByteArray<GPIPRM_PRESET>(job.w.globaldevicedata.rxjobs[job.idx].prm);
                        ppapd.SelectedIndex = (int)ppaprm.index;

                        if (ppapd.ShowDialog() == true)
                        {
                            ppaprm.index = (byte)ppapd.SelectedIndex;
                            DEVICE.CopyToByteArray<GPIPRM_POWER>(ppaprm, job.w.globaldevicedata.rxjobs[job.idx].prm);
                            job.NotifyPropertyChanged("Parameter");
                        }
                        break;

                    case CFG.FUNCTION.Memoflag:
                        InPlaceControls.MemoFlagParameter mfd = new InPlaceControls.MemoFlagParameter();
                        mfd.Owner = (Window)globaldevicedata.mainwindow;
                        mfd.Resources = mfd.Owner.Resources;
                        mfd.ShowInTaskbar = false;
                        Point pt4 = Mouse.GetPosition(mfd.Owner);
                        mfd.Left = pt4.X + mfd.Owner.Left;
                        mfd.Top = pt4.Y + mfd.Owner.Top;

                        GPIPRM_MEMO mfdprm = DEVICE.CopyFromByteArray<GPIPRM_MEMO>(job.w.globaldevicedata.rxjobs[job.idx].prm);
                        mfd.SetParameter(ref mfdprm);

                        if (mfd.ShowDialog() == true)
                        {
                            mfdprm = mfd.GetParameter();

                            DEVICE.CopyToByteArray<GPIPRM_MEMO>(mfdprm, job.w.globaldevicedata.rxjobs[job.idx].prm);
                            job.NotifyPropertyChanged("Parameter");
                        }
                        break;

                    case CFG.FUNCTION.Measurement:
                        InPlaceControls.MeasurementParameter mea = new InPlaceControls.MeasurementParameter();
                        mea.Owner = (Window)globaldevicedata.mainwindow;
                        mea.Resources = mea.Owner.Resources;
                        mea.ShowInTaskbar = false;
                        Point pt5 = Mouse.GetPosition(mea.Owner);
                        mea.Left = pt5.X + mea.Owner.Left;
                        mea.Top = pt5.Y + mea.Owner.Top;
                        GPIPRM_MEAS meaprm = DEVICE.CopyFromByteArray<GPIPRM_MEAS>(job.w.globaldevicedata.rxjobs[job.idx].prm);
                        mea.SetParameter(ref meaprm);

                        if (mea.ShowDialog() == true)
                        {
                            meaprm = mea.GetParameter();

                            DEVICE.CopyToByteArray<GPIPRM_MEAS>(meaprm, job.w.globaldevicedata.rxjobs[job.idx].prm);
                            job.NotifyPropertyChanged("Parameter");
                        }
                        break;

                    case CFG.FUNCTION.Testgenerator:
                        InPlaceControls.TestgeneratorParameter tgd = new InPlaceControls.TestgeneratorParameter();
                        tgd.Owner = (Window)globaldevicedata.mainwindow;
                        tgd.Resources = tgd.Owner.Resources;
                        tgd.ShowInTaskbar = false;
                        Point pt6 = Mouse.GetPosition(tgd.Owner);
                        tgd.Left = pt6.X + tgd.Owner.Left;
                        tgd.Top = pt6.Y + tgd.Owner.Top;

                        GPIPRM_TESTGEN tgprm = DEVICE.CopyFromByteArray<GPIPRM_TESTGEN>(job.w.globaldevicedata.rxjobs[job.idx].prm);
                        tgd.SetParameter(ref tgprm);

                        if (tgd.ShowDialog() == true)
                        {
                            tgprm = tgd.GetParameter();
                            DEVICE.CopyToByteArray<GPIPRM_TESTGEN>(tgprm, job.w.globaldevicedata.rxjobs[job.idx].prm);
                            job.NotifyPropertyChanged("Parameter");
                        }
                        break;
                }
            }
            else if (tb.DataContext.GetType() == typeof(GPOCFG))
            {
                // Output rows choose their editor by condition, and each one reads and writes
                // gpocfg[gpo.idx].prm.
                GPOCFG gpo = (GPOCFG)(tb.DataContext);
                switch ((CFG.CONDITION)gpo.ConditionIdx)
                {
                    case CFG.CONDITION.Absolute:
                        InPlaceControls.DSPParameterDialog dspd = new InPlaceControls.DSPParameterDialog();
                        dspd.Owner = (Window)globaldevicedata.mainwindow;
                        dspd.Resources = dspd.Owner.Resources;
                        dspd.ShowInTaskbar = false;
                        Point pt2 = Mouse.GetPosition(dspd.Owner);
                        dspd.Left = pt2.X + dspd.Owner.Left;
                        dspd.Top = pt2.Y + dspd.Owner.Top;

                        GPIOPRM_PRM dspprm = DEVICE.CopyFromByteArray<GPIOPRM_PRM>(gpo.w.globaldevicedata.gpocfg[gpo.idx].prm);
                        dspd.SetParameter(ref CFG.szinputdspcmd, ref CFG.szoutputdspcmd, ref CFG.szdevicecmd, ref dspprm);

                        if (dspd.ShowDialog() == true)
                        {
                            dspprm = dspd.GetParameter();
                            DEVICE.CopyToByteArray<GPIOPRM_PRM>(dspprm, gpo.w.globaldevicedata.gpocfg[gpo.idx].prm);
                            gpo.NotifyPropertyChanged("Parameter");
                        }
                        break;
                    // The GPI condition parameters are edited as a GPOPRM_GPI structure.
                    case CFG.CONDITION.GPI:
                        InPlaceControls.GPIParameterDialog gpi = new InPlaceControls.GPIParameterDialog();
                        gpi.Owner = (Window)globaldevicedata.mainwindow;
                        gpi.Resources = gpi.Owner.Resources;
                        gpi.ShowInTaskbar = false;
                        Point pt3 = Mouse.GetPosition(gpi.Owner);
                        gpi.Left = pt3.X + gpi.Owner.Left;
                        gpi.Top = pt3.Y + gpi.Owner.Top;

                        GPOPRM_GPI gpiprm = DEVICE.CopyFromByteArray<GPOPRM_GPI>(gpo.w.globaldevicedata.gpocfg[gpo.idx].prm);
                        gpi.SetParameter(ref gpiprm);

                        if (gpi.ShowDialog() == true)
                        {
                            gpiprm = gpi.GetParameter();
                            DEVICE.CopyToByteArray<GPOPRM_GPI>(gpiprm, gpo.w.globaldevicedata.gpocfg[gpo.idx].prm);
                            gpo.NotifyPropertyChanged("Parameter");
                        }
                        break;
                    // After a VU edit, Value is re-notified as well because the Value column also
                    // reads the dB byte from these bytes.
                    case CFG.CONDITION.VU:
                        InPlaceControls.VUParameterDialog vu = new InPlaceControls.VUParameterDialog();
                        vu.Owner = (Window)globaldevicedata.mainwindow;
                        vu.Resources = vu.Owner.Resources;
                        vu.ShowInTaskbar = false;
                        Point pt4 = Mouse.GetPosition(vu.Owner);
                        vu.Left = pt4.X + vu.Owner.Left;
                        vu.Top = pt4.Y + vu.Owner.Top;

                        GPOPRM_VU vuprm = DEVICE.CopyFromByteArray<GPOPRM_VU>(gpo.w.globaldevicedata.gpocfg[gpo.idx].prm);
                        vu.SetParameter(ref vuprm);

                        if (vu.ShowDialog() == true)
                        {
                            vuprm = vu.GetParameter();
                            DEVICE.CopyToByteArray<GPOPRM_VU>(vuprm, gpo.w.globaldevicedata.gpocfg[gpo.idx].prm);
                            gpo.NotifyPropertyChanged("Parameter");
                            gpo.NotifyPropertyChanged("Value");
                        }
                        break;
                    case CFG.CONDITION.Temp:
                        InPlaceControls.TempParameterDialog tmp = new InPlaceControls.TempParameterDialog();
                        tmp.Owner = (Window)globaldevicedata.mainwindow;
                        tmp.Resources = tmp.Owner.Resources;
                        tmp.ShowInTaskbar = false;
                        Point pt5 = Mouse.GetPosition(tmp.Owner);
                        tmp.Left = pt5.X + tmp.Owner.Left;
                        tmp.Top = pt5.Y + tmp.Owner.Top;

                        GPOPRM_TEMP tmpprm = DEVICE.CopyFromByteArray<GPOPRM_TEMP>(gpo.w.globaldevicedata.gpocfg[gpo.idx].prm);
                        tmp.SetParameter(ref tmpprm);

                        if (tmp.ShowDialog() == true)
                        {
                            tmpprm = tmp.GetParameter();
                            DEVICE.CopyToByteArray<GPOPRM_TEMP>(tmpprm, gpo.w.globaldevicedata.gpocfg[gpo.idx].prm);
                            gpo.NotifyPropertyChanged("Parameter");
                        }
                        break;
                    case CFG.CONDITION.Memoflag:
                        InPlaceControls.MemoFlagGPOParameterDialog mfgd = new InPlaceControls.MemoFlagGPOParameterDialog();
                        mfgd.Owner = (Window)globaldevicedata.mainwindow;
                        mfgd.Resources = mfgd.Owner.Resources;
                        mfgd.ShowInTaskbar = false;
                        Point pt6 = Mouse.GetPosition(mfgd.Owner);
                        mfgd.Left = pt6.X + mfgd.Owner.Left;
                        mfgd.Top = pt6.Y + mfgd.Owner.Top;

                        GPOPRM_MEMO mfgprm = DEVICE.CopyFromByteArray<GPOPRM_MEMO>(gpo.w.globaldevicedata.gpocfg[gpo.idx].prm);
                        mfgd.SetParameter(ref mfgprm);

                        if (mfgd.ShowDialog() == true)
                        {
                            mfgprm = mfgd.GetParameter();
                            DEVICE.CopyToByteArray<GPOPRM_MEMO>(mfgprm, gpo.w.globaldevicedata.gpocfg[gpo.idx].prm);
                            gpo.NotifyPropertyChanged("Parameter");
                        }
                        break;
                    // After a preset edit, Value is refreshed too, because the Value column shows
                    // the dirty state stored in the same bytes.
                    case CFG.CONDITION.Preset:
                        InPlaceControls.PresetGPOParameterDialog ppd = new InPlaceControls.PresetGPOParameterDialog();
                        ppd.Owner = (Window)globaldevicedata.mainwindow;
                        ppd.Resources = ppd.Owner.Resources;
                        ppd.ShowInTaskbar = false;
                        Point pt7 = Mouse.GetPosition(ppd.Owner);
                        ppd.Left = pt7.X + ppd.Owner.Left;
                        ppd.Top = pt7.Y + ppd.Owner.Top;

                        GPOPRM_PRESET ppdprm = DEVICE.CopyFromByteArray<GPOPRM_PRESET>(gpo.w.globaldevicedata.gpocfg[gpo.idx].prm);
                        ppd.SetParameter(ref ppdprm);

                        if (ppd.ShowDialog() == true)
                        {
                            ppdprm = ppd.GetParameter();
                            DEVICE.CopyToByteArray<GPOPRM_PRESET>(ppdprm, gpo.w.globaldevicedata.gpocfg[gpo.idx].prm);
                            gpo.NotifyPropertyChanged("Parameter");
                            gpo.NotifyPropertyChanged("Value");
                        }
                        break;
                    case CFG.CONDITION.StateFlag:
                        InPlaceControls.StateFlagParameterDialog sfg = new InPlaceControls.StateFlagParameterDialog();
                        sfg.Owner = (Window)globaldevicedata.mainwindow;
                        sfg.Resources = sfg.Owner.Resources;
                        sfg.ShowInTaskbar = false;
                        Point pt8 = Mouse.GetPosition(sfg.Owner);
                        sfg.Left = pt8.X + sfg.Owner.Left;
                        sfg.Top = pt8.Y + sfg.Owner.Top;
                        // This dialog alone is moved up if it would extend below the primary
                        // screen.
                        CheckWindowPosition(sfg);

                        GPOPRM_STATEFLAGS sfprm = DEVICE.CopyFromByteArray<GPOPRM_STATEFLAGS>(gpo.w.globaldevicedata.gpocfg[gpo.idx].prm);
                        sfg.SetParameter(ref sfprm);

                        if (sfg.ShowDialog() == true)
                        {
                            sfprm = sfg.GetParameter();
                            DEVICE.CopyToByteArray<GPOPRM_STATEFLAGS>(sfprm, gpo.w.globaldevicedata.gpocfg[gpo.idx].prm);
                            gpo.NotifyPropertyChanged("Parameter");
                        }
                        break;
                }

            }
            else if (tb.DataContext.GetType() == typeof(TXJob))
            {
                // Transmit jobs use the same condition editors as the outputs, but write
                // txjobs[job.idx].prm.
                TXJob job = (TXJob)(tb.DataContext);
                switch ((CFG.CONDITION)job.ConditionIdx)
                {
                    case CFG.CONDITION.Absolute:
                        InPlaceControls.DSPParameterDialog dspd = new InPlaceControls.DSPParameterDialog();
                        dspd.Owner = (Window)globaldevicedata.mainwindow;
                        dspd.Resources = dspd.Owner.Resources;
                        dspd.ShowInTaskbar = false;
                        Point pt2 = Mouse.GetPosition(dspd.Owner);
                        dspd.Left = pt2.X + dspd.Owner.Left;
                        dspd.Top = pt2.Y + dspd.Owner.Top;

                        GPIOPRM_PRM dspprm = DEVICE.CopyFromByteArray<GPIOPRM_PRM>(job.w.globaldevicedata.txjobs[job.idx].prm);
                        dspd.SetParameter(ref CFG.szinputdspcmd, ref CFG.szoutputdspcmd, ref CFG.szdevicecmd, ref dspprm);

                        if (dspd.ShowDialog() == true)
                        {
                            dspprm = dspd.GetParameter();
                            DEVICE.CopyToByteArray<GPIOPRM_PRM>(dspprm, job.w.globaldevicedata.txjobs[job.idx].prm);
                            job.NotifyPropertyChanged("Parameter");
                        }
                        break;
                    case CFG.CONDITION.GPI:
                        InPlaceControls.GPIParameterDialog gpi = new InPlaceControls.GPIParameterDialog();
                        // The shared GPI dialog gets a distinct title for transmit jobs. The
                        // output branch keeps the dialog's own title.
                        gpi.Title = "TXJOB General Purpose Input";
                        gpi.Owner = (Window)globaldevicedata.mainwindow;
                        gpi.Resources = gpi.Owner.Resources;
                        gpi.ShowInTaskbar = false;
                        Point pt3 = Mouse.GetPosition(gpi.Owner);
                        gpi.Left = pt3.X + gpi.Owner.Left;
                        gpi.Top = pt3.Y + gpi.Owner.Top;

                        GPOPRM_GPI gpiprm = DEVICE.CopyFromByteArray<GPOPRM_GPI>(job.w.globaldevicedata.txjobs[job.idx].prm);
                        gpi.SetParameter(ref gpiprm);

                        if (gpi.ShowDialog() == true)
                        {
                            gpiprm = gpi.GetParameter();
                            DEVICE.CopyToByteArray<GPOPRM_GPI>(gpiprm, job.w.globaldevicedata.txjobs[job.idx].prm);
                            job.NotifyPropertyChanged("Parameter");
                        }
                        break;
                    case CFG.CONDITION.VU:
                        InPlaceControls.VUParameterDialog vu = new InPlaceControls.VUParameterDialog();
                        vu.Owner = (Window)globaldevicedata.mainwindow;
                        vu.Resources = vu.Owner.Resources;
                        vu.ShowInTaskbar = false;
                        Point pt4 = Mouse.GetPosition(vu.Owner);
                        vu.Left = pt4.X + vu.Owner.Left;
                        vu.Top = pt4.Y + vu.Owner.Top;

                        GPOPRM_VU vuprm = DEVICE.CopyFromByteArray<GPOPRM_VU>(job.w.globaldevicedata.txjobs[job.idx].prm);
                        vu.SetParameter(ref vuprm);

                        // As for outputs, a VU edit re-notifies Value along with Parameter.
                        if (vu.ShowDialog() == true)
                        {
                            vuprm = vu.GetParameter();
                            DEVICE.CopyToByteArray<GPOPRM_VU>(vuprm, job.w.globaldevicedata.txjobs[job.idx].prm);
                            job.NotifyPropertyChanged("Parameter");
                            job.NotifyPropertyChanged("Value");
                        }
                        break;
                    case CFG.CONDITION.Temp:
                        InPlaceControls.TempParameterDialog tmp = new InPlaceControls.TempParameterDialog();
                        tmp.Owner = (Window)globaldevicedata.mainwindow;
                        tmp.Resources = tmp.Owner.Resources;
                        tmp.ShowInTaskbar = false;
                        Point pt5 = Mouse.GetPosition(tmp.Owner);
                        tmp.Left = pt5.X + tmp.Owner.Left;
                        tmp.Top = pt5.Y + tmp.Owner.Top;

                        GPOPRM_TEMP tmpprm = DEVICE.CopyFromByteArray<GPOPRM_TEMP>(job.w.globaldevicedata.txjobs[job.idx].prm);
                        tmp.SetParameter(ref tmpprm);

                        if (tmp.ShowDialog() == true)
                        {
                            tmpprm = tmp.GetParameter();
                            DEVICE.CopyToByteArray<GPOPRM_TEMP>(tmpprm, job.w.globaldevicedata.txjobs[job.idx].prm);
                            job.NotifyPropertyChanged("Parameter");
                        }
                        break;
                    case CFG.CONDITION.Memoflag:
                        InPlaceControls.MemoFlagGPOParameterDialog mfgd = new InPlaceControls.MemoFlagGPOParameterDialog();
                        mfgd.Owner = (Window)globaldevicedata.mainwindow;
                        mfgd.Resources = mfgd.Owner.Resources;
                        mfgd.ShowInTaskbar = false;
                        Point pt6 = Mouse.GetPosition(mfgd.Owner);
                        mfgd.Left = pt6.X + mfgd.Owner.Left;
                        mfgd.Top = pt6.Y + mfgd.Owner.Top;

                        GPOPRM_MEMO mfgprm = DEVICE.CopyFromByteArray<GPOPRM_MEMO>(job.w.globaldevicedata.txjobs[job.idx].prm);
                        mfgd.SetParameter(ref mfgprm);

                        if (mfgd.ShowDialog() == true)
                        {
                            mfgprm = mfgd.GetParameter();
                            DEVICE.CopyToByteArray<GPOPRM_MEMO>(mfgprm, job.w.globaldevicedata.txjobs[job.idx].prm);
                            job.NotifyPropertyChanged("Parameter");
                        }
                        break;
                    case CFG.CONDITION.Preset:
                        InPlaceControls.PresetGPOParameterDialog ppd = new InPlaceControls.PresetGPOParameterDialog();
                        ppd.Owner = (Window)globaldevicedata.mainwindow;
                        ppd.Resources = ppd.Owner.Resources;
                        ppd.ShowInTaskbar = false;
                        Point pt7 = Mouse.GetPosition(ppd.Owner);
                        ppd.Left = pt7.X + ppd.Owner.Left;
                        ppd.Top = pt7.Y + ppd.Owner.Top;
                        GPOPRM_PRESET ppdprm = DEVICE.CopyFromByteArray<GPOPRM_PRESET>(job.w.globaldevicedata.txjobs[job.idx].prm);
                        ppd.SetParameter(ref ppdprm);

                        // As for outputs, a preset edit re-notifies Value so the dirty state
                        // display follows the new preset selection.
                        if (ppd.ShowDialog() == true)
                        {
                            ppdprm = ppd.GetParameter();
                            DEVICE.CopyToByteArray<GPOPRM_PRESET>(ppdprm, job.w.globaldevicedata.txjobs[job.idx].prm);
                            job.NotifyPropertyChanged("Parameter");
                            job.NotifyPropertyChanged("Value");
                        }
                        break;
                    case CFG.CONDITION.StateFlag:
                        InPlaceControls.StateFlagParameterDialog sfg = new InPlaceControls.StateFlagParameterDialog();
                        sfg.Owner = (Window)globaldevicedata.mainwindow;
                        sfg.Resources = sfg.Owner.Resources;
                        sfg.ShowInTaskbar = false;
                        Point pt8 = Mouse.GetPosition(sfg.Owner);
                        sfg.Left = pt8.X + sfg.Owner.Left;
                        sfg.Top = pt8.Y + sfg.Owner.Top;
                        GPOPRM_STATEFLAGS sfprm = DEVICE.CopyFromByteArray<GPOPRM_STATEFLAGS>(job.w.globaldevicedata.txjobs[job.idx].prm);
                        sfg.SetParameter(ref sfprm);

                        if (sfg.ShowDialog() == true)
                        {
                            sfprm = sfg.GetParameter();
                            DEVICE.CopyToByteArray<GPOPRM_STATEFLAGS>(sfprm, job.w.globaldevicedata.txjobs[job.idx].prm);
                            job.NotifyPropertyChanged("Parameter");
                        }
                        break;
                }

            }
        }

        private void gpicfg_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
        }
    }
}
