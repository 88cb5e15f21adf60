/*
 * Defines a COM-visible interface that a host calls to set window and dialog state, forward timer
 * messages, refresh plots and push typed values keyed by a CMD and two integer indices.
 */
using System;
using System.Runtime.InteropServices;
using DSPControllerUI;

namespace RCM28DSPUINET
{
    [ComVisible(true)]
    public interface IRCM28DSPUINET
    {
        IntPtr SetWindowSize(int hwnd);
        IntPtr SetDialog(Int64 dialog);
        IntPtr SetHostinfo(Int64 hostinfo, string o);
        int OnTimer(int wParam, int lParam);
        int UpdatePlot(int ch);

         int SetFloatData(CMD cmd, int c, int idx, float v);
        int SetStringData(CMD cmd, int c, int idx, string v);
        int SetIntData(CMD cmd, int c, int idx, int v);
        int SetPtrData(CMD cmd, int c, int idx, IntPtr ptr);
    }
}
