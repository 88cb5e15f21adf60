/*
 * Lets a native host create a WPF Main window, attach it to a host window and push device state
 * into it through a COM-visible interface. SetHostinfo must run first: it builds the Main window
 * and returns its native handle. SetWindowSize then sets the owner, sizes the window and shows it,
 * and SetDialog can drop tabs. The Set*Data methods each store the incoming value in
 * m_window.globaldevicedata and then refresh the full editor window and the matching mini view in
 * the signal-flow window. Every method after SetHostinfo reads m_window, so each one assumes
 * SetHostinfo has run with a nonzero hostinfo.
 */
using System;
using System.Windows;
using System.Windows.Interop;
using System.Runtime.InteropServices;
using DSP;

namespace RCM28DSPUINET
{
    /// <summary>
    /// Exposes the class to COM clients, which is how the native host reaches the IRCM28DSPUINET
    /// methods.
    /// </summary>
    [ComVisible(true)]
    public class RCM28DSPUIUIInterface : IRCM28DSPUINET
    {
        /// <summary>
        /// Imported from the native RCM28DSPUI library with stdcall. It takes a 64-bit handle, a
        /// command, a channel, an index and an integer value.
        /// </summary>
        [DllImport("RCM28DSPUI", CallingConvention = CallingConvention.StdCall)]
        private static extern bool fnPtrCommand(Int64 h, DSPControllerUI.CMD cmd, int c, int idx, int val);

        /// <summary>
        /// Matches the Win32 RECT layout: four ints in the order left, top, right, bottom. The
        /// field order must stay as it is for the out-parameter marshalling to fill the right
        /// fields.
        /// </summary>
        public struct MRECT
        {
            public int Left;
            public int Top;
            public int Right;
            public int Bottom;
        }

        /// <summary>
        /// The Win32 client rectangle has Left and Top at zero, so its Right and Bottom are the
        /// client width and height.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern bool GetClientRect(IntPtr hWnd, out MRECT lpRect);

        /// <summary>
        /// The Win32 window rectangle is in screen coordinates and includes the frame and caption.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern bool GetWindowRect(IntPtr hWnd, out MRECT lpRect);


        /// <summary>
        /// The one hosted window. It is null until SetHostinfo creates it and is replaced on each
        /// later SetHostinfo with a nonzero hostinfo.
        /// </summary>
        Main m_window;

        /// <summary>
        /// hwnd is the host window handle. The window is positioned at rcHostrect, which is read
        /// after SetupScaling runs. It is sized from that rectangle when it has a positive area and
        /// from the grid plus the owner's frame otherwise, then shown. Returns the WPF window's
        /// native handle.
        /// </summary>
        public IntPtr SetWindowSize(int hwnd)
        {
            WindowInteropHelper helper = new WindowInteropHelper(m_window);
            //! The key point of .Net Forms integration is that the Owner property of the 
            //! window can be set to the Handle of the control
            helper.Owner = (IntPtr)hwnd;
            // Keeps the owned tool window from getting its own taskbar button.
            m_window.ShowInTaskbar = false;     //Remove the windows from taskbar
            m_window.SetupScaling();

            m_window.Left = (double)m_window.rcHostrect.Left;
            m_window.Top = (double)m_window.rcHostrect.Top;

            // The size comes from the host rectangle edges, e.g. Left 100 and Right 900 give a
            // width of 800.
            int width = m_window.rcHostrect.Right - m_window.rcHostrect.Left;
            int height = m_window.rcHostrect.Bottom - m_window.rcHostrect.Top;

            // A zero or negative width or height means no usable host rectangle, so the size is
            // derived from the content instead.
            if ((width > 0) && (height > 0))
            {
                m_window.Width = (double)width;
                m_window.Height = (double)height;
            }
            else
            {
                //Calculate offsets for the window
                MRECT wndRect;
                GetWindowRect(helper.Owner, out wndRect);
                MRECT clRect;
                GetClientRect(helper.Owner, out clRect);

                // The frame size is measured on the owner window, not on the WPF window. Example:
                // an owner window rect 816 wide with client Right 800 adds 16 to maingrid.Width;
                // the height works the same way using Top and Bottom.
                m_window.Width = m_window.maingrid.Width + (wndRect.Right - wndRect.Left - clRect.Right);
                m_window.Height = m_window.maingrid.Height + (wndRect.Bottom - wndRect.Top - clRect.Bottom);
            }
            //! Now it is safe to show the window
            m_window.Show();
            // This is the handle of the WPF window, the same one SetHostinfo returned.
            return helper.Handle;
        }

        /// <summary>
        /// A value of 1 removes three tabs; any other value leaves the tabs alone. Returns zero in
        /// every case.
        /// </summary>
        public IntPtr SetDialog(Int64 dialog)
        {
            if (dialog == 1)
            {

                // Tabs are removed from the highest index down, 4, then 3, then 0, so each removal
                // leaves the lower indices still pointing at the intended tabs. Removing index 0
                // first would shift the old tab 4 to index 3. This needs at least five tabs to be
                // present.
                m_window.tabcontrol.Items.RemoveAt(4);
                m_window.tabcontrol.Items.RemoveAt(3);
                m_window.tabcontrol.Items.RemoveAt(0);
            }
            return (IntPtr)0;
        }

        /// <summary>
        /// A nonzero hostinfo closes any existing window and builds a fresh Main. It stores the
        /// device handle and object name in it before LoadSettings runs, then returns the new
        /// window's handle. Zero returns zero and keeps the current window.
        /// </summary>
        public IntPtr SetHostinfo(Int64 hostinfo, string o)
        {
            if (hostinfo != 0)
            {
                if (m_window != null)
                {
                    m_window.Close();
                }
                m_window = new Main();
                m_window.globaldevicedata.hdev = hostinfo;
                m_window.globaldevicedata.objectname = o;
                m_window.LoadSettings();
                // Create the helper, and give it the WPF Window to work with
                WindowInteropHelper helper = new WindowInteropHelper(m_window);
                // The native window is created here, before the window is shown and before
                // SetWindowSize assigns the owner.
                return helper.EnsureHandle();
            }
            return (IntPtr)0;
        }


        /// <summary>
        /// Ignores both arguments and returns 0.
        /// </summary>
        public int OnTimer(int wParam, int lParam)
        {
            return 0;
        }

        /// <summary>
        /// Redraws the Bode plot line for channel ch. Returns 0.
        /// </summary>
        public int UpdatePlot(int ch)
        {
            m_window.bodeplot.UpdatePolyLine0(ch);
            return 0;
        }

        /// <summary>
        /// c indexes the per-channel arrays and idx is not used here. Commands without a case, and
        /// LEVEL, which arrives as a float through SetFloatData, are ignored. Returns 0 in every
        /// case.
        /// </summary>
        public int SetIntData(DSPControllerUI.CMD cmd, int c, int idx, int val)
        {
            switch (cmd)
            {
                case DSPControllerUI.CMD.FIRBYPASS:
                    m_window.globaldevicedata.firbypass[c] = val;
                    m_window.firwindow.FilterUpdated(c);
                    m_window.signalflowwindow.minifir[c].FilterUpdated(c);
                    break;
                case DSPControllerUI.CMD.MUTE:
                    m_window.globaldevicedata.mute[c] = val;
                    m_window.signalflowwindow.minimisc[c].SetMute(val);
                    break;
                case DSPControllerUI.CMD.CONFIGLEDS:
                    // Only the first byte of the channel's LED configuration is written. The cast
                    // keeps the low eight bits, e.g. 0x1FF becomes 0xFF in the default unchecked
                    // context.
                    m_window.globaldevicedata.configled[c][0] = (byte)val;
                    m_window.signalflowwindow.minimisc[c].SetLeds();
                    break;
                case DSPControllerUI.CMD.DIRTYFLAG:
                    // Any nonzero value sets the dirty flag and zero clears it.
                    m_window.signalflowwindow.DirtyFlag(val == 0 ? false : true);
                    break;
                case DSPControllerUI.CMD.LEVEL:
                    break;
            }
            return 0;
        }

        /// <summary>
        /// LEVEL is stored per channel. DELAYTEMP is not stored; it is passed to all three delay
        /// windows, so c and idx do not matter for it. Returns 0.
        /// </summary>
        public int SetFloatData(DSPControllerUI.CMD cmd, int c, int idx, float val)
        {
            switch (cmd)
            {
                case DSPControllerUI.CMD.LEVEL:
                    m_window.globaldevicedata.level[c] = val;
                    m_window.signalflowwindow.minimisc[c].SetLevel(val);
                    break;
                case DSPControllerUI.CMD.DELAYTEMP:
                    m_window.masterdelaywindow.SetTempValue(val);
                    m_window.linearraydelaywindow.SetTempValue(val);
                    m_window.outputdelaywindow.SetTempValue(val);
                    break;
            }
            return 0;
        }

        /// <summary>
        /// DESCRIPTION only updates the mini view and is not kept in globaldevicedata, while
        /// SPEAKER is stored per channel. PRESETTITLE and LOADPRESET ignore c. Returns 0.
        /// </summary>
        public int SetStringData(DSPControllerUI.CMD cmd, int c, int idx, string val)
        {
            switch (cmd)
            {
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

        /// <summary>
        /// Only SIDECHAIN_LIMITER_ACTIVE is handled; it shows or hides the side-chain limiter
        /// message. Returns 0.
        /// </summary>
        public int SetBoolData(DSPControllerUI.CMD cmd, int c, int idx, bool b)
        {
            switch (cmd)
            {
                case DSPControllerUI.CMD.SIDECHAIN_LIMITER_ACTIVE:
                    m_window.signalflowwindow.showSideChainLimiterMessage(b);
                    break;
            }
            return 0;
        }

        /// <summary>
        /// ptr must point to a native structure whose type matches cmd. Marshal.PtrToStructure
        /// copies it into a managed value, which is then stored in globaldevicedata. Returns 0.
        /// </summary>
        public int SetPtrData(DSPControllerUI.CMD cmd, int c, int idx, IntPtr ptr)
        {
            switch (cmd)
            {
                // idx selects the filter band within channel c. The shared eqfilterbank control
                // for that band is refreshed only while the master EQ window is visible and set to
                // channel c. It is passed the stored struct by ref.
                case DSPControllerUI.CMD.MASTEREQ:
                    {
                        int i = idx;
                        m_window.globaldevicedata.mastereqarray[c, i].eq = ((DSP.EQPARAMETER)Marshal.PtrToStructure(ptr, typeof(DSP.EQPARAMETER)));
                        if (m_window.mastereqwindow.IsVisible && m_window.mastereqwindow.Channel == c)
                        {
                            m_window.eqfilterbank.eqcontrols[i].SetParameter(ref m_window.globaldevicedata.mastereqarray[c, i].eq);
                        }
                        m_window.mastereqwindow.FilterUpdated(c, i);
                    }
                    break;
                // Same pattern as MASTEREQ, but it also refreshes the channel EQ mini view in the
                // signal flow.
                case DSPControllerUI.CMD.CHANNELEQ:
                    {
                        int i = idx;
                        m_window.globaldevicedata.channeleqarray[c, i].eq = ((DSP.EQPARAMETER)Marshal.PtrToStructure(ptr, typeof(DSP.EQPARAMETER)));
                        if (m_window.channeleqwindow.IsVisible && m_window.channeleqwindow.Channel == c)
                        {
                            m_window.eqfilterbank.eqcontrols[i].SetParameter(ref m_window.globaldevicedata.channeleqarray[c, i].eq);
                        }
                        m_window.channeleqwindow.FilterUpdated(c, i);
                        m_window.signalflowwindow.minichanneleq[c].FilterUpdated(i);
                    }
                    break;
                // Same pattern again, using the line-array EQ data, window and mini view.
                case DSPControllerUI.CMD.LINEARRAYEQ:
                    {
                        int i = idx;
                        m_window.globaldevicedata.linearrayeqarray[c, i].eq = ((DSP.EQPARAMETER)Marshal.PtrToStructure(ptr, typeof(DSP.EQPARAMETER)));
                        if (m_window.linearrayeqwindow.IsVisible && m_window.linearrayeqwindow.Channel == c)
                        {
                            m_window.eqfilterbank.eqcontrols[i].SetParameter(ref m_window.globaldevicedata.linearrayeqarray[c, i].eq);
                        }
                        m_window.linearrayeqwindow.FilterUpdated(c, i);
                        m_window.signalflowwindow.minilinearrayeq[c].FilterUpdated(i);
                    }
                    break;
                case DSPControllerUI.CMD.MASTERDELAY:
                    m_window.globaldevicedata.masterdelay[c] = ((DSP.MDELAY)Marshal.PtrToStructure(ptr, typeof(DSP.MDELAY)));
                    m_window.masterdelaywindow.SetDelay(c);
                    break;
                case DSPControllerUI.CMD.CHANNELDELAY:
                    // The channel delay is stored inside the crossover record, yet it refreshes
                    // the output delay window and mini view, just as OUTPUTDELAY does.
                    m_window.globaldevicedata.xoverarray[c].xoverex.delay = ((DSP.MDELAY)Marshal.PtrToStructure(ptr, typeof(DSP.MDELAY)));
                    m_window.outputdelaywindow.SetDelay(c);
                    m_window.signalflowwindow.minioutputdelay[c].SetDelay(c);
                    break;
                case DSPControllerUI.CMD.LINEARRAYDELAY:
                    m_window.globaldevicedata.linearraydelay[c] = ((DSP.MDELAY)Marshal.PtrToStructure(ptr, typeof(DSP.MDELAY)));
                    m_window.linearraydelaywindow.SetDelay(c);
                    m_window.signalflowwindow.minilinearraydelay[c].SetDelay(c);
                    break;
                case DSPControllerUI.CMD.OUTPUTDELAY:
                    m_window.globaldevicedata.outputdelay[c] = ((DSP.MDELAY)Marshal.PtrToStructure(ptr, typeof(DSP.MDELAY)));
                    m_window.outputdelaywindow.SetDelay(c);
                    m_window.signalflowwindow.minioutputdelay[c].SetDelay(c);
                    break;
                case DSPControllerUI.CMD.XOVEREX:
                    // Replaces the whole crossover record for channel c, including the delay field
                    // that CHANNELDELAY writes.
                    m_window.globaldevicedata.xoverarray[c].xoverex = ((DSP.XOVEREXPARAMETER)Marshal.PtrToStructure(ptr, typeof(DSP.XOVEREXPARAMETER)));
                    m_window.xoverwindow.FilterUpdated(c);
                    m_window.signalflowwindow.minixover[c].FilterUpdated();
                    break;
                case DSPControllerUI.CMD.FIRHEADER:
                    int sfh = Marshal.SizeOf(typeof(DSP.FIRHEADER));
                    int sfp = Marshal.SizeOf(typeof(DSP.MFIRPARAMETER));
                    // Only the FIR header is replaced; the rest of firparameter[c] is left as it
                    // was.
                    m_window.globaldevicedata.firparameter[c].header = ((DSP.FIRHEADER)Marshal.PtrToStructure(ptr, typeof(DSP.FIRHEADER)));
                    m_window.firwindow.FilterUpdated(c);
                    m_window.signalflowwindow.minifir[c].FilterUpdated(c);
                    break;
                case DSPControllerUI.CMD.SPEAKERPROTECTION:
                    // Speaker protection is kept as the thermal limiter part of the channel's
                    // dynamics record.
                    m_window.globaldevicedata.dynamicsarray[c].thermolimiter = ((DSP.MTHERMOLIMITER)Marshal.PtrToStructure(ptr, typeof(DSP.MTHERMOLIMITER)));
                    m_window.dynamicswindow.SetThermoLimiter(c);
                    m_window.signalflowwindow.minidynamics[c].SetThermoLimiter();
                    break;
                case DSPControllerUI.CMD.LIMITER:
                    m_window.globaldevicedata.dynamicsarray[c].limiter = ((DSP.MLIMITER)Marshal.PtrToStructure(ptr, typeof(DSP.MLIMITER)));
                    m_window.dynamicswindow.SetDynamics(c);
                    m_window.signalflowwindow.minidynamics[c].SetDynamics();
                    break;
                case DSPControllerUI.CMD.ROUTING:
                    // The routing view is a single control, told which channel's switch to update.
                    m_window.globaldevicedata.routing[c] = ((DSP.MROUTING)Marshal.PtrToStructure(ptr, typeof(DSP.MROUTING)));
                    m_window.signalflowwindow.minirouting.UpdateSwitch(c);
                    break;
                case DSPControllerUI.CMD.DEVICESETTING:
                    int sds = Marshal.SizeOf(typeof(DSPControllerUI.DEVICESETTING));
                    // Device settings are one record for the whole device, so c is not used.
                    m_window.globaldevicedata.devicesetting = ((DSPControllerUI.DEVICESETTING)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.DEVICESETTING)));
                    m_window.signalflowwindow.SetLoadedPreset("");
                    break;
                case DSPControllerUI.CMD.SUPERMETER_READING:
                    // The meter reading is one record for the device; c is not used. Only the
                    // dynamics window is refreshed.
                    m_window.globaldevicedata.supermeter_reading = ((DSPControllerUI.MSUPERMETER_READING)Marshal.PtrToStructure(ptr, typeof(DSPControllerUI.MSUPERMETER_READING)));
                    m_window.dynamicswindow.SetRealTimeData();
                    break;
                case DSPControllerUI.CMD.SIDECHAIN_LIMITER:
                    DSP.MLIMITEREQ p = ((DSP.MLIMITEREQ)Marshal.PtrToStructure(ptr, typeof(DSP.MLIMITEREQ)));
                    // Only the EQ part of the side chain limiter record is kept; the other fields
                    // of p are dropped.
                    m_window.globaldevicedata.dynamicsarray[c].limitereq.eq = p.eq;
                    m_window.dynamicswindow.SetDynamics(c);
                    m_window.signalflowwindow.minidynamics[c].SetDynamics();
                    break;
                // CLOSE takes no action here.
                case DSPControllerUI.CMD.CLOSE:
                    break;
            }
            return 0;
        }
    }
}
