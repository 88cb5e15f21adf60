/*
 * A WPF user control for a load test. It edits the sweep start and stop frequencies, the generator
 * level and the low and high ohm thresholds, and it shows the measured voltage, current and
 * impedance as text and as two bars and a pin over a gauge background. Typed text is parsed by
 * GetFreqFromString or GetGainFromString, clamped, stored in the sweep or loadrange field and
 * redrawn by a small formatter method. Threshold edits raise LoadrangeParameter at once, but sweep
 * settings go out in LoadParameter only when the start button is clicked. The host pushes data in
 * through the public Set methods and CheckState, and enable_events keeps the Raise methods silent
 * until Loaded or a Set method turns it on.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Globalization;

namespace DSPControllerUI
{
  //  Interaction logic for LoadControl.xaml
  //

  public partial class LoadControl : UserControl
  {
    /// <summary>
    /// Current sweep settings; the frequency and level editors write into it and the start button
    /// sends it.
    /// </summary>
    private SWEEPPARAMETER sweep;
    /// <summary>
    /// User thresholds in ohms: min is the low threshold and max the high threshold; these scale
    /// every bar and the pin.
    /// </summary>
    private LOADRANGE loadrange;
    /// <summary>
    /// Lowest and highest measured load from the last SetLoadMinMax call, kept for the tooltip.
    /// </summary>
    private LOADRANGE loadmeas;
    /// <summary>
    /// Latest measured impedance, shown only in the tooltip.
    /// </summary>
    private float load;
    /// <summary>
    /// Gate checked by every Raise method; it is cleared while code rewrites the fields, so those
    /// writes send no events.
    /// </summary>
    private bool enable_events;

    //  Declare an event of delegate type RoutedEventHandler that has a payload of type LoadParameterEventArgs
    //
    public static RoutedEvent LoadParameterEvent = EventManager.RegisterRoutedEvent("LoadParameter", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(LoadControl));
    /// <summary>
    /// Raised with LoadrangeParameterEventArgs after each accepted threshold step or edit.
    /// </summary>
    public static RoutedEvent LoadrangeParameterEvent = EventManager.RegisterRoutedEvent("LoadrangeParameter", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(LoadControl));
    /// <summary>
    /// Raised when the measured-load area is clicked, asking the host to reset the recorded min and
    /// max.
    /// </summary>
    public static RoutedEvent ResetLoadmeasParameterEvent = EventManager.RegisterRoutedEvent("ResetLoadmeasParameter", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(LoadControl));

    public LoadControl()
    {
      InitializeComponent();
    }

    /// <summary>
    /// Keeps digits and turns each ',' into '.', skips spaces, stops at 'k'/'K' (marking kHz) or at
    /// any other character, then rounds the result to the nearest Hz. For "1.5 kHz" it parses "1.5"
    /// and returns 1500; for "440 Hz" the 'H' stops the scan and it returns 440. Text with two
    /// points, such as "1.2.3", fails to parse and returns false with ival 0. s is never changed.
    /// </summary>
    private bool GetFreqFromString(ref string s, out int ival)
    {
      ival = 0;
      int isKhz = 0;
      int gotcomma = 0;
      string numbercopy = "";
      foreach (char c in s)
      {
        if ((c >= '0' && c <= '9') || (c == '.' || c == ','))
        {
          if (c == ',')
            numbercopy += '.';
          else
            numbercopy += c;
        }
        else if (c == '.' || c == ',')
        {
          if (gotcomma == 0)
          {
            numbercopy += ".";
            gotcomma = 1;
          }
          else
            break;
        }
        else if (c == 'k' || c == 'K')
        {
          isKhz = 1;
          break;
        }
        else if (c != ' ')
          break;
      }
      float fval = 0;
      if (float.TryParse(numbercopy, System.Globalization.NumberStyles.AllowLeadingWhite
                                   | System.Globalization.NumberStyles.AllowTrailingWhite
                                   | System.Globalization.NumberStyles.AllowLeadingSign
                                   | System.Globalization.NumberStyles.AllowDecimalPoint
                                   | System.Globalization.NumberStyles.AllowThousands
                                   | System.Globalization.NumberStyles.AllowExponent, System.Globalization.CultureInfo.InvariantCulture, out fval))
      {
        if (isKhz == 1)
          fval *= 1000f;
        // Adding 0.5 before truncating rounds positive values to the nearest integer, so 999.6
        // becomes 1000.
        ival = (int)(fval + 0.5f);
        return true;
      }
      return false;
    }

    /// <summary>
    /// Same filtering as GetFreqFromString but also keeps '-', 'E', 'e' and '+' (so exponent text
    /// parses) and has no kHz suffix. Used for the
    /// ohm thresholds, where " Ohm" ends the scan.
    /// </summary>
    private bool GetGainFromString(ref string s, out float fval)
    {
      fval = 0;
      string numbercopy = "";
      foreach (char c in s)
      {
        if ((c >= '0' && c <= '9') || (c == '.' || c == ',' || c == '-' || c == 'E' || c == 'e' || c == '+'))
        {
          if (c == ',')
            numbercopy += '.';
          else
            numbercopy += c;
        }
        else if (c != ' ')
          break;
      }
      // For "150 Ohm" the 'O' ends the scan and "150" parses; "1.0E+08 Ohm" keeps its exponent and
      // parses as 1e8.
      return float.TryParse(numbercopy, System.Globalization.NumberStyles.AllowLeadingWhite
                                   | System.Globalization.NumberStyles.AllowTrailingWhite
                                   | System.Globalization.NumberStyles.AllowLeadingSign
                                   | System.Globalization.NumberStyles.AllowDecimalPoint
                                   | System.Globalization.NumberStyles.AllowThousands
                                   | System.Globalization.NumberStyles.AllowExponent, System.Globalization.CultureInfo.InvariantCulture, out fval);
    }

    /// <summary>
    /// Draws empty readouts (0.0 V, 0.0 A, "-") before events are enabled, so the initial drawing
    /// raises nothing.
    /// </summary>
    private void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
      SetLoadValues(0, 0);
      SetLoadMinMax(0, 0, 0);
      enable_events = true;
    }

    #region Event handler

    public event RoutedEventHandler LoadParameter
    {
      add { AddHandler(LoadParameterEvent, value); }
      remove { RemoveHandler(LoadParameterEvent, value); }
    }

    public event RoutedEventHandler LoadrangeParameter
    {
      add { AddHandler(LoadrangeParameterEvent, value); }
      remove { RemoveHandler(LoadrangeParameterEvent, value); }
    }

    public event RoutedEventHandler ResetLoadmeasParameter
    {
      add { AddHandler(ResetLoadmeasParameterEvent, value); }
      remove { RemoveHandler(ResetLoadmeasParameterEvent, value); }
    }

    #endregion

    #region Custom dependency property: Caption

    public string Caption
    {
      get { return (string)GetValue(CaptionProperty); }
      set { SetValue(CaptionProperty, value); }
    }

    // Using a DependencyProperty as the backing store for Caption.  This enables animation, styling, binding, etc...
    public static readonly DependencyProperty CaptionProperty = DependencyProperty.Register("Caption", typeof(string), typeof(LoadControl),
        new FrameworkPropertyMetadata(new PropertyChangedCallback(LoadControl.ChangeCaption)));

    // This function is called when the dependency property changes
    //
    public static void ChangeCaption(DependencyObject source, DependencyPropertyChangedEventArgs e)
    {
      var control = source as LoadControl;
      // Forwards to the instance, because a dependency property's change callback is static.
      control.UpdateCaption(e.NewValue.ToString());
    }

    private void UpdateCaption(string caption)
    {
      // Setting the same value again raises no further change callback, so this does not recurse.
      this.Caption = caption;
      this.loadlabel.Content = Caption;
    }

    #endregion

    /// <summary>
    /// Stores the exact value but shows it rounded, and shows whole thousands in kHz: 2000 shows as
    /// "2 kHz" and 1500 as "1500 Hz".
    /// </summary>
    private void sweepstopfreq(float fval)
    {
      int fi = (int)(fval + 0.5f);
      sweep.sweepstop = fval;
      // shorten display by converting whole kilohertz values to kHz
      int kHz = 0;
      // Zero also passes this test and is shown as "0 kHz".
      if (fi % 1000 == 0)
      {
        fi /= 1000;
        kHz = 1;
      }
      string s = fi.ToString(System.Globalization.CultureInfo.InvariantCulture);
      if (kHz == 1)
        s += " kHz";
      else
        s += " Hz";
      sweepstop.Text = s;
    }

    private void sweepstartfreq(float fval)
    {
      int fi = (int)(fval + 0.5f);
      sweep.sweepstart = fval;
      // shorten display by converting whole kilohertz values to kHz
      int kHz = 0;
      if (fi % 1000 == 0)
      {
        fi /= 1000;
        kHz = 1;
      }
      string s = fi.ToString(System.Globalization.CultureInfo.InvariantCulture);
      if (kHz == 1)
        s += " kHz";
      else
        s += " Hz";
      sweepstart.Text = s;
    }

    /// <summary>
    /// Steps down by 1 kHz when the value is a whole kHz above 1 kHz, otherwise by 1 Hz, then
    /// clamps to 20..20000. 5000 becomes 4000, 1000 becomes 999 and 4999 becomes 4998. These step
    /// handlers update the stored sweep without raising an event.
    /// </summary>
    private void sweepstopfreq_ValueDown(object sender, RoutedEventArgs e)
    {
      int fi;
      string s = sweepstop.Text;
      if (GetFreqFromString(ref s, out fi))
      {
        if (fi % 1000 == 0 && fi > 1000)
          fi -= 1000;
        else
          fi--;
        if (fi < 20)
          fi = 20;
        else if (fi > 20000)
          fi = 20000;
        sweepstopfreq((float)fi);
      }
      else
        sweepstop.Text = s;
    }

    private void sweepstartfreq_ValueDown(object sender, RoutedEventArgs e)
    {
      int fi;
      string s = sweepstart.Text;
      if (GetFreqFromString(ref s, out fi))
      {
        if (fi % 1000 == 0 && fi > 1000)
          fi -= 1000;
        else
          fi--;
        if (fi < 20)
          fi = 20;
        else if (fi > 20000)
          fi = 20000;
        sweepstartfreq((float)fi);
      }
      else
        sweepstart.Text = s;
    }

    /// <summary>
    /// Mirrors the down step: 5000 becomes 6000, but 1000 becomes 1001 because exactly 1 kHz is not
    /// above 1000. 20000 goes to 21000 and is clamped back to 20000.
    /// </summary>
    private void sweepstopfreq_ValueUp(object sender, RoutedEventArgs e)
    {
      int fi;
      string s = sweepstop.Text;
      if (GetFreqFromString(ref s, out fi))
      {
        if (fi % 1000 == 0 && fi > 1000)
          fi += 1000;
        else
          fi++;
        if (fi < 20)
          fi = 20;
        else if (fi > 20000)
          fi = 20000;
        sweepstopfreq((float)fi);
      }
      else
        sweepstop.Text = s;
    }

    private void sweepstartfreq_ValueUp(object sender, RoutedEventArgs e)
    {
      int fi;
      string s = sweepstart.Text;
      if (GetFreqFromString(ref s, out fi))
      {
        if (fi % 1000 == 0 && fi > 1000)
          fi += 1000;
        else
          fi++;
        if (fi < 20)
          fi = 20;
        else if (fi > 20000)
          fi = 20000;
        sweepstartfreq((float)fi);
      }
      else
        sweepstart.Text = s;
    }

    /// <summary>
    /// Accepts typed text clamped to 20..20000 Hz. If the text does not parse, the last stored
    /// value is redrawn, so the field never keeps unparsable text.
    /// </summary>
    private void sweepstopfreq_ValueChanged(object sender, RoutedEventArgs e)
    {
      int fi;
      string s = sweepstop.Text;
      if (GetFreqFromString(ref s, out fi))
      {
        if (fi < 20)
          fi = 20;
        else if (fi > 20000)
          fi = 20000;
        sweepstopfreq((float)fi);
      }
      else
        sweepstopfreq(sweep.sweepstop);
    }

    private void sweepstartfreq_ValueChanged(object sender, RoutedEventArgs e)
    {
      int fi;
      string s = sweepstart.Text;
      if (GetFreqFromString(ref s, out fi))
      {
        if (fi < 20)
          fi = 20;
        else if (fi > 20000)
          fi = 20000;
        sweepstartfreq((float)fi);
      }
      else
        sweepstartfreq(sweep.sweepstart);
    }

    /// <summary>
    /// Cancelling an edit redraws the stored value, throwing away whatever was typed.
    /// </summary>
    private void sweepstopfreq_ValueCancelled(object sender, RoutedEventArgs e)
    {
      sweepstopfreq(sweep.sweepstop);
    }

    private void sweepstartfreq_ValueCancelled(object sender, RoutedEventArgs e)
    {
      sweepstartfreq(sweep.sweepstart);
    }

    /// <summary>
    /// Loads host sweep settings into the editors with events off. The level is cast to int and
    /// mapped to combo index 0/1/2 for 10/0/-10; any other level, including 9.5 truncated to 9,
    /// selects index 1 (0).
    /// </summary>
    public void SetParameter(ref SWEEPPARAMETER swp)
    {
      sweep = swp;
      enable_events = false;
      sweepstartfreq(sweep.sweepstart);
      sweepstopfreq(sweep.sweepstop);
      int lv = (int)sweep.level;
      switch (lv)
      {
        case 10:  genvalue.SelectedIndex = 0; break;
        case 0:   genvalue.SelectedIndex = 1; break;
        case -10: genvalue.SelectedIndex = 2; break;
        default:  genvalue.SelectedIndex = 1; break;
      }
      enable_events = true;
    }

    /// <summary>
    /// Shows voltage and current with one decimal and the load as u/i. When the current is zero the
    /// load is shown as "-" instead of dividing.
    /// </summary>
    public void SetLoadValues(float u, float i)
    {
      string s = u.ToString("F01", System.Globalization.CultureInfo.InvariantCulture) + " V";
      uvalue.Content = s;
      s = i.ToString("F01", System.Globalization.CultureInfo.InvariantCulture) + " A";
      ivalue.Content = s;
      if (i != 0)
      {
        s = (u / i).ToString("F01", System.Globalization.CultureInfo.InvariantCulture) + " Ohm";
        loadvalue.Content = s;
      }
      else
        loadvalue.Content = "-";
    }

    /// <summary>
    /// Uses exponent format above 1e7 ohm and whole ohms below, for example 150 gives "150 Ohm".
    /// The text fields are written with events off, and the stored range is written only after
    /// them.
    /// </summary>
    public void SetLoadRange(float lo, float hi)
    {
      enable_events = false;
      string s = lo.ToString(lo > 10000000.0 ? "E" : "F00", System.Globalization.CultureInfo.InvariantCulture) + " Ohm";
      lowthresh.Text = s;
      s = hi.ToString(hi > 10000000.0 ? "E" : "F00", System.Globalization.CultureInfo.InvariantCulture) + " Ohm";
      highthresh.Text = s;
      loadrange.min = lo;
      loadrange.max = hi;
      enable_events = true;
    }

    /// <summary>
    /// Lays out three elements against loadfailbkgnd (full gauge) and loadokbkgnd (the in-range
    /// part). Below the low threshold, 0..min maps linearly onto the gap between the two left
    /// margins. Above the high threshold, max..3*max maps onto the right gap and is capped there.
    /// Between the thresholds the span maps onto the ok background. The loadfail bar spans the
    /// measured min..max, the loadok bar is that span clipped to the thresholds, and the pin marks
    /// z.
    /// </summary>
    public void SetLoadMinMax(float z, float lo, float hi)
    {
      loadmeas.min = lo;
      loadmeas.max = hi;
      load = z;

      Thickness fail = loadfailbkgnd.Margin;

      double relafail = 0;
      double relafail2 = 0;
      double relafail3 = 0;
      double br;

      // Measured minimum below the low threshold: left edge = fail left margin + left gap * (min /
      // loadrange.min); with gap 20 and range min 4, a minimum of 2 adds 10.
      if (loadmeas.min < loadrange.min)
      {
        br = (loadokbkgnd.Margin.Left - loadfailbkgnd.Margin.Left) * ((double)loadmeas.min / loadrange.min);
        fail.Left += br;
      }
      else if (loadmeas.min > loadrange.max)
      {
        // Distance above the high threshold in units of twice the threshold, capped at 1. With
        // loadrange.max 8, a minimum of 16 gives 0.5, and 24 or more gives 1.
        relafail = (double)(((double)loadmeas.min - loadrange.max) / (2f * loadrange.max));
        if (relafail > 1)
          relafail = 1;
        relafail2 = (loadokbkgnd.Margin.Right - loadfailbkgnd.Margin.Right) * relafail;
        fail.Left = relafail2 + loadokbkgnd.Margin.Right + loadokbkgnd.ActualWidth;
      }
      else
        fail.Left = loadokbkgnd.Margin.Left;

      if (loadmeas.max > loadrange.max)
      {
        // The factor is 1 just above the high threshold and falls to 0 at three times it (floored
        // at 0). With max 8, a measured max of 16 gives 0.5 of the right gap added to the right
        // margin.
        relafail3 = (double)(1 - ((loadmeas.max - (double)loadrange.max) / (2f * (double)loadrange.max)));
        if (relafail3 < 0)
          relafail3 = 0;
        br = (loadokbkgnd.Margin.Right - loadfailbkgnd.Margin.Right) * relafail3;
        fail.Right += br;
      }
      else if (loadmeas.max < loadrange.min)
      {
        // The whole measured span lies below the low threshold, so the right edge is placed inside
        // the left gap using the fraction the maximum lacks of loadrange.min.
        br = (loadokbkgnd.Margin.Left - loadfailbkgnd.Margin.Left) * (1 - ((double)loadmeas.max / loadrange.min));
        fail.Right = br + loadokbkgnd.Margin.Right + loadokbkgnd.ActualWidth;
      }
      else
        fail.Right = loadokbkgnd.Margin.Right;

      // If the right margin minus the background width lies within one unit of the left margin
      // (but not equal), both margins drop by 1, widening the bar by 2. The second check repeats
      // this with the margins swapped and also takes an exact match.
      double ok = Math.Abs(fail.Right - loadfailbkgnd.ActualWidth - fail.Left);
      if (ok < 1 && ok > 0)
      {
        fail.Left -= 1;
        fail.Right -= 1;
      }
      ok = Math.Abs(fail.Left - loadfailbkgnd.ActualWidth - fail.Right);
      if (ok < 1)
      {
        fail.Left -= 1;
        fail.Right -= 1;
      }

      loadfail.Margin = fail;

      Thickness okay = loadokbkgnd.Margin;

      // The ok bar starts as the whole ok background and shrinks from each side. A span entirely
      // below or above the thresholds collapses it to zero width at that side.
      if (loadmeas.max < loadrange.min)
      {
        okay.Right += loadokbkgnd.ActualWidth;
      }
      else if (loadmeas.max < loadrange.max && loadrange.max > loadrange.min)
      {
        // Right inset = width * (1 - (max - lo)/(hi - lo)). With thresholds 4..8, width 100 and
        // measured max 6, the inset is 50. The hi > lo test avoids dividing by zero.
        double x = loadokbkgnd.ActualWidth * ((1 - ((loadmeas.max - (double)loadrange.min)
                  / ((double)loadrange.max - loadrange.min))));
        okay.Right += x;
      }

      if (loadmeas.min > loadrange.max)
        okay.Left += loadokbkgnd.ActualWidth;
      else if (loadmeas.min > loadrange.min && loadrange.max > loadrange.min)
      {
        // Left inset = width * (min - lo)/(hi - lo); with thresholds 4..8 and measured min 5 on
        // width 100, the inset is 25.
        double x = loadokbkgnd.ActualWidth * (((double)loadmeas.min - loadrange.min)
                          / ((double)loadrange.max - loadrange.min));
        okay.Left += x;
      }

      loadok.Margin = okay;


      // Each pin branch sets Left and then derives Right so that Left + Right is always 86. The
      // pin keeps its span as it moves, and the -2 shifts it two units left of the computed point.
      Thickness pin_pos = okay;
      double p;
      double relapin;
      double relapin2;
      double relapin3;

      if (z < loadrange.min)
      {
        relapin = (loadokbkgnd.Margin.Left - loadfailbkgnd.Margin.Left) * (z / loadrange.min);

        pin_pos.Left = relapin + loadfailbkgnd.Margin.Left - 2;
        pin_pos.Right = 90 - pin_pos.Left - 4;
      }
      else if (z > loadrange.max)
      {
        // Same capped scale as the bar: z at three times the high threshold or more puts the pin
        // two units inside the fail background's right margin.
        relapin2 = (double)(((double)z - loadrange.max) / (2f * loadrange.max));
        if (relapin2 > 1)
          relapin2 = 1;
        relapin3 = (loadokbkgnd.Margin.Right - loadfailbkgnd.Margin.Right) * relapin2;
        {
          pin_pos.Right = loadokbkgnd.Margin.Right - relapin3 - 2;
          pin_pos.Left = 90 - pin_pos.Right - 4;
        }
      }
      else
      {
        // In-range position scales the fraction (z - lo)/(hi - lo) by the ok background's left
        // margin. With margin 20, range 4..8 and z 6, Left is 20 + 10 - 2 = 28. An empty or
        // inverted range leaves the pin at the ok bar's margins.
        if (loadrange.max > loadrange.min)
        {
          p = loadokbkgnd.Margin.Left * ((double)(z - (double)loadrange.min) / (loadrange.max - loadrange.min));
          pin_pos.Left = loadokbkgnd.Margin.Left + p - 2;
          pin_pos.Right = 90 - pin_pos.Left - 4;
        }
      }

      pin.Margin = pin_pos;
    }

    /// <summary>
    /// Hidden rather than collapsed, so the pin keeps its layout slot while no valid impedance is
    /// known.
    /// </summary>
    public void SetZValid(bool b)
    {
      if (b)
        pin.Visibility = System.Windows.Visibility.Visible;
      else
        pin.Visibility = System.Windows.Visibility.Hidden;
    }

    /// <summary>
    /// The button text doubles as the run state. Only a real transition changes the text and the
    /// enabled state of the editors, so repeated calls with the same flag do nothing.
    /// </summary>
    public void CheckState(bool running)
    {
      if (running && sweepstartbutton.Content.ToString() == "START TEST")
      {
        sweepstartbutton.Content = "STOP TEST";
        highthresh.IsEnabled = lowthresh.IsEnabled = sweepstart.IsEnabled = sweepstop.IsEnabled = genvalue.IsEnabled = false;
      }
      else if (!running && sweepstartbutton.Content.ToString() == "STOP TEST")
      {
        sweepstartbutton.Content = "START TEST";
        highthresh.IsEnabled = lowthresh.IsEnabled = sweepstart.IsEnabled = sweepstop.IsEnabled = genvalue.IsEnabled = true;
      }
    }

    #region RaiseEvent
    //  This method raises the LoadParameter event
    //
    private void RaiseLoadParameterEvent()
    {
      if (enable_events)
      {
        LoadParameterEventArgs newEventArgs = new LoadParameterEventArgs(LoadParameterEvent);

        newEventArgs.sweep = sweep;
        // The button still shows "START TEST" at click time, so that state requests a start with
        // step index 0. "STOP TEST" requests a stop and sends i = steps.
        newEventArgs.sweep.i = sweepstartbutton.Content.ToString() == "START TEST" ? 0 : newEventArgs.sweep.steps;
        newEventArgs.start = sweepstartbutton.Content.ToString() == "START TEST" ? true : false;
        RaiseEvent(newEventArgs);
      }
    }

    private void RaiseLoadrangeParameterEvent()
    {
      if (enable_events)
      {
        LoadrangeParameterEventArgs newEventArgs = new LoadrangeParameterEventArgs(LoadrangeParameterEvent);
        newEventArgs.loadrange = loadrange;
        RaiseEvent(newEventArgs);
      }
    }

    private void RaiseResetLoadmeasParameterEvent()
    {
      if (enable_events)
      {
        // The reset carries the current threshold range so the host can restart the measured min
        // and max against it.
        LoadrangeParameterEventArgs newEventArgs = new LoadrangeParameterEventArgs(ResetLoadmeasParameterEvent);
        newEventArgs.loadrange = loadrange;
        RaiseEvent(newEventArgs);
      }
    }

    /// <summary>
    /// Inverse of the mapping in SetParameter. Any other index, such as -1 when nothing is
    /// selected, yields level 0.
    /// </summary>
    private float GetLevelFromIndex()
    {
      switch (genvalue.SelectedIndex)
      {
        case 0: return 10;
        case 1: return 0;
        case 2: return -10;
        default: return 0;
      }
    }

    private void genvalue_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
      // Only records the level; the host learns of it with the next start click, which also reads
      // the level again before raising the event.
      sweep.level = GetLevelFromIndex();
    }

    private void sweepstartbutton_Click(object sender, RoutedEventArgs e)
    {
      sweep.level = GetLevelFromIndex();
      RaiseLoadParameterEvent();
    }

    /// <summary>
    /// Stores the exact threshold but displays whole ohms without exponent format, so 150.4 is
    /// stored as 150.4 and shown as "150 Ohm".
    /// </summary>
    private void hithreshvalue(float fval)
    {
      loadrange.max = fval;
      string s = fval.ToString("F00", System.Globalization.CultureInfo.InvariantCulture) + " Ohm";
      highthresh.Text = s;
    }

    private void lothreshvalue(float fval)
    {
      loadrange.min = fval;
      string s = fval.ToString("F00", System.Globalization.CultureInfo.InvariantCulture) + " Ohm";
      lowthresh.Text = s;
    }

    /// <summary>
    /// One ohm down, kept between the low threshold and 10000, so the high threshold cannot step
    /// below the low one. With low 100, "100 Ohm" stays at 100.
    /// </summary>
    private void highthresh_ValueDown(object sender, RoutedEventArgs e)
    {
      float fval;
      string s = highthresh.Text;
      if (GetGainFromString(ref s, out fval))
      {
        fval -= 1;
        if (fval < loadrange.min)
          fval = loadrange.min;
        else if (fval > 10000)
          fval = 10000;
        hithreshvalue(fval);
        RaiseLoadrangeParameterEvent();
      }
      else
        highthresh.Text = s;
    }

    /// <summary>
    /// One ohm up, capped at 10000; there is no lower check here.
    /// </summary>
    private void highthresh_ValueUp(object sender, RoutedEventArgs e)
    {
      float fval;
      string s = highthresh.Text;
      if (GetGainFromString(ref s, out fval))
      {
        fval += 1;
        if (fval > 10000)
          fval = 10000;
        hithreshvalue(fval);
        RaiseLoadrangeParameterEvent();
      }
      else
        highthresh.Text = s;
    }

    /// <summary>
    /// A typed high threshold is clamped into low threshold..10000 before it is stored and sent.
    /// </summary>
    private void highthresh_ValueChanged(object sender, RoutedEventArgs e)
    {
      float fval;
      string s = highthresh.Text;
      if (GetGainFromString(ref s, out fval))
      {
        if (fval < loadrange.min)
          fval = loadrange.min;
        else if (fval > 10000)
          fval = 10000;
        hithreshvalue(fval);
        RaiseLoadrangeParameterEvent();
      }
      else
        highthresh.Text = s;
    }

    private void highthresh_ValueCancelled(object sender, RoutedEventArgs e)
    {
      hithreshvalue(loadrange.max);
    }

    /// <summary>
    /// One ohm down, clamped to 0..300; this path does not compare with the high threshold.
    /// </summary>
    private void lowthresh_ValueDown(object sender, RoutedEventArgs e)
    {
      float fval;
      string s = lowthresh.Text;
      if (GetGainFromString(ref s, out fval))
      {
        fval -= 1;
        if (fval < 0)
          fval = 0;
        else if (fval > 300)
          fval = 300;
        lothreshvalue(fval);
        RaiseLoadrangeParameterEvent();
      }
      else
        lowthresh.Text = s;
    }

    /// <summary>
    /// One ohm up within 0..300, and never above the current high threshold, so the low threshold
    /// never passes the high one here.
    /// </summary>
    private void lowthresh_ValueUp(object sender, RoutedEventArgs e)
    {
      float fval;
      string s = lowthresh.Text;
      if (GetGainFromString(ref s, out fval))
      {
        fval += 1;
        if (fval < 0)
          fval = 0;
        else if (fval > 300)
          fval = 300;
        if (fval > loadrange.max)
          fval = loadrange.max;
        lothreshvalue(fval);
        RaiseLoadrangeParameterEvent();
      }
      else
        lowthresh.Text = s;
    }

    /// <summary>
    /// A typed low threshold is clamped to 0..300 and then to at most the high threshold, in that
    /// order. With high 200, typing 250 stores 200.
    /// </summary>
    private void lowthresh_ValueChanged(object sender, RoutedEventArgs e)
    {
      float fval;
      string s = lowthresh.Text;
      if (GetGainFromString(ref s, out fval))
      {
        if (fval < 0)
          fval = 0;
        else if (fval > 300)
          fval = 300;
        if (fval > loadrange.max)
          fval = loadrange.max;
        lothreshvalue(fval);
        RaiseLoadrangeParameterEvent();
      }
      else
        lowthresh.Text = s;
    }

    private void lowthresh_ValueCancelled(object sender, RoutedEventArgs e)
    {
      lothreshvalue(loadrange.min);
    }
    #endregion

    private void resetmeasload_MouseDown(object sender, MouseButtonEventArgs e)
    {
      RaiseResetLoadmeasParameterEvent();
    }

    /// <summary>
    /// Built each time the tooltip opens, so it shows the values from the latest SetLoadMinMax
    /// call. Values above 1e7 ohm use exponent format.
    /// </summary>
    private void Grid_ToolTipOpening(object sender, ToolTipEventArgs e)
    {
      Grid grid = sender as Grid;
      grid.ToolTip = "Lowest Load Occured:\t" + loadmeas.min.ToString(loadmeas.min > 10000000.0 ? "E" : "F01", System.Globalization.CultureInfo.InvariantCulture) +
                     " Ohm\nHighest Load Occured:\t" + loadmeas.max.ToString(loadmeas.max > 10000000.0 ? "E" : "F01", System.Globalization.CultureInfo.InvariantCulture) +
                     " Ohm\nActual Load:\t\t" + load.ToString(loadmeas.max > 10000000.0 ? "E" : "F01", System.Globalization.CultureInfo.InvariantCulture) + " Ohm";
    }
  }

  #region EventArgs class

  //
  //  This class holds the event arguments for LoadParameter events
  //
  public class LoadParameterEventArgs : RoutedEventArgs
  {
    /// <summary>
    /// Copy of the control's sweep settings, with i set to 0 for a start and to steps for a stop.
    /// </summary>
    public SWEEPPARAMETER sweep;
    /// <summary>
    /// True when the click asks to start the test, false when it asks to stop it.
    /// </summary>
    public bool start;

    public LoadParameterEventArgs(RoutedEvent e) : base(e) { }
  }

  //
  //  This class holds the event arguments for LoadrangeParameter events
  //
  public class LoadrangeParameterEventArgs : RoutedEventArgs
  {
    /// <summary>
    /// The thresholds at the moment of the event: min is the low threshold and max the high, in
    /// ohms.
    /// </summary>
    public LOADRANGE loadrange;

    public LoadrangeParameterEventArgs(RoutedEvent e) : base(e) { }
  }

  //
  //  This class holds the event arguments for ResetLoadmeasParameter events
  //
  public class ResetLoadmeasParameterEventArgs : RoutedEventArgs
  {
    /// <summary>
    /// Carries no payload beyond the routed event itself.
    /// </summary>
    public ResetLoadmeasParameterEventArgs(RoutedEvent e) : base(e) { }
  }

  #endregion
}
