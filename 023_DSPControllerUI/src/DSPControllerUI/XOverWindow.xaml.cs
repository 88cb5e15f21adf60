/*
 * Drives the crossover page. A single XOverControl editor shows the high-pass and low-pass
 * crossover of whichever of up to eight outputs is selected, and a Bodeplot draws the curves.
 * Edits to device settings are written into globaldevicedata and sent to the device handle hdev
 * through native calls. Editor events, plot notifications and paste all follow the same path:
 * update the output's XOVEREXPARAMETER, run its Parameter with the plot's sample rate, recalculate
 * that output's curves and, for edits, send the result. The Channel property holds the selected
 * output, and setting it restyles and reloads the editor. globaldevicedata and bodeplot must be
 * assigned before Init or the handlers run.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using DisplayWindow;
using System.IO;
using System.Runtime.InteropServices;
using DSP;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for XOverWindow.xaml
    /// </summary>
    public partial class XOverWindow : UserControl
    {
        /// <summary>
        /// Routed commands registered with this control as owner; the handlers named after them
        /// follow further down.
        /// </summary>
        public static RoutedCommand CopyXOverFilterBankCommand = new RoutedCommand("CopyXOverFilterBankCommand", typeof(XOverWindow));
        public static RoutedCommand PasteXOverFilterBankCommand = new RoutedCommand("PasteXOverFilterBankCommand", typeof(XOverWindow));

        /// <summary>
        /// Output selector radio buttons, where index n holds the button for output n+1
        /// (out1..out8), so outputs can be shown, hidden and relabelled by number.
        /// </summary>
        public RadioButton[] outp = new RadioButton[8];

        /// <summary>
        /// Native entry points. Each takes the device handle, a command code, the output index, a
        /// second index that every call here passes as 0, and then the value: the whole crossover
        /// structure by reference, a float or an int.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI")]
        private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref XOVEREXPARAMETER ptr);

        [DllImport("TGXRemoteAmpsUI")]
        static extern int fnFloatCommand(long h, CMD cmd, int c, int idx, float val);

        [DllImport("TGXRemoteAmpsUI")]
        static extern int fnIntCommand(long h, CMD cmd, int c, int idx, int val);


        /// <summary>
        /// Loads the shared editor with the selected output's mute flag and crossover parameters;
        /// the mute is stored as an int, and any nonzero value reads as muted.
        /// </summary>
        private void ShowSelectedFilter()
        {
            xovercontrols[0].SetMute(Convert.ToBoolean(globaldevicedata.mute[Channel]));
            xovercontrols[0].SetParameter(ref globaldevicedata.xoverarray[Channel].xoverex);
        }

        public DEVICE globaldevicedata;
        /// <summary>
        /// One editor serves all outputs. Its Tag carries the output index it currently shows, and
        /// the editor event handlers parse that Tag to know which output to update.
        /// </summary>
        public XOverControl[] xovercontrols = new XOverControl[1];
        private int fingerprint;
        /// <summary>
        /// Plot assigned from outside; this window configures it whenever it becomes visible and
        /// hides it when not.
        /// </summary>
        public Bodeplot bodeplot;
        /// <summary>
        /// Backing field of Channel, the selected output index 0..7.
        /// </summary>
        private int channel;

        public XOverWindow()
        {
            InitializeComponent();
            // Map the named XAML buttons to indexes so later code can address outputs by number.
            outp[0] = out1;
            outp[1] = out2;
            outp[2] = out3;
            outp[3] = out4;
            outp[4] = out5;
            outp[5] = out6;
            outp[6] = out7;
            outp[7] = out8;
            xovercontrols[0] = xover1;
        }

        /// <summary>
        /// Loads the editor with output 0 and recomputes all eight outputs. For each output,
        /// Parameter is refreshed with the plot's current sample rate before the curve calculations
        /// run. The last argument 0 or 1 selects the high-pass or low-pass filter, matching the
        /// filterpoint cases in BodeplotNotify.
        /// </summary>
        public void Init()
        {
            xovercontrols[0].SetMute(Convert.ToBoolean(globaldevicedata.mute[0]));
            xovercontrols[0].SetParameter(ref globaldevicedata.xoverarray[0].xoverex);
            for(int n=0;n<8;n++)
            {
                globaldevicedata.xoverarray[n].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[n].xoverex);
                bodeplot.CalculateFilter(DATATYPE.MXOVER, n, 0);
                bodeplot.CalculateFilter(DATATYPE.MXOVER, n, 1);
                bodeplot.CalculateFilter0(DATATYPE.MXOVER, n);
                bodeplot.CalculateFilter00(DATATYPE.MXOVER, n);
            }
            // Sync the link button and its indicators with the stored link flag.
            SetXOverLinkData();
        }

        public void setNrOfChannels()
        {
            // Labels come from tgxchannellabel only when tgx is set; otherwise the buttons keep
            // their existing content.
            if (globaldevicedata.tgx)
            {
                for (int n = 0; n < globaldevicedata.nrofchannels; n++)
                {
                    outp[n].Content = globaldevicedata.tgxchannellabel[n].ToUpper();
                }
                xovercontrols[0].Caption = globaldevicedata.tgxchannellabel[channel].ToUpper();
            }
            // Buttons for outputs beyond the device's count are hidden; for example, with
            // nrofchannels 4, out5 to out8 disappear.
            for (int n = globaldevicedata.nrofchannels; n < 8; n++)
            {
                outp[n].Visibility = Visibility.Hidden;
            }
            ShowSelectedFilter();
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Starts green, which is the style UpdateLabelColor gives output 0.
            xovercontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle");
            SetXOverLinkData();
        }

        /// <summary>
        /// Reflects xoverlinkAB into the link button, where any nonzero value counts as linked, and
        /// shows the four indicators l1..l4 only while linked.
        /// </summary>
        public void SetXOverLinkData()
        {
            linkbtn.IsChecked = globaldevicedata.xoverlinkAB == 0 ? false : true;

            l1.Visibility = l2.Visibility = l3.Visibility = l4.Visibility = linkbtn.IsChecked == true ? Visibility.Visible : Visibility.Hidden;
            
        }

        private void link_Click(object sender, RoutedEventArgs e)
        {
            // Store the new state as 1 or 0 before sending, since the command reads the value back
            // from globaldevicedata.
            globaldevicedata.xoverlinkAB = linkbtn.IsChecked == true ? 1 : 0;

            l1.Visibility = l2.Visibility = l3.Visibility = l4.Visibility = linkbtn.IsChecked == true ? Visibility.Visible : Visibility.Hidden;

            fnIntCommand(globaldevicedata.hdev, CMD.XOVERLINKAB, 0, 0, globaldevicedata.xoverlinkAB);

        }

        /// <summary>
        /// The display toggles only change what the plot shows; nothing is sent to the device.
        /// </summary>
        private void includespeaker_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowSpeaker = (bool)includespeakerbtn.IsChecked;
        }

        private void includedelay_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowDelay = (bool)includedelaybtn.IsChecked;
        }

        private void result_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowResult = (bool)resultbtn.IsChecked;
        }

        private void sum_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowSum = (bool)sumbtn.IsChecked;
        }

        /// <summary>
        /// Recomputes one output after its data changed elsewhere. The editor is refreshed only
        /// when that output is the one on show, but the plot curves are always rebuilt. Unlike the
        /// edit handlers, this sends nothing to the device and does not call UpdatePolyLine0.
        /// </summary>
        public void FilterUpdated(int c)
        {
            globaldevicedata.xoverarray[c].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[c].xoverex);
            if (c == Channel)
            {
                xovercontrols[0].SetParameter(ref globaldevicedata.xoverarray[c].xoverex);
            }
            bodeplot.CalculateFilter(DATATYPE.MXOVER, c, 0);
            bodeplot.CalculateFilter(DATATYPE.MXOVER, c, 1);
            bodeplot.CalculateFilter0(DATATYPE.MXOVER, c);
            bodeplot.CalculateFilter00(DATATYPE.MXOVER, c);
        }

        /// <summary>
        /// Reacts to the plot. HIGHLIGHT restyles a filter title, and FREQGAIN applies a frequency
        /// changed on the plot to the selected output.
        /// </summary>
        public int BodeplotNotify(Bodeplot.NotifyInfo ni)
        {
            if(ni.ni==Bodeplot.NOFIFYINFO.HIGHLIGHT)
            {
                // When highlighted, the title takes the channel label's style (its output color)
                // with black text; otherwise it returns to BlackLabelStyle with white text.
                if (ni.b == true)
                {
                    switch (ni.filterpoint)
                    {
                        case 0:
                            xovercontrols[0].hpfiltertitle.Foreground = new SolidColorBrush(Colors.Black);
                            xovercontrols[0].hpfiltertitle.Style = xovercontrols[0].channellabel.Style;
                            break;
                        case 1:
                            xovercontrols[0].lpfiltertitle.Foreground = new SolidColorBrush(Colors.Black);
                            xovercontrols[0].lpfiltertitle.Style = xovercontrols[0].channellabel.Style;
                            break;
                    }
                }
                else
                {
                    switch (ni.filterpoint)
                    {
                        case 0:
                            xovercontrols[0].hpfiltertitle.Foreground = new SolidColorBrush(Colors.White);
                            xovercontrols[0].hpfiltertitle.Style = (Style)FindResource("BlackLabelStyle");
                            break;
                        case 1:
                            xovercontrols[0].lpfiltertitle.Foreground = new SolidColorBrush(Colors.White);
                            xovercontrols[0].lpfiltertitle.Style = (Style)FindResource("BlackLabelStyle");
                            break;
                    }
                }
            }
            else if (ni.ni == Bodeplot.NOFIFYINFO.FREQGAIN)
            {
                // The new frequency is read from globaldevicedata rather than from ni. Only the
                // dragged filter's curve is recalculated, followed by CalculateFilter0/00 and the
                // redraw, and then the full structure is sent for the selected output.
                switch (ni.filterpoint)
                {
                    case 0:
                        xovercontrols[0].SetHpFreq(globaldevicedata.xoverarray[Channel].xoverex.xover.hipass.freq);
                        globaldevicedata.xoverarray[Channel].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[Channel].xoverex);
                        bodeplot.CalculateFilter(DATATYPE.MXOVER, Channel, 0);
                        break;
                    case 1:
                        xovercontrols[0].SetLpFreq(globaldevicedata.xoverarray[Channel].xoverex.xover.lopass.freq);
                        globaldevicedata.xoverarray[Channel].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[Channel].xoverex);
                        bodeplot.CalculateFilter(DATATYPE.MXOVER, Channel, 1);
                        break;
                }
                bodeplot.CalculateFilter0(DATATYPE.MXOVER, Channel);
                bodeplot.CalculateFilter00(DATATYPE.MXOVER, Channel);
                bodeplot.UpdatePolyLine0(Channel);
                fnPtrCommand(globaldevicedata.hdev, CMD.XOVEREX, Channel, 0, ref globaldevicedata.xoverarray[Channel].xoverex);
            }
            // Always returns 0.
            return 0;
        }

        /// <summary>
        /// Handles an edit in the editor. The output index comes from the sender's Tag, and the
        /// event's crossover values go through Parameter with the plot's sample rate. The stored
        /// structure is then sent to the device, and that output's curves are rebuilt and redrawn.
        /// </summary>
        private void xover_Parameter(object sender, RoutedEventArgs e)
        {
            XOverParameterEventArgs xoe = (XOverParameterEventArgs)e;
            XOverControl xtw = sender as XOverControl;
            int channel = Int32.Parse(xtw.Tag.ToString());
            globaldevicedata.xoverarray[channel].Parameter(bodeplot.GetSampleRate(), ref xoe.xover);
            fnPtrCommand(globaldevicedata.hdev, CMD.XOVEREX, channel, 0, ref globaldevicedata.xoverarray[channel].xoverex);
            bodeplot.CalculateFilter(DATATYPE.MXOVER, channel, 0);
            bodeplot.CalculateFilter(DATATYPE.MXOVER, channel, 1);
            bodeplot.CalculateFilter0(DATATYPE.MXOVER, channel);
            bodeplot.CalculateFilter00(DATATYPE.MXOVER, channel);
            bodeplot.UpdatePolyLine0(channel);
        }

        private void xover_MuteChanged(object sender, RoutedEventArgs e)
        {
            XOverParameterEventArgs2 xoe = (XOverParameterEventArgs2)e;
            XOverControl xtw = sender as XOverControl;
            int channel = Int32.Parse(xtw.Tag.ToString());
            // Convert.ToInt32 stores true as 1 and false as 0, which is the form sent with
            // CMD.MUTE.
            globaldevicedata.mute[channel] = Convert.ToInt32(xoe.mute);
            fnIntCommand(globaldevicedata.hdev, CMD.MUTE, channel, 0, globaldevicedata.mute[channel]);

            bodeplot.UpdatePolyLine0(channel);
        }

        private void xover_TrimChanged(object sender, RoutedEventArgs e)
        {
            XOverParameterEventArgs2 xoe = (XOverParameterEventArgs2)e;
            XOverControl xtw = sender as XOverControl;
            int channel = Int32.Parse(xtw.Tag.ToString());
            // Only CalculateFilter0 reruns, for both the crossover and FIRHEADER data, before the
            // redraw; the per-filter curves from CalculateFilter are not recomputed.
            globaldevicedata.xoverarray[channel].xoverex.trim = xoe.trim;
            fnFloatCommand(globaldevicedata.hdev, CMD.TRIM, channel, 0, globaldevicedata.xoverarray[channel].xoverex.trim);
            bodeplot.CalculateFilter0(DATATYPE.MXOVER, channel);
            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, channel);
            bodeplot.UpdatePolyLine0(channel);
        }

        private void db_Click(object sender, RoutedEventArgs e)
        {
            // Show50db is true exactly when the 25 dB button is unchecked, so the two radio
            // buttons choose between the ranges.
            bodeplot.Show50db = !rb25db.IsChecked.Value;
        }

        private void magnitudebtn_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowMagnitude = (bool)magnitudebtn.IsChecked;
        }

        private void channel_Click(object sender, RoutedEventArgs e)
        {
            // Each output button's Tag holds its index; assigning Channel restyles the editor and
            // loads that output.
            int n = Int32.Parse((sender as RadioButton).Tag.ToString());
            Channel = n;
        }

        /// <summary>
        /// Gives the editor's channel label the color style of the selected output, from 0 green
        /// through 7 gray. BodeplotNotify reuses the same style for highlighted titles. Values
        /// outside 0..7 leave the style unchanged.
        /// </summary>
        private void UpdateLabelColor()
        {
            switch (Channel)
            {
                case 0:
                    xovercontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle");
                    break;
                case 1:
                    xovercontrols[0].channellabel.Style = (Style)FindResource("OrangeLabelStyle");
                    break;
                case 2:
                    xovercontrols[0].channellabel.Style = (Style)FindResource("RedLabelStyle");
                    break;
                case 3:
                    xovercontrols[0].channellabel.Style = (Style)FindResource("YellowLabelStyle");
                    break;
                case 4:
                    xovercontrols[0].channellabel.Style = (Style)FindResource("LightBlueLabelStyle");
                    break;
                case 5:
                    xovercontrols[0].channellabel.Style = (Style)FindResource("MagentaLabelStyle");
                    break;
                case 6:
                    xovercontrols[0].channellabel.Style = (Style)FindResource("WhiteLabelStyle");
                    break;
                case 7:
                    xovercontrols[0].channellabel.Style = (Style)FindResource("GrayLabelStyle");
                    break;
            }
        }

        /// <summary>
        /// Makes output c the active one on the plot and in the editor. The caption is taken from
        /// the channel field, which the Channel setter assigns just before calling here. Setting
        /// Tag to c makes later editor events target that output.
        /// </summary>
        public void BringXOverBankToForeground(int c)
        {
            bodeplot.ActiveChannel = c;
            UpdateLabelColor();
            xovercontrols[0].Caption = globaldevicedata.tgx ? globaldevicedata.tgxchannellabel[channel].ToUpper() : globaldevicedata.ipxchannellabel[channel].ToUpper();
            xovercontrols[0].Tag = c;
            ShowSelectedFilter();
        }

        public int Channel
        {
            get
            {
                return channel;
            }
            // The field is stored first because BringXOverBankToForeground and ShowSelectedFilter
            // read channel and Channel.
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
            // Paste is offered only when the clipboard holds data in the custom XOVEREX format
            // written by copyxoverbank_Click.
            e.CanExecute = Clipboard.ContainsData("XOVEREX");
        }

        public void PasteXOverFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// Pastes a copied crossover onto the output named by the menu item's Tag. Marshal.SizeOf
        /// bytes are read from the clipboard stream, copied into unmanaged memory and marshalled
        /// back into an XOVEREXPARAMETER. That structure replaces the stored one, is recomputed
        /// with the plot's sample rate, sent to the device and plotted.
        /// </summary>
        private void pastexoverbank_Click(object sender, RoutedEventArgs e)
        {
            MenuItem mi = sender as MenuItem;
            int output = Int32.Parse(mi.Tag.ToString());
            MemoryStream ms = (MemoryStream)Clipboard.GetData("XOVEREX");
            XOVEREXPARAMETER xoe = new XOVEREXPARAMETER();
            int size = Marshal.SizeOf(xoe);
            byte[] filt = new byte[size];
            ms.Read(filt, 0, size);
            // The unmanaged buffer is freed right after PtrToStructure, which has already copied
            // the values into the managed structure.
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.Copy(filt, 0, ptr, size);
            xoe = (XOVEREXPARAMETER)Marshal.PtrToStructure(ptr, typeof(XOVEREXPARAMETER));
            Marshal.FreeHGlobal(ptr);

            globaldevicedata.xoverarray[output].xoverex = xoe;
            globaldevicedata.xoverarray[output].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[output].xoverex);
            fnPtrCommand(globaldevicedata.hdev, CMD.XOVEREX, output, 0, ref globaldevicedata.xoverarray[output].xoverex);
            globaldevicedata.xoverarray[output].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[output].xoverex);
            // The single editor is only loaded with the pasted values when the target is the
            // selected output.
            if (output == Channel)
            {
                xovercontrols[0].SetParameter( ref globaldevicedata.xoverarray[output].xoverex);
            }
            bodeplot.CalculateFilter(DATATYPE.MXOVER, output, 0);
            bodeplot.CalculateFilter(DATATYPE.MXOVER, output, 1);
            bodeplot.CalculateFilter0(DATATYPE.MXOVER, output);
            bodeplot.CalculateFilter00(DATATYPE.MXOVER, output);
            bodeplot.UpdatePolyLine0(output);
        }

        /// <summary>
        /// Copies the crossover of the output named by the menu item's Tag. The structure is
        /// marshalled to its unmanaged byte layout, and the bytes are written into a MemoryStream.
        /// The stream goes on the clipboard under the XOVEREX format, which the paste handler reads
        /// back using the same size.
        /// </summary>
        private void copyxoverbank_Click(object sender, RoutedEventArgs e)
        {
            MenuItem mi = sender as MenuItem;
            int output = Int32.Parse(mi.Tag.ToString());

            XOVEREXPARAMETER xoe = new XOVEREXPARAMETER();
            xoe = globaldevicedata.xoverarray[output].xoverex;
            int size = Marshal.SizeOf(xoe);
            byte[] filt = new byte[size];
            MemoryStream ms = new MemoryStream(size);
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(xoe, ptr, true);
            Marshal.Copy(ptr, filt, 0, size);
            Marshal.FreeHGlobal(ptr);
            ms.Write(filt, 0, size);
            Clipboard.SetData("XOVEREX", ms);
        }

        /// <summary>
        /// Returns early while no plot is assigned; otherwise it takes over the plot on show and
        /// hides it on hide.
        /// </summary>
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (bodeplot == null)
            {
                return;
            }
            // On show, all eight outputs are recomputed and the plot switches to crossover format
            // on the selected output. The dB range and magnitude/phase buttons follow the plot's
            // current state, while the result, sum, speaker and delay checkboxes are pushed to the
            // plot.
            if ((bool)e.NewValue)
            {
                for (int n = 0; n < 8; n++)
                {
                    FilterUpdated(n);
                }
                bodeplot.Visibility = Visibility.Visible;
                bodeplot.Format = DATATYPE.MXOVER;
                bodeplot.ActiveChannel = Channel;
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
                UpdateLabelColor();
            }
            else
            {
                bodeplot.Visibility = Visibility.Hidden;
                bodeplot.delayoptions.Visibility = Visibility.Hidden;
            }
        }
    }
}
