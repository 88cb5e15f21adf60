/*
 * Exposes a COM-visible bridge through which a native host drives one graphic-equalizer window.
 * The host first calls SetHostinfo to create the window, load its saved settings and get a native
 * handle, then SetWindowSize to parent, place and show it. The other members dereference the
 * window, so they need SetHostinfo to have run with a nonzero value. The Set*Data calls route a
 * command, channel and band index into the shared device data and then into the equalizer view,
 * and UpdatePlot redraws one channel's curve.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Interop;

namespace GraphicMILANO
{
    [ComVisible(true)]
    public class GraphicEQUIInterface : IGraphicMILANO
    {
        /// <summary>
        /// The one window this bridge owns; it is null until SetHostinfo runs, and each later
        /// nonzero call replaces it.
        /// </summary>
        Main m_window;

        [DllImport("GraphicEQ2UI", EntryPoint = "fnPtrCommand")]
        static extern bool fnPtrCommand(Int64 h, DSPControllerUI.CMD cmd, Int32 c, Int32 idx, Int32 val);
 
        [DllImport("GraphicEQ2UI", EntryPoint = "fnUnLoad")]
        public static extern void fnUnLoad(IntPtr hWnd);

        public struct MRECT { public int Left; public int Top; public int Right; public int Bottom; }
        [DllImport("user32.dll")]
        public static extern bool GetClientRect(IntPtr hWnd, out MRECT lpRect);
        [DllImport("user32.dll")]
        public static extern bool GetWindowRect(IntPtr hWnd, out MRECT lpRect);
        
        /// <summary>
        /// Makes the host window the owner, keeps this window off the taskbar and places it at the
        /// saved host rectangle. If that rectangle has no width or height, the size is derived so
        /// the client area fits the main grid: if the owner's outer width is 816 and its client
        /// width 800, the width becomes maingrid.Width + 16. The frame is measured on the owner
        /// handle. Returns this window's native handle.
        /// </summary>
        public IntPtr SetWindowSize(int hwnd)
        {
            WindowInteropHelper wih = new WindowInteropHelper(m_window);
            wih.Owner = new IntPtr(hwnd);
            m_window.ShowInTaskbar = false;
            m_window.SetupScaling();
            m_window.Left = m_window.rcHostrect.Left;
            m_window.Top = m_window.rcHostrect.Top;

            int w = m_window.rcHostrect.Right - m_window.rcHostrect.Left; 
            int h = m_window.rcHostrect.Bottom - m_window.rcHostrect.Top ;

            if(w <= 0 || h <= 0)
            {
                MRECT outrect;
                GetWindowRect(wih.Owner, out outrect);
                MRECT clientrect;
                GetClientRect(wih.Owner, out clientrect);
                m_window.Width = m_window.maingrid.Width + (outrect.Right - outrect.Left) - clientrect.Right;
                m_window.Height = m_window.maingrid.Height + (outrect.Bottom - outrect.Top) - clientrect.Bottom;
            }
            else
            {
                m_window.Width = w;
                m_window.Height= h;
            }
            m_window.Show();

            return wih.Handle;
        }

        public IntPtr SetDialog(long dialog)
        {
            return IntPtr.Zero;
        }

        /// <summary>
        /// A zero hostinfo leaves any existing window untouched and returns a zero handle.
        /// Otherwise the old window is closed first, so its Closed handler unloads its own device
        /// handle before the new window's fields are set.
        /// </summary>
        public IntPtr SetHostinfo(long hostinfo, string o)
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
                // EnsureHandle creates the native window, which has not yet been shown.
                WindowInteropHelper wih = new WindowInteropHelper(m_window);
                return wih.EnsureHandle();
            }
            return IntPtr.Zero;
        }

        public int OnTimer(int wParam, int lParam)
        {

            return 0;
        }

        public int UpdatePlot(int ch)
        {
            m_window.bodeplot.UpdatePolyLine0(ch);
            return 0;
        }

        /// <summary>
        /// Any nonzero val means true. For BYPASS, idx is the band: its bit in the channel's bypass
        /// mask, its per-band flag and its on-screen state are all set, then the filter is redrawn.
        /// Commands not listed have no effect.
        /// </summary>
        public int SetIntData(DSPControllerUI.CMD cmd, int c, int idx, int val)
        {
            switch (cmd)
            {
                case DSPControllerUI.CMD.BYPASS:
                    DSPControllerUI.BIT.setonebit(ref m_window.globaldevicedata.graphiceq[c].bypass, idx, (val == 0) ? false : true);
                    m_window.globaldevicedata.graphicseqarray[c, idx].eq.bypass = (val == 0) ? false : true;
                    m_window.graphiceqwindow.SetBypass(c, idx, (val == 0) ? false : true);
                    m_window.graphiceqwindow.FilterUpdated(c, idx);
                    break;
                case DSPControllerUI.CMD.EQTYPE:
                    m_window.graphiceqwindow.SetFilterType(c, val);
                    break;
            }
            return 0;
        }
        public int SetFloatData(DSPControllerUI.CMD cmd, int c, int idx, float val)
        {
            switch (cmd)
            {
                case DSPControllerUI.CMD.GAIN:
                    // The chained assignment stores the same gain in the channel's value array and
                    // in the band's filter record, keeping the two in step.
                    m_window.globaldevicedata.graphiceq[c].v[idx] = m_window.globaldevicedata.graphicseqarray[c, idx].eq.gain = val;
                    m_window.graphiceqwindow.SetLevel(c,idx, val);
                    m_window.graphiceqwindow.FilterUpdated(c, idx);
                    break;
                case DSPControllerUI.CMD.EQQUALITY:
                    m_window.graphiceqwindow.SetFilterQuality(c, val);
                    break;
            }
            return 0;
        }
        public int SetStringData(DSPControllerUI.CMD cmd, int c, int idx, string val)
        {
            switch (cmd)
            {
                case DSPControllerUI.CMD.CAPTION:
                    m_window.graphiceqwindow.SetCaption(val);
                    break;
            }
            return 0;
        }
        public int SetPtrData(DSPControllerUI.CMD cmd, int c, int idx, IntPtr ptr)
        {
            switch (cmd)
            {
                case DSPControllerUI.CMD.CLOSE:
                    break;
                case DSPControllerUI.CMD.AUDIOINPUT:
                    break;
                case DSPControllerUI.CMD.GRAPHICSEQ:
                    break;
            }
            return 0;
        }
    }
}
