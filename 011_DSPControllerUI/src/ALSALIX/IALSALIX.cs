/*
 * Declares a COM-visible interface that takes window setup, dialog and host handles, timer calls
 * and plot updates, plus five setters that each pass a CMD value, two integers and one typed
 * value.
 */
using System;
using System.Runtime.InteropServices;
using DSPControllerUI;

namespace ALSALIX
{
	[ComVisible(true)]
	public interface IALSALIX
	{
		nint SetNrOfChannels( int hwnd, bool tgx );

		nint SetWindowSize(int hwnd);

		nint SetDialog(long dialog);

		nint SetHostinfo(long hostinfo, string o);

		int OnTimer(int wParam, int lParam);

		int UpdatePlot(int ch);

		int SetFloatData(DSPControllerUI.CMD cmd, int c, int idx, float v);

		int SetStringData(DSPControllerUI.CMD cmd, int c, int idx, string v);

		int SetIntData(DSPControllerUI.CMD cmd, int c, int idx, int v);

		int SetPtrData(DSPControllerUI.CMD cmd, int c, int idx, nint ptr);

		int SetBoolData(DSPControllerUI.CMD cmd, int c, int idx, bool b);
	}
}
