/*
 * Acts as a COM-visible bridge through which a native host creates one WPF Main window, sizes it
 * inside its own window and pushes device values into it. SetHostinfo must run first with a
 * nonzero handle, because it creates m_window, which every other method uses without a null check.
 * SetNrOfChannels then sets the channel count and initializes the sub-windows, SetDialog can trim
 * the tab set, and SetWindowSize parents, places and shows the window. After that, the Set*Data
 * methods take a command, a channel c and sometimes a band index idx. Each stores the value in the
 * shared globaldevicedata or passes it on, then refreshes the editor windows and the per-channel
 * mini views in signalflowwindow that exist.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Xml.Serialization;
using System.Runtime.InteropServices;

namespace SolreNor
{ 
/// <summary>
/// Exposing the class to COM is what lets the native host create it and call the ISolreNor methods.
/// </summary>
[ComVisible(true)]
public class TGXRemoteAmpUIUIInterface : ISolreNor
{
	/// <summary>
	/// Null until the first SetHostinfo with a nonzero handle, and replaced by a new window on each
	/// later one.
	/// </summary>
	Main m_window;
	
	[DllImport("TGXRemoteAmpsUI" ,CallingConvention = CallingConvention.Cdecl)] 
	static extern bool fnPtrCommand(long h , DSPControllerUI.CMD cmd, int c, int idx, int val);
	[DllImport("TGXRemoteAmpsUI" ,CallingConvention = CallingConvention.Cdecl)] 
	static extern void fnUnLoad(IntPtr hWnd);
	
	/// <summary>
	/// Both fill MRECT in screen coordinates (window rect) or client coordinates (client rect).
	/// SetWindowSize uses them to measure the owner's frame.
	/// </summary>
	[DllImport("user32.dll")] public static extern bool GetClientRect (IntPtr hWnd, out MRECT lpRect);
	[DllImport("user32.dll")] public static extern bool GetWindowRect (IntPtr hWnd, out MRECT lpRect);
	
	/// <summary>
	/// Field order and int size match the Win32 RECT layout, so the struct can be passed straight
	/// to the user32 calls above.
	/// </summary>
	public struct MRECT { public int Left; public int Top; public int Right; public int Bottom; }
	
	/// <summary>
	/// hwnd is the host window's handle passed as an int. Returns the HWND of the WPF window after
	/// showing it.
	/// </summary>
	public IntPtr SetWindowSize(int hwnd)
	{
	    // Making the host window the owner keeps this window above it in z-order and hides it
	    // along with the owner when the owner is minimized.
	    var windowInteropHelper = new WindowInteropHelper(m_window) { Owner = new IntPtr(hwnd) };
		m_window.ShowInTaskbar = false;
		
		m_window.SetupScaling();
		
		m_window.Left = (double)m_window.rcHostrect.Left;
		m_window.Top = (double)m_window.rcHostrect.Top;
		// rcHostrect is given as edges, so size is the edge difference; for example Left 100 and
		// Right 900 give a width of 800.
		int width = m_window.rcHostrect.Right-m_window.rcHostrect.Left;
		int height = m_window.rcHostrect.Bottom-m_window.rcHostrect.Top;
		// A zero or negative size means no usable host rectangle, so the size is derived from the
		// grid instead.
		if((width>0)&&(height>0))
		{
			m_window.Width = width;
			m_window.Height = height;
		}
		else
		{
		MRECT rcW;  GetWindowRect(windowInteropHelper.Owner, out rcW);
        MRECT rcC;  GetClientRect(windowInteropHelper.Owner, out rcC);
		// The frame size is measured on the owner window. Window width minus client width is the
		// border, since client rects start at 0. For example, a window 816 wide with an 800 wide
		// client adds 16 to maingrid.Width.
		m_window.Width = m_window.maingrid.Width + (rcW.Right - rcW.Left - rcC.Right);
		m_window.Height = m_window.maingrid.Height + (rcW.Bottom - rcW.Top - rcC.Bottom);
		}
		m_window.Show();

		return windowInteropHelper.Handle;
	}

	//Dialog: 1 shows the Partner Dialog, otherwise the Master Dialog
	public IntPtr SetDialog(Int64 dialog)
	{
		// Tabs are removed from the highest index down. Removing index 0 first would shift the
		// later tabs, so 4 and 3 would then point at different items.
		if(dialog==1)
		{
			m_window.tabcontrol.Items.RemoveAt(4);	//InputRouting
			m_window.tabcontrol.Items.RemoveAt(3);	//Load
			m_window.tabcontrol.Items.RemoveAt(0);	//Supervision
		}
		// Returns IntPtr.Zero whatever dialog is chosen.
		return IntPtr.Zero; 
	}
		
	public IntPtr SetNrOfChannels(int nrofchannels, bool tgx)
	{
        // The new values are written to the shared device data before any sub-window is told about
        // them. Initialize runs only after all seventeen setNrOfChannels calls.
        m_window.globaldevicedata.tgx = tgx;
		m_window.globaldevicedata.nrofchannels = nrofchannels;

		m_window.mastereqwindow.setNrOfChannels();
		m_window.linearrayeqwindow.setNrOfChannels();
		m_window.channeleqwindow.setNrOfChannels();	
		m_window.xoverwindow.setNrOfChannels();
		m_window.firwindow.setNrOfChannels();
		m_window.dynamicswindow.setNrOfChannels();
		m_window.configurationwindow.setNrOfChannels();
		m_window.omneowindow.setNrOfChannels();
		m_window.masterdelaywindow.setNrOfChannels();
		m_window.outputdelaywindow.setNrOfChannels();
		m_window.linearraydelaywindow.setNrOfChannels();
		m_window.supervisionwindow.setNrOfChannels();
		m_window.speakerwindow.setNrOfChannels();
		m_window.loadwindow.setNrOfChannels();
		m_window.signalflowwindow.setNrOfChannels();
		m_window.inputroutingwindow.setNrOfChannels();
		m_window.bodeplot.setNrOfChannels();

		m_window.Initialize();
		return IntPtr.Zero; 
	}
	
	public IntPtr SetHostinfo(Int64 hostinfo, String o)
	{
		// A full collection is forced before any old window is closed and a new one built.
		GC.Collect();
		GC.WaitForFullGCComplete();

		// A zero hostinfo changes nothing: any existing window stays and IntPtr.Zero is returned.
		if(hostinfo!=0)
		{
			if(m_window != null)
			{
				// Only one window is kept. The previous one is closed before the reference is
				// replaced.
				m_window.Close();
			}
			m_window = new Main();
			// Handle and object name are set before LoadSettings, so they are already in the
			// device data while settings load.
			m_window.globaldevicedata.hdev = hostinfo;
			m_window.globaldevicedata.objectname = o;
			m_window.LoadSettings();
			
			var windowInteropHelper = new WindowInteropHelper(m_window);

			// EnsureHandle creates the HWND without showing the window. Showing happens later in
			// SetWindowSize.
			return windowInteropHelper.EnsureHandle();
			
		}
		
		return IntPtr.Zero;
	}

	public int OnTimer(int wParam, int lParam) { return 0; }
	
	public int UpdatePlot(int ch)
	{
		// Redraws the plot curve for channel ch. Always returns 0.
		m_window.bodeplot.UpdatePolyLine0(ch);
		return 0;
	}

	/// <summary>
	/// Handles integer commands. c indexes the per-channel arrays, and any command not listed falls
	/// through and returns 0.
	/// </summary>
	public int SetIntData(DSPControllerUI.CMD cmd, int c, int idx, int val)
	{
		switch(cmd)
		{
		case DSPControllerUI.CMD.FIRBYPASS:
			// The bypass state is stored first so that the FIR window and the mini FIR view redraw
			// from the new value.
			m_window.globaldevicedata.firbypass[c] = val;
			m_window.firwindow.FilterUpdated(c);
			if(m_window.signalflowwindow.minifir[c] != null)
			{
				m_window.signalflowwindow.minifir[c].FilterUpdated(c);
			}
			break;
		case DSPControllerUI.CMD.MUTE:
			// Mute also triggers a FIR window refresh, and the mini view gets the raw value.
			m_window.globaldevicedata.mute[c] = val;
			m_window.firwindow.FilterUpdated(c);
			if(m_window.signalflowwindow.minimisc[c] != null)
			{
				m_window.signalflowwindow.minimisc[c].SetMute(val);
			}
			break;
		case DSPControllerUI.CMD.CONFIGLEDS:
			// Only element 0 of the channel's LED array is written, and the value is cut to a
			// byte; for example, 300 becomes 44.
			m_window.globaldevicedata.configled[c][0] = (byte)val;
			if(m_window.signalflowwindow.minimisc[c] != null)
			{
				m_window.signalflowwindow.minimisc[c].SetLeds();
			}
			break;
		case DSPControllerUI.CMD.DIRTYFLAG:
			// Any nonzero val counts as dirty; for example, 2 gives true.
			m_window.signalflowwindow.DirtyFlag( (val==0)?false:true );
			break;
		case DSPControllerUI.CMD.ARRAYPOLARITY:
			// Stored polarity is read back by both the mini line array delay view and the line
			// array delay window.
			m_window.globaldevicedata.arraypolarity[c] = val;
			// As in the other cases, minilinearraydelay[c] is null-checked here, since it may not
			// exist yet.
			if(m_window.signalflowwindow.minilinearraydelay[c] != null)
			{
				m_window.signalflowwindow.minilinearraydelay[c].UpdateLeds();
			}
			m_window.linearraydelaywindow.UpdatePolarity(c);
			break;

		case DSPControllerUI.CMD.LEVEL:
			// LEVEL arrives as a float through SetFloatData, so the integer form is ignored.
			break;
		}
		return 0;
	}

	/// <summary>
	/// Handles float commands in the same way: store per channel, then refresh the views for c.
	/// </summary>
	public int SetFloatData(DSPControllerUI.CMD cmd, int c, int idx, float val)
	{
		switch(cmd)
		{
		case DSPControllerUI.CMD.DELAYTEMP:
			// Delay temperature is device-wide: c is not used and the same value goes to all three
			// delay windows.
			m_window.masterdelaywindow.SetTempValue(val);
			m_window.linearraydelaywindow.SetTempValue(val);
			m_window.outputdelaywindow.SetTempValue(val);
			break;

		case DSPControllerUI.CMD.LEVEL:
			m_window.globaldevicedata.level[c] = val;
			if(m_window.signalflowwindow.minimisc[c] != null)
			{
				m_window.signalflowwindow.minimisc[c].SetLevel(val);
			}
			break;

		case DSPControllerUI.CMD.TRIM:
			// Trim lives inside the channel's crossover extension, so a later XOVEREX command
			// replaces it.
			m_window.globaldevicedata.xoverarray[c].xoverex.trim = val;
			m_window.firwindow.FilterUpdated(c);
			break;

		case DSPControllerUI.CMD.ARRAYTRIM:
			m_window.globaldevicedata.arraytrim[c] = val;
			// minilinearraydelay[c] may not exist yet, so it is null-checked.
			if(m_window.signalflowwindow.minilinearraydelay[c] != null)
			{
				m_window.signalflowwindow.minilinearraydelay[c].UpdateLeds();
			}
			m_window.linearraydelaywindow.UpdateTrim(c);
			break;

		case DSPControllerUI.CMD.SWEEPCONFIGLEVEL:
			// The three sweep settings go straight to the load window per channel and are not kept
			// in the device data here.
			m_window.loadwindow.setSweepconfigLevel(c, val);
			break;

		case DSPControllerUI.CMD.SWEEPCONFIGSTARTFREQ:
			m_window.loadwindow.setSweepconfigStartfreq(c, val);
			break;

		case DSPControllerUI.CMD.SWEEPCONFIGSTOPFREQ:
			m_window.loadwindow.setSweepconfigStopfreq(c, val);
			break;

		}
		return 0;
	}
	/// <summary>
	/// Handles string commands. Values for names, labels and titles go to their windows and are not
	/// stored in the device data.
	/// </summary>
	public int SetStringData(DSPControllerUI.CMD cmd, int c, int idx, String val)
	{
		switch(cmd)
		{
		case DSPControllerUI.CMD.DESCRIPTION:
			// A description is only shown in the mini view. If that view does not exist for c, the
			// text is dropped.
			if(m_window.signalflowwindow.minimisc[c] != null)
			{
				m_window.signalflowwindow.minimisc[c].SetDescription(val);
			}
			break;
		case DSPControllerUI.CMD.SPEAKER:
			// Speaker names are the one string value stored per channel before the speaker window
			// shows them.
			m_window.globaldevicedata.speaker[c] = val;
			m_window.speakerwindow.SetSpeaker(c, val);
			break;
		case DSPControllerUI.CMD.PRESETTITLE:
			// Preset title is device-wide, so c is not used.
			m_window.signalflowwindow.SetPresetTitle(val);
			break;
		
		case DSPControllerUI.CMD.DEVICENAME:
			m_window.configurationwindow.SetDevicename(val);
			break;
		
		case DSPControllerUI.CMD.CHANNELNAME:
			m_window.configurationwindow.SetChannelname(c,val);
			break;

		case DSPControllerUI.CMD.CHANNELLABEL:
			m_window.configurationwindow.SetChannellabel(c,val);
			break;
		}
		return 0;
	}
	public int SetBoolData(DSPControllerUI.CMD cmd, int c, int idx, bool b)
	{
		return 0;
	}
	
	/// <summary>
	/// The ptr argument must point to native memory laid out like the struct chosen by cmd. It is
	/// copied with PtrToStructure, so the host keeps ownership of that memory. Always returns
	/// 0.
	/// </summary>
	public int SetPtrData(DSPControllerUI.CMD cmd, int c, int idx, IntPtr ptr)
	{
		// Each case copies the native struct into a managed value, stores many of them in
		// globaldevicedata, then refreshes the views that depend on it.
		switch(cmd)
		{
			case DSPControllerUI.CMD.CONFIGURATION:
			{
				// config is passed by ref to both windows before it is stored, so any change they
				// make through ref also ends up in the stored copy.
				DSPControllerUI.MCONFIGURATIONDLGDATA config = (DSPControllerUI.MCONFIGURATIONDLGDATA)Marshal.PtrToStructure(ptr,typeof(DSPControllerUI.MCONFIGURATIONDLGDATA));

				m_window.configurationwindow.SetParameter(ref config);
				m_window.supervisionwindow.SetConfigurationParameter(ref config);
				//EngineStatus
				m_window.backendalive.IsChecked = ((config.ds& 1)==0)?false:true;//Backend alive = config.ds[0]
				m_window.devicedetected.IsChecked = ((config.ds& 2)==0)?false:true;//Device detected = config.ds[1]
				m_window.deviceonline.IsChecked = ((config.ds& 4)==0)?false:true;//Device online = config.ds[2]
				m_window.signalflowwindow.DirtyFlag( ((config.ds& 16)==0)?false:true );//Dirty flag = config.ds[4]

				m_window.globaldevicedata.configuration = config;
				break;
			}

		case DSPControllerUI.CMD.SUPERMETER_READING:
			// One device-wide meter reading feeds the configuration, supervision, load, dynamics
			// and signal flow views in turn.
			m_window.globaldevicedata.supermeter_reading = (DSPControllerUI.MSUPERMETER_READING)Marshal.PtrToStructure(ptr,typeof(DSPControllerUI.MSUPERMETER_READING));
			m_window.configurationwindow.SetSupermeterParameter();
			m_window.supervisionwindow.SetSupermeterParameter();
			m_window.loadwindow.SetLoadMinMax();
			m_window.loadwindow.SetLoadData();
			m_window.dynamicswindow.SetRealTimeData();
			m_window.signalflowwindow.SetStateFlags();
			break;

			case DSPControllerUI.CMD.ASYMMETRICEQ:		
			{
				// idx selects the filter band i within channel c of the two-dimensional EQ arrays.
				int i = idx;

				//Parameter
				m_window.globaldevicedata.asymmetriceqarray[c,i].eq = (DSP.ASYMMETRICEQPARAMETER)Marshal.PtrToStructure(ptr,typeof(DSP.ASYMMETRICEQPARAMETER));
				// eqfilterbank is shared by the master, channel and line array EQ editors. Each EQ
				// case updates its controls only when its own editor is visible and showing
				// channel c, so the bank never shows another editor's band.
				if(m_window.mastereqwindow.IsVisible)
				{
					if(m_window.mastereqwindow.Channel == c)
					{
						// The array element is passed by ref, so SetParameter works directly on
						// the stored band in globaldevicedata.
						m_window.eqfilterbank.asymmetriceqcontrols[i].SetParameter(ref m_window.globaldevicedata.asymmetriceqarray[c,i].eq);
					}
				}
				// The editor is told about the change even when hidden or on another channel.
				m_window.mastereqwindow.AsymmetricFilterUpdated(c,i);

				if(m_window.signalflowwindow.minimastereq[c] != null)
				{
					m_window.signalflowwindow.minimastereq[c].AsymmetricFilterUpdated(i);
				}
				break;
			}
			
			case DSPControllerUI.CMD.MASTEREQ:		
			{
				int i = idx;

				//Parameter
				m_window.globaldevicedata.mastereqarray[c,i].eq = (DSP.EQPARAMETER)Marshal.PtrToStructure(ptr,typeof(DSP.EQPARAMETER));
				if(m_window.mastereqwindow.IsVisible)
				{
					if(m_window.mastereqwindow.Channel == c)
					{
						m_window.eqfilterbank.eqcontrols[i].SetParameter(ref m_window.globaldevicedata.mastereqarray[c,i].eq);
					}
				}
				m_window.mastereqwindow.FilterUpdated(c,i);

				if(m_window.signalflowwindow.minimastereq[c] != null)
				{
					m_window.signalflowwindow.minimastereq[c].FilterUpdated(i);
				}
				break;
			}
			
			case DSPControllerUI.CMD.CHANNELEQ:		
			{
				int i = idx;

				//Parameter
				m_window.globaldevicedata.channeleqarray[c,i].eq = (DSP.EQPARAMETER)Marshal.PtrToStructure(ptr,typeof(DSP.EQPARAMETER));
				if(m_window.channeleqwindow.IsVisible)
				{
					if(m_window.channeleqwindow.Channel == c)
					{
						m_window.eqfilterbank.eqcontrols[i].SetParameter(ref m_window.globaldevicedata.channeleqarray[c,i].eq);
					}
				}
				m_window.channeleqwindow.FilterUpdated(c,i);

				if(m_window.signalflowwindow.minichanneleq[c] != null)
				{
					m_window.signalflowwindow.minichanneleq[c].FilterUpdated(i);
				}
				break;
			}

			case DSPControllerUI.CMD.LINEARRAYEQ :
			{
				int i = idx;

				//Parameter
				m_window.globaldevicedata.linearrayeqarray[c,i].eq = (DSP.EQPARAMETER)Marshal.PtrToStructure(ptr,typeof(DSP.EQPARAMETER));
				if(m_window.linearrayeqwindow.IsVisible)
				{
					if(m_window.linearrayeqwindow.Channel == c)
					{
						m_window.eqfilterbank.eqcontrols[i].SetParameter(ref m_window.globaldevicedata.linearrayeqarray[c,i].eq);
					}
				}
				m_window.linearrayeqwindow.FilterUpdated(c,i);

				if(m_window.signalflowwindow.minilinearrayeq[c] != null)
				{
					m_window.signalflowwindow.minilinearrayeq[c].FilterUpdated(i);
				}
				break;
			}
			
		case DSPControllerUI.CMD.MASTERDELAY :
			// Master delay is stored per channel and shown in the master delay window and its mini
			// view.
			m_window.globaldevicedata.masterdelay[c] = (DSP.MDELAY)Marshal.PtrToStructure(ptr,typeof(DSP.MDELAY));
			m_window.masterdelaywindow.SetDelay(c);
			if(m_window.signalflowwindow.minimasterdelay[c] != null)
			{
				m_window.signalflowwindow.minimasterdelay[c].SetDelay(c);
			}
			break;
			
		case DSPControllerUI.CMD.CHANNELDELAY:
			// The channel delay is stored inside the crossover extension but shown through the
			// output delay window and mini view, the same views OUTPUTDELAY refreshes.
			m_window.globaldevicedata.xoverarray[c].xoverex.delay = (DSP.MDELAY)Marshal.PtrToStructure(ptr,typeof(DSP.MDELAY));
			m_window.outputdelaywindow.SetDelay(c);
			if(m_window.signalflowwindow.minioutputdelay[c] != null)
			{
				m_window.signalflowwindow.minioutputdelay[c].SetDelay(c);
			}
			break;

		case DSPControllerUI.CMD.LINEARRAYDELAY:
			m_window.globaldevicedata.linearraydelay[c] = (DSP.MDELAY)Marshal.PtrToStructure(ptr,typeof(DSP.MDELAY));
			m_window.linearraydelaywindow.SetDelay(c);
			if(m_window.signalflowwindow.minilinearraydelay[c] != null)
			{
				m_window.signalflowwindow.minilinearraydelay[c].SetDelay(c);
			}
			break;

		case DSPControllerUI.CMD.OUTPUTDELAY:
			// Output delay has its own per-channel array, separate from the crossover delay above.
			m_window.globaldevicedata.outputdelay[c] = (DSP.MDELAY)Marshal.PtrToStructure(ptr,typeof(DSP.MDELAY));
			m_window.outputdelaywindow.SetDelay(c);
			if(m_window.signalflowwindow.minioutputdelay[c] != null)
			{
				m_window.signalflowwindow.minioutputdelay[c].SetDelay(c);
			}
			break;

		case DSPControllerUI.CMD.XOVEREX :
			// The whole crossover extension is replaced, including the trim and delay that TRIM
			// and CHANNELDELAY write into it, so whichever arrives last wins.
			m_window.globaldevicedata.xoverarray[c].xoverex = (DSP.XOVEREXPARAMETER)Marshal.PtrToStructure(ptr,typeof(DSP.XOVEREXPARAMETER));
			m_window.xoverwindow.FilterUpdated(c);
			if(m_window.signalflowwindow.minixover[c] != null)
			{
				m_window.signalflowwindow.minixover[c].FilterUpdated();
			}
			break;
			
		case DSPControllerUI.CMD.FIRHEADER :
			{
				int x = Marshal.SizeOf(typeof(DSP.FIRHEADER));
				int y = Marshal.SizeOf(typeof(DSP.MFIRPARAMETER));
				// Only the header part of the channel's FIR parameters is replaced; the rest stays
				// as it was.
				m_window.globaldevicedata.firparameter[c].header = (DSP.FIRHEADER)Marshal.PtrToStructure(ptr,typeof(DSP.FIRHEADER));
				m_window.firwindow.FilterUpdated(c);
				if(m_window.signalflowwindow.minifir[c] != null)
				{
					m_window.signalflowwindow.minifir[c].FilterUpdated(c);
				}
				break;
			}

		case DSPControllerUI.CMD.SPEAKERPROTECTION :
			// Thermal limiter and limiter are separate fields of the channel's dynamics entry,
			// each with its own refresh call.
			m_window.globaldevicedata.dynamicsarray[c].thermolimiter = (DSP.MTHERMOLIMITER)Marshal.PtrToStructure(ptr,typeof(DSP.MTHERMOLIMITER));
			m_window.dynamicswindow.SetThermoLimiter(c);
			if(m_window.signalflowwindow.minidynamics[c] != null)
			{
				m_window.signalflowwindow.minidynamics[c].SetThermoLimiter();
			}
			break;
		case DSPControllerUI.CMD.LIMITER :
			m_window.globaldevicedata.dynamicsarray[c].limiter = (DSP.MLIMITER)Marshal.PtrToStructure(ptr,typeof(DSP.MLIMITER));
			m_window.dynamicswindow.SetDynamics(c);
			if(m_window.signalflowwindow.minidynamics[c] != null)
			{
				m_window.signalflowwindow.minidynamics[c].SetDynamics();
			}
			break;
			
		case DSPControllerUI.CMD.ROUTING:
			// Routing is only stored; no view is refreshed here.
			m_window.globaldevicedata.routing[c] = (DSP.MROUTING)Marshal.PtrToStructure(ptr,typeof(DSP.MROUTING));
			break;
		case DSPControllerUI.CMD.TESTGEN:
			{
				DSPControllerUI.MTESTGENDLGDATA testgen = (DSPControllerUI.MTESTGENDLGDATA)Marshal.PtrToStructure(ptr,typeof(DSPControllerUI.MTESTGENDLGDATA));
				break;
			}
		case DSPControllerUI.CMD.SWEEPRESULT:
			{
				int x = Marshal.SizeOf(typeof(DSPControllerUI.MMEASUREDSWEEP));
				// The measured sweep is stored per channel before the load window draws it.
				m_window.globaldevicedata.measuredsweep[c] = (DSPControllerUI.MMEASUREDSWEEP)Marshal.PtrToStructure(ptr,typeof(DSPControllerUI.MMEASUREDSWEEP));
				m_window.loadwindow.SetSweepResult(c);
				break;
			}
		case DSPControllerUI.CMD.REFSWEEPREQUEST:
			{
				int xref = Marshal.SizeOf(typeof(DSPControllerUI.MREFERENCESWEEP));
				// The reference sweep likewise goes into its own per-channel array before the load
				// window shows it.
				m_window.globaldevicedata.referencesweep[c] = (DSPControllerUI.MREFERENCESWEEP)Marshal.PtrToStructure(ptr,typeof(DSPControllerUI.MREFERENCESWEEP));
				m_window.loadwindow.SetRefSweepResult(c);
				break;
			}
		case DSPControllerUI.CMD.DEVICESETTING:
			// Device settings are device-wide and are stored first, because the configuration,
			// load, signal flow, supervision and dynamics refresh calls that follow come after it.
			m_window.globaldevicedata.devicesetting = (DSPControllerUI.MDEVICESETTING)Marshal.PtrToStructure(ptr,typeof(DSPControllerUI.MDEVICESETTING));
			//Device Settings
			m_window.configurationwindow.SetDeviceSettingsParameter();
			m_window.loadwindow.SetLoadRange();
			//Device Settings Load Preset
			m_window.signalflowwindow.SetLoadedPreset("");
			//Device Settings Export
			m_window.signalflowwindow.SetDeviceSettingsParameter();
			//Device Settings Supervision Max Output
			m_window.supervisionwindow.SetSupervisionParameter();
			m_window.supervisionwindow.SetTestgenParameter();
			//Device Settings DynamicsWindow
			m_window.dynamicswindow.SetAmpGain();
			break;
		case DSPControllerUI.CMD.SELECTION:
			// Selection is kept per channel and shown in the signal flow window.
			m_window.globaldevicedata.selection[c] = (DSPControllerUI.MSELECTION)Marshal.PtrToStructure(ptr,typeof(DSPControllerUI.MSELECTION));
			m_window.signalflowwindow.SetSelectionParameter(c);
			break;

		case DSPControllerUI.CMD.SUPERVISION:
			{
				int x = Marshal.SizeOf(typeof(DSPControllerUI.MSUPERVISIONDLGDATA));
				// Supervision data is device-wide; it refreshes the supervision meters and the
				// load window's online state.
				m_window.globaldevicedata.supervision = (DSPControllerUI.MSUPERVISIONDLGDATA)Marshal.PtrToStructure(ptr,typeof(DSPControllerUI.MSUPERVISIONDLGDATA));
				m_window.supervisionwindow.SetSupermeterParameter();
				m_window.loadwindow.SetOnline();
				break;
			}


		case DSPControllerUI.CMD.CLOCKSTATUS :
			// Clock status and device status are device-wide and are shown in the network window.
			m_window.globaldevicedata.clockstatus = (DSPControllerUI.MDANTE_DEVICE_CLOCK_STATUS)Marshal.PtrToStructure(ptr,typeof(DSPControllerUI.MDANTE_DEVICE_CLOCK_STATUS));
			m_window.omneowindow.SetClockStatus();
			break;

		case DSPControllerUI.CMD.DEVICESTATUS:
			m_window.globaldevicedata.devicestatus = (DSPControllerUI.MDANTE_DEVICE_STATUS)Marshal.PtrToStructure(ptr,typeof(DSPControllerUI.MDANTE_DEVICE_STATUS));
			m_window.omneowindow.SetDeviceStatus();
			m_window.omneowindow.SetDeviceStatusFromNetworkview();
			break;

		case DSPControllerUI.CMD.DANTE_SUBSCRIPTION :
			// Subscriptions are stored per channel c and shown for that channel only.
			m_window.globaldevicedata.dantesubscription[c] = (DSPControllerUI.DANTESUBSCRIPTION)Marshal.PtrToStructure(ptr,typeof(DSPControllerUI.DANTESUBSCRIPTION));
			m_window.omneowindow.SetDanteSubscription(c);
			break;
			
		case DSPControllerUI.CMD.XOVERLINKAB:
			// ptr points to a single int here rather than a struct.
			m_window.globaldevicedata.xoverlinkAB = (int)Marshal.PtrToStructure(ptr,typeof(int));
			m_window.xoverwindow.SetXOverLinkData();
			break;
		case DSPControllerUI.CMD.BREAKIN:
			// The break-in value is only stored.
			m_window.globaldevicedata.breakin = (int)Marshal.PtrToStructure(ptr,typeof(int));
			break;
		case DSPControllerUI.CMD.INPUTSOURCE_DATA :

			DSPControllerUI.MINPUTSOURCE_DATA ipsrcdata;
			// Input source data is not kept in the device data. It goes straight to the routing
			// window, whose second argument is false here.
			ipsrcdata = (DSPControllerUI.MINPUTSOURCE_DATA)Marshal.PtrToStructure(ptr,typeof(DSPControllerUI.MINPUTSOURCE_DATA));
			m_window.inputroutingwindow.Update(ref ipsrcdata,false);
			//EngineStatus
			m_window.backendalive.IsChecked = ((ipsrcdata.ds& 1)==0)?false:true;//Backend alive = ds[0]
			m_window.devicedetected.IsChecked = ((ipsrcdata.ds& 2)==0)?false:true;//Device detected = ds[1]
			m_window.deviceonline.IsChecked = ((ipsrcdata.ds& 4)==0)?false:true;//Device online = ds[2]
			break;
		case DSPControllerUI.CMD.INPUTSOURCE_DATA_VU :
			DSPControllerUI.MINPUTSOURCE_DATA_VU ipsrcdata_vu = (DSPControllerUI.MINPUTSOURCE_DATA_VU)Marshal.PtrToStructure(ptr,typeof(DSPControllerUI.MINPUTSOURCE_DATA_VU));
			// Level meter values go only to the routing window.
			m_window.inputroutingwindow.UpdateVU(ref ipsrcdata_vu);
			break;

		case DSPControllerUI.CMD.GPIO_DATA :
			DSPControllerUI.MGPIO_DATA gpio;
			gpio = (DSPControllerUI.MGPIO_DATA)Marshal.PtrToStructure(ptr,typeof(DSPControllerUI.MGPIO_DATA));
			// The GPIO, state flag, warning mask and invert windows may be null. Their data is not
			// stored, so it is dropped while the window is absent.
			if(m_window.gpiowindow != null) {
				m_window.gpiowindow.Update( ref gpio );
			}
			break;
		case DSPControllerUI.CMD.GLOBALCHECK_DATA:
			DSPControllerUI.MGLOBALCHECK_DATA gck;
			gck = (DSPControllerUI.MGLOBALCHECK_DATA)Marshal.PtrToStructure(ptr,typeof(DSPControllerUI.MGLOBALCHECK_DATA));
			m_window.supervisionwindow.setGlobalCheck( ref gck );
			break;

		case DSPControllerUI.CMD.STATEFLAGS_DATA:
			DSPControllerUI.MSTATEFLAGS_DATA stf;
			stf = (DSPControllerUI.MSTATEFLAGS_DATA)Marshal.PtrToStructure(ptr,typeof(DSPControllerUI.MSTATEFLAGS_DATA));
			if(m_window.stateflagswindow != null) {
				m_window.stateflagswindow.Update( ref stf );
			}
			// State flags also always reach the supervision window, whether or not the state flags
			// window exists.
			m_window.supervisionwindow.setStateFlags( ref stf );
			break;
			
		case DSPControllerUI.CMD.WARNINGMASK:
			DSPControllerUI.MSTATEFLAGS_DATA wm;
			// The warning mask uses the same struct type as the state flags but goes only to its
			// own window.
			wm = (DSPControllerUI.MSTATEFLAGS_DATA)Marshal.PtrToStructure(ptr,typeof(DSPControllerUI.MSTATEFLAGS_DATA));
			if(m_window.warningmaskstateflagswindow != null) {
				m_window.warningmaskstateflagswindow.Update( ref wm );
			}
			break;
			
		case DSPControllerUI.CMD.STFLAGINVERT:
			DSPControllerUI.MINVERTFLAGS stfi;
			// Invert flags are likewise passed only to their window when it exists.
			stfi = (DSPControllerUI.MINVERTFLAGS)Marshal.PtrToStructure(ptr,typeof(DSPControllerUI.MINVERTFLAGS));
			if(m_window.stfinvertwindow != null) {
				m_window.stfinvertwindow.Update( ref stfi );
			}
			break;

		case DSPControllerUI.CMD.SIDECHAIN_LIMITER :
			DSP.MLIMITEREQ limeq = (DSP.MLIMITEREQ)Marshal.PtrToStructure(ptr,typeof(DSP.MLIMITEREQ));
			// Only the eq part of the sidechain data is copied; other fields of the stored
			// limitereq keep their values.
			m_window.globaldevicedata.dynamicsarray[c].limitereq.eq = limeq.eq;
			m_window.dynamicswindow.SetDynamics(c);
			if(m_window.signalflowwindow.minidynamics[c] != null)
			{
				m_window.signalflowwindow.minidynamics[c].SetDynamics();
			}
			break;
		}
		// Unknown commands fall through without effect, and the result is 0 in every case.
		return 0;
	}
}
} //End of namespace SolreNor
