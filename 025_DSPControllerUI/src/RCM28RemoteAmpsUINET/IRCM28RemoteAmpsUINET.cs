using System;
using System.Runtime.InteropServices;
using DSPControllerUI;

namespace RCM28RemoteAmpsUINET
{
    /// <summary>
    /// COM interface the host calls on RCM28RemoteAmpUIUIInterface, in declaration order; it holds
    /// the methods that class implements (the shape of IRCM28DSPUINET).
    /// </summary>
    [ComVisible(true)]
    public interface IRCM28RemoteAmpsUINET
    {
        IntPtr SetWindowSize(int hwnd);
        IntPtr SetDialog(long dialog);
        IntPtr SetHostinfo(long hostinfo, string o);

        int OnTimer(int wParam, int lParam);
        int UpdatePlot(int ch);

        int SetFloatData(CMD cmd, int c, int idx, float v);
        int SetStringData(CMD cmd, int c, int idx, string v);
        int SetIntData(CMD cmd, int c, int idx, int v);
        int SetPtrData(CMD cmd, int c, int idx, IntPtr ptr);
        int SetBoolData(CMD cmd, int c, int idx, bool b);
    }
}
