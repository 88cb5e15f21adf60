/*
 * Draws axis labels as Label children on a canvas. A vertical axis shows either a phase scale from
 * -180 to 180 degrees or a gain scale in dB, and a horizontal axis shows a logarithmic frequency
 * scale from 20 Hz to 20 kHz. Every label position is computed from ActualHeight or ActualWidth at
 * build time, so the labels are rebuilt on each size change. Changes to Phase or SmallRange also
 * rebuild the vertical scale, but Orientation has no change callback and is only read on the next
 * size change.
 */
namespace DSPControllerUI
{
  using System;
  using System.Windows.Controls;
  using System.Windows.Media;
  using System.Windows;
  using WPFQuasaRel;

  public class Axis : Canvas
  {
    /// <summary>
    /// Registers the three dependency properties; Phase and SmallRange carry callbacks that redraw
    /// the labels at once, while Orientation does not.
    /// </summary>
    static Axis()
    {
      OrientationProperty =
        DependencyProperty.Register("Orientation", typeof(Orientation), typeof(Axis));

      PhaseProperty =
        DependencyProperty.Register("Phase", typeof(bool), typeof(Axis), new PropertyMetadata(new PropertyChangedCallback(PhasePropertyChanged)));
      SmallRangeProperty =
        DependencyProperty.Register("SmallRange", typeof(bool), typeof(Axis), new PropertyMetadata(new PropertyChangedCallback(RangePropertyChanged)));
    }

    public static readonly DependencyProperty OrientationProperty;
    public Orientation Orientation
    {
      get { return ((Orientation)(GetValue(OrientationProperty))); }
      set { SetValue(OrientationProperty, value); }
    }

    public static readonly DependencyProperty PhaseProperty;
    public bool Phase
    {
      get { return ((bool)(GetValue(PhaseProperty))); }
      set { SetValue(PhaseProperty, value); }
    }

    /// <summary>
    /// Rebuilds the vertical scale whenever Phase changes, with true selecting the phase labels and
    /// false the gain labels; it does not check Orientation.
    /// </summary>
    private static void PhasePropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
    {
        Axis axis = (obj as Axis);
        if ((bool)e.NewValue)
            axis.CreatePhaseScale();
        else
            axis.CreateGainScale();
    }

    public static readonly DependencyProperty SmallRangeProperty;
    public bool SmallRange
    {
        get { return ((bool)(GetValue(SmallRangeProperty))); }
        set { SetValue(SmallRangeProperty, value); }
    }
    /// <summary>
    /// Only the gain scale depends on SmallRange, so a vertical axis showing phase, or a horizontal
    /// axis, is left as it is.
    /// </summary>
    private static void RangePropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
    {
        Axis axis = (obj as Axis);
        if (axis.Orientation == System.Windows.Controls.Orientation.Vertical && !axis.Phase)
            axis.CreateGainScale();
    }

    /// <summary>
    /// Range settings written by CreateGainScale; CreatePhaseScale declares locals of the same
    /// names and leaves these fields untouched.
    /// </summary>
    double min, max;
    double scalemin, scalemax;
    int nr;
    /// <summary>
    /// Maps a frequency logarithmically onto positions 0 to nrofpoints-1 across three decades, so
    /// 20 Hz gives 0 and 20 kHz gives nrofpoints-1. For 301 points, 200 Hz gives
    /// ln(10)/ln(1000)*300 = 100. Results below 0 become 0, and results of nrofpoints or more
    /// become nrofpoints-1.
    /// </summary>
    public static double GetPointForFreq(double nrofpoints, double freq)
    {
        double value = Math.Log(freq / 20) * (nrofpoints - 1) / Math.Log(1000);
        if (value < 0) return 0;
        if (value >= nrofpoints) return nrofpoints - 1;
        return value;
    }
    private void CreatePhaseScale() {
      this.Children.Clear();

      double min = -180;
      double max = 180;
      double scalemin = -180;
      double scalemax = 180;
      int nr = 5;

      // With 5 labels over 360 degrees the step is 90, giving -180, -90, 0, 90 and 180; these
      // values are exact, so the floating-point loop reaches 180 and stops.
      double range = (max - min) / (nr - 1);
      for (double a = min; a <= max; a += range)
      {
          Label l = new Label();
          l.Foreground = System.Windows.Media.Brushes.White;
          l.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
          l.VerticalAlignment = System.Windows.VerticalAlignment.Center;
          l.VerticalContentAlignment = System.Windows.VerticalAlignment.Center;
          l.Padding = new Thickness(0);
          l.Height = 16;
          l.FontSize = 10;
          this.Children.Add(l);
          // Maps a linearly from scalemin..scalemax onto the canvas height, then subtracts half
          // the label height to center the text on its value; with ActualHeight 200, a = 0 gives
          // 100 - 8 = 92.
          double bottom = (a - scalemin) * (this.ActualHeight / (scalemax - scalemin)) - l.Height / 2;
          l.Content = a.ToString(System.Globalization.CultureInfo.InvariantCulture) + " °";
          SetRight(l, 5);
          SetBottom(l, bottom);
      }

      Label ln = new Label();
      ln.Foreground = System.Windows.Media.Brushes.White;
      ln.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
      ln.VerticalAlignment = System.Windows.VerticalAlignment.Center;
      ln.VerticalContentAlignment = System.Windows.VerticalAlignment.Center;
      ln.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center;
      ln.Padding = new Thickness(0);
      ln.Width = 80;
      ln.Height = 16;
      ln.FontSize = 10;
      this.Children.Add(ln);
      ln.Content = "PHASE";
      SetRight(ln, 15);
      SetBottom(ln, this.ActualHeight / 2 - ln.Height / 2);
      // Rotating -90 degrees about the label's own center turns the title to read bottom-up beside
      // the tick labels.
      RotateTransform r = new RotateTransform();
      r.Angle = -90;
      r.CenterX = ln.Width / 2;
      r.CenterY = ln.Height / 2;
      ln.RenderTransform = r;
    }
    private void CreateGainScale()
    {
        this.Children.Clear();

        // The label span min..max is narrower than the mapped span scalemin..scalemax, which
        // leaves a margin at both ends; in the small range with ActualHeight 200, the 10 dB label
        // sits at 22.5 * 8 - 8 = 172.
        if (SmallRange == true)
        {
            min = -10;
            max = 10;
            scalemin = -12.5;
            scalemax = 12.5;
            nr = 5;
        }
        else
        {
            min = -20;
            max = 20;
            scalemin = -25;
            scalemax = 25;
            nr = 5;
        }

        // The step is 5 dB in the small range and 10 dB otherwise, giving five labels either way.
        double range = (max - min) / (nr - 1);
        for (double a = min; a <= max; a += range)
        {
            Label l = new Label();
            l.Foreground = System.Windows.Media.Brushes.White;
            l.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
            l.VerticalAlignment = System.Windows.VerticalAlignment.Center;
            l.VerticalContentAlignment = System.Windows.VerticalAlignment.Center;
            l.Padding = new Thickness(0);
            l.Height = 16;
            l.FontSize = 10;
            this.Children.Add(l);
            double bottom = (a - scalemin) * (this.ActualHeight / (scalemax - scalemin)) - l.Height / 2;
            l.Content = a.ToString(System.Globalization.CultureInfo.InvariantCulture);
            SetRight(l, 5);
            SetBottom(l, bottom);
        }

        Label ln = new Label();
        ln.Foreground = System.Windows.Media.Brushes.White;
        ln.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
        ln.VerticalAlignment = System.Windows.VerticalAlignment.Center;
        ln.VerticalContentAlignment = System.Windows.VerticalAlignment.Center;
        ln.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center;
        ln.Padding = new Thickness(0);
        ln.Width = 80;
        ln.Height = 16;
        ln.FontSize = 10;
        this.Children.Add(ln);
        ln.Content = "GAIN [dB]";
        SetRight(ln, 15);
        SetBottom(ln, this.ActualHeight / 2 - ln.Height / 2);
        RotateTransform r = new RotateTransform();
        r.Angle = -90;
        r.CenterX = ln.Width / 2;
        r.CenterY = ln.Height / 2;
        ln.RenderTransform = r;
    }
    /// <summary>
    /// Adds labels without clearing Children first, so it relies on the caller having cleared them.
    /// </summary>
    private void CreateFrequencyScale()
    {
        string[] scale = new string[] { "20", "50", "100", "200", "500" };
        foreach (string sc in scale)
        {
            double freq = Double.Parse(sc);
            Label l = new Label();
            l.Foreground = System.Windows.Media.Brushes.White;
            l.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
            l.VerticalAlignment = System.Windows.VerticalAlignment.Center;
            l.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center;
            l.Padding = new Thickness(0);
            l.Width = 40;
            l.FontSize = 10;
            this.Children.Add(l);
            l.Content = sc;
            // Subtracting 20, half the 40-wide label, centers each label on its frequency point.
            SetLeft(l, GetPointForFreq(ActualWidth, freq) - 20);
            SetTop(l, 5);
        }
        // Kilohertz ticks are built from their multiples so that they can be labeled "1 k" through
        // "20 k".
        double[] scalek = new double[] { 1, 2, 5, 10, 20 };
        foreach (double scf in scalek)
        {
            double freq = scf * 1000;
            Label l = new Label();
            l.Foreground = System.Windows.Media.Brushes.White;
            l.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
            l.VerticalAlignment = System.Windows.VerticalAlignment.Center;
            l.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center;
            l.Padding = new Thickness(0);
            l.Width = 40;
            l.FontSize = 10;
            this.Children.Add(l);
            l.Content = scf.ToString(System.Globalization.CultureInfo.InvariantCulture) + " k";
            SetLeft(l, GetPointForFreq(ActualWidth, freq) - 20);
            SetTop(l, 5);
        }
        Label ln = new Label();
        ln.Foreground = System.Windows.Media.Brushes.White;
        ln.HorizontalAlignment = System.Windows.HorizontalAlignment.Center;
        ln.VerticalContentAlignment = System.Windows.VerticalAlignment.Center;
        ln.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center;
        ln.Padding = new Thickness(0);
        ln.Width = 80;
        ln.Height = 16;
        ln.FontSize = 10;
        this.Children.Add(ln);
        ln.Content = "FREQUENCY [Hz]";
        // A right offset of half the width minus half the label width centers the title
        // horizontally at the bottom edge.
        SetRight(ln, ActualWidth / 2 - ln.Width / 2);
        SetBottom(ln, 0);
    }
    /// <summary>
    /// Clears the old labels and rebuilds the scale that matches Orientation and Phase at the new
    /// size.
    /// </summary>
    protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
    {
        base.OnRenderSizeChanged(sizeInfo);
      this.Children.Clear();
      if (Orientation == System.Windows.Controls.Orientation.Vertical)
      {
        if (Phase)
          CreatePhaseScale();
        else
          CreateGainScale();
      }
      else
        CreateFrequencyScale();
    }
  }
}
