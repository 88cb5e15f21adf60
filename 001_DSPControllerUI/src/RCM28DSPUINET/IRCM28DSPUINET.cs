/*
 * Declares a COM-visible interface through which a host sets up window, dialog and host
 * information, forwards timer ticks and plot refreshes, and pushes values addressed by a CMD code,
 * an int c and an index.
 */
using System;
using System.Runtime.InteropServices;
using QuasaRel;
using DSPControllerUI;
using System.Collections.ObjectModel; // ObservableCollection


// Control interface methods are called from the IRIS controller.
namespace RCM28DSPUINET
{
    [ComVisible(true)]
    public interface IRCM28DSPUINET {
        IntPtr SetWindowSize(int hwnd);
        IntPtr SetDialog(long dialog);
        IntPtr SetHostinfo(long hostinfo, string o);

        int OnTimer(int wParam, int lParam);
        int UpdatePlot(int ch);

        /// <summary>
        /// The five setters share the same cmd, c and idx arguments and differ only in the value
        /// type.
        /// </summary>
        int SetFloatData(CMD cmd, int c, int idx, float v);
        int SetStringData(CMD cmd, int c, int idx, string v);
        int SetIntData(CMD cmd, int c, int idx, int v);
        int SetPtrData(CMD cmd, int c, int idx, IntPtr ptr);
        int SetBoolData(CMD cmd, int c, int idx, bool b);
    }
}
