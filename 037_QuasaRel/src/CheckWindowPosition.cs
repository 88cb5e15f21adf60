/*
 * Keeps a window rectangle, given by its top-left corner and size, on the usable area of a monitor
 * and writes back the adjusted corner. CalcRect first asks Win32 whether the rectangle touches any
 * monitor. It then reads the work area of the nearest monitor and shifts each axis separately. An
 * off-screen rectangle is pulled in only once it lies wholly past an edge, while an on-screen one
 * is pulled in once less than half of it stays inside.
 */
using System.Runtime.InteropServices;

namespace QuasaRel
{
    /// <summary>
    /// Field order Left, Top, Right, Bottom matches the Win32 RECT layout that MonitorFromRect and
    /// GetMonitorInfo read through the marshalled structs.
    /// </summary>
    public struct ICRECT
    {
        public int Left;
        public int Top;
        public int Right;
        public int Bottom;
    }

    /// <summary>
    /// Mirrors Win32 MONITORINFO; rcWork is the monitor area without taskbars, and cbSize must hold
    /// the struct's size before GetMonitorInfo is called.
    /// </summary>
    public struct MMONITORINFO
    {
        public int cbSize;
        public ICRECT rcMonitor;
        public ICRECT rcWork;
        public int dwFlags;
    }
    public class CheckWindowPosition
    {
        /// <summary>
        /// With this flag MonitorFromRect returns IntPtr.Zero when the rectangle meets no monitor,
        /// which is how CalcRect tells a fully off-screen window apart; the nearest flag always
        /// yields a monitor.
        /// </summary>
        const uint MONITOR_DEFAULTTONULL = 0;
        const uint MONITOR_DEFAULTTONEAREST = 2;

        [DllImport("user32.dll", EntryPoint = "MonitorFromRect")]
        static public extern System.IntPtr MonitorFromRect(ref ICRECT lpRect, uint dwFlags);

        [DllImport("user32.dll", EntryPoint = "GetMonitorInfo")]
        static public extern bool GetMonitorInfo(System.IntPtr hMonitor, ref MMONITORINFO lpmi);

        /// <summary>
        /// Only x and y are assigned; width and height are passed by ref but left unchanged. If
        /// GetMonitorInfo fails, the position comes back as given.
        /// </summary>
        static public void CalcRect(ref int x, ref int y, ref int width, ref int height)
        {
            var rect = new ICRECT();
            rect.Left = x;
            rect.Top = y;
            rect.Right = x + width;
            rect.Bottom = y + height;

            uint flag = MONITOR_DEFAULTTONULL;
            var hprimaryMonitor = MonitorFromRect(ref rect, flag);

            if (hprimaryMonitor == System.IntPtr.Zero)
            {
                flag = MONITOR_DEFAULTTONEAREST;
                hprimaryMonitor = MonitorFromRect(ref rect, flag);
                var minfo = new MMONITORINFO();
                minfo.cbSize = Marshal.SizeOf(minfo);

                if (GetMonitorInfo(hprimaryMonitor, ref minfo))
                {
                    // Example: work area 0..1920 wide, x = 2000, width = 400; Left 2000 > 1920, so
                    // Left becomes 1920 - 400 = 1520, flush with the right edge. The vertical
                    // checks below are independent, so one axis, both or neither can move.
                    if (rect.Left > minfo.rcWork.Right)
                    {
                        rect.Left = minfo.rcWork.Right - width;
                        rect.Right = rect.Left + width;
                    }
                    else if (rect.Right < minfo.rcWork.Left)
                    {
                        rect.Left = minfo.rcWork.Left;
                        rect.Right = rect.Left + width;
                    }
                    if (rect.Top > minfo.rcWork.Bottom)
                    {
                        rect.Top = minfo.rcWork.Bottom - height;
                        rect.Bottom = rect.Top + height;
                    }
                    else if (rect.Bottom < minfo.rcWork.Top)
                    {
                        rect.Top = minfo.rcWork.Top;
                        rect.Bottom = rect.Top + height;
                    }
                }
            }
            else
            {
                flag = MONITOR_DEFAULTTONEAREST;
                hprimaryMonitor = MonitorFromRect(ref rect, flag);
                var minfo = new MMONITORINFO();
                minfo.cbSize = Marshal.SizeOf(minfo);
                if (GetMonitorInfo(hprimaryMonitor, ref minfo))
                {
                    // Half-size threshold: with rcWork.Right = 1920 and width = 400, x = 1750
                    // exceeds 1720 and is moved to 1520, while x = 1700 stays because more than
                    // half the window is still visible.
                    if (rect.Left > minfo.rcWork.Right - width / 2)
                    {
                        rect.Left = minfo.rcWork.Right - width;
                        rect.Right = rect.Left + width;
                    }
                    else if (rect.Right < minfo.rcWork.Left + width / 2)
                    {
                        rect.Left = minfo.rcWork.Left;
                        rect.Right = rect.Left + width;
                    }
                    if (rect.Top > minfo.rcWork.Bottom - height / 2)
                    {
                        rect.Top = minfo.rcWork.Bottom - height;
                        rect.Bottom = rect.Top + height;
                    }
                    else if (rect.Bottom < minfo.rcWork.Top + height / 2)
                    {
                        rect.Top = minfo.rcWork.Top;
                        rect.Bottom = rect.Top + height;
                    }
                }
            }
            // Right and Bottom are kept in step above, but only the corner is returned to the
            // caller.
            x = rect.Left;
            y = rect.Top;
        }
    }
}
