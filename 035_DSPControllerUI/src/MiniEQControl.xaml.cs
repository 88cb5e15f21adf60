/*
 * Draws a small frequency-response curve and bypass indicators for one channel's bank of EQ
 * filters, and copies or pastes whole banks through the clipboard. Once globaldevicedata is set,
 * InitializeControl uses Format to bind eqarray to one of the device's arrays. Sizing events fit
 * the polyline points and the per-filter pixel buffers to the diagram width. OnTimer either
 * recomputes from cached parameters (lParam 0) or re-reads each filter from the device when given
 * a new fingerprint. Each changed filter goes through Parameter and CalculateFilter into its
 * pixels, then UpdatePolyLine sums the pixels into the curve and UpdateLeds recolors the labels.
 * SetParameter and PasteEQ work the other way and write each filter to the device.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
namespace DSPControllerUI
{
   public partial class MiniEQControl : UserControl
   {
      /// <summary>
      /// Index n of this array matches filter index n in UpdateLeds, and the constructor fills it
      /// from the XAML labels in order.
      /// </summary>
      Label[] eqlabel = new Label[6];
      /// <summary>
      /// The owner must assign this before InitializeControl can bind eqarray, and its hdev handle
      /// is used for every device read and write.
      /// </summary>
      public DEVICE globaldevicedata;
      /// <summary>
      /// Holds the last nonzero lParam that OnTimer processed, so a repeated value skips the device
      /// reads.
      /// </summary>
      int fingerprint;
      /// <summary>
      /// Refers to one of the device's arrays, indexed [Channel, filter index], and stays null
      /// until InitializeControl binds it.
      /// </summary>
      DSP.EQ[,] eqarray;
      DSP.COEFF coeff;
      /// <summary>
      /// Holds one entry per filter, each sized to the diagram width, and UpdatePolyLine sums their
      /// per-column logM values.
      /// </summary>
      DSP.PIXELS[] pixels;
      DATATYPE datatype;

      public MiniEQControl()
      {
         InitializeComponent();
         eqlabel[0] = eq1;
         eqlabel[1] = eq2;
         eqlabel[2] = eq3;
         eqlabel[3] = eq4;
         eqlabel[4] = eq5;
         eqlabel[5] = eq6;
         coeff = new DSP.COEFF();
      }

      /// <summary>
      /// Keeps psingle's point count equal to w so UpdatePolyLine can index columns 0 to w-1, and
      /// reinitializes existing pixel buffers instead of replacing them.
      /// </summary>
      private void InitializePolyLine(int w, int h)
      {
         coeff.InitializeCoeff(w);
         System.Windows.Point pnt = new System.Windows.Point();
         if (psingle.Points.Count < w)
         {
            // New points get X equal to their column and Y 0 until the next update; for example,
            // 100 points and w=120 adds X=100 to 119.
            for (int i = psingle.Points.Count; i < w; i++)
            {
               pnt.X = i;
               psingle.Points.Add(pnt);
            }
         }
         else if (psingle.Points.Count > w)
         {
            // Removes from the end backwards so the indices still to be removed stay valid.
            for (int i = psingle.Points.Count - 1; i >= w; i--)
            {
               psingle.Points.RemoveAt(i);
            }
         }
         if (pixels == null)
            pixels = new DSP.PIXELS[NrOfEQ];
         for (int i = 0; i < NrOfEQ; i++)
         {
            if (pixels[i] == null)
               pixels[i] = new DSP.PIXELS(w);
            else
               pixels[i].InitializePixels(w);
         }
      }
      private void InitializeControl()
      {
         // Binds only once, so Loaded, SizeChanged and visibility changes can all call this
         // safely. A Format that matches none of the cases, the registered default included,
         // leaves eqarray null and OnTimer returns early.
         if (globaldevicedata != null && eqarray == null)
         {
            switch (Format)
            {
               case "MASTEREQFILTERBANK":
                  {
                     eqarray = globaldevicedata.mastereqarray;
                     datatype = DATATYPE.MASTEREQ;
                     // The master bank shows only the "P" label; the channel bank lights the six
                     // numbered labels.
                     peq.Visibility = Visibility.Visible;
                  }
                  break;
               case "CHANNELEQFILTERBANK":
                  {
                     eqarray = globaldevicedata.channeleqarray;
                     datatype = DATATYPE.CHANNELEQ;
                     for (int n = 0; n < eqlabel.Length; n++)
                        eqlabel[n].Visibility = Visibility.Visible;
                  }
                  break;
               case "LINEARRAYEQFILTERBANK":
                  {
                     eqarray = globaldevicedata.linearrayeqarray;
                     datatype = DATATYPE.LINEARRAYEQ;
                     eqlabel[5].Visibility = Visibility.Visible;
                     // The line-array bank also drops column 5 of eqgrid after showing the sixth
                     // label.
                     eqgrid.ColumnDefinitions.RemoveAt(5);
                     peq.Visibility = Visibility.Visible;
                  }
                  break;
            }
      }
      }
      private void UserControl_Loaded(object sender, RoutedEventArgs e)
      {
         InitializeControl();
      }
      private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
      {
         InitializeControl();
         InitializePolyLine((int)diagram.ActualWidth, (int)diagram.ActualHeight);
         // Forces a recompute from the cached parameters so the curve fills the new width.
         OnTimer(0, 0);
      }
      private void diagram_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
      {
         // Skips the redraw while the width is zero, since the polyline has not been sized yet.
         if (((bool)e.NewValue) && (diagram.ActualWidth != 0.0))
            OnTimer(0, 0);
      }
      private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
      {
         if ((bool)e.NewValue)
            InitializeControl();
      }
      private void UpdatePolyLine(Double w, Double h)
      {
         // Each unit of the summed values maps to h/50 pixels; for example, h=200 gives 4 pixels
         // per unit.
         double unity=h/50;
         System.Windows.Point pnt = new System.Windows.Point();
         // Truncates the width like InitializePolyLine, so it never exceeds the point count set
         // there.
         for (int n = (int)w, k = 0; k < n; k++)
         {
            pnt.X = k;
            pnt.Y = 0;
            for (int i = 0; i < NrOfEQ; i++)
               pnt.Y+=unity *pixels[i].logM[k];
            psingle.Points[k] = pnt;
         }
      }
      private void UpdateLeds()
      {
         switch (datatype)
         {
            case DATATYPE.CHANNELEQ:
            case DATATYPE.LINEARRAYEQ:
               {
                  // Each label follows its own filter's bypass flag: gray when bypassed, green
                  // otherwise.
                  for (int n = 0; n < NrOfEQ; n++)
                  {
                     if (eqarray[Channel, n].eq.bypass)
                     {
                        eqlabel[n].Background = (System.Windows.Media.Brush)FindResource("minicontrolgray");
                     }
                     else
                     {
                        eqlabel[n].Background = (System.Windows.Media.Brush)FindResource("minicontrolgreen");
                     }
                  }
               }
               break;
            case DATATYPE.MASTEREQ:
               {
                  // The single master label turns green if any filter is active and gray only when
                  // all are bypassed; with NrOfEQ 0 it stays gray.
                  bool bypass = true;
                  for (int n = 0; n < NrOfEQ; n++)
                  {
                     if (!eqarray[Channel, n].eq.bypass)
                     {
                        bypass = false;
                     }
                  }
                  if (bypass)
                  {
                     peq.Background = (System.Windows.Media.Brush)FindResource("minicontrolgray");
                  }
                  else
                     peq.Background = (System.Windows.Media.Brush)FindResource("minicontrolgreen");
               }
               break;
            default:
               break;
         }
      }
      public int OnTimer(int wParam, int lParam)
      {
         // Returns 0 on every path.
         if (globaldevicedata == null || eqarray == null)
            return 0;
         // lParam 0 recomputes every filter from the cached parameters without device reads and
         // leaves fingerprint unchanged.
         if (lParam == 0)
         {
            for (int k = 0; k < NrOfEQ; k++)
            {
               eqarray[Channel, k].Parameter(coeff.samplerate);
               pixels[k].CalculateFilter(ref coeff, ref eqarray[Channel, k].filter);
            }
            UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
            UpdateLeds();
            return 0;
         }
         // An unchanged fingerprint means nothing to refresh since the last poll.
         if (fingerprint == lParam)
            return 0;
         fingerprint = lParam;

         bool UPDATE = false;
         for (int n = 0; n < NrOfEQ; n++)
         {
            // READ fills the filter's eq in place through ref. Only filters whose read returns 1
            // are recomputed, and the curve is redrawn once afterward.
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, datatype, Channel, n, ref eqarray[Channel, n].eq) == 1)
            {
               eqarray[Channel, n].Parameter(coeff.samplerate);
               pixels[n].CalculateFilter(ref coeff, ref eqarray[Channel, n].filter);
               UPDATE = true;
            }
         }
         if (UPDATE)
         {
            UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
            UpdateLeds();
         }
         return 0;
      }
      /// <summary>
      /// Gives the first index into eqarray for every read, write and redraw.
      /// </summary>
      public int Channel
      {
         get { return (int)GetValue(ChannelProperty); }
         set { SetValue(ChannelProperty, value); }
      }
      public static readonly DependencyProperty ChannelProperty =
             DependencyProperty.Register("Channel", typeof(int), typeof(MiniEQControl),
                new FrameworkPropertyMetadata());

      /// <summary>
      /// Sets the filter count that every loop here uses, so it must stay within eqarray's second
      /// dimension and the pixels array created at first sizing.
      /// </summary>
      public int NrOfEQ
      {
         get { return (int)GetValue(NrOfEQProperty); }
         set { SetValue(NrOfEQProperty, value); }
      }
      public static readonly DependencyProperty NrOfEQProperty =
             DependencyProperty.Register("NrOfEQ", typeof(int), typeof(MiniEQControl),
                new FrameworkPropertyMetadata(new PropertyChangedCallback(ChangeNrOfEQ)));
      public static void ChangeNrOfEQ(DependencyObject source, DependencyPropertyChangedEventArgs e)
      {
      }

      public System.Windows.Media.Color FilterColor
      {
         get { return (System.Windows.Media.Color)GetValue(FilterColorProperty); }
         set { SetValue(FilterColorProperty, value); }
      }
      public static readonly DependencyProperty FilterColorProperty =
             DependencyProperty.Register("FilterColor", typeof(System.Windows.Media.Color), typeof(MiniEQControl),
                new FrameworkPropertyMetadata(new PropertyChangedCallback(ChangeFilterColor)));
      /// <summary>
      /// Restrokes the curve with the new color, assuming the source is a MiniEQControl.
      /// </summary>
      public static void ChangeFilterColor(DependencyObject source, DependencyPropertyChangedEventArgs e)
      {
         MiniEQControl f = source as MiniEQControl;
         f.psingle.Stroke = new SolidColorBrush((System.Windows.Media.Color)e.NewValue);
      }   
      public string Format
      {
         get { return (string)GetValue(FormatProperty); }
         set { SetValue(FormatProperty, value); }
      }
      /// <summary>
      /// Selects the bank in InitializeControl and also names the clipboard format, so paste pairs
      /// only with banks copied under the same Format.
      /// </summary>
      public static readonly DependencyProperty FormatProperty =
             DependencyProperty.Register("Format", typeof(string), typeof(MiniEQControl),
                new FrameworkPropertyMetadata("MASTEREQBANK"));

      #region COPY
      public static RoutedCommand CopyEQFilterBankCommand = new RoutedCommand("CopyEQFilterBankCommand",typeof(MiniEQControl));
      public void CopyEQFilterBankCommandPreviewCanExecute(object sender, CanExecuteRoutedEventArgs e)
      {

      }
      public void CopyEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
      {
         e.CanExecute = true;
      }
      public void CopyEQFilterBankCommandPreviewExecuted(object sender, ExecutedRoutedEventArgs e)
      {

      }
      public void CopyEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
      {

      }
      #endregion
      #region PASTE
      public static RoutedCommand PasteEQFilterBankCommand = new RoutedCommand("PasteEQFilterBankCommand", typeof(MiniEQControl));
      public void PasteEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
      {
         // Paste is enabled only while the clipboard holds data under this control's Format name.
         e.CanExecute = System.Windows.Clipboard.ContainsData(Format);
      }
      public void PasteEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
      {
         e.Handled = true;
      }
      #endregion
      /// <summary>
      /// Applies the caller's parameters filter by filter, redraws each filter's pixels, and writes
      /// it to the device; eqparameter needs at least NrOfEQ entries.
      /// </summary>
      public void SetParameter(ref DSP.EQPARAMETER[] eqparameter)
      {
          for (int n = 0; n < NrOfEQ; n++)
          {
             eqarray[Channel, n].Parameter(coeff.samplerate, ref eqparameter[n]);
             pixels[n].CalculateFilter(ref coeff, ref eqarray[Channel, n].filter);
             DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, datatype, Channel, n, ref eqarray[Channel, n].eq);
          }
          UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
          UpdateLeds();
      }
      public void PasteEQ(ref DSP.EQBANK eqb)
      {
         // Clamps the pasted count; for example, a 10-filter bank pasted into a 6-filter control
         // writes the first 6. Filters beyond eqb.nrofeq keep their current settings.
         if (eqb.nrofeq > NrOfEQ)
            eqb.nrofeq = NrOfEQ;
          for (int n = 0; n < eqb.nrofeq; n++)
          {
             eqarray[Channel, n].Parameter(coeff.samplerate, ref eqb.eqs[n]);
             pixels[n].CalculateFilter(ref coeff, ref eqarray[Channel, n].filter);
             DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, datatype, Channel, n, ref eqarray[Channel, n].eq);
          }
          UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
          UpdateLeds();
      }
      private void pasteeqbank_Click(object sender, RoutedEventArgs e)
      {
         // Missing clipboard data, or data that is not a MemoryStream, ends the paste.
         System.IO.MemoryStream msstream = System.Windows.Clipboard.GetData(Format) as System.IO.MemoryStream;
         if (msstream == null)
            return;

         DSP.EQBANK eqb = new DSP.EQBANK();
         // The marshalled size of the struct fixes the byte count, and the bytes pass through
         // unmanaged memory to rebuild the struct with PtrToStructure.
         int nEq = Marshal.SizeOf(eqb);
         byte[] buff = new byte[nEq];
         msstream.Read(buff, 0, nEq);
         IntPtr p = Marshal.AllocHGlobal(nEq);
         Marshal.Copy(buff, 0, p, nEq);
         eqb = (DSP.EQBANK)Marshal.PtrToStructure(p, typeof(DSP.EQBANK));
         Marshal.FreeHGlobal(p);
         PasteEQ(ref eqb);
      }

      private void copyeqbank_Click(object sender, RoutedEventArgs e)
      {
         DSP.EQBANK eqb = new DSP.EQBANK();
         // Only the first NrOfEQ entries are filled, so an NrOfEQ above 10 would throw an index
         // exception in the loop below.
         eqb.eqs = new DSP.EQPARAMETER[10];
         int nEq = Marshal.SizeOf(eqb);
         eqb.nrofeq = NrOfEQ;
         for (int n = 0; n < NrOfEQ; n++)
         {
            eqb.eqs[n] = eqarray[Channel, n].eq;
         }
         byte[] buff = new byte[nEq];
         System.IO.MemoryStream msstream = new System.IO.MemoryStream(nEq);

         IntPtr p = Marshal.AllocHGlobal(nEq);
         // Marshals the struct into unmanaged memory, copies it into buff, and writes buff to the
         // stream, giving the same byte layout that pasteeqbank_Click reads back.
         Marshal.StructureToPtr((object)eqb, p, true);
         Marshal.Copy(p, buff, 0, nEq);
         msstream.Write(buff, 0, nEq);
         System.Windows.Clipboard.SetData(Format, (object)msstream);
         Marshal.FreeHGlobal(p);
      }

      private void Grid_ContextMenuOpening(object sender, ContextMenuEventArgs e)
      {
         Grid s = sender as Grid;
         // Items 0 and 1 are retitled as the copy and paste entries for the bound bank, and a
         // datatype matching no case leaves both headers unchanged.
         MenuItem mi0 = (MenuItem)s.ContextMenu.Items.GetItemAt(0);
         switch (datatype)
         {
            case DATATYPE.MASTEREQ:
               {
                  mi0.Header = "Copy Master EQ Filter Bank";
                  MenuItem mi1 = (MenuItem)s.ContextMenu.Items.GetItemAt(1);
                  mi1.Header = "Paste Master EQ Filter Bank";
               }
               break;
            case DATATYPE.CHANNELEQ:
               {
                  mi0.Header = "Copy Channel EQ Filter Bank";
                  MenuItem mi1 = (MenuItem)s.ContextMenu.Items.GetItemAt(1);
                  mi1.Header = "Paste Channel EQ Filter Bank";
               }
               break;
            case DATATYPE.LINEARRAYEQ:
               {
                  mi0.Header = "Copy LineArray EQ Filter Bank";
                  MenuItem mi1 = (MenuItem)s.ContextMenu.Items.GetItemAt(1);
                  mi1.Header = "Paste LineArray EQ Filter Bank";
               }
               break;
         }
      }
   }
}
