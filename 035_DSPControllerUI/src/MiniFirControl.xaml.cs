/*
 * Shows one channel's FIR filter as a small response curve with a status indicator, and copies or
 * pastes that filter through the clipboard. Resizing the diagram rebuilds the per-pixel buffers
 * and polyline points, then calls OnTimer with zero to force a redraw. OnTimer takes a change
 * fingerprint in lParam. It reads the filter header, the filter parameters and the bypass flag
 * into the shared DEVICE record, and it redraws only when something new was read. GetFirPoints
 * fills the pixel buffers through the native library, UpdatePolyLine scales them into points, and
 * UpdateLeds colours the indicator. Copy writes the channel's FIRPARAMETER as raw bytes under the
 * "FIR" clipboard format, and paste reads them back and writes them to the device.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using DSP;
using System.IO;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for MiniFirControl.xaml
    /// </summary>
    public partial class MiniFirControl : UserControl
    {
        #region Dependency Properties
        public static readonly DependencyProperty ChannelProperty =
            DependencyProperty.Register("Channel", typeof(int), typeof(MiniFirControl), new FrameworkPropertyMetadata());
        public int Channel
        {
            get { return (int)GetValue(ChannelProperty); }
            set { SetValue(ChannelProperty, value); }
        }
        public static readonly DependencyProperty FilterColorProperty =
            DependencyProperty.Register("FilterColor", typeof(Color), typeof(MiniFirControl), new FrameworkPropertyMetadata(new PropertyChangedCallback(ChangeFilterColor)));
        public Color FilterColor
        {
            get { return (Color)GetValue(FilterColorProperty); }
            set { SetValue(FilterColorProperty, value); }
        }
        /// <summary>
        /// Property-changed callback that replaces the polyline's stroke with a new solid brush of
        /// the assigned colour, so the curve recolours as soon as FilterColor changes.
        /// </summary>
        public static void ChangeFilterColor(DependencyObject source, DependencyPropertyChangedEventArgs e)
        {
            MiniFirControl s = source as MiniFirControl;
            s.psingle.Stroke = new SolidColorBrush((Color)e.NewValue);
        }
        #endregion

        /// <summary>
        /// Shared device state assigned by the owner; OnTimer and UpdatePolyLine do nothing while
        /// it is null, and this channel's entries in its arrays are read and overwritten here.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Last nonzero lParam handled by OnTimer; a repeat of the same value skips the device
        /// reads.
        /// </summary>
        private int fingerprint = 0;

        /// <summary>
        /// Per-pixel-column magnitude and phase buffers, created on the first size change and
        /// filled by GetFirPoints.
        /// </summary>
        private DSP.MISCPIXELS pixels;

        #region PreviewCommand
        public static RoutedCommand CopyFirFilterCommand = new RoutedCommand("CopyFirFilterCommand", typeof(MiniFirControl));
        public static RoutedCommand PasteFirFilterCommand = new RoutedCommand("PasteFirFilterCommand", typeof(MiniFirControl));

        public void CopyFirFilterCommandPreviewCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }
        /// <summary>
        /// Enabled only while the clipboard holds data in the "FIR" format.
        /// </summary>
        public void CopyFirFilterCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = Clipboard.ContainsData("FIR");
        }
        public void CopyFirFilterCommandPreviewExecuted(object sender, ExecutedRoutedEventArgs e)
        {

        }
        public void CopyFirFilterCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {

        }
        /// <summary>
        /// Paste is offered only when the clipboard holds data in the "FIR" format, as written by
        /// copyfir_Click.
        /// </summary>
        public void PasteFirFilterCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = Clipboard.ContainsData("FIR");
        }
        /// <summary>
        /// Only marks the command handled so it routes no further; the paste itself is done by
        /// pastefir_Click.
        /// </summary>
        public void PasteFirFilterCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;

        }
        #endregion

        public MiniFirControl()
        {
            InitializeComponent();
        }

        private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Width is rounded to the nearest pixel, e.g. 199.6 gives 200 columns, so there is one
            // point and one buffer entry per pixel; the zero fingerprint then forces a full
            // refresh at the new size.
            InitializePolyLine((int)(diagram.ActualWidth + 0.5));
            OnTimer(0, 0);
        }

        private void diagram_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Refreshes only when becoming visible and after layout has given the diagram a width,
            // so the buffers and points sized by diagram_SizeChanged are in place.
            if ((bool)(e.NewValue) && diagram.ActualWidth != 0)
            {
                OnTimer(0, 0);
            }
        }

        private void UserControl_Loaded(object sender, EventArgs e)
        {

        }
        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {

        }

        /// <summary>
        /// Initializes the PolyLine with all Points needed for screen
        /// </summary>
        private void InitializePolyLine(int w)
        {
            // On the first call the buffers are created for width w and the method calls itself
            // once, so the inner pass takes the reinitialise branch; the zeroing and point
            // adjustment then run again with nothing left to change.
            if (pixels == null)
            {
                pixels = new MISCPIXELS(w);
                this.InitializePolyLine(w);
            }
            else
                pixels.InitializePixels(w);

            // Clears the buffers so that a redraw before GetFirPoints succeeds shows a flat line.
            for (int i = 0; i < w; i++)
            {
                // just set to zero
                pixels.logM[i] = 0.0;
                pixels.degPh[i] = 0.0;
            }
            Point p = new Point();
            // Grows or shrinks the point collection to exactly w entries and keeps existing
            // points; each new point's X equals its index, one unit per pixel.
            if (psingle.Points.Count < w)  // Not enough items in Points Collection
                for (int i = psingle.Points.Count; i < w; i++)  //Just add em unit length is right
                {
                    p.X = i;
                    psingle.Points.Add(p);
                }
            else if (psingle.Points.Count > w)
                for (int i = psingle.Points.Count - 1; i >= w; i--)
                    psingle.Points.RemoveAt(i); // Remove excess items
        }

        private void UpdatePolyLine(double w, double h)
        {
            if (globaldevicedata == null)
                return;
            // Scales the curve so that 50 units of logM span the diagram height; with h = 100 the
            // factor is 2, and a value of -3 becomes Y = -6.
            double heightfactor = h / 50.0;

            Point p = new Point();
            for (int i = 0; i < psingle.Points.Count; i++)
            {
                p.X = i;
                // A bypassed channel (flag value 1) is drawn as a flat line at zero, whatever the
                // buffered response.
                if(globaldevicedata.firbypass[Channel] == 1)
                    p.Y = 0.0;
                else
                    p.Y = heightfactor * pixels.logM[i];
                psingle.Points[i] = p;
            }
        }

        #region DeviceRelated
        [System.Runtime.InteropServices.DllImport("DeviceLibrary")]
        private static extern int GetFirPoints(long h, int chan, ref FIRHEADER firheader, int points, double[] l, double[] ph, double[] ll, double[] r);

        [System.Runtime.InteropServices.DllImport("DeviceLibrary")]
        private static extern int CopyPasteFir(long h, int chan, ref FIRHEADER firheader, int copy, int points, double[] l, double[] ph, double[] ll, double[] r);

        /// <summary>
        /// Fetches the channel's response for every pixel column from the native library, using the
        /// cached filter header, and copies magnitude and phase into pixels; returns true only when
        /// the native call returns nonzero.
        /// </summary>
        private bool GetFirPoints()
        {
            double[] logsum;
            double[] degphase;
            double[] logMleft = null;
            double[] logMright = null;

            // A zero handle means no device is open, so the buffers keep their previous contents.
            if (globaldevicedata.hdev == 0)
                return false;
            logsum = new double[pixels.Count];
            degphase = new double[pixels.Count];
            // The left and right magnitude arrays are passed to the native call, but their results
            // are not kept.
            logMleft = new double[pixels.Count];
            logMright = new double[pixels.Count];
            try
            {
                if (GetFirPoints(globaldevicedata.hdev, Channel, ref globaldevicedata.firparameter[Channel].firheader, pixels.Count, logsum, degphase, logMleft, logMright) != 0)
                {
                    for (int i = 0; i < pixels.logM.Count; i++)
                    {
                        pixels.logM[i] = logsum[i];
                        pixels.degPh[i] = degphase[i];
                    }
                    return true;
                }
            }
            catch (System.DllNotFoundException)
            {

            }
            catch (Exception ex)
            {
                // Any other failure is traced with the channel number and the method returns
                // false; a missing native library returns false without a trace.
                System.Diagnostics.Trace.TraceError("GetFirPoints failed for channel {0}: {1}", Channel, ex);
            }
            logsum = null;
            degphase = null;
            logMleft = null;
            logMright = null;
            return false;
        }

        private void UpdateLeds()
        {
            // The indicator is grey when the channel's FIR is bypassed and green otherwise; both
            // brushes come from resources.
            if (globaldevicedata.firbypass[Channel] == 1)
                fir.Background = (Brush)this.FindResource("minicontrolgray");
            else
                fir.Background = (Brush)this.FindResource("minicontrolgreen");
        }
        #endregion

        #region OnTimer
        /// <summary>
        /// lParam is a change fingerprint. Zero redraws from the cached state, a value equal to the
        /// last one returns at once, and any other value reads the device. Returns 0 on every path.
        /// </summary>
        public int OnTimer(int wParam, int lParam)
        {
            if (globaldevicedata == null)
                return 0;
            // Fingerprint 0 means update anyway
            if (lParam == 0)
            {
                // Forced path: recomputes the points from the cached header without reading the
                // header, parameters or bypass flag from the device.
                this.GetFirPoints();
                UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
                UpdateLeds();
                return 0;
            }
            if (fingerprint == lParam)
                return 0;
            fingerprint = lParam;

            bool redrawpolyline = false;

            // A return of 1 means a header was read; only then are the points recomputed and the
            // full parameter block fetched.
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, DATATYPE.FIRHEADER, Channel, 0, ref globaldevicedata.firparameter[Channel].firheader) == 1)
            {
                // Points are computed right after the header read and before firparameter[Channel]
                // is replaced below, so they use the freshly read header.
                redrawpolyline = this.GetFirPoints();
                // The mr request fields are filled before the MASTEREQ call, which receives mr by
                // reference; the parameter block is then taken from mr.lParam.
                globaldevicedata.mr.request = REQUESTTYPE.READ;
                globaldevicedata.mr.type = MDATATYPE.TYPE_FIR;
                globaldevicedata.mr.idc = globaldevicedata.firID[Channel];
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
                // Copies the unmanaged block at mr.lParam into the cached FIRPARAMETER, which also
                // replaces the header entry read above.
                globaldevicedata.firparameter[Channel] = (DSP.FIRPARAMETER)System.Runtime.InteropServices.Marshal.PtrToStructure(globaldevicedata.mr.lParam, typeof(DSP.FIRPARAMETER));
            }
            // update bypass
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.FIRBYPASS, Channel, 0, ref globaldevicedata.firbypass[Channel]) == 1)
                redrawpolyline = true;

            // redraw
            if (redrawpolyline)
            {
                // The redraw and indicator update happen once, after both the header read and the
                // bypass read.
                UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
                UpdateLeds();
            }
            return 0;
        }
        #endregion

        #region PasteCopy
        /// <summary>
        /// Rebuilds a FIRPARAMETER from the "FIR" clipboard stream by copying its marshalled size
        /// in bytes through an unmanaged buffer, then hands it to PasteFir; if the stream holds
        /// fewer bytes, the rest of the array stays zero.
        /// </summary>
        private void pastefir_Click(object sender, RoutedEventArgs e)
        {
            MemoryStream msr = Clipboard.GetData("FIR") as MemoryStream;
            if (msr == null)
                return;
            FIRPARAMETER fp = new FIRPARAMETER();
            int size = System.Runtime.InteropServices.Marshal.SizeOf(fp);
            byte[] arr = new byte[size];
            IntPtr pnt = System.Runtime.InteropServices.Marshal.AllocHGlobal(size);
            msr.Read(arr, 0, size);
            System.Runtime.InteropServices.Marshal.Copy(arr, 0, pnt, size);
            fp = (FIRPARAMETER)System.Runtime.InteropServices.Marshal.PtrToStructure(pnt, typeof(DSP.FIRPARAMETER));
            System.Runtime.InteropServices.Marshal.FreeHGlobal(pnt);
            PasteFir(ref fp);
        }

        /// <summary>
        /// Writes a filter block to the device through the MASTEREQ function, mirrors it into the
        /// cached parameters and redraws the curve; the structure is marshalled into the buffer
        /// that mr.lParam already points to.
        /// </summary>
        public void PasteFir(ref DSP.FIRPARAMETER firparameter)
        {
            globaldevicedata.mr.request = REQUESTTYPE.WRITE;
            globaldevicedata.mr.type = MDATATYPE.TYPE_FIR;
            globaldevicedata.mr.idc = globaldevicedata.firID[Channel];
            int size = System.Runtime.InteropServices.Marshal.SizeOf(firparameter);
            System.Runtime.InteropServices.Marshal.StructureToPtr(firparameter, globaldevicedata.mr.lParam, true);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
            // The cache is updated before GetFirPoints so that the redraw uses the pasted header.
            globaldevicedata.firparameter[Channel] = firparameter;
            GetFirPoints();
            UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
        }

        /// <summary>
        /// The inverse of pastefir_Click: marshals the channel's cached FIRPARAMETER into an
        /// unmanaged buffer, copies its bytes into a memory stream and places that stream on the
        /// clipboard under "FIR".
        /// </summary>
        private void copyfir_Click(object sender, RoutedEventArgs e)
        {
            DSP.FIRPARAMETER fp = new DSP.FIRPARAMETER();
            int size = System.Runtime.InteropServices.Marshal.SizeOf(fp);
            fp = globaldevicedata.firparameter[Channel];
            byte[] arr = new byte[size];
            IntPtr pnt = System.Runtime.InteropServices.Marshal.AllocHGlobal(size);
            System.Runtime.InteropServices.Marshal.StructureToPtr(fp, pnt, true);
            System.Runtime.InteropServices.Marshal.Copy(pnt, arr, 0, size);
            MemoryStream msw = new MemoryStream(size);
            msw.Write(arr, 0, size);
            Clipboard.SetData("FIR", msw);
            // The unmanaged buffer is released only after its bytes have been copied into the
            // stream.
            System.Runtime.InteropServices.Marshal.FreeHGlobal(pnt);
        }
        #endregion

    }
}
