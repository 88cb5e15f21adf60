/*
 * A WPF user control that edits the crossover filter (a high-pass and a low-pass stage) for one
 * output channel. It keeps the settings in the shared globaldevicedata, sends them to the DSP
 * device through native calls, and redraws a shared Bode plot. Edits come from four places: the
 * XOverControl events (parameter, mute, trim), drag and hover notifications from the plot through
 * BodeplotNotify, and clipboard copy and paste of a whole parameter block. Parameter edits store
 * the values, recompute derived values with Parameter at the plot's sample rate, send them with
 * the hdev handle, and then rebuild the plot curves. Mute and trim skip the Parameter step and
 * send a single value. globaldevicedata and bodeplot are public fields that must be assigned
 * before Init runs or the control becomes visible.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using DSP;

 

namespace DSPControllerUI
{
    public partial class XOverWindow : UserControl
    {
        /// <summary>
        /// Native entry points that take the device handle, a command code, a channel and an index.
        /// fnPtrCommand passes the whole crossover struct by reference; the other two pass a single
        /// int or float.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("RCM28DSPUI")]
        static extern Int32 fnPtrCommand(long h, CMD cmd, Int32 c, Int32 idx, ref XOVEREXPARAMETER ptr);

        [System.Runtime.InteropServices.DllImport("RCM28DSPUI")]
        static extern Int32 fnIntCommand(long h, CMD cmd, Int32 c, Int32 idx, Int32 val);

        [System.Runtime.InteropServices.DllImport("RCM28DSPUI")]
        static extern Int32 fnFloatCommand(long h, CMD cmd, Int32 c, Int32 idx, float val);

        /// <summary>
        /// The Executed handlers for these commands do no copying. The copy and paste work is done
        /// by copyxoverbank_Click and pastexoverbank_Click, which take the channel from the menu
        /// item's Tag.
        /// </summary>
        public static RoutedCommand CopyXOverFilterBankCommand = new RoutedCommand("CopyXOverFilterBankCommand", typeof(XOverWindow));
        public static RoutedCommand PasteXOverFilterBankCommand = new RoutedCommand("PasteXOverFilterBankCommand", typeof(XOverWindow));

        public DEVICE globaldevicedata;
        private int fingerprint;
        public Bodeplot bodeplot;
        /// <summary>
        /// Backing field for Channel. Assign through the property so the plot's active channel
        /// changes with it.
        /// </summary>
        private int channel;

        /// <summary>
        /// Both arrays have one element and are indexed by channel number. Tags parsed from
        /// controls index them directly, so only a Tag of 0 maps to an element.
        /// </summary>
        public RadioButton[] outp = new RadioButton[1];
        public XOverControl[] xovercontrols = new XOverControl[1];

        public XOverWindow()
        {
            InitializeComponent();
            // These slots are filled after InitializeComponent because out1 and xover1 are created
            // by it.
            outp[0] = out1;
            xovercontrols[0] = xover1;
        }

        /// <summary>
        /// Loads the stored mute state and crossover parameters into the editor, then recomputes
        /// the derived values and rebuilds the curves. CalculateFilter with index 0 builds the
        /// high-pass curve and index 1 the low-pass curve, followed by the two combined curves.
        /// FilterUpdated runs the same steps but calls Parameter before SetParameter.
        /// </summary>
        public void Init()
        {
            for (int c = 0; c < 1; c++)
            {
                // Mute is stored as an int, and Convert.ToBoolean turns any nonzero value into
                // true.
                xovercontrols[c].SetMute(Convert.ToBoolean(globaldevicedata.mute[c]));
                xovercontrols[c].SetParameter(ref globaldevicedata.xoverarray[c].xoverex);
                globaldevicedata.xoverarray[c].Parameter((int)bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[c].xoverex);
                bodeplot.CalculateFilter(DATATYPE.MXOVER, c, 0);
                bodeplot.CalculateFilter(DATATYPE.MXOVER, c, 1);
                bodeplot.CalculateFilter0(DATATYPE.MXOVER, c);
                bodeplot.CalculateFilter00(DATATYPE.MXOVER, c);
            }
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // This green channel-label style is the one BodeplotNotify copies onto a filter title
            // while that filter is highlighted.
            xovercontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle");
        }

        private void includespeaker_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowSpeaker = includespeakerbtn.IsChecked.Value;
        }

        private void includedelay_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowDelay = includedelaybtn.IsChecked.Value;
        }

        private void result_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowResult = resultbtn.IsChecked.Value;
        }

        private void sum_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowSum = sumbtn.IsChecked.Value;
        }

        /// <summary>
        /// Used when the control becomes visible. Parameter runs first, so the editor displays the
        /// recomputed values.
        /// </summary>
        public void FilterUpdated(int c)
        {
            globaldevicedata.xoverarray[c].Parameter((int)bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[c].xoverex);
            xovercontrols[c].SetParameter(ref globaldevicedata.xoverarray[c].xoverex);
            bodeplot.CalculateFilter(DATATYPE.MXOVER, c, 0);
            bodeplot.CalculateFilter(DATATYPE.MXOVER, c, 1);
            bodeplot.CalculateFilter0(DATATYPE.MXOVER, c);
            bodeplot.CalculateFilter00(DATATYPE.MXOVER, c);
        }

        /// <summary>
        /// HIGHLIGHT switches the hovered filter's title between the channel-label style with black
        /// text (b true) and BlackLabelStyle with white text. filterpoint 0 is the high-pass stage,
        /// 1 is the low-pass stage, and any other value changes nothing. FREQGAIN reads the new
        /// frequency out of globaldevicedata, so the plot must store the dragged value there before
        /// it notifies. The return value is 0 in every case.
        /// </summary>
        public int BodeplotNotify(Bodeplot.NotifyInfo ni)
        {
            switch (ni.ni)
            {
                case Bodeplot.NOFIFYINFO.HIGHLIGHT:
                    if (ni.b)
                    {
                        switch (ni.filterpoint)
                        {
                            case 0:
                                this.xovercontrols[this.Channel].hpfiltertitle.Foreground = new SolidColorBrush(Colors.Black);
                                this.xovercontrols[this.Channel].hpfiltertitle.Style = this.xovercontrols[this.Channel].channellabel.Style;
                                break;
                            case 1:
                                this.xovercontrols[this.Channel].lpfiltertitle.Foreground = new SolidColorBrush(Colors.Black);
                                this.xovercontrols[this.Channel].lpfiltertitle.Style = this.xovercontrols[this.Channel].channellabel.Style;
                                break;
                        }

                    }
                    else
                    {
                        switch (ni.filterpoint)
                        {
                            case 0:
                                this.xovercontrols[this.Channel].hpfiltertitle.Foreground = new SolidColorBrush(Colors.White);
                                this.xovercontrols[this.Channel].hpfiltertitle.Style = (Style)FindResource("BlackLabelStyle");
                                break;
                            case 1:
                                this.xovercontrols[this.Channel].lpfiltertitle.Foreground = new SolidColorBrush(Colors.White);
                                this.xovercontrols[this.Channel].lpfiltertitle.Style = (Style)FindResource("BlackLabelStyle");
                                break;
                        }
                    }
                    break;
                case Bodeplot.NOFIFYINFO.FREQGAIN:
                    switch (ni.filterpoint)
                    {
                        case 0:
                            // Only the high-pass curve is rebuilt here. The low-pass curve is
                            // untouched because its settings did not change.
                            this.xovercontrols[this.Channel].SetHpFreq(globaldevicedata.xoverarray[this.Channel].xoverex.xover.hipass.freq);
                            globaldevicedata.xoverarray[this.Channel].Parameter((int)bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[this.Channel].xoverex);
                            bodeplot.CalculateFilter(DATATYPE.MXOVER, Channel, 0);
                            break;
                        case 1:
                            this.xovercontrols[this.Channel].SetLpFreq(globaldevicedata.xoverarray[this.Channel].xoverex.xover.lopass.freq);
                            globaldevicedata.xoverarray[this.Channel].Parameter((int)bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[this.Channel].xoverex);
                            bodeplot.CalculateFilter(DATATYPE.MXOVER, Channel, 1);
                            break;
                    }
                    // The combined curves are rebuilt and the device is updated once after either
                    // stage changes. This also runs for a filterpoint other than 0 or 1.
                    bodeplot.CalculateFilter0(DATATYPE.MXOVER, Channel);
                    bodeplot.CalculateFilter00(DATATYPE.MXOVER, Channel);
                    bodeplot.UpdatePolyLine0(Channel);
                    fnPtrCommand(globaldevicedata.hdev, CMD.XOVEREX, Channel, 0, ref globaldevicedata.xoverarray[Channel].xoverex);
                    break;
            }
            return 0;
        }

        /// <summary>
        /// The channel comes from the sending control's Tag. e must be an XOverParameterEventArgs,
        /// otherwise the cast gives null and reading xoverargs.xover throws.
        /// </summary>
        private void xover_Parameter(object sender, RoutedEventArgs e)
        {
            XOverParameterEventArgs xoverargs = e as XOverParameterEventArgs;
            XOverControl xover = sender as XOverControl;
            int c = Int32.Parse(xover.Tag.ToString());
            // Parameter is given the struct carried in the event args, while the device receives
            // the struct stored in globaldevicedata.
            globaldevicedata.xoverarray[c].Parameter((int)bodeplot.GetSampleRate(), ref xoverargs.xover);
            fnPtrCommand(globaldevicedata.hdev, CMD.XOVEREX, c, 0, ref globaldevicedata.xoverarray[c].xoverex);
            bodeplot.CalculateFilter(DATATYPE.MXOVER, c, 0);
            bodeplot.CalculateFilter(DATATYPE.MXOVER, c, 1);
            bodeplot.CalculateFilter0(DATATYPE.MXOVER, c);
            bodeplot.CalculateFilter00(DATATYPE.MXOVER, c);
            bodeplot.UpdatePolyLine0(c);
        }

        /// <summary>
        /// The bool is stored as 0 or 1 and sent with fnIntCommand. Only the drawn line is
        /// refreshed, because muting does not change the filter shapes.
        /// </summary>
        private void xover_MuteChanged(object sender, RoutedEventArgs e)
        {
            XOverParameterEventArgs2 xoverargs = e as XOverParameterEventArgs2;
            XOverControl xover = sender as XOverControl;
            int c = Int32.Parse(xover.Tag.ToString());
            globaldevicedata.mute[c] = Convert.ToInt32(xoverargs.mute);
            fnIntCommand(globaldevicedata.hdev, CMD.MUTE, c, 0, globaldevicedata.mute[c]);
            bodeplot.UpdatePolyLine0(c);
        }

        /// <summary>
        /// The trim value is sent as a float. It feeds the combined curves of both the crossover
        /// data and the FIR header data, so both are recomputed before the line is redrawn.
        /// </summary>
        private void xover_TrimChanged(object sender, RoutedEventArgs e)
        {
            XOverParameterEventArgs2 xoverargs = e as XOverParameterEventArgs2;
            XOverControl xover = sender as XOverControl;
            int c = Int32.Parse(xover.Tag.ToString());
            globaldevicedata.xoverarray[c].xoverex.trim = xoverargs.trim;
            fnFloatCommand(globaldevicedata.hdev, CMD.TRIM, c, 0, globaldevicedata.xoverarray[c].xoverex.trim);
            bodeplot.CalculateFilter0(DATATYPE.MXOVER, c);
            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, c);
            bodeplot.UpdatePolyLine0(c);
        }

        private void db_Click(object sender, RoutedEventArgs e)
        {
            // Only the 25 dB button is read. Show50db becomes true whenever that button is not
            // checked.
            bodeplot.Show50db = !rb25db.IsChecked.Value;
        }

        private void magnitudebtn_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowMagnitude = magnitudebtn.IsChecked.Value;
        }

        /// <summary>
        /// The radio button's Tag holds the channel number, and assigning Channel also moves the
        /// plot's active channel.
        /// </summary>
        private void channel_Click(object sender, RoutedEventArgs e)
        {
            int c = Int32.Parse((sender as RadioButton).Tag.ToString());
            Channel = c;
        }

        public void BringXOverBankToForeground(int c)
        {
            bodeplot.ActiveChannel = c;
        }

        /// <summary>
        /// BodeplotNotify and the paste handler use this value to choose which editor and which
        /// device channel they address.
        /// </summary>
        public int Channel
        {
            get { return channel; }
            set
            {
                channel = value;
                BringXOverBankToForeground(value);
            }
        }

        public void CopyXOverFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyXOverFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        public void PasteXOverFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Paste is offered only when the clipboard holds data under the XOVEREX format that
            // copyxoverbank_Click writes.
            e.CanExecute = Clipboard.ContainsData("XOVEREX");
        }

        public void PasteXOverFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// Rebuilds a struct from the bytes that copyxoverbank_Click placed on the clipboard. It
        /// reads exactly Marshal.SizeOf bytes from the stream, copies them into unmanaged memory,
        /// and marshals them back into an XOVEREXPARAMETER. The struct is then stored, recomputed,
        /// sent to the device, shown in the editor, and redrawn.
        /// </summary>
        private void pastexoverbank_Click(object sender, RoutedEventArgs e)
        {
            MenuItem mi = sender as MenuItem;
            int i = Int32.Parse(mi.Tag.ToString());
            // The direct cast throws if the clipboard data under this format is not a
            // MemoryStream.
            System.IO.MemoryStream st = (System.IO.MemoryStream)Clipboard.GetData("XOVEREX");

            XOVEREXPARAMETER p = new XOVEREXPARAMETER();
            int size = System.Runtime.InteropServices.Marshal.SizeOf(p);
            byte[] buffer = new byte[size];
            st.Read(buffer, 0, size);

            IntPtr buf = System.Runtime.InteropServices.Marshal.AllocHGlobal(size);
            System.Runtime.InteropServices.Marshal.Copy(buffer, 0, buf, size);
            p = (XOVEREXPARAMETER)System.Runtime.InteropServices.Marshal.PtrToStructure(buf, typeof(XOVEREXPARAMETER));
            // The unmanaged buffer is freed right after PtrToStructure, because p by then holds
            // its own managed copy.
            System.Runtime.InteropServices.Marshal.FreeHGlobal(buf);

            globaldevicedata.xoverarray[i].xoverex = p;
            globaldevicedata.xoverarray[i].Parameter((int)bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[i].xoverex);
            fnPtrCommand(globaldevicedata.hdev, CMD.XOVEREX, Channel, 0, ref globaldevicedata.xoverarray[i].xoverex);
            globaldevicedata.xoverarray[i].Parameter((int)bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[i].xoverex);
            this.xovercontrols[Channel].SetParameter(ref globaldevicedata.xoverarray[i].xoverex);
            bodeplot.CalculateFilter(DATATYPE.MXOVER, i, 0);
            bodeplot.CalculateFilter(DATATYPE.MXOVER, i, 1);
            bodeplot.CalculateFilter0(DATATYPE.MXOVER, i);
            bodeplot.CalculateFilter00(DATATYPE.MXOVER, i);
            bodeplot.UpdatePolyLine0(i);
        }

        /// <summary>
        /// Serializes the channel's struct into its raw marshalled bytes. StructureToPtr writes the
        /// struct into unmanaged memory, and Copy moves it into a byte array that is written to a
        /// MemoryStream. The stream is placed on the clipboard under the XOVEREX format, so
        /// pastexoverbank_Click can reverse each step.
        /// </summary>
        private void copyxoverbank_Click(object sender, RoutedEventArgs e)
        {
            MenuItem mi = sender as MenuItem;
            int i = Int32.Parse(mi.Tag.ToString());

            XOVEREXPARAMETER p = new XOVEREXPARAMETER();
            p = globaldevicedata.xoverarray[i].xoverex;

            int size = System.Runtime.InteropServices.Marshal.SizeOf(p);
            byte[] buffer = new byte[size];
            System.IO.MemoryStream st = new System.IO.MemoryStream(size);

            IntPtr buf = System.Runtime.InteropServices.Marshal.AllocHGlobal(size);
            System.Runtime.InteropServices.Marshal.StructureToPtr(p, buf, true);
            System.Runtime.InteropServices.Marshal.Copy(buf, buffer, 0, size);
            st.Write(buffer, 0, size);

            Clipboard.SetData("XOVEREX", st);
            System.Runtime.InteropServices.Marshal.FreeHGlobal(buf);
        }

        /// <summary>
        /// Returns early while bodeplot is unassigned, because the visibility change can fire
        /// before the owner sets it.
        /// </summary>
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (bodeplot == null)
            {
                return;
            }
            if ((bool)e.NewValue)           // TRUE, if becomes visible
            {
                // When the control becomes visible it refreshes the filters and claims the shared
                // plot for crossover data on the current channel. The range and magnitude/phase
                // buttons are set from the plot's existing state, so those choices carry over from
                // other views. The result, sum, speaker and delay toggles go the other way,
                // pushing this control's buttons onto the plot. A null IsChecked counts as false.
                for (int c = 0; c < 1; c++)
                {
                    FilterUpdated(c);
                }
                bodeplot.Visibility = Visibility.Visible;
                bodeplot.Format = DATATYPE.MXOVER;
                bodeplot.ActiveChannel = this.Channel;
                rb25db.IsChecked = !bodeplot.Show50db;
                rb50db.IsChecked = bodeplot.Show50db;
                magnitudebtn.IsChecked = bodeplot.ShowMagnitude;
                phasebtn.IsChecked = !bodeplot.ShowMagnitude;
                bodeplot.ShowResult = resultbtn.IsChecked == true;
                bodeplot.ShowSum = sumbtn.IsChecked == true;
                bodeplot.ShowSpeaker = includespeakerbtn.IsChecked == true;
                bodeplot.ShowDelay = includedelaybtn.IsChecked == true;
                bodeplot.delayoptions.Visibility = Visibility.Visible;
                bodeplot.SetTempValue();
                bodeplot.SetAllDelays();
            }
            else
            {
                // Hiding only hides the plot and its delay options. The plot's settings stay as
                // they were for the next view that shows it.
                bodeplot.Visibility = Visibility.Hidden;
                bodeplot.delayoptions.Visibility = Visibility.Hidden;
            }
        }
    }
}
