/*
 * Draws a compact frequency-response curve for one channel's filter bank and copies or pastes that
 * bank through the clipboard. InitializeControl binds the control to one of the device's EQ
 * arrays, chosen by Format, once globaldevicedata has been set. After that, the size, visibility
 * and update handlers recompute one DSP.PIXELS curve per band, plus two for the asymmetric EQs in
 * the master bank. UpdatePolyLine then sums those curves into psingle, and UpdateLeds colours the
 * bypass indicators. Pasting writes parameters into the shared arrays, sends each band to the
 * device through fnPtrCommand and redraws, while copying marshals the current bank into a byte
 * stream stored on the clipboard under the Format name.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for MiniEQControl.xaml
    /// </summary>
    public partial class MiniEQControl : UserControl
    {
        /// <summary>
        /// Device state shared with the rest of the program; it has to be set before the control
        /// loads, because InitializeControl does nothing while it is null and the later handlers
        /// read its arrays and hdev.
        /// </summary>
        public DEVICE globaldevicedata = null;

        private int fingerprint = 0;

        /// <summary>
        /// Two asymmetric EQs per channel, indexed [Channel, 0..1]; only bound and used for the
        /// master bank.
        /// </summary>
        private DSP.AsymmetricEQ[,] asymmetriceqarray = null;
        /// <summary>
        /// One response curve for each of the two asymmetric EQs, each built from four filter
        /// stages.
        /// </summary>
        private DSP.PIXELS[] asymmetriceqpixels = null;
        /// <summary>
        /// Bank indexed [Channel, band]; it refers to the same array object as the matching array
        /// in globaldevicedata, so parameter changes made through it are seen there. It stays null
        /// until InitializeControl binds it, and the event handlers use that as their ready check.
        /// </summary>
        private DSP.EQ[,] eqarray = null;
        /// <summary>
        /// Frequency-axis data sized to the diagram width by InitializeCoeff and passed to every
        /// curve calculation; created in the constructor so it exists before the first resize.
        /// </summary>
        private DSP.COEFF coeff = null;
        /// <summary>
        /// One curve per band, each sized to the diagram width, whose logM values UpdatePolyLine
        /// adds together.
        /// </summary>
        private DSP.PIXELS[] pixels = null;
        private DATATYPE datatype;

        /// <summary>
        /// Six per-band indicators; only the line array bank leaves them visible.
        /// </summary>
        private Label[] eqlabel = new Label[6];

        // Constructor
        public MiniEQControl()
        {
            InitializeComponent();
            // Maps the XAML labels eq1..eq6 to indexes 0..5 so UpdateLeds can colour band i
            // through eqlabel[i].
            eqlabel[0] = eq1;
            eqlabel[1] = eq2;
            eqlabel[2] = eq3;
            eqlabel[3] = eq4;
            eqlabel[4] = eq5;
            eqlabel[5] = eq6;
            coeff = new DSP.COEFF();
        }

        /// <summary>
        /// Resizes everything that holds one value per pixel column to width w: the polyline gets
        /// exactly w points with X = 0..w-1, new points starting at Y = 0, and each band's PIXELS
        /// buffer is created or reinitialised. Going from 320 to 300, for example, removes the last
        /// 20 points.
        /// </summary>
        private void InitializePolyLine(int w, int h)
        {
            coeff.InitializeCoeff(w);

            // Create poly line
            System.Windows.Point p = new System.Windows.Point();
            if (psingle.Points.Count < w)
            {
                for (int i = psingle.Points.Count; i < w; i++)
                {
                    p.X = i;
                    psingle.Points.Add(p);
                }
            }
            else if (psingle.Points.Count > w)
            {
                // Removing from the end backwards keeps the indexes of the remaining points
                // unchanged.
                for (int i = psingle.Points.Count - 1; i >= w; i--)
                    psingle.Points.RemoveAt(i);
            }
            // The arrays are created on the first call and reused afterwards; later calls only
            // reinitialise each entry for the new width.
            if (pixels == null) pixels = new DSP.PIXELS[NrOfEQ];
            for (int i = 0; i < NrOfEQ; i++)
            {
                if (pixels[i] == null) pixels[i] = new DSP.PIXELS(w);
                else pixels[i].InitializePixels(w);
            }

            if (Format == "MASTEREQFILTERBANK")
            {
                if (asymmetriceqpixels == null) asymmetriceqpixels = new DSP.PIXELS[2];
                for (int i = 0; i < 2; i++)
                {
                    if (asymmetriceqpixels[i] == null) asymmetriceqpixels[i] = new DSP.PIXELS(w);
                    else asymmetriceqpixels[i].InitializePixels(w);
                }
            }
        }

        /// <summary>
        /// Binds the control to a bank only once: the eqarray == null test makes later Loaded
        /// events do nothing after a successful bind. A Format matching none of the three cases
        /// leaves eqarray null, so binding is tried again on the next load.
        /// </summary>
        private void InitializeControl()
        {
            if (globaldevicedata != null && eqarray == null)
            {
                // initialize PIXEL structure
                InitializePolyLine((int)diagram.ActualWidth, (int)diagram.ActualHeight);
                switch (Format)
                {
                    // Master and channel banks show the single peq indicator instead of per-band
                    // labels; the master bank also binds the two asymmetric EQs.
                    case "MASTEREQFILTERBANK":
                        eqarray = globaldevicedata.mastereqarray;
                        datatype = DATATYPE.MASTEREQ;
                        for (int i = 0; i < eqlabel.Length; i++)
                            eqlabel[i].Visibility = Visibility.Hidden;
                        asymmetriceqarray = globaldevicedata.asymmetriceqarray;
                        break;
                    case "CHANNELEQFILTERBANK":
                        eqarray = globaldevicedata.channeleqarray;
                        datatype = DATATYPE.CHANNELEQ;
                        for (int i = 0; i < eqlabel.Length; i++)
                            eqlabel[i].Visibility = Visibility.Hidden;
                        break;
                    case "LINEARRAYEQFILTERBANK":
                        eqarray = globaldevicedata.linearrayeqarray;
                        datatype = DATATYPE.LINEARRAYEQ;
                        // The line array bank shows five per-band indicators and no overall one,
                        // so the sixth label and its grid column are removed and peq is hidden.
                        eqlabel[5].Visibility = Visibility.Hidden;
                        eqgrid.ColumnDefinitions.RemoveAt(5);
                        peq.Visibility = Visibility.Hidden;
                        break;
                    default:
                        break;
                }
            }
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            InitializeControl();
        }

        /// <summary>
        /// Recomputes all curves only when the control becomes visible and already has a width, so
        /// changes made while it was hidden appear when it is shown again.
        /// </summary>
        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (eqarray == null) return;
            if ((bool)e.NewValue == true && diagram.ActualWidth > 0)
            {
                // onlz if there is EQ; history formatsn does not have it
                if (eqarray != null)
                {
                    for (int i = 0; i < NrOfEQ; i++) pixels[i].CalculateFilter(ref coeff, ref eqarray[Channel, i].filter);
                    if (Format == "MASTEREQFILTERBANK")
                        for (int i = 0; i < 2; i++)
                        {
                            // Each asymmetric EQ has four stages: the first goes through
                            // CalculateFilter and the other three through AddFilter on the same
                            // PIXELS buffer, giving one curve per asymmetric EQ.
                            asymmetriceqpixels[i].CalculateFilter(ref coeff, ref globaldevicedata.asymmetriceqarray[Channel, i].filter1);
                            asymmetriceqpixels[i].AddFilter(ref coeff, ref globaldevicedata.asymmetriceqarray[Channel, i].filter2);
                            asymmetriceqpixels[i].AddFilter(ref coeff, ref globaldevicedata.asymmetriceqarray[Channel, i].filter3);
                            asymmetriceqpixels[i].AddFilter(ref coeff, ref globaldevicedata.asymmetriceqarray[Channel, i].filter4);
                        }

                    UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
                    UpdateLeds();
                }
            }
        }

        /// <summary>
        /// A width change reinitialises the per-column buffers, so every curve must be recomputed
        /// before UpdatePolyLine reads them; the order InitializePolyLine, then curve calculation,
        /// then UpdatePolyLine matters.
        /// </summary>
        private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (eqarray == null) return;
            InitializePolyLine((int)diagram.ActualWidth, (int)diagram.ActualHeight);
            for (int i = 0; i < NrOfEQ; i++) pixels[i].CalculateFilter(ref coeff, ref eqarray[Channel, i].filter);

            if (Format == "MASTEREQFILTERBANK")
                for (int i = 0; i < 2; i++)
                {
                    asymmetriceqpixels[i].CalculateFilter(ref coeff, ref globaldevicedata.asymmetriceqarray[Channel, i].filter1);
                    asymmetriceqpixels[i].AddFilter(ref coeff, ref globaldevicedata.asymmetriceqarray[Channel, i].filter2);
                    asymmetriceqpixels[i].AddFilter(ref coeff, ref globaldevicedata.asymmetriceqarray[Channel, i].filter3);
                    asymmetriceqpixels[i].AddFilter(ref coeff, ref globaldevicedata.asymmetriceqarray[Channel, i].filter4);

                }
            UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
            UpdateLeds();
        }

        #region update eq schematics functions
        /// <summary>
        /// Each point's Y is the sum of all band curves at column i, scaled by d = h / 50. With h =
        /// 200, d = 4, so a logM value of 3 in one band adds 12 to Y. The loop stops at the smaller
        /// of the rounded width and the point count: w = 300.6 rounds to 301, but with 300 points
        /// it stops at 300.
        /// </summary>
        private void UpdatePolyLine(double w, double h)
        {
            double d = h / 50.0;
            System.Windows.Point p = new System.Windows.Point();
            for (int j = Math.Min((int)(w + 0.5), psingle.Points.Count), i = 0; i < j; i++)
            {
                p.X = i;
                p.Y = 0.0;
                for (int e = 0; e < NrOfEQ; e++) p.Y += d * pixels[e].logM[i];
                if (Format == "MASTEREQFILTERBANK") for (int e = 0; e < 2; e++) p.Y += d * asymmetriceqpixels[e].logM[i];
                psingle.Points[i] = p;
            }
        }

        /// <summary>
        /// Line array banks colour each band label gray when that band is bypassed and green
        /// otherwise. Channel and master banks colour peq gray only when every band is bypassed,
        /// together with both asymmetric EQs for master, and green as soon as any one is active.
        /// </summary>
        private void UpdateLeds()
        {
            switch (datatype)
            {
                case DATATYPE.LINEARRAYEQ:
                    for (int i = 0; i < NrOfEQ; i++)
                    {
                        if (eqarray[Channel, i].eq.bypass == true)
                        {
                            eqlabel[i].Background = (System.Windows.Media.Brush)FindResource("minicontrolgray");
                        }
                        else
                        {
                            eqlabel[i].Background = (System.Windows.Media.Brush)FindResource("minicontrolgreen");
                        }
                    }
                    break;
                case DATATYPE.CHANNELEQ:
                    {
                        bool gray = true;
                        for (int i = 0; i < NrOfEQ; i++)
                            if (eqarray[Channel, i].eq.bypass == false) gray = false;
                        if (gray == true)
                        {
                            peq.Background = (System.Windows.Media.Brush)FindResource("minicontrolgray");
                        }
                        else
                        {
                            peq.Background = (System.Windows.Media.Brush)FindResource("minicontrolgreen");
                        }
                    }
                    break;
                case DATATYPE.MASTEREQ:
                    {
                        bool gray = true;
                        for (int i = 0; i < NrOfEQ; i++)
                            if (eqarray[Channel, i].eq.bypass == false) gray = false;
                        for (int i = 0; i < 2; i++)
                            if (asymmetriceqarray[Channel, i].eq.bypass == false) gray = false;
                        if (gray == true)
                        {
                            peq.Background = (System.Windows.Media.Brush)FindResource("minicontrolgray");
                        }
                        else
                        {
                            peq.Background = (System.Windows.Media.Brush)FindResource("minicontrolgreen");
                        }
                    }
                    break;
                default:
                    break;
            }
        }

        #endregion

        /// <summary>
        /// Called when band eq has been changed elsewhere; it recomputes only that band's curve,
        /// then redraws the summed line and indicators. It does nothing while the diagram has no
        /// width.
        /// </summary>
        public void FilterUpdated(int eq)
        {
            if (globaldevicedata != null && diagram.ActualWidth > 0)
            {
                pixels[eq].CalculateFilter(ref coeff, ref eqarray[Channel, eq].filter);
                UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
                UpdateLeds();
            }
        }

        /// <summary>
        /// Works like FilterUpdated but for asymmetric EQ eq (0 or 1), rebuilding its four-stage
        /// curve.
        /// </summary>
        public void AsymmetricFilterUpdated(int eq)
        {
            if (globaldevicedata != null && diagram.ActualWidth > 0)
            {
                asymmetriceqpixels[eq].CalculateFilter(ref coeff, ref globaldevicedata.asymmetriceqarray[Channel, eq].filter1);
                asymmetriceqpixels[eq].AddFilter(ref coeff, ref globaldevicedata.asymmetriceqarray[Channel, eq].filter2);
                asymmetriceqpixels[eq].AddFilter(ref coeff, ref globaldevicedata.asymmetriceqarray[Channel, eq].filter3);
                asymmetriceqpixels[eq].AddFilter(ref coeff, ref globaldevicedata.asymmetriceqarray[Channel, eq].filter4);

                UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
                UpdateLeds();
            }
        }

        #region Copy and Past EQ Filter Bank Command handlers

        /// <summary>
        /// Applies NrOfEQ parameter sets to the current channel: Parameter converts each one using
        /// the sample rate, then that band's curve is recomputed. eqparameter needs at least NrOfEQ
        /// entries, and nothing is sent to the device here.
        /// </summary>
        public void SetParameter(ref DSP.EQPARAMETER[] eqparameter)
        {
            for (int i = 0; i < NrOfEQ; i++)
            {
                eqarray[Channel, i].Parameter(coeff.samplerate, ref eqparameter[i]);
                pixels[i].CalculateFilter(ref coeff, ref eqarray[Channel, i].filter);
            }
            UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
            UpdateLeds();
        }

        /// <summary>
        /// Native entry point that sends one band's parameters to the device identified by hdev;
        /// the two overloads take the regular and the asymmetric parameter layouts.
        /// </summary>
        [DllImport("TGXDSPUI")]
        private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref DSP.EQPARAMETER ptr);

        [DllImport("TGXDSPUI")]
        private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref DSP.ASYMMETRICEQPARAMETER ptr);

        /// <summary>
        /// The band count is clamped to NrOfEQ first, so a 10-band bank pasted into a 6-band
        /// control applies bands 0..5 only; because eqb is passed by ref, the caller also sees the
        /// clamped value. Each band is converted, redrawn and sent with the command matching
        /// Format, and channel and line array banks also notify their edit window.
        /// </summary>
        public void PasteEQ(ref DSP.EQSETTING eqb)
        {
            if (eqb.eqbank.nrofeq > NrOfEQ) eqb.eqbank.nrofeq = NrOfEQ;
            for (int i = 0; i < eqb.eqbank.nrofeq; i++)
            {
                eqarray[Channel, i].Parameter(coeff.samplerate, ref eqb.eqbank.eqs[i]);
                pixels[i].CalculateFilter(ref coeff, ref eqarray[Channel, i].filter);
                CMD eqcmd = CMD.MASTEREQ;
                switch (Format)
                {
                    // For this Format eqarray is the same array as mastereqarray, so the
                    // parameters just set through eqarray are the ones sent.
                    case "MASTEREQFILTERBANK":
                        // Send data to device
                        fnPtrCommand(globaldevicedata.hdev, eqcmd, Channel, i, ref (globaldevicedata.mastereqarray[Channel, i].eq));
                        break;
                    case "CHANNELEQFILTERBANK":
                        eqcmd = CMD.CHANNELEQ;
                        // If window is opened, send data to the window
                        globaldevicedata.mainwindow.channeleqwindow.FilterUpdated(Channel, i);
                        // Send data to device
                        fnPtrCommand(globaldevicedata.hdev, eqcmd, Channel, i, ref (globaldevicedata.channeleqarray[Channel, i].eq));
                        break;
                    case "LINEARRAYEQFILTERBANK":
                        eqcmd = CMD.LINEARRAYEQ;
                        // If window is opened, send data to the window
                        globaldevicedata.mainwindow.linearrayeqwindow.FilterUpdated(Channel, i);
                        // Send data to device
                        fnPtrCommand(globaldevicedata.hdev, eqcmd, Channel, i, ref (globaldevicedata.linearrayeqarray[Channel, i].eq));
                        break;
                    default:
                        break;
                }
            }
            // For the master bank, the two asymmetric EQs are taken from the pasted setting and
            // sent, then their curves are rebuilt from the updated stages.
            if (Format == "MASTEREQFILTERBANK")
                for (int i = 0; i < 2; i++)
                {
                    asymmetriceqarray[Channel, i].Parameter(coeff.samplerate, ref eqb.asymmetriceqs[i]);
                    fnPtrCommand(globaldevicedata.hdev, CMD.ASYMMETRICEQ, Channel, i, ref globaldevicedata.asymmetriceqarray[Channel, i].eq);
                    asymmetriceqpixels[i].CalculateFilter(ref coeff, ref globaldevicedata.asymmetriceqarray[Channel, i].filter1);
                    asymmetriceqpixels[i].AddFilter(ref coeff, ref globaldevicedata.asymmetriceqarray[Channel, i].filter2);
                    asymmetriceqpixels[i].AddFilter(ref coeff, ref globaldevicedata.asymmetriceqarray[Channel, i].filter3);
                    asymmetriceqpixels[i].AddFilter(ref coeff, ref globaldevicedata.asymmetriceqarray[Channel, i].filter4);
                }
            UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
            UpdateLeds();
        }

        /// <summary>
        /// Reads the clipboard entry stored under the Format name, copies Marshal.SizeOf(EQSETTING)
        /// bytes into unmanaged memory and rebuilds the struct from them, the reverse of
        /// copyeqbank_Click. Only data written by a control with the same Format is found under
        /// that name.
        /// </summary>
        private void pasteeqbank_Click(object sender, RoutedEventArgs e)
        {
            // Deserialize MemoryStream and seend it
            System.IO.MemoryStream mstream = (System.IO.MemoryStream)System.Windows.Clipboard.GetData(this.Format);
            DSP.EQSETTING eqb = new DSP.EQSETTING();
            int structsize = Marshal.SizeOf(eqb);
            byte[] read = new byte[structsize];
            mstream.Read(read, 0, structsize);
            IntPtr copy = Marshal.AllocHGlobal(structsize);
            Marshal.Copy(read, 0, copy, structsize);
            eqb = (DSP.EQSETTING)Marshal.PtrToStructure(copy, typeof(DSP.EQSETTING));
            // The unmanaged buffer can be freed before PasteEQ runs because PtrToStructure has
            // already built a managed struct.
            Marshal.FreeHGlobal(copy);
            PasteEQ(ref eqb);
        }

        /// <summary>
        /// Packs the current channel's bank into an EQSETTING, serialises it to bytes through
        /// unmanaged memory and puts the resulting stream on the clipboard under the Format name.
        /// </summary>
        private void copyeqbank_Click(object sender, RoutedEventArgs e)
        {
            // Copy to memory stream
            // Get all filters
            DSP.EQSETTING eqb = new DSP.EQSETTING();
            // The arrays get their fixed lengths, 10 bands and 2 asymmetric EQs, before SizeOf and
            // marshaling; NrOfEQ must be at most 10 for the loop below.
            eqb.eqbank.eqs = new DSP.EQPARAMETER[10];
            eqb.asymmetriceqs = new DSP.ASYMMETRICEQPARAMETER[2];
            int structsize = Marshal.SizeOf(eqb);

            eqb.eqbank.nrofeq = NrOfEQ;
            for (int i = 0; i < NrOfEQ; i++)
            {
                eqb.eqbank.eqs[i] = eqarray[Channel, i].eq;
            }
            // Banks other than master leave asymmetriceqs at their default values.
            if (datatype == DATATYPE.MASTEREQ)
            {
                for (int i = 0; i < 2; i++)
                {
                    eqb.asymmetriceqs[i] = asymmetriceqarray[Channel, i].eq;
                }
            }
            // Send the eq filter bank
            byte[] write = new byte[structsize];
            System.IO.MemoryStream mstream = new System.IO.MemoryStream(structsize);
            IntPtr copy = Marshal.AllocHGlobal(structsize);
            Marshal.StructureToPtr(eqb, copy, true);
            Marshal.Copy(copy, write, 0, structsize);
            Marshal.FreeHGlobal(copy);
            mstream.Write(write, 0, structsize);
            System.Windows.Clipboard.SetData(Format, mstream);
        }

        #endregion

        /// <summary>
        /// Relabels the first two context-menu items to name the bank type; item 0 must be copy and
        /// item 1 paste, and the labels depend on the datatype set in InitializeControl.
        /// </summary>
        private void Grid_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            Grid grid = sender as Grid;
            MenuItem copy = (MenuItem)grid.ContextMenu.Items.GetItemAt(0);
            switch (datatype)
            {
                case DATATYPE.MASTEREQ:
                    copy.Header = "Copy User EQ Filter Bank";
                    copy = (MenuItem)grid.ContextMenu.Items.GetItemAt(1);
                    copy.Header = "Paste User EQ Filter Bank";
                    break;
                case DATATYPE.CHANNELEQ:
                    copy.Header = "Copy Speaker EQ Filter Bank";
                    copy = (MenuItem)grid.ContextMenu.Items.GetItemAt(1);
                    copy.Header = "Paste Speaker EQ Filter Bank";
                    break;
                case DATATYPE.LINEARRAYEQ:
                    copy.Header = "Copy LineArray EQ Filter Bank";
                    copy = (MenuItem)grid.ContextMenu.Items.GetItemAt(1);
                    copy.Header = "Paste LineArray EQ Filter Bank";
                    break;
            }
        }
    }
}
