/*
 * A COM-visible bridge through which a native host creates a WPF Main window, docks it under a
 * host window and pushes device state into it. SetHostinfo must run first, because every other
 * method dereferences m_window, which it creates. SetWindowSize then parents, sizes and shows the
 * window, and SetDialog can trim its tabs. The Set*Data methods are the inbound data path. Each
 * one writes the value into m_window.globaldevicedata where the command has a slot there, then
 * asks the affected editor windows and the signal-flow mini views to refresh. Unknown commands are
 * ignored, and every setter returns 0.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Interop;

namespace RCM28RemoteAmpsUINET
{
	[ComVisible(true)]
	public class RCM28RemoteAmpUIUIInterface : IRCM28RemoteAmpsUINET
	{
		[DllImport("RCM28RemoteAmpsUI", EntryPoint = "fnPtrCommand")]
		private static extern bool fnPtrCommand(long h, DSPControllerUI.CMD cmd, int c, int idx, int val);

		[DllImport("RCM28RemoteAmpsUI", EntryPoint = "fnUnLoad")]
		private static extern void fnUnLoad(IntPtr hWnd);

		/// <summary>
		/// For the client rectangle Left and Top are 0, so Right and Bottom are the client width
		/// and height; GetWindowRect gives the outer frame in screen coordinates.
		/// </summary>
		[DllImport("user32.dll")]
		public static extern bool GetClientRect(IntPtr hWnd, out MRECT lpRect);

		[DllImport("user32.dll")]
		public static extern bool GetWindowRect(IntPtr hWnd, out MRECT lpRect);

		/// <summary>
		/// The fields are four ints in the same order as a Win32 RECT, which is why both user32
		/// calls can fill this struct directly.
		/// </summary>
		public struct MRECT
		{
			public int Left;

			public int Top;

			public int Right;

			public int Bottom;
		}

		/// <summary>
		/// Null until SetHostinfo receives a nonzero hostinfo; each such call closes the previous
		/// window and replaces it.
		/// </summary>
		private Main m_window;

		/// <summary>
		/// The host passes its window handle as an int. The method returns the WPF window's own
		/// native handle, which exists once Show has run.
		/// </summary>
		public IntPtr SetWindowSize(int hwnd)
		{
			WindowInteropHelper windowInteropHelper = new WindowInteropHelper(m_window);
			// Making the host window the owner keeps this window above it and minimizes it along
			// with it; ShowInTaskbar false keeps a second taskbar entry from appearing.
			windowInteropHelper.Owner = (IntPtr)hwnd;
			m_window.ShowInTaskbar = false;
			m_window.SetupScaling();
			m_window.Left = m_window.rcHostrect.Left;
			m_window.Top = m_window.rcHostrect.Top;
			// Example: rcHostrect Left 10 and Right 810 gives a width of 800.
			int width = m_window.rcHostrect.Right - m_window.rcHostrect.Left;
			int height = m_window.rcHostrect.Bottom - m_window.rcHostrect.Top;
			// An empty or inverted host rectangle gives a zero or negative extent, and the window
			// is then sized from the grid instead.
			if (width > 0 && height > 0)
			{
				m_window.Width = width;
				m_window.Height = height;
			}
			else
			{
				GetWindowRect(windowInteropHelper.Owner, out var windowRect);
				GetClientRect(windowInteropHelper.Owner, out var clientRect);
				// The frame size is the outer width minus the client width. Example: a window rect
				// 816 wide with client Right 800 adds 16 to maingrid.Width.
				m_window.Width = m_window.maingrid.Width + (double)(windowRect.Right - windowRect.Left - clientRect.Right);
				m_window.Height = m_window.maingrid.Height + (double)(windowRect.Bottom - windowRect.Top - clientRect.Bottom);
			}
			m_window.Show();
			return windowInteropHelper.Handle;
		}

		/// <summary>
		/// Only dialog value 1 changes anything, and the method always returns IntPtr.Zero.
		/// </summary>
		public IntPtr SetDialog(long dialog)
		{
			if (dialog == 1)
			{
				// Tabs are removed from the highest index down so that earlier removals do not
				// shift later indices. With tabs 0 to 4, this removes 4, then 3, then 0, leaving
				// the original tabs 1 and 2. At least five tabs must exist or RemoveAt throws.
				m_window.tabcontrol.Items.RemoveAt(4);
				m_window.tabcontrol.Items.RemoveAt(3);
				m_window.tabcontrol.Items.RemoveAt(0);
			}
			return IntPtr.Zero;
		}

		public IntPtr SetHostinfo(long hostinfo, string o)
		{
			// A zero hostinfo leaves the current window untouched and returns IntPtr.Zero.
			if (hostinfo != 0L)
			{
				if (m_window != null)
				{
					m_window.Close();
				}
				m_window = new Main();
				// The device handle and object name are stored before LoadSettings, so settings
				// load against the new device data.
				m_window.globaldevicedata.hdev = hostinfo;
				m_window.globaldevicedata.objectname = o;
				m_window.LoadSettings();
				// The window has not been shown yet; EnsureHandle creates its native window.
				return new WindowInteropHelper(m_window).EnsureHandle();
			}
			return IntPtr.Zero;
		}

		public int OnTimer(int wParam, int lParam)
		{
			return 0;
		}

		/// <summary>
		/// Only redraws the Bode plot line for channel ch; no device data is changed.
		/// </summary>
		public int UpdatePlot(int ch)
		{
			m_window.bodeplot.UpdatePolyLine0(ch);
			return 0;
		}

		/// <summary>
		/// c is the channel index into the per-channel arrays and the signal-flow mini views. An
		/// out-of-range c throws IndexOutOfRangeException.
		/// </summary>
		public int SetIntData(DSPControllerUI.CMD cmd, int c, int idx, int val)
		{
			switch (cmd)
			{
			case DSPControllerUI.CMD.FIRBYPASS:
				m_window.globaldevicedata.firbypass[c] = val;
				m_window.firwindow.FilterUpdated(c);
				// Bypass state is shown both in the FIR editor and in the channel's mini FIR view,
				// so both are refreshed.
				m_window.signalflowwindow.minifir[c].FilterUpdated(c);
				break;
			case DSPControllerUI.CMD.MUTE:
				m_window.globaldevicedata.mute[c] = val;
				m_window.signalflowwindow.minimisc[c].SetMute(val);
				// The FIR window is refreshed on mute as well, so its display follows the mute
				// state.
				m_window.firwindow.FilterUpdated(c);
				break;
			case DSPControllerUI.CMD.CONFIGLEDS:
				// The byte cast keeps only the low 8 bits in the default unchecked context; for
				// example, 0x1FF is stored as 0xFF.
				m_window.globaldevicedata.configled[c][0] = (byte)val;
				m_window.signalflowwindow.minimisc[c].SetLeds();
				break;
			case DSPControllerUI.CMD.DIRTYFLAG:
				// Any nonzero value counts as dirty.
				m_window.signalflowwindow.DirtyFlag(val != 0);
				break;
			// Level values arrive through SetFloatData, so the int form is accepted and dropped
			// here.
			case DSPControllerUI.CMD.LEVEL:
				break;
			}
			return 0;
		}

		public int SetFloatData(DSPControllerUI.CMD cmd, int c, int idx, float val)
		{
			switch (cmd)
			{
			// The temperature is not stored per channel; c is ignored and the value goes to all
			// three delay windows.
			case DSPControllerUI.CMD.DELAYTEMP:
				m_window.masterdelaywindow.SetTempValue(val);
				m_window.linearraydelaywindow.SetTempValue(val);
				m_window.outputdelaywindow.SetTempValue(val);
				break;
			case DSPControllerUI.CMD.LEVEL:
				m_window.globaldevicedata.level[c] = val;
				m_window.signalflowwindow.minimisc[c].SetLevel(val);
				break;
			case DSPControllerUI.CMD.TRIM:
				// Trim is a field inside xoverex, so a later XOVEREX message from SetPtrData
				// overwrites it.
				m_window.globaldevicedata.xoverarray[c].xoverex.trim = val;
				m_window.firwindow.FilterUpdated(c);
				break;
			}
			return 0;
		}

		public int SetStringData(DSPControllerUI.CMD cmd, int c, int idx, string val)
		{
			switch (cmd)
			{
			// The description only updates the mini view; nothing is kept in globaldevicedata.
			case DSPControllerUI.CMD.DESCRIPTION:
				m_window.signalflowwindow.minimisc[c].SetDescription(val);
				break;
			case DSPControllerUI.CMD.SPEAKER:
				m_window.globaldevicedata.speaker[c] = val;
				m_window.speakerwindow.SetSpeaker(c, val);
				break;
			case DSPControllerUI.CMD.PRESETTITLE:
				m_window.signalflowwindow.SetPresetTitle(val);
				break;
			case DSPControllerUI.CMD.LOADPRESET:
				m_window.signalflowwindow.SetLoadedPreset(val);
				break;
			}
			return 0;
		}

		public int SetBoolData(DSPControllerUI.CMD cmd, int c, int idx, bool b)
		{
			if (cmd == DSPControllerUI.CMD.SIDECHAIN_LIMITER_ACTIVE)
			{
				m_window.signalflowwindow.showSideChainLimiterMessage(b);
			}
			return 0;
		}

		/// <summary>
		/// ptr must point to native memory laid out as the struct that belongs to cmd.
		/// Marshal.PtrToStructure copies it into a managed value, so later changes at ptr do not
		/// reach the UI. c selects a channel; idx selects an EQ band or a configuration slot.
		/// </summary>
		public int SetPtrData(DSPControllerUI.CMD cmd, int c, int idx, IntPtr ptr)
		{
			switch (cmd)
			{
			case DSPControllerUI.CMD.CONFIGURATION:
			{
				// The configuration is not kept in globaldevicedata; it is handed by reference to
				// the two windows that display it.
				DSPControllerUI.MCONFIGURATIONDLGDATA configurationData = (DSPControllerUI.MCONFIGURATIONDLGDATA)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.MCONFIGURATIONDLGDATA));
				m_window.configurationwindow.SetParameter(ref configurationData);
				m_window.supervisionwindow.SetConfigurationParameter(ref configurationData);
				break;
			}
			case DSPControllerUI.CMD.MASTEREQ:
			{
				int band = idx;
				m_window.globaldevicedata.mastereqarray[c, band].eq = (DSP.EQPARAMETER)Marshal.PtrToStructure(ptr, typeof(DSP.EQPARAMETER));
				// eqfilterbank is shared by the master, channel and line-array EQ windows. It is
				// written only when this window is visible and showing channel c, so another
				// channel's data never replaces what is on screen.
				if (m_window.mastereqwindow.IsVisible && m_window.mastereqwindow.Channel == c)
				{
					m_window.eqfilterbank.eqcontrols[band].SetParameter(ref m_window.globaldevicedata.mastereqarray[c, band].eq);
				}
				m_window.mastereqwindow.FilterUpdated(c, band);
				m_window.signalflowwindow.minimastereq[c].FilterUpdated(band);
				break;
			}
			case DSPControllerUI.CMD.CHANNELEQ:
			{
				int band = idx;
				m_window.globaldevicedata.channeleqarray[c, band].eq = (DSP.EQPARAMETER)Marshal.PtrToStructure(ptr, typeof(DSP.EQPARAMETER));
				if (m_window.channeleqwindow.IsVisible && m_window.channeleqwindow.Channel == c)
				{
					m_window.eqfilterbank.eqcontrols[band].SetParameter(ref m_window.globaldevicedata.channeleqarray[c, band].eq);
				}
				m_window.channeleqwindow.FilterUpdated(c, band);
				m_window.signalflowwindow.minichanneleq[c].FilterUpdated(band);
				break;
			}
			case DSPControllerUI.CMD.LINEARRAYEQ:
			{
				int band = idx;
				m_window.globaldevicedata.linearrayeqarray[c, band].eq = (DSP.EQPARAMETER)Marshal.PtrToStructure(ptr, typeof(DSP.EQPARAMETER));
				if (m_window.linearrayeqwindow.IsVisible && m_window.linearrayeqwindow.Channel == c)
				{
					m_window.eqfilterbank.eqcontrols[band].SetParameter(ref m_window.globaldevicedata.linearrayeqarray[c, band].eq);
				}
				m_window.linearrayeqwindow.FilterUpdated(c, band);
				m_window.signalflowwindow.minilinearrayeq[c].FilterUpdated(band);
				break;
			}
			case DSPControllerUI.CMD.MASTERDELAY:
			{
				DSP.MDELAY[] masterdelay = m_window.globaldevicedata.masterdelay;
				int channel = c;
				// The ref local points at the array slot itself, so the assignment below replaces
				// masterdelay[c] in place.
				ref DSP.MDELAY delay = ref masterdelay[channel];
				delay = (DSP.MDELAY)Marshal.PtrToStructure(ptr, typeof(DSP.MDELAY));
				m_window.masterdelaywindow.SetDelay(c);
				m_window.signalflowwindow.minimasterdelay[c].SetDelay(c);
				break;
			}
			case DSPControllerUI.CMD.CHANNELDELAY:
				// This delay lives inside xoverex, unlike OUTPUTDELAY's separate outputdelay
				// array, but both refresh the same output delay views.
				m_window.globaldevicedata.xoverarray[c].xoverex.delay = (DSP.MDELAY)Marshal.PtrToStructure(ptr, typeof(DSP.MDELAY));
				m_window.outputdelaywindow.SetDelay(c);
				m_window.signalflowwindow.minioutputdelay[c].SetDelay(c);
				break;
			case DSPControllerUI.CMD.LINEARRAYDELAY:
			{
				DSP.MDELAY[] linearraydelay = m_window.globaldevicedata.linearraydelay;
				int channel = c;
				ref DSP.MDELAY delay = ref linearraydelay[channel];
				delay = (DSP.MDELAY)Marshal.PtrToStructure(ptr, typeof(DSP.MDELAY));
				m_window.linearraydelaywindow.SetDelay(c);
				m_window.signalflowwindow.minilinearraydelay[c].SetDelay(c);
				break;
			}
			case DSPControllerUI.CMD.OUTPUTDELAY:
			{
				DSP.MDELAY[] outputdelay = m_window.globaldevicedata.outputdelay;
				int channel = c;
				ref DSP.MDELAY delay = ref outputdelay[channel];
				delay = (DSP.MDELAY)Marshal.PtrToStructure(ptr, typeof(DSP.MDELAY));
				m_window.outputdelaywindow.SetDelay(c);
				m_window.signalflowwindow.minioutputdelay[c].SetDelay(c);
				break;
			}
			case DSPControllerUI.CMD.XOVEREX:
				// The whole xoverex is replaced, including the trim and delay fields that TRIM and
				// CHANNELDELAY also write, so whichever message arrives last wins.
				m_window.globaldevicedata.xoverarray[c].xoverex = (DSP.XOVEREXPARAMETER)Marshal.PtrToStructure(ptr, typeof(DSP.XOVEREXPARAMETER));
				m_window.xoverwindow.FilterUpdated(c);
				m_window.signalflowwindow.minixover[c].FilterUpdated();
				break;
			case DSPControllerUI.CMD.FIRHEADER:
			{
				int headerSize = Marshal.SizeOf(typeof(DSP.FIRHEADER));
				int parameterSize = Marshal.SizeOf(typeof(DSP.MFIRPARAMETER));
				// Only the FIRHEADER at the start of the buffer is read into the channel's header.
				m_window.globaldevicedata.firparameter[c].header = (DSP.FIRHEADER)Marshal.PtrToStructure(ptr, typeof(DSP.FIRHEADER));
				m_window.firwindow.FilterUpdated(c);
				m_window.signalflowwindow.minifir[c].FilterUpdated(c);
				break;
			}
			case DSPControllerUI.CMD.SPEAKERPROTECTION:
				m_window.globaldevicedata.dynamicsarray[c].thermolimiter = (DSP.MTHERMOLIMITER)Marshal.PtrToStructure(ptr, typeof(DSP.MTHERMOLIMITER));
				m_window.dynamicswindow.SetThermoLimiter(c);
				m_window.signalflowwindow.minidynamics[c].SetThermoLimiter();
				break;
			case DSPControllerUI.CMD.LIMITER:
				m_window.globaldevicedata.dynamicsarray[c].limiter = (DSP.MLIMITER)Marshal.PtrToStructure(ptr, typeof(DSP.MLIMITER));
				m_window.dynamicswindow.SetDynamics(c);
				m_window.signalflowwindow.minidynamics[c].SetDynamics();
				break;
			case DSPControllerUI.CMD.ROUTING:
			{
				DSP.MROUTING[] routing = m_window.globaldevicedata.routing;
				int channel = c;
				ref DSP.MROUTING route = ref routing[channel];
				route = (DSP.MROUTING)Marshal.PtrToStructure(ptr, typeof(DSP.MROUTING));
				// Routing is redrawn in the single shared routing view, which takes the changed
				// channel index.
				m_window.signalflowwindow.minirouting.UpdateSwitch(c);
				break;
			}
			case DSPControllerUI.CMD.TESTGEN:
			{
				DSPControllerUI.MTESTGENDLGDATA testGenData = (DSPControllerUI.MTESTGENDLGDATA)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.MTESTGENDLGDATA));
				break;
			}
			case DSPControllerUI.CMD.SWEEPRESULT:
			{
				Marshal.SizeOf(typeof(DSPControllerUI.MSWEEPRESULT));
				m_window.globaldevicedata.sweepresult = (DSPControllerUI.MSWEEPRESULT)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.MSWEEPRESULT));
				m_window.loadwindow.SetSweepResult(c);
				break;
			}
			// A new device setting refreshes configuration, load range and supervision. It also
			// passes an empty string as the loaded preset title.
			case DSPControllerUI.CMD.DEVICESETTING:
				Marshal.SizeOf(typeof(DSPControllerUI.DEVICESETTING));
				m_window.globaldevicedata.devicesetting = (DSPControllerUI.DEVICESETTING)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.DEVICESETTING));
				m_window.configurationwindow.SetDeviceSettingsParameter();
				m_window.loadwindow.SetLoadRange();
				m_window.signalflowwindow.SetLoadedPreset("");
				m_window.supervisionwindow.SetSupervisionParameter();
				break;
			// The GPI, GPO, RX job and TX job tables are indexed by idx, not by the channel c.
			case DSPControllerUI.CMD.GPICFG:
			{
				Marshal.SizeOf(typeof(DSPControllerUI.GPICFG));
				DSPControllerUI.GPICFG[] gpicfg = m_window.globaldevicedata.gpicfg;
				int index = idx;
				ref DSPControllerUI.GPICFG gpi = ref gpicfg[index];
				gpi = (DSPControllerUI.GPICFG)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.GPICFG));
				m_window.configurationwindow.SetGPICFG(idx);
				break;
			}
			case DSPControllerUI.CMD.GPOCFG:
			{
				Marshal.SizeOf(typeof(DSPControllerUI.GPOCFG));
				DSPControllerUI.GPOCFG[] gpocfg = m_window.globaldevicedata.gpocfg;
				int index = idx;
				ref DSPControllerUI.GPOCFG gpo = ref gpocfg[index];
				gpo = (DSPControllerUI.GPOCFG)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.GPOCFG));
				m_window.configurationwindow.SetGPOCFG(idx);
				break;
			}
			case DSPControllerUI.CMD.RXJOBCFG:
			{
				Marshal.SizeOf(typeof(DSPControllerUI.RXJOB));
				DSPControllerUI.RXJOB[] rxjobs = m_window.globaldevicedata.rxjobs;
				int index = idx;
				ref DSPControllerUI.RXJOB rxjob = ref rxjobs[index];
				rxjob = (DSPControllerUI.RXJOB)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.RXJOB));
				m_window.configurationwindow.SetRXJOB(idx);
				break;
			}
			case DSPControllerUI.CMD.TXJOBCFG:
			{
				Marshal.SizeOf(typeof(DSPControllerUI.TXJOB));
				DSPControllerUI.TXJOB[] txjobs = m_window.globaldevicedata.txjobs;
				int index = idx;
				ref DSPControllerUI.TXJOB txjob = ref txjobs[index];
				txjob = (DSPControllerUI.TXJOB)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.TXJOB));
				m_window.configurationwindow.SetTXJOB(idx);
				break;
			}
			case DSPControllerUI.CMD.SUPERVISION:
				Marshal.SizeOf(typeof(DSPControllerUI.MSUPERVISIONDLGDATA));
				m_window.globaldevicedata.supervision = (DSPControllerUI.MSUPERVISIONDLGDATA)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.MSUPERVISIONDLGDATA));
				m_window.supervisionwindow.SetSupervisionParameter();
				m_window.supervisionwindow.SetSupermeterParameter();
				// After supervision data arrives, the load window is switched to its online state.
				m_window.loadwindow.SetOnline();
				break;
			// Each meter reading refreshes six views, including the state flags in the signal-flow
			// window.
			case DSPControllerUI.CMD.SUPERMETER_READING:
				m_window.globaldevicedata.supermeter_reading = (DSPControllerUI.MSUPERMETER_READING)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.MSUPERMETER_READING));
				m_window.configurationwindow.SetSupermeterParameter();
				m_window.supervisionwindow.SetSupermeterParameter();
				m_window.loadwindow.SetLoadMinMax();
				m_window.loadwindow.SetLoadData();
				m_window.dynamicswindow.SetRealTimeData();
				m_window.signalflowwindow.SetStateFlags();
				break;
			case DSPControllerUI.CMD.CLOCKSTATUS:
				m_window.globaldevicedata.clockstatus = (DSPControllerUI.MDANTE_DEVICE_CLOCK_STATUS)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.MDANTE_DEVICE_CLOCK_STATUS));
				m_window.omneowindow.SetClockStatus();
				break;
			case DSPControllerUI.CMD.DEVICESTATUS:
				m_window.globaldevicedata.devicestatus = (DSPControllerUI.MDANTE_DEVICE_STATUS)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.MDANTE_DEVICE_STATUS));
				m_window.omneowindow.SetDeviceStatus();
				break;
			case DSPControllerUI.CMD.DANTE_SUBSCRIPTION:
			{
				DSPControllerUI.DANTESUBSCRIPTION[] dantesubscription = m_window.globaldevicedata.dantesubscription;
				int channel = c;
				ref DSPControllerUI.DANTESUBSCRIPTION subscription = ref dantesubscription[channel];
				subscription = (DSPControllerUI.DANTESUBSCRIPTION)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.DANTESUBSCRIPTION));
				m_window.omneowindow.SetDanteSubscription(c);
				break;
			}
			case DSPControllerUI.CMD.XOVERLINKAB:
				// The pointer holds a single int here, not a struct.
				m_window.globaldevicedata.xoverlinkAB = (int)Marshal.PtrToStructure(ptr, typeof(int));
				m_window.xoverwindow.SetXOverLinkData();
				break;
			case DSPControllerUI.CMD.BREAKIN:
				m_window.globaldevicedata.breakin = (int)Marshal.PtrToStructure(ptr, typeof(int));
				m_window.configurationwindow.SetBreakIn();
				break;
			case DSPControllerUI.CMD.SIDECHAIN_LIMITER:
			{
				// Only the eq member of the unmarshaled limiter EQ is copied; the other fields of
				// limitereq keep their previous values.
				DSP.MLIMITEREQ limiterEq = (DSP.MLIMITEREQ)Marshal.PtrToStructure(ptr, typeof(DSP.MLIMITEREQ));
				m_window.globaldevicedata.dynamicsarray[c].limitereq.eq = limiterEq.eq;
				m_window.configurationwindow.SetBreakIn();
				m_window.dynamicswindow.SetDynamics(c);
				m_window.signalflowwindow.minidynamics[c].SetDynamics();
				break;
			}
			// These commands are accepted here without any effect. Several of them, such as TRIM,
			// LEVEL, MUTE, SPEAKER and DIRTYFLAG, are handled by the int, float or string setters
			// above.
			case DSPControllerUI.CMD.AUDIOINPUT:
			case DSPControllerUI.CMD.CLOSE:
			case DSPControllerUI.CMD.CLRSTATEFLAGS:
			case DSPControllerUI.CMD.POWERDELAY:
			case DSPControllerUI.CMD.EXPORTSPEAKERSETTING:
			case DSPControllerUI.CMD.IMPORTSPEAKERSETTING:
			case DSPControllerUI.CMD.HEADROOM:
			case DSPControllerUI.CMD.GPO:
			case DSPControllerUI.CMD.PILOTDETECT_THRESHOLD:
			case DSPControllerUI.CMD.PILOTDETECT_NOTCH:
			case DSPControllerUI.CMD.PILOTTONE_LEVEL:
			case DSPControllerUI.CMD.PILOTTONE_ENABLE:
			case DSPControllerUI.CMD.FIR:
			case DSPControllerUI.CMD.TRIM:
			case DSPControllerUI.CMD.LOADPRESET:
			case DSPControllerUI.CMD.DIRTYFLAG:
			case DSPControllerUI.CMD.PRESETTITLE:
			case DSPControllerUI.CMD.DELAYTEMP:
			case DSPControllerUI.CMD.LOAD:
			case DSPControllerUI.CMD.SPEAKER:
			case DSPControllerUI.CMD.DESCRIPTION:
			case DSPControllerUI.CMD.CONFIGLEDS:
			case DSPControllerUI.CMD.LEVEL:
			case DSPControllerUI.CMD.MUTE:
			case DSPControllerUI.CMD.FIRBYPASS:
				break;
			}
			return 0;
		}
	}
}
