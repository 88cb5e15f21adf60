/*
 * Lets a COM client drive the WPF Main window and feed it device data. SetHostinfo with a nonzero
 * handle must run first: it replaces any previous window with a new Main, stores the device handle
 * and name, loads settings and returns the native window handle. SetWindowSize then makes the host
 * window its owner, sizes the window and shows it, and SetNrOfChannels passes the channel count on
 * to every sub-window. The Set*Data methods each receive a command with channel c, index idx and a
 * value. Most cases write the value into the shared m_window.globaldevicedata and then refresh the
 * matching detail window and the per-channel mini view in the signal flow window. Most members use
 * m_window without a null check, so calling them before SetHostinfo throws.
 */
using Microsoft.Win32;
using System;
using System.Runtime.InteropServices;
using System.Windows.Interop;
using System.Windows;
using System.Windows.Threading;

namespace ALSALIX
{
    /// <summary>
    /// ComVisible exposes this class and its IALSALIX members to COM clients.
    /// </summary>
    [ComVisible(true)]

    public class TGXDSPUIUIInterface: IALSALIX
    {

        /// <summary>
        /// Sequential layout of four ints in Left, Top, Right, Bottom order matches the Win32 RECT,
        /// so the user32 calls below can fill it through their out parameter.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct MRECT
        {
            public int Left;
            public int Top;
            public int Right;
            public int Bottom;
        }

        /// <summary>
        /// The single live window; it stays null until SetHostinfo gets a nonzero handle, and each
        /// such call closes and replaces it.
        /// </summary>
        private Main m_window;

        [DllImport("TGXDSPUI", EntryPoint = "fnPtrCommand")]
        static extern bool fnPtrCommand(Int64 h, DSPControllerUI.CMD cmd, int c, int idx, int val);

        /// <summary>
        /// The client rectangle's Left and Top are always 0, so its Right and Bottom are the client
        /// width and height.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern bool GetClientRect(IntPtr hWnd, out MRECT lpRect);
        /// <summary>
        /// Returns the outer window bounds in screen coordinates, frame included, which the
        /// fallback in SetWindowSize compares with the client size.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern bool GetWindowRect(IntPtr hWnd, out MRECT lpRect);

        /// <summary>
        /// Takes the host window handle as an int and returns the WPF window's native handle;
        /// m_window must already exist.
        /// </summary>
        public IntPtr SetWindowSize(int hwnd)
        {
            var wih = new WindowInteropHelper(m_window);

            // Setting the host as owner before Show keeps this window tied to the host window
            // instead of standing alone.
            wih.Owner = (IntPtr)hwnd;

            m_window.ShowInTaskbar = false;

            // Runs before rcHostrect is read below, so the position and size taken from it come
            // after any scaling setup.
            m_window.SetupScaling();

            m_window.Left = m_window.rcHostrect.Left;
            m_window.Top = m_window.rcHostrect.Top;

            // Width and height come from the host rectangle, e.g. Left 100 and Right 900 give 800.
            int with = (m_window.rcHostrect.Right - m_window.rcHostrect.Left);
            int height = (m_window.rcHostrect.Bottom - m_window.rcHostrect.Top);

            // A zero or negative width or height means no usable rectangle, so the size is derived
            // from the host window frame instead.
            if ((with > 0) && (height > 0))
            {
                m_window.Width = with;
               m_window.Height = height;
            }
            else
            {
                MRECT rcW;
                // Both rectangles are measured on the owner, i.e. the host window, not on this
                // window.
                GetWindowRect(wih.Owner, out rcW);
                MRECT rcC;
                GetClientRect(wih.Owner, out rcC);
                // The new size is the main grid size plus the host's frame: e.g. a window rect
                // 1000 wide with a client Right of 984 leaves 16 for borders, so a grid 800 wide
                // gives Width 816; height works the same way with the caption included.
                m_window.Width = m_window.maingrid.Width + ((rcW.Right - rcW.Left) - rcC.Right);
                m_window.Height = m_window.maingrid.Height + ((rcW.Bottom - rcW.Top) - rcC.Bottom);
            }

            // Show comes after position and size are set, so the window first appears at its final
            // geometry.
            m_window.Show();

            // The handle already exists from EnsureHandle in SetHostinfo or from Show, so a real
            // window handle is returned.
            return wih.Handle;
        }

        /// <summary>
        /// With dialog 1, tabs at index 4, 3 and 0 are removed; any other value leaves the tabs
        /// alone and the result is always IntPtr.Zero.
        /// </summary>
        public IntPtr SetDialog(long dialog)
        {
            if (dialog == 1)
            {
                // Removal runs from the highest index down so earlier removals don't shift later
                // ones: tabs A to E leave B and C. Fewer than five tabs makes RemoveAt throw.
                m_window.tabcontrol.Items.RemoveAt(4);
                m_window.tabcontrol.Items.RemoveAt(3);
                m_window.tabcontrol.Items.RemoveAt(0);
            }
            return IntPtr.Zero;
        }

        public IntPtr SetNrOfChannels(int nrofchannels, bool tgx)
        {
            // The flag and count go into the shared device data before the setNrOfChannels calls,
            // which take no arguments, so each window can find the new count there.
            m_window.globaldevicedata.tgx = tgx;
            m_window.globaldevicedata.nrofchannels = nrofchannels;
            m_window.linearrayeqwindow.setNrOfChannels();
            m_window.channeleqwindow.setNrOfChannels();
            m_window.xoverwindow.setNrOfChannels();
            m_window.firwindow.setNrOfChannels();
            m_window.dynamicswindow.setNrOfChannels();
            m_window.outputdelaywindow.setNrOfChannels();
            m_window.linearraydelaywindow.setNrOfChannels();
            m_window.speakerwindow.setNrOfChannels();
            m_window.signalflowwindow.setNrOfChannels();
            m_window.bodeplot.setNrOfChannels();

            return IntPtr.Zero;
        }
        public IntPtr SetHostinfo(Int64 hostinfo, string o)
        {
            GC.Collect();
            GC.WaitForFullGCComplete();

            // A zero handle creates nothing, leaves any existing window as it is, and returns
            // IntPtr.Zero.
            if (hostinfo != 0)
            {
                if (m_window != null)
                {
                    // The old window is closed before a new one is made, so only one Main stays
                    // live.
                    m_window.Close();
                }

                m_window = new Main();

                // Device handle and object name are set before LoadSettings runs, so they are
                // already in place while settings load.
                m_window.globaldevicedata.hdev = hostinfo;
                m_window.globaldevicedata.objectname = o;

                m_window.LoadSettings();

                // EnsureHandle on the helper forces the native window to be created even though
                // it is not shown yet, so the host gets a valid handle to use before
                // SetWindowSize.
                WindowInteropHelper wih = new WindowInteropHelper(m_window);

                return wih.EnsureHandle();
            }

            return IntPtr.Zero;
        }

        /// <summary>
        /// Does nothing with its arguments and always returns 0.
        /// </summary>
        public int OnTimer(int wParam, int lParam)
        {
            return 0;
        }

        public int UpdatePlot(int ch)
        {
            // Redraws the Bode plot line for channel ch; ch is passed straight through without a
            // range check.
            m_window.bodeplot.UpdatePolyLine0(ch);
            return 0;
        }

        /// <summary>
        /// The value is stored per channel c; idx is unused here. A command with no case is
        /// ignored, every path returns 0, and c outside the per-channel arrays throws.
        /// </summary>
        public int SetIntData(DSPControllerUI.CMD cmd, int c, int idx, int val )
        {
            switch (cmd)
            {
                case DSPControllerUI.CMD.FIRBYPASS:
                    {
                        m_window.globaldevicedata.firbypass[c] = val;
                        m_window.firwindow.FilterUpdated(c);

                        // Mini views in the signal flow window can be null for a channel, so each
                        // one is checked before use while the detail windows are called directly.
                        if (m_window.signalflowwindow.minifir[c] != null)
                        {
                            m_window.signalflowwindow.minifir[c].FilterUpdated(c);
                        }
                    }
                    break;
                case DSPControllerUI.CMD.MUTE:
                    {
                        m_window.globaldevicedata.mute[c] = val;
                        // A mute change also refreshes the FIR view for channel c.
                        m_window.firwindow.FilterUpdated(c);

                        if (m_window.signalflowwindow.minimisc[c] != null)
                        {
                            m_window.signalflowwindow.minimisc[c].SetMute(val);
                        }
                    }
                    break;
                case DSPControllerUI.CMD.CONFIGLEDS:
                    {
                        // Only the first byte of the channel's LED configuration is written. In
                        // the default unchecked context the cast keeps the low 8 bits, e.g. 0x1FF
                        // becomes 0xFF.
                        m_window.globaldevicedata.configled[c][0] = (byte)val;

                        if (m_window.signalflowwindow.minimisc[c] != null)
                        {
                            m_window.signalflowwindow.minimisc[c].SetLeds();
                        }
                    }
                    break;
                case DSPControllerUI.CMD.DIRTYFLAG:
                    {
                        // Any nonzero val sets the dirty flag, 0 clears it; c is ignored.
                        m_window.signalflowwindow.DirtyFlag(val != 0);
                    }
                    break;
                case DSPControllerUI.CMD.ARRAYPOLARITY:
                    {
                        // Polarity is stored first, then the mini view and the line-array delay
                        // window are refreshed from it.
                        m_window.globaldevicedata.arraypolarity[c] = val;
                        // Like the other cases this mini view is null-checked, since it may not
                        // exist for channel c.
                        if (m_window.signalflowwindow.minilinearraydelay[c] != null)
                        {
                            m_window.signalflowwindow.minilinearraydelay[c].UpdateLeds();
                        }
                        m_window.linearraydelaywindow.UpdatePolarity(c);
                    }
                    break;
            }

            return 0;
        }

        /// <summary>
        /// Same dispatch as SetIntData for float values; unhandled commands are ignored and 0 is
        /// always returned.
        /// </summary>
        public int SetFloatData(DSPControllerUI.CMD cmd, int c, int idx, float val )
        {
            switch (cmd)
            {
                case DSPControllerUI.CMD.DELAYTEMP:
                    {
                        // The temperature applies to both delay windows at once and c is ignored.
                        m_window.linearraydelaywindow.SetTempValue(val);
                        m_window.outputdelaywindow.SetTempValue(val);
                    }
                    break;
                case DSPControllerUI.CMD.LEVEL:
                    {
                        m_window.globaldevicedata.level[c] = val;

                        if (m_window.signalflowwindow.minimisc[c] != null)
                        {
                            m_window.signalflowwindow.minimisc[c].SetLevel(val);
                        }
                    }
                    break;
                case DSPControllerUI.CMD.AMPGAIN:
                    {
                        // The dynamics window gets the gain without a channel, while the mini view
                        // is the one for channel c.
                        m_window.dynamicswindow.SetAmpGain(val);
                        // Null-checked, since the mini dynamics view for c may not exist.
                        if (m_window.signalflowwindow.minidynamics[c] != null)
                        {
                            m_window.signalflowwindow.minidynamics[c].SetAmpGain(val);
                        }
                    }
                    break;
                case DSPControllerUI.CMD.TRIM:
                    {
                        // Trim lives inside the crossover parameters of channel c, and an XOVEREX
                        // update later overwrites it with the trim in the new structure.
                        m_window.globaldevicedata.xoverarray[c].xoverex.trim = val;
                        m_window.firwindow.FilterUpdated(c);
                    }
                    break;
                case DSPControllerUI.CMD.ARRAYTRIM:
                    {
                        // Array trim is stored before the mini view and the line-array delay
                        // window refresh, so both see the new value.
                        m_window.globaldevicedata.arraytrim[c] = val;
                        if (m_window.signalflowwindow.minilinearraydelay[c] != null)
                        {
                            m_window.signalflowwindow.minilinearraydelay[c].UpdateLeds();
                        }
                        m_window.linearraydelaywindow.UpdateTrim(c);
                    }
                    break;
            }
            return 0;
        }

        /// <summary>
        /// Strings are routed by command; unhandled commands are ignored and 0 is returned.
        /// </summary>
        public int SetStringData(DSPControllerUI.CMD cmd, int c, int idx, string val )
        {
            switch (cmd)
            {
                case DSPControllerUI.CMD.DESCRIPTION:
                    {
                        // The description is not stored in the device data, so it is dropped when
                        // channel c has no mini view.
                        if (m_window.signalflowwindow.minimisc[c] != null)
                        {
                            m_window.signalflowwindow.minimisc[c].SetDescription(val);
                        }
                    }
                    break;
                case DSPControllerUI.CMD.SPEAKER:
                    {
                        // The speaker name is both stored and passed to the speaker window with
                        // its channel.
                        m_window.globaldevicedata.speaker[c] = val;
                        m_window.speakerwindow.SetSpeaker(c, val);
                    }
                    break;
                case DSPControllerUI.CMD.PRESETTITLE:
                    {
                        // The preset title goes only to the signal flow window; c and idx are
                        // ignored.
                        m_window.signalflowwindow.SetPresetTitle(val);
                    }
                    break;
            }

            return 0;
        }

        /// <summary>
        /// Handles no command: every call returns 0 and changes nothing.
        /// </summary>
        public int SetBoolData(DSPControllerUI.CMD cmd, int c, int idx, bool b )
        {
            switch (cmd)
            {
            }

            return 0;
        }

        /// <summary>
        /// ptr must point to unmanaged memory laid out like the structure chosen by cmd;
        /// PtrToStructure copies it, so later native changes are not seen until the next call. As
        /// before, unhandled commands are ignored and 0 is returned.
        /// </summary>
        public int SetPtrData(DSPControllerUI.CMD cmd, int c, int idx, IntPtr ptr )
        {
            switch (cmd)
            {
                case DSPControllerUI.CMD.CONFIGURATION:
                    {
                        var cd = (DSPControllerUI.MCONFIGURATIONDLGDATA)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.MCONFIGURATIONDLGDATA));

                        // Bit 16 (0x10) of ds drives the dirty flag: ds 0x13 gives 0x10, so true;
                        // ds 0x0F gives 0, so false.
                        m_window.signalflowwindow.DirtyFlag(((cd.ds & 16) != 0));
                        
                        m_window.globaldevicedata.configuration = cd;
                    }
                    break;
                case DSPControllerUI.CMD.SELECTION:
                    {
                        // A ref local to the array element makes the assignment below replace that
                        // slot in place rather than a copy.
                        ref var p = ref m_window.globaldevicedata.selection[c];
                        p = (DSPControllerUI.MSELECTION)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.MSELECTION));
                        m_window.signalflowwindow.SetSelectionParameter(c);
                    }
                    break;
                case DSPControllerUI.CMD.CHANNELEQ:
                    {
                        // idx is the filter band index, used as the second index into the
                        // two-dimensional EQ array.
                        int fb = idx;
                        var p = (DSP.EQPARAMETER)Marshal.PtrToStructure(ptr, typeof(DSP.EQPARAMETER));
                        m_window.globaldevicedata.channeleqarray[c, fb].eq = p;

                        // The shared EQ filter-bank controls are updated only when the channel EQ
                        // window is visible and shows channel c; the stored element is passed by
                        // ref, not the local copy.
                        if (m_window.channeleqwindow.IsVisible && (m_window.channeleqwindow.Channel == c))
                        {
                            m_window.eqfilterbank.eqcontrols[fb].SetParameter(ref m_window.globaldevicedata.channeleqarray[c, fb].eq);
                        }

                        // The detail window is refreshed whether or not it is visible.
                        m_window.channeleqwindow.FilterUpdated(c, fb);

                        if (m_window.signalflowwindow.minichanneleq[c] != null)
                        {
                            m_window.signalflowwindow.minichanneleq[c].FilterUpdated(fb);
                        }
                    }
                    break;
                case DSPControllerUI.CMD.LINEARRAYEQ:
                    {
                        int fb = idx;
                        var p = (DSP.EQPARAMETER)Marshal.PtrToStructure(ptr, typeof(DSP.EQPARAMETER));
                        m_window.globaldevicedata.linearrayeqarray[c, fb].eq = p;

                        // The line-array EQ uses the same filter-bank controls as channel EQ, so
                        // they are updated only while this window is visible on channel c.
                        if (m_window.linearrayeqwindow.IsVisible && (m_window.linearrayeqwindow.Channel == c))
                        {
                            m_window.eqfilterbank.eqcontrols[fb].SetParameter(ref m_window.globaldevicedata.linearrayeqarray[c, fb].eq);
                        }

                        m_window.linearrayeqwindow.FilterUpdated(c, fb);

                        if (m_window.signalflowwindow.minilinearrayeq[c] != null)
                        {
                            m_window.signalflowwindow.minilinearrayeq[c].FilterUpdated(fb);
                        }
                    }
                    break;
                case DSPControllerUI.CMD.MASTERDELAY:
                    {
                        ref var p = ref m_window.globaldevicedata.masterdelay[c];
                        // Master delay updates only the mini view; there is no detail-window
                        // refresh here.
                        p = (DSP.MDELAY)Marshal.PtrToStructure(ptr, typeof(DSP.MDELAY));

                        if (m_window.signalflowwindow.minimasterdelay[c] != null)
                        {
                            m_window.signalflowwindow.minimasterdelay[c].SetDelay(c);
                        }
                    }
                    break;
                case DSPControllerUI.CMD.CHANNELDELAY:
                    {
                        var p = (DSP.MDELAY)Marshal.PtrToStructure(ptr, typeof(DSP.MDELAY));
                        // Channel delay is stored inside the crossover parameters, not in
                        // outputdelay, but it refreshes the same output delay views as
                        // OUTPUTDELAY.
                        m_window.globaldevicedata.xoverarray[c].xoverex.delay = p;
                        m_window.outputdelaywindow.SetDelay(c);

                        if (m_window.signalflowwindow.minioutputdelay[c] != null)
                        {
                            m_window.signalflowwindow.minioutputdelay[c].SetDelay(c);
                        }
                    }
                    break;
                case DSPControllerUI.CMD.LINEARRAYDELAY:
                    {
                        // The line-array delay slot is replaced in place, then the detail window
                        // and mini view for c are refreshed.
                        ref var p = ref m_window.globaldevicedata.linearraydelay[c];
                        p = (DSP.MDELAY)Marshal.PtrToStructure(ptr, typeof(DSP.MDELAY));
                        m_window.linearraydelaywindow.SetDelay(c);

                        if (m_window.signalflowwindow.minilinearraydelay[c] != null)
                        {
                            m_window.signalflowwindow.minilinearraydelay[c].SetDelay(c);
                        }
                    }
                    break;
                case DSPControllerUI.CMD.OUTPUTDELAY:
                    {
                        ref var p = ref m_window.globaldevicedata.outputdelay[c];
                        p = (DSP.MDELAY)Marshal.PtrToStructure(ptr, typeof(DSP.MDELAY));
                        m_window.outputdelaywindow.SetDelay(c);

                        if (m_window.signalflowwindow.minioutputdelay[c] != null)
                        {
                            m_window.signalflowwindow.minioutputdelay[c].SetDelay(c);
                        }
                    }
                    break;
                case DSPControllerUI.CMD.XOVEREX:
                    {
                        var p = (DSP.XOVEREXPARAMETER)Marshal.PtrToStructure(ptr, typeof(DSP.XOVEREXPARAMETER));
                        // The whole crossover structure is replaced, including the trim and delay
                        // that TRIM and CHANNELDELAY write into it.
                        m_window.globaldevicedata.xoverarray[c].xoverex = p;
                        m_window.xoverwindow.FilterUpdated(c);

                        if (m_window.signalflowwindow.minixover[c] != null)
                        {
                            m_window.signalflowwindow.minixover[c].FilterUpdated();
                        }
                    }
                    break;
                case DSPControllerUI.CMD.FIRHEADER:
                    {
                        var ts1 = Marshal.SizeOf(typeof(DSP.FIRHEADER));
                        var ts2 = Marshal.SizeOf(typeof(DSP.MFIRPARAMETER));
                        // Only the FIR header of channel c is replaced; the rest of its FIR
                        // parameters stays as it was.
                        var cd = (DSP.FIRHEADER)Marshal.PtrToStructure(ptr, typeof(DSP.FIRHEADER));
                        m_window.globaldevicedata.firparameter[c].header = cd;
                        m_window.firwindow.FilterUpdated(c);

                        if (m_window.signalflowwindow.minifir[c] != null)
                        {
                            m_window.signalflowwindow.minifir[c].FilterUpdated(c);
                        }
                    }
                    break;
                case DSPControllerUI.CMD.SPEAKERPROTECTION:
                    {
                        var p = (DSP.MTHERMOLIMITER)Marshal.PtrToStructure(ptr, typeof(DSP.MTHERMOLIMITER));
                        // The thermal limiter is stored per channel before the dynamics window and
                        // mini view read it back.
                        m_window.globaldevicedata.dynamicsarray[c].thermolimiter = p;
                        m_window.dynamicswindow.SetThermoLimiter(c);

                        if (m_window.signalflowwindow.minidynamics[c] != null)
                        {
                            m_window.signalflowwindow.minidynamics[c].SetThermoLimiter();
                        }
                    }
                    break;
                case DSPControllerUI.CMD.LIMITER:
                    {
                        var p = (DSP.MLIMITER)Marshal.PtrToStructure(ptr, typeof(DSP.MLIMITER));
                        // Only the limiter part of the channel's dynamics is replaced.
                        m_window.globaldevicedata.dynamicsarray[c].limiter = p;
                        m_window.dynamicswindow.SetDynamics(c);

                        if (m_window.signalflowwindow.minidynamics[c] != null)
                        {
                            m_window.signalflowwindow.minidynamics[c].SetDynamics();
                        }
                    }
                    break;
                case DSPControllerUI.CMD.ROUTING:
                    {
                        // Routing is stored without refreshing any view.
                        ref var p = ref m_window.globaldevicedata.routing[c];
                        p = (DSP.MROUTING)Marshal.PtrToStructure(ptr, typeof(DSP.MROUTING));
                    }
                    break;
                case DSPControllerUI.CMD.TESTGEN:
                    {
                        var p = (DSPControllerUI.MTESTGENDLGDATA)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.MTESTGENDLGDATA));
                    }
                    break;
                case DSPControllerUI.CMD.SWEEPRESULT:
                    {
                        var ts = Marshal.SizeOf(typeof(DSPControllerUI.MSWEEPRESULT));
                        var sweepresult = (DSPControllerUI.MSWEEPRESULT)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.MSWEEPRESULT));
                        // The sweep result is stored whole, with no view refresh.
                        m_window.globaldevicedata.sweepresult = sweepresult;
                    }
                    break;
                case DSPControllerUI.CMD.SUPERMETER_READING:
                    {
                        // A meter reading triggers the real-time dynamics display and the signal
                        // flow state flags, neither of which takes a channel.
                        m_window.globaldevicedata.supermeter_reading = (DSPControllerUI.MSUPERMETER_READING)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.MSUPERMETER_READING));

                        m_window.dynamicswindow.SetRealTimeData();
                        m_window.signalflowwindow.SetStateFlags();
                    }
                    break;
                case DSPControllerUI.CMD.DEVICESETTING:
                    {
                        // Device settings are stored, then the signal flow window's loaded preset
                        // and device-setting parameters are reset and refreshed.
                        m_window.globaldevicedata.devicesetting = (DSPControllerUI.MDEVICESETTING)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.MDEVICESETTING));
                        m_window.signalflowwindow.SetLoadedPreset("");
                        m_window.signalflowwindow.SetDeviceSettingsParameter();
                    }
                    break;
                case DSPControllerUI.CMD.GPICFG:
                    {
                        int s1 = Marshal.SizeOf(typeof(DSPControllerUI.GPICFG));
                        // GPI, GPO and RX/TX job entries are indexed by idx, not c, and are stored
                        // without any view refresh.
                        ref var p = ref m_window.globaldevicedata.gpicfg[idx];
                        p = (DSPControllerUI.GPICFG)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.GPICFG));

                    }
                    break;
                case DSPControllerUI.CMD.GPOCFG:
                    {
                        int s1 = Marshal.SizeOf(typeof(DSPControllerUI.GPOCFG));
                        ref var p = ref m_window.globaldevicedata.gpocfg[idx];
                        p = (DSPControllerUI.GPOCFG)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.GPOCFG));

                    }
                    break;
                case DSPControllerUI.CMD.RXJOBCFG:
                    {
                        int s1 = Marshal.SizeOf(typeof(DSPControllerUI.RXJOB));
                        ref var p = ref m_window.globaldevicedata.rxjobs[idx];
                        p = (DSPControllerUI.RXJOB)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.RXJOB));

                    }
                    break;
                case DSPControllerUI.CMD.TXJOBCFG:
                    {
                        int s1 = Marshal.SizeOf(typeof(DSPControllerUI.TXJOB));
                        ref var p = ref m_window.globaldevicedata.txjobs[idx];
                        p = (DSPControllerUI.TXJOB)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.TXJOB));

                    }
                    break;
                case DSPControllerUI.CMD.SUPERVISION:
                    {
                        int s1 = Marshal.SizeOf(typeof(DSPControllerUI.MSUPERVISIONDLGDATA));
                        // Supervision data is stored whole and c and idx are ignored.
                        m_window.globaldevicedata.supervision = (DSPControllerUI.MSUPERVISIONDLGDATA)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.MSUPERVISIONDLGDATA));

                    }
                    break;
                case DSPControllerUI.CMD.CLOCKSTATUS:
                    {
                        // Clock and device status are stored as single values with no refresh.
                        m_window.globaldevicedata.clockstatus = (DSPControllerUI.MDANTE_DEVICE_CLOCK_STATUS)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.MDANTE_DEVICE_CLOCK_STATUS));

                    }
                    break;
                case DSPControllerUI.CMD.DEVICESTATUS:
                    {
                        m_window.globaldevicedata.devicestatus = (DSPControllerUI.MDANTE_DEVICE_STATUS)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.MDANTE_DEVICE_STATUS));

                    }
                    break;
                case DSPControllerUI.CMD.DANTE_SUBSCRIPTION:
                    {
                        // The subscription for channel c is replaced in place.
                        ref var p = ref m_window.globaldevicedata.dantesubscription[c];
                        p = (DSPControllerUI.DANTESUBSCRIPTION)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.DANTESUBSCRIPTION));
                    }
                    break;
                case DSPControllerUI.CMD.XOVERLINKAB:
                    {
                        // Reads a 4-byte int from ptr, stores it, then refreshes the crossover
                        // link display.
                        m_window.globaldevicedata.xoverlinkAB = (int)Marshal.PtrToStructure(ptr, typeof(int));
                        m_window.xoverwindow.SetXOverLinkData();
                    }
                    break;
                case DSPControllerUI.CMD.BREAKIN:
                    {
                        // Stored only; no view is refreshed.
                        m_window.globaldevicedata.breakin = (int)Marshal.PtrToStructure(ptr, typeof(int));
                    }
                    break;
                case DSPControllerUI.CMD.INPUTSOURCE_DATA:
                    {
                        var p = (DSPControllerUI.MINPUTSOURCE_DATA)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.MINPUTSOURCE_DATA));
                    }
                    break;
                case DSPControllerUI.CMD.SIDECHAIN_LIMITER:
                    {
                        var p = (DSP.MLIMITEREQ)Marshal.PtrToStructure(ptr, typeof(DSP.MLIMITEREQ));

                        // Only the eq field of the incoming structure is copied into the channel's
                        // limiter EQ; its other fields are ignored, and the same views as LIMITER
                        // are refreshed.
                        m_window.globaldevicedata.dynamicsarray[c].limitereq.eq = p.eq;
                        m_window.dynamicswindow.SetDynamics(c);

                        if (m_window.signalflowwindow.minidynamics[c] != null)
                        {
                            m_window.signalflowwindow.minidynamics[c].SetDynamics();
                        }
                    }
                    break;
            }

            // Returns 0 whatever the command.
            return 0;
        }
    }
}
