/*
 * Shows one channel's graphic equaliser as a summed response curve with a status indicator, and
 * copies or pastes the whole band set through the clipboard. The device record for the bank is
 * compact: one shared quality and filter-type code, a gain per band in v, and a packed bypass bit
 * per band. OnTimer expands this record into 31 per-band entries of graphicseqarray, computes each
 * band's filter and renders its response into a PIXELS buffer. UpdatePolyLine adds the buffers
 * column by column, and UpdateLeds shows green unless every band is bypassed. PasteGraphicEQ runs
 * the reverse path, folding per-band parameters back into the compact record and writing it to the
 * device. InitializePolyLine has to run, on the diagram's first size change, before OnTimer can
 * use the pixel buffers.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;
using DSP;
using System.IO;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for MiniGraphicEQControl.xaml
    /// </summary>
    public partial class MiniGraphicEQControl : UserControl
    {
        #region DependencyProperties
        // The DependencyProperty as the backing store for Channel.
        public static readonly DependencyProperty ChannelProperty =
            DependencyProperty.Register("Channel", typeof(int), typeof(MiniGraphicEQControl), new FrameworkPropertyMetadata());
        public int Channel
        {
            get { return (int)GetValue(ChannelProperty); }
            set { SetValue(ChannelProperty, value); }
        }
        public static readonly DependencyProperty NrOfEQProperty =
            DependencyProperty.Register("NrOfEQ", typeof(int), typeof(MiniGraphicEQControl), new FrameworkPropertyMetadata(new PropertyChangedCallback(ChangeNrOfEQ)));
        public int NrOfEQ
        {
            get { return (int)GetValue(NrOfEQProperty); }
            set { SetValue(NrOfEQProperty, value); }
        }
        /// <summary>
        /// Registered as the change callback for NrOfEQ but takes no action; the pixel array keeps
        /// the length it had when first allocated.
        /// </summary>
        public static void ChangeNrOfEQ(DependencyObject source, DependencyPropertyChangedEventArgs e)
        {
        }
        public static readonly DependencyProperty FilterColorProperty =
            DependencyProperty.Register("FilterColor", typeof(Color), typeof(MiniGraphicEQControl), new FrameworkPropertyMetadata(new PropertyChangedCallback(ChangeFilterColor)));
        public Color FilterColor
        {
            get { return (Color)GetValue(FilterColorProperty); }
            set { SetValue(FilterColorProperty, value); }
        }
        /// <summary>
        /// Recolours the summed curve with a new solid brush whenever FilterColor changes.
        /// </summary>
        public static void ChangeFilterColor(DependencyObject source, DependencyPropertyChangedEventArgs e)
        {
            MiniGraphicEQControl s = source as MiniGraphicEQControl;
            s.psingle.Stroke = new SolidColorBrush((Color)e.NewValue);
        }
        #endregion

        /// <summary>
        /// Shared device state assigned by the owner; OnTimer returns at once while it is null.
        /// Both the compact graphiceq record and the per-band graphicseqarray for this channel are
        /// read and written here.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Last nonzero lParam processed by OnTimer, used to skip repeated refreshes.
        /// </summary>
        private int fingerprint = 0;

        /// <summary>
        /// Coefficient grid and sample rate shared by every band's filter calculation; created in
        /// the constructor and resized with the diagram.
        /// </summary>
        private COEFF coeff;
        /// <summary>
        /// One response buffer per band, indexed like the bands in graphicseqarray and allocated
        /// with NrOfEQ entries on the first resize.
        /// </summary>
        private PIXELS[] pixels;   // array of peq pixels
        /// <summary>
        /// Lookup used by getonebit, indexed by a bit's position within its byte.
        /// </summary>
        private static byte[] bitmasktable = { 0x80, 0x40, 0x20, 0x10, 0x08, 0x04, 0x02, 0x01 };

        /// <summary>
        /// Filter-type codes as stored in the device record; GetFilterType and PasteGraphicEQ
        /// translate between them and FILTERTYPES.
        /// </summary>
        private enum FT
        {
            S = 0,
            C = 1,
            P = 2
        };

        #region Commands
        public static RoutedCommand CopyEQFilterBankCommand = new RoutedCommand("CopyEQFilterBankCommand", typeof(MiniGraphicEQControl));

        public void CopyEQFilterBankCommandPreviewCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
        }
        public void CopyEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            //always true; everything is copyable
            e.CanExecute = true;
        }
        public void CopyEQFilterBankCommandPreviewExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }
        public void CopyEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        public static RoutedCommand PasteEQFilterBankCommand = new RoutedCommand("PasteEQFilterBankCommand", typeof(MiniGraphicEQControl));

        /// <summary>
        /// Paste is offered only when the clipboard holds the "GRAPHICEQFILTERBANK" format, as
        /// written by copyeqbank_Click.
        /// </summary>
        public void PasteEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = Clipboard.ContainsData("GRAPHICEQFILTERBANK");
        }
        /// <summary>
        /// Only marks the command handled; the paste itself is done by pasteeqbank_Click.
        /// </summary>
        public void PasteEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }
        #endregion

        public MiniGraphicEQControl()
        {
            InitializeComponent();
            // coeff must exist before the first size change, because InitializePolyLine resizes
            // it.
            coeff = new COEFF();
        }

        private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Widths are truncated here, e.g. 199.6 gives 199 columns; the zero fingerprint then
            // rebuilds every band from cached data at the new size.
            InitializePolyLine((int)(diagram.ActualWidth), (int)(diagram.ActualHeight));
            OnTimer(0, 0);
        }

        private void diagram_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Refreshes only on becoming visible once layout has given the diagram a width, so the
            // buffers sized by diagram_SizeChanged exist.
            if ((bool)(e.NewValue) && diagram.ActualWidth != 0)
            {
                OnTimer(0, 0);
            }
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {

        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {

        }

        /// <summary>
        /// Initializes the PolyLine with all Points needed for screen
        /// Also Initializes The PEQPixels
        /// </summary>
        private void InitializePolyLine(int w, int h)
        {
            // The coefficient grid is resized to w first, and the band buffers below are sized to
            // the same width.
            coeff.InitializeCoeff(w);
            /* Initialize the Line Graph*/
            Point p = new Point();
            // w is already an integer, so adding 0.5 and truncating leaves it unchanged, which
            // matches the truncation in UpdatePolyLine.
            int wi = (int)(w + 0.5);
            if (psingle.Points.Count < wi)  // Not enough items in Points Collection
                for (int i = psingle.Points.Count; i < wi; i++)  //Just add em unit length is right
                {
                    p.X = (double)i;
                    psingle.Points.Add(p);
                }
            else if (psingle.Points.Count > wi)
                for (int i = psingle.Points.Count - 1; i >= wi; i--)
                    psingle.Points.RemoveAt(i); // Remove excess items

            /*Initialize the EQ Pixel Buffers*/
            if (pixels == null)
                pixels = new PIXELS[NrOfEQ];

            // The array is created only once; each later resize reinitialises the existing buffers
            // to the new width.
            for (int j = 0; j < NrOfEQ; j++)
            {
                if (pixels[j] == null)
                    pixels[j] = new PIXELS(w);
                else
                    pixels[j].InitializePixels(w);
            }
        }

        /// <summary>
        /// Updates the PolyLine with the new height information
        /// </summary>
        private void UpdatePolyLine(double w, double h)
        {
            // Each column's Y is the sum of all band magnitudes, scaled so that 50 units span the
            // height; with h = 50, bands at -1 and +3 give Y = 2.
            double heightfactor = h / 50.0;
            // Truncates the width the same way as the size handler so the loop stays within the
            // existing point count.
            int wi = (int)w;

            Point p = new Point();
            for (int i = 0; i < wi; i++)
            {
                p.X = (double)i;
                p.Y = 0;
                for (int j = 0; j < NrOfEQ; j++)
                {
                    p.Y += heightfactor * pixels[j].logM[i];
                }
                psingle.Points[i] = p;
            }
        }

        #region Helperfunctions
        /// <summary>
        /// Translates the device's filter code into a FILTERTYPES value: S gives PEQ, C gives
        /// CONSTANT_Q and P gives PROPORTIONAL_Q, and any other code falls back to CONSTANT_Q.
        /// </summary>
        private FILTERTYPES GetFilterType(byte ft)
        {
            switch ((FT)ft)
            {
                case FT.S: return FILTERTYPES.PEQ;
                case FT.C: return FILTERTYPES.CONSTANT_Q;
                case FT.P: return FILTERTYPES.PROPORTIONAL_Q;
            }
            return FILTERTYPES.CONSTANT_Q;  //Default set it to constant Q
        }

        /// <summary>
        /// Reads bit idx of a packed bit field: idx &gt;&gt; 3 picks the byte and idx &amp; 7 picks
        /// the bitmasktable entry, so idx = 10 tests entry 2 of byte 1.
        /// </summary>
        private bool getonebit(ref byte[] bf, int idx)
        {
            int bytenr = idx >> 3;
            if ((bf[bytenr] & bitmasktable[idx & 0x07]) == 0)
                return false;
            return true;
        }

        private void UpdateLeds()
        {
            bool allbypass = true;
            // The indicator is grey only if all 31 bands are bypassed; the first active band ends
            // the scan and turns it green.
            for (int i = 0; i < 31; i++)
            {
                if (globaldevicedata.graphicseqarray[Channel, i].eq.bypass == false)
                {
                    allbypass = false;
                    break;
                }
            }
            if (allbypass)
                peq.Background = (Brush)this.FindResource("minicontrolgray");
            else
                peq.Background = (Brush)this.FindResource("minicontrolgreen");
        }
        #endregion

        #region OnUserChanged
        /// <summary>
        /// Rebuilds a GRAPHICEQBANK from the clipboard stream by copying its marshalled size in
        /// bytes through an unmanaged buffer, then passes it to PasteGraphicEQ; a missing entry, or
        /// one that is not a MemoryStream, does nothing.
        /// </summary>
        private void pasteeqbank_Click(object sender, RoutedEventArgs e)
        {
            MemoryStream msr = Clipboard.GetData("GRAPHICEQFILTERBANK") as MemoryStream;
            if (msr == null)
                return;
            GRAPHICEQBANK geqb = new GRAPHICEQBANK();
            int size = System.Runtime.InteropServices.Marshal.SizeOf(geqb);
            byte[] arr = new byte[size];
            IntPtr pnt = System.Runtime.InteropServices.Marshal.AllocHGlobal(size);
            msr.Read(arr, 0, size);
            System.Runtime.InteropServices.Marshal.Copy(arr, 0, pnt, size);
            geqb = (GRAPHICEQBANK)System.Runtime.InteropServices.Marshal.PtrToStructure(pnt, typeof(GRAPHICEQBANK));
            System.Runtime.InteropServices.Marshal.FreeHGlobal(pnt);
            PasteGraphicEQ(ref geqb);
        }
        public void PasteGraphicEQ(ref DSP.GRAPHICEQBANK eqb)
        {
            // The band count is capped at 31, so a bank claiming 40 bands applies only its first
            // 31.
            if (eqb.nrofeq > 31) eqb.nrofeq = 31;
            // The compact record holds one quality and one filter code for the whole bank, so both
            // are taken from the first band; an empty bank leaves them unchanged.
            if (eqb.nrofeq > 0)
            {
                globaldevicedata.graphiceq[Channel].quality = eqb.eqs[0].quality;
                // Maps FILTERTYPES back to the device code: PEQ to S, PROPORTIONAL_Q to P, and
                // everything else to C.
                globaldevicedata.graphiceq[Channel].filter = (byte)(eqb.eqs[0].type == FILTERTYPES.PEQ ? FT.S : eqb.eqs[0].type == FILTERTYPES.PROPORTIONAL_Q ? FT.P : FT.C);
            }
            for (int i = 0; i < eqb.nrofeq; i++)
            {
                // Each band's parameters are applied at the current sample rate. Its gain and
                // bypass state are then folded into the compact record, and its response is
                // recomputed for the curve.
                globaldevicedata.graphicseqarray[Channel, i].Parameter(coeff.samplerate, ref eqb.eqs[i]);
                globaldevicedata.graphiceq[Channel].v[i] = globaldevicedata.graphicseqarray[Channel, i].eq.gain;
                BIT.setonebit(ref globaldevicedata.graphiceq[Channel].bypass, i, globaldevicedata.graphicseqarray[Channel, i].eq.bypass);
                pixels[i].CalculateFilter(ref coeff, ref globaldevicedata.graphicseqarray[Channel, i].filter);

                // The whole compact record is written to the device after every band, so a bank of
                // n bands causes n writes, and only the last holds all the pasted values.
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.GRAPHICEQ, Channel, 0, ref globaldevicedata.graphiceq[Channel]);
            }
            // The curve is redrawn even when no bands were pasted.
            UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
        }
        /// <summary>
        /// Copies all 31 bands of this channel from graphicseqarray into a GRAPHICEQBANK, marshals
        /// it to bytes and places them on the clipboard under "GRAPHICEQFILTERBANK" for
        /// pasteeqbank_Click.
        /// </summary>
        private void copyeqbank_Click(object sender, RoutedEventArgs e)
        {
            GRAPHICEQBANK tmpgeqb = new GRAPHICEQBANK();
            int size = System.Runtime.InteropServices.Marshal.SizeOf(tmpgeqb);

            tmpgeqb.eqs = new EQPARAMETER[31];
            tmpgeqb.nrofeq = 31;

            for (int i = 0; i < 31; i++)
                tmpgeqb.eqs[i] = globaldevicedata.graphicseqarray[Channel, i].eq;

            byte[] arr = new byte[size];
            MemoryStream msw = new MemoryStream(size);
            IntPtr pnt = System.Runtime.InteropServices.Marshal.AllocHGlobal(size);
            System.Runtime.InteropServices.Marshal.StructureToPtr(tmpgeqb, pnt, true);
            System.Runtime.InteropServices.Marshal.Copy(pnt, arr, 0, size);
            msw.Write(arr, 0, size);
            Clipboard.SetData("GRAPHICEQFILTERBANK", msw);
            // The unmanaged buffer is freed only after its bytes are in the stream.
            System.Runtime.InteropServices.Marshal.FreeHGlobal(pnt);
        }
        #endregion
        #region OnTimer
        /// <summary>
        /// lParam is a change fingerprint. Zero rebuilds all bands from the cached compact record
        /// without a device read, a value equal to the last one returns at once, and any other
        /// value first reads the record from the device. Returns 0 on every path.
        /// </summary>
        public int OnTimer(int wParam, int lParam)
        {
            DSP.FILTERTYPES tmpfiltertype;
            int i;

            if (globaldevicedata == null)
                return 0;
            // Fingerprint 0 means update anyway
            if (lParam == 0)
            {
                // Expands the compact record into 31 bands, each with the shared quality and type,
                // its gain from v[i] and its bypass state from bit i; it then computes each band's
                // filter and response.
                tmpfiltertype = this.GetFilterType(globaldevicedata.graphiceq[Channel].filter);
                for (i = 0; i < 31; i++)
                {
                    globaldevicedata.graphicseqarray[Channel, i].eq.quality = globaldevicedata.graphiceq[Channel].quality;
                    globaldevicedata.graphicseqarray[Channel, i].eq.gain = globaldevicedata.graphiceq[Channel].v[i];
                    globaldevicedata.graphicseqarray[Channel, i].eq.type = tmpfiltertype;
                    globaldevicedata.graphicseqarray[Channel, i].eq.bypass = this.getonebit(ref globaldevicedata.graphiceq[Channel].bypass, i);
                    globaldevicedata.graphicseqarray[Channel, i].Parameter(coeff.samplerate);
                    pixels[i].CalculateFilter(ref coeff, ref globaldevicedata.graphicseqarray[Channel, i].filter);
                }
                UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
                UpdateLeds();
                return 0;
            }
            if (fingerprint == lParam)
                return 0;
            fingerprint = lParam;

            bool redrawpolyline = false;
            // A return of 1 means a record was read; the bands are then expanded exactly as in the
            // forced path above, and the redraw flag is set.
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, DATATYPE.GRAPHICEQ, Channel, 0, ref globaldevicedata.graphiceq[Channel]) == 1)
            {
                tmpfiltertype = this.GetFilterType(globaldevicedata.graphiceq[Channel].filter);
                for (i = 0; i < 31; i++)
                {
                    globaldevicedata.graphicseqarray[Channel, i].eq.quality = globaldevicedata.graphiceq[Channel].quality;
                    globaldevicedata.graphicseqarray[Channel, i].eq.gain = globaldevicedata.graphiceq[Channel].v[i];
                    globaldevicedata.graphicseqarray[Channel, i].eq.type = tmpfiltertype;
                    globaldevicedata.graphicseqarray[Channel, i].eq.bypass = this.getonebit(ref globaldevicedata.graphiceq[Channel].bypass, i);
                    globaldevicedata.graphicseqarray[Channel, i].Parameter(coeff.samplerate);
                    pixels[i].CalculateFilter(ref coeff, ref globaldevicedata.graphicseqarray[Channel, i].filter);
                    redrawpolyline = true;
                }
            }

            // redraw
            if (redrawpolyline)
            {
                // The redraw and indicator update happen only when the device read succeeded.
                UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
                UpdateLeds();
            }

            return 0;
        }
        #endregion

    }
}
