/*
 * Runs the crossover page of the controller. It keeps one crossover control per bank in step with
 * the shared device data, sends parameter, mute and trim edits to the device, and redraws the
 * shared Bode plot. Init and the visibility handler push device data into the controls. Control
 * events go the other way: into globaldevicedata, out through DeviceInterface.DeviceMessage, then
 * into the plot's filter calculations. The plot reports highlight and frequency changes back
 * through BodeplotNotify, and OnTimer polls a temperature value on each tick. globaldevicedata and
 * bodeplot must be assigned before Init, OnTimer or the control handlers run.
 */
using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.IO;
using System.Runtime.InteropServices;
using DSP;

namespace DSPControllerUI
{
    public partial class XOverWindow : UserControl
    {
        /// <summary>
        /// Routed commands for copying and pasting a bank. Paste is enabled only while the
        /// clipboard holds "XOVEREX" data; the byte copying itself is done by the menu Click
        /// handlers further down.
        /// </summary>
        public static RoutedCommand CopyXOverFilterBankCommand = new RoutedCommand("CopyXOverFilterBankCommand", typeof(XOverWindow));
        public static RoutedCommand PasteXOverFilterBankCommand = new RoutedCommand("PasteXOverFilterBankCommand", typeof(XOverWindow));

        /// <summary>
        /// Indexed by bank number. Tags parsed in the handlers, Channel and the loop bounds all
        /// index into this array and into the matching xoverarray and mute entries of the device
        /// data.
        /// </summary>
        public XOverControl[] xovercontrols = new XOverControl[1];   // xover user controls
        public DEVICE globaldevicedata;                                         // local data
        /// <summary>
        /// Last lParam seen by OnTimer. It starts at 0, so a first tick with lParam 0 skips the
        /// control refresh.
        /// </summary>
        int fingerprint;
	    public Bodeplot bodeplot;
        int channel;
	

        public XOverWindow()
        {
            InitializeComponent();
            // make arrays of xover control pointers
            xovercontrols[0] = this.xover1;
        }

        // move new data to local data structure
	    public void Init()
	    {
		    // Per bank, Parameter recomputes the bank at the plot's sample rate before the plot
		    // calculates each filter point (0 high-pass, 1 low-pass) and then the combined curves.
		    for (int i = 0; i < xovercontrols.Length; i++)
		    {
			    // Mute is stored as an int; Convert.ToBoolean turns any nonzero value into true.
			    xovercontrols[i].SetMute(Convert.ToBoolean(globaldevicedata.mute[i]));
			    xovercontrols[i].SetParameter(ref globaldevicedata.xoverarray[i].xoverex);
			    globaldevicedata.xoverarray[i].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[i].xoverex);

                bodeplot.CalculateFilter(DATATYPE.MXOVER, i, 0);
                bodeplot.CalculateFilter(DATATYPE.MXOVER, i, 1);
                bodeplot.CalculateFilter0(DATATYPE.MXOVER, i);
                bodeplot.CalculateFilter00(DATATYPE.MXOVER, i);
		    }
	    }

	    /// <summary>
	    /// Only bank 0's channel label gets the green style when the control loads.
	    /// </summary>
	    void UserControl_Loaded(object sender, RoutedEventArgs e)
	    {
            // highlight this bank on a load
            xovercontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle");
        }

        /// <summary>
        /// This handler and the three after it copy their button's check state straight into the
        /// plot's display flag; IsChecked.Value throws if the toggle is indeterminate.
        /// </summary>
        void includespeaker_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowSpeaker = includespeakerbtn.IsChecked.Value;
        }

        void includedelay_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowDelay = includedelaybtn.IsChecked.Value;
        }

        void result_Click(object sender, RoutedEventArgs e)
	    {
            bodeplot.ShowResult = resultbtn.IsChecked.Value;
        }

        void sum_Click(object sender, RoutedEventArgs e)
	    {
            bodeplot.ShowSum = sumbtn.IsChecked.Value;
        }
	    
        /////////////////////////////////////////////////////////////////////////////
        public int OnTimer(int wParam, int lParam)
	    {
		    // get the current temperature

		    globaldevicedata.mr.request = REQUESTTYPE.READ;
		    // The message block asks for a float read with the id delaytempID, and the current
		    // value is also preloaded into the lParam buffer.
		    globaldevicedata.mr.type = MDATATYPE.TYPE_FLOAT;
		    globaldevicedata.mr.idc = globaldevicedata.delaytempID;
            // The union carries the float through its int field so it can go through
            // Marshal.WriteInt32 and ReadInt32.
            SingleInt32Union union = new SingleInt32Union();
            union.fval = globaldevicedata.delaytemp;
            Marshal.WriteInt32(globaldevicedata.mr.lParam, union.ival);
		    
            // A return of 1 counts as success; only then are the returned value stored and the
            // plot's temperature and delays updated. Otherwise the old delaytemp stays.
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr) == 1)
            {
                union.ival = Marshal.ReadInt32(globaldevicedata.mr.lParam);
                globaldevicedata.delaytemp = union.fval;
                bodeplot.temp(union.fval);
                bodeplot.SetAllDelays();
            }

		    // lParam works as a change stamp: when it matches the last tick the method returns
		    // early, so controls are reloaded only when it differs. The temperature poll above
		    // runs on every tick.
		    if (fingerprint == lParam)
		    {
			    return 0;
		    }
		    fingerprint = lParam;
		    for (int i = 0; i < xovercontrols.Length; i++)
		    {
			    xovercontrols[i].SetParameter(ref globaldevicedata.xoverarray[i].xoverex);
			    xovercontrols[i].SetMute(Convert.ToBoolean(globaldevicedata.mute[i]));
		    }

            return 0;
	    }

	    /// <summary>
	    /// Handles plot notifications for the current Channel. filterpoint 0 addresses the
	    /// high-pass title and frequency, 1 the low-pass; other values skip the inner switches.
	    /// Always returns 0.
	    /// </summary>
	    public int BodeplotNotify(Bodeplot.NotifyInfo ni)
	    {
		    switch(ni.ni)
		    {
		    case Bodeplot.NOFIFYINFO.HIGHLIGHT:
			    // Highlight on gives black text plus the channel label's current style; highlight
			    // off gives white text and BlackLabelStyle.
			    if (ni.b)
			    {
				    switch (ni.filterpoint)
				    {
				    case 0:
					    xovercontrols[Channel].hpfiltertitle.Foreground = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Black);
					    xovercontrols[Channel].hpfiltertitle.Style = xovercontrols[Channel].channellabel.Style;
					    break;
				    case 1:
					    xovercontrols[Channel].lpfiltertitle.Foreground = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Black);
					    xovercontrols[Channel].lpfiltertitle.Style = xovercontrols[Channel].channellabel.Style;
					    break;
				    }
			    }
			    else
			    {
				    switch (ni.filterpoint)
				    {
				    case 0:
					    xovercontrols[Channel].hpfiltertitle.Foreground = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White);
					    xovercontrols[Channel].hpfiltertitle.Style = (Style)FindResource("BlackLabelStyle");
					    break;
				    case 1:
					    xovercontrols[Channel].lpfiltertitle.Foreground = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White);
					    xovercontrols[Channel].lpfiltertitle.Style = (Style)FindResource("BlackLabelStyle");
					    break;
				    }
			    }
			    break;
		    // The frequency is read from the device data for the active bank and shown in the
		    // control; the bank is then recomputed and only that filter point recalculated.
		    case Bodeplot.NOFIFYINFO.FREQGAIN:
                switch (ni.filterpoint)
                {
                case 0:
                    xovercontrols[Channel].SetHpFreq(globaldevicedata.xoverarray[Channel].xoverex.xover.hipass.freq);
				    globaldevicedata.xoverarray[Channel].Parameter(bodeplot.GetSampleRate(), ref(globaldevicedata.xoverarray[Channel].xoverex));
				    bodeplot.CalculateFilter(DATATYPE.MXOVER, Channel, 0);
                    break;
                case 1:
                    xovercontrols[Channel].SetLpFreq(globaldevicedata.xoverarray[Channel].xoverex.xover.lopass.freq);
				    globaldevicedata.xoverarray[Channel].Parameter(bodeplot.GetSampleRate(), ref(globaldevicedata.xoverarray[Channel].xoverex));
				    bodeplot.CalculateFilter(DATATYPE.MXOVER, Channel, 1);
                    break;
                }

                // if either freq or gain changes, we need to recalculate both filters because the filters are combined in the filter database
			    bodeplot.CalculateFilter0(DATATYPE.MXOVER, Channel);
			    bodeplot.CalculateFilter00(DATATYPE.MXOVER, Channel);
			    // The device write comes last, after the plot line already shows the change.
			    bodeplot.UpdatePolyLine0(Channel);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.MXOVER, Channel, 0, ref(globaldevicedata.xoverarray[Channel].xoverex));
			    break;
		    }
		    
            return 0;
	    }
	
	    /// <summary>
	    /// The control's Tag holds its bank index as text. The event's block goes through the
	    /// bank's Parameter at the current sample rate, then the bank's stored block is written to
	    /// the device. On a return of 1 the control is reloaded and the bank recomputed again. The
	    /// plot is recalculated whatever the write returned.
	    /// </summary>
	    private void xover_Parameter(object sender, RoutedEventArgs e)
        {
		    XOverParameterEventArgs args = e as XOverParameterEventArgs;
		    XOverControl xover = sender as XOverControl;
		    int i = Int32.Parse(xover.Tag.ToString());
		    globaldevicedata.xoverarray[i].Parameter(bodeplot.GetSampleRate(), ref args.xover);
            if(DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.MXOVER, i, 0, ref globaldevicedata.xoverarray[i].xoverex) == 1)
            {
                xovercontrols[i].SetParameter(ref globaldevicedata.xoverarray[i].xoverex);
			    globaldevicedata.xoverarray[i].Parameter(bodeplot.GetSampleRate(), ref(globaldevicedata.xoverarray[i].xoverex));
            }

            // Parameter change on either filter necessitates recalculation of both filters because
            // the filters are combined in the filter database 

		    bodeplot.CalculateFilter(DATATYPE.MXOVER, i, 0);
		    bodeplot.CalculateFilter(DATATYPE.MXOVER, i, 1);
		    bodeplot.CalculateFilter0(DATATYPE.MXOVER, i);
		    bodeplot.CalculateFilter00(DATATYPE.MXOVER, i);
            bodeplot.UpdatePolyLine0(i);
	    }
	
	    /// <summary>
	    /// Mute is stored as 1 or 0 and written to the device. On success the control is set from
	    /// the stored value, where nonzero means muted. Only the plot line is redrawn; no filter is
	    /// recalculated.
	    /// </summary>
	    private void xover_MuteChanged(object sender, RoutedEventArgs e)
        {
		    XOverParameterEventArgs2 args = e as XOverParameterEventArgs2;
		    XOverControl xover = sender as XOverControl;
		    int i = Int32.Parse(xover.Tag.ToString());
		    globaldevicedata.mute[i] = Convert.ToInt32(args.mute);
		    if(DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.MUTE, i, 0, ref globaldevicedata.mute[i]) == 1)
		    {
			    bool bmute = !((globaldevicedata.mute[i]) == 0);
			    xover.SetMute(bmute);
		    }

		    bodeplot.UpdatePolyLine0(i);
	    }

	    /// <summary>
	    /// Only the trim field is written to the device, and on success the control shows the
	    /// stored trim. The combined curve is recalculated for both the MXOVER and FIRHEADER data
	    /// of that bank before redrawing.
	    /// </summary>
	    private void xover_TrimChanged(object sender, RoutedEventArgs e)
        {
		    XOverParameterEventArgs2 args = e as XOverParameterEventArgs2;
		    XOverControl xover = sender as XOverControl;
		    int i = Int32.Parse(xover.Tag.ToString());
		    globaldevicedata.xoverarray[i].xoverex.trim = args.trim;
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.TRIM, i, 0, ref globaldevicedata.xoverarray[i].xoverex.trim) == 1)
            {
                xover.SetTrim(globaldevicedata.xoverarray[i].xoverex.trim);
            }
		    bodeplot.CalculateFilter0(DATATYPE.MXOVER, i);
		    bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, i);
		    bodeplot.UpdatePolyLine0(i);
	    }


        /// <summary>
        /// Show50db is the inverse of the 25 dB radio button, so 50 dB is on whenever 25 dB is not
        /// checked.
        /// </summary>
        void db_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.Show50db = !rb25db.IsChecked.Value;
        }


        void magnitudebtn_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowMagnitude = magnitudebtn.IsChecked.Value;
        }

        /// <summary>
        /// Setting Channel also makes it the plot's active channel, which BodeplotNotify and the
        /// visibility handler rely on.
        /// </summary>
        public int Channel
        {
            get
            {
                return channel;
            }
            set
            {
                channel = value;
                BringXOverBankToForeground(value);
            }

        }
	
        void channel_Click(object sender, RoutedEventArgs e)
        {
            RadioButton rb = sender as RadioButton;
            // Channel radio buttons carry their bank index in Tag, and Int32.Parse throws if that
            // Tag is not numeric.
            int iline = Int32.Parse(rb.Tag.ToString());

            Channel = iline;
        }

        public void BringXOverBankToForeground(int c)
	    {
		    bodeplot.ActiveChannel = c;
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
            // The format name must match the one copyxoverbank_Click writes.
            e.CanExecute = Clipboard.ContainsData("XOVEREX") ? true : false;
        }

        public void PasteXOverFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }


        void pastexoverbank_Click(object sender, RoutedEventArgs e)
	    {
		    // find what graphics item was clicked
		    MenuItem mi = sender as MenuItem;

		    int iline = Int32.Parse(mi.Tag.ToString());
		    // Reads Marshal.SizeOf bytes from the clipboard stream, copies them to unmanaged
		    // memory and marshals them back into a struct, so the layout must match what the copy
		    // handler stored.
		    MemoryStream stream = (MemoryStream)Clipboard.GetData("XOVEREX");
            XOVEREXPARAMETER xp = new XOVEREXPARAMETER();
            int size = Marshal.SizeOf(xp);
            byte[] array = new byte[size];
            stream.Read(array, 0, size);
            IntPtr p = Marshal.AllocHGlobal(size);
            Marshal.Copy(array, 0, p, size);
            xp = (XOVEREXPARAMETER)Marshal.PtrToStructure(p, typeof(XOVEREXPARAMETER));
            Marshal.FreeHGlobal(p);

		    // The pasted block replaces the bank named by the menu Tag. It is recomputed, written
		    // to the device, and recomputed again if the write returns 1.
		    globaldevicedata.xoverarray[iline].xoverex = xp;

		    globaldevicedata.xoverarray[iline].Parameter(bodeplot.GetSampleRate(), ref(globaldevicedata.xoverarray[iline].xoverex));
            if(DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.MXOVER, iline, 0, ref globaldevicedata.xoverarray[iline].xoverex) == 1)
            {
                globaldevicedata.xoverarray[iline].Parameter(bodeplot.GetSampleRate(), ref(globaldevicedata.xoverarray[iline].xoverex));
            }
		    // The bank is written to row iline of the device data, and the control refreshed here
		    // is the one for that same bank.
		    xovercontrols[iline].SetParameter(ref(globaldevicedata.xoverarray[iline].xoverex));

		    // As in Init, both filter points and then the combined curves are recalculated before
		    // the line is redrawn.
		    bodeplot.CalculateFilter(DATATYPE.MXOVER, iline, 0);
		    bodeplot.CalculateFilter(DATATYPE.MXOVER, iline, 1);
		    bodeplot.CalculateFilter0(DATATYPE.MXOVER, iline);
		    bodeplot.CalculateFilter00(DATATYPE.MXOVER, iline);
            bodeplot.UpdatePolyLine0(iline);
	    }

        /// <summary>
        /// Turns the bank's XOVEREXPARAMETER into raw bytes by marshalling it into unmanaged memory
        /// and copying those bytes into a MemoryStream. The stream is placed on the clipboard under
        /// "XOVEREX", and the unmanaged buffer is freed afterwards.
        /// </summary>
        void copyxoverbank_Click(object sender, RoutedEventArgs e)
	    {
		    // find what graphics item was clicked
		    MenuItem mi = sender as MenuItem;

		    int iline = Int32.Parse(mi.Tag.ToString());
		    XOVEREXPARAMETER xp = new XOVEREXPARAMETER();
		    xp = globaldevicedata.xoverarray[iline].xoverex;

		    // lay the data out as we want it to be pasted out - in our case XP
		    int size = Marshal.SizeOf(xp);
            byte[] array = new byte[size];
            MemoryStream stream = new MemoryStream(size);
            IntPtr p = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(xp, p, true);
            Marshal.Copy(p, array, 0, size);
            stream.Write(array, 0, size);
            Clipboard.SetData("XOVEREX", stream);
            Marshal.FreeHGlobal(p);
	    }

        /// <summary>
        /// Shows or hides the shared plot along with this page, returning early until the plot is
        /// assigned. On show it reloads every control from device data, switches the plot to
        /// crossover format and the current Channel, and syncs the buttons to the plot's flags. On
        /// hide it collapses the plot and its delay options.
        /// </summary>
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (bodeplot == null)
            {
                return;
            }
            if ((bool)e.NewValue == true)
            {
                bodeplot.Visibility = Visibility.Visible;

                for (int i = 0; i < xovercontrols.Length; i++)
                {
                    xovercontrols[i].SetParameter(ref globaldevicedata.xoverarray[i].xoverex);
                    xovercontrols[i].SetMute(!((globaldevicedata.mute[i]) == 0));
                }
                // make global settings here 
                bodeplot.Format = DATATYPE.MXOVER;
                bodeplot.ActiveChannel = this.Channel;
                // Each radio pair is set to opposite states from a single flag, matching how
                // db_Click reads rb25db.
                rb25db.IsChecked = !bodeplot.Show50db;
                rb50db.IsChecked = bodeplot.Show50db;
                magnitudebtn.IsChecked = bodeplot.ShowMagnitude;
                phasebtn.IsChecked = !bodeplot.ShowMagnitude;
                resultbtn.IsChecked = bodeplot.ShowResult;
                sumbtn.IsChecked = bodeplot.ShowSum;
                includespeakerbtn.IsChecked = bodeplot.ShowSpeaker;
                includedelaybtn.IsChecked = bodeplot.ShowDelay;
                bodeplot.delayoptions.Visibility = Visibility.Visible;
                bodeplot.SetTempValue();
                bodeplot.SetAllDelays();
            }
            else
            {
                bodeplot.Visibility = Visibility.Collapsed;
                bodeplot.delayoptions.Visibility = Visibility.Collapsed;
            }
        }
    }
}
