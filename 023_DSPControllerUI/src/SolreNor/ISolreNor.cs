/*
 * Declares the COM-visible interface for setting up a window from a handle or from 64-bit dialog
 * and host-info values, driving refreshes through OnTimer and UpdatePlot, and pushing typed values
 * through five setters.
 */
using System;
using System.Runtime.InteropServices;

namespace SolreNor
{
    [ComVisible(true)]
    public interface ISolreNor
    {
        IntPtr SetNrOfChannels(int hwnd, bool tgx);
        IntPtr SetWindowSize(int hwnd);
        IntPtr SetDialog(Int64 dialog);
        IntPtr SetHostinfo(Int64 hostinfo, string o);
        int OnTimer(Int32 wParam, Int32 lParam);
        int UpdatePlot(Int32 ch);
        /// <summary>
        /// The five Set*Data methods share one shape, a command, c and idx followed by a value of
        /// their own type.
        /// </summary>
        int SetFloatData(DSPControllerUI.CMD cmd, int c, int idx, float v);
        int SetStringData(DSPControllerUI.CMD cmd, int c, int idx, string v);
        int SetIntData(DSPControllerUI.CMD cmd, int c, int idx, int v);
        int SetPtrData(DSPControllerUI.CMD cmd, int c, int idx, IntPtr ptr);
        int SetBoolData(DSPControllerUI.CMD cmd, int c, int idx, bool b);
    }
}
