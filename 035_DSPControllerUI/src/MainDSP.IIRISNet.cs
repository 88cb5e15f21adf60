using System;
using System.Windows.Interop;

namespace DSPControllerUI
{
    /// <summary>
    /// The host-facing side of the DSP panel: the host creates MainDSP and calls it through IIRISNet
    /// (SetHostinfo, SetBrand, SetWindowSize, SetDialog, then OnTimer, which MainDSP.xaml.cs holds),
    /// in the order the other plug-ins' UIInterface classes serve.
    /// </summary>
    public partial class MainDSP : IIRISNet
    {
        /// <summary>Stores the device handle and object name, loads the saved layout and returns the window handle.</summary>
        public IntPtr SetHostinfo(long hostinfo, string o)
        {
            globaldevicedata.hdev = hostinfo;
            globaldevicedata.objectname = o;
            LoadSettings();
            return new WindowInteropHelper(this).EnsureHandle();
        }

        /// <summary>Takes the brand by name (NEUTRAL, GALLADEX, EV, any case); an unknown name gives NEUTRAL.</summary>
        public void SetBrand(string o)
        {
            Enum.TryParse(o, true, out globaldevicedata.brand);
        }

        /// <summary>
        /// Owned by the host window, placed on the saved host rectangle (the design size when there
        /// is none) and shown.
        /// </summary>
        public IntPtr SetWindowSize(int hwnd)
        {
            var wih = new WindowInteropHelper(this);
            wih.Owner = (IntPtr)hwnd;
            ShowInTaskbar = false;
            SetupScaling();
            Left = rcHostrect.Left;
            Top = rcHostrect.Top;
            if (rcHostrect.Right > rcHostrect.Left && rcHostrect.Bottom > rcHostrect.Top)
            {
                Width = rcHostrect.Right - rcHostrect.Left;
                Height = rcHostrect.Bottom - rcHostrect.Top;
            }
            Show();
            return wih.Handle;
        }

        /// <summary>The panel has no tabs to strip (as in the graphic-EQ plug-in); returns a null handle.</summary>
        public IntPtr SetDialog(long dialog)
        {
            return IntPtr.Zero;
        }
    }
}
