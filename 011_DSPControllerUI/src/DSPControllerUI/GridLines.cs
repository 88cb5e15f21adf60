namespace DSPControllerUI
{
  using System;
  using System.Windows;
  using System.Windows.Media;

  /// <summary>
  /// Background grid of the Bode plot: log frequency lines (20 Hz to 20 kHz, as Axis.GetPointForFreq
  /// places them) and the five gain or phase lines that the vertical Axis labels. Without a Width and
  /// Height of its own it takes its parent's size.
  /// </summary>
  public class GridLines : FrameworkElement
  {
    public static readonly DependencyProperty PhaseProperty =
      DependencyProperty.Register("Phase", typeof(bool), typeof(GridLines), new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.AffectsRender));

    public bool Phase
    {
      get { return (bool)GetValue(PhaseProperty); }
      set { SetValue(PhaseProperty, value); }
    }

    internal static readonly Pen LinePen = MakePen(Color.FromArgb(0x40, 0xFF, 0xFF, 0xFF));
    internal static readonly Pen MainPen = MakePen(Color.FromArgb(0x80, 0xFF, 0xFF, 0xFF));

    static Pen MakePen(Color c)
    {
      Pen p = new Pen(new SolidColorBrush(c), 1);
      p.Freeze();
      return p;
    }

    internal Size PlotSize()
    {
      FrameworkElement parent = Parent as FrameworkElement;
      double w = ActualWidth > 0 || parent == null ? ActualWidth : parent.ActualWidth;
      double h = ActualHeight > 0 || parent == null ? ActualHeight : parent.ActualHeight;
      return new Size(w, h);
    }

    /// <summary>Vertical lines at 20, 30 ... 90, 100, 200 ... 20000 Hz; the decades drawn stronger.</summary>
    internal static void DrawFrequencyLines(DrawingContext dc, Size s)
    {
      for (double decade = 10; decade <= 10000; decade *= 10)
        for (int m = 1; m <= 10; m++)
        {
          double freq = decade * m;
          if (freq < 20 || freq > 20000 || (m == 10 && decade < 10000)) continue;
          double x = Axis.GetPointForFreq(s.Width, freq);
          dc.DrawLine(m == 1 || m == 10 ? MainPen : LinePen, new Point(x, 0), new Point(x, s.Height));
        }
    }

    protected override void OnRender(DrawingContext dc)
    {
      Size s = PlotSize();
      DrawFrequencyLines(dc, s);
      // Gain: -20..20 dB on a -25..25 scale; phase: -180..180 degrees on the full height (as Axis labels them).
      double min = Phase ? -180 : -20, max = -min, scalemin = Phase ? -180 : -25, scalemax = -scalemin;
      for (double a = min; a <= max; a += (max - min) / 4)
      {
        double y = s.Height - (a - scalemin) * s.Height / (scalemax - scalemin);
        dc.DrawLine(a == 0 ? MainPen : GridLines.LinePen, new Point(0, y), new Point(s.Width, y));
      }
    }
  }

  /// <summary>
  /// Grid of the delay diagrams: NY rows, one per channel (the speaker images sit in them), and ten
  /// vertical divisions matching the LinAxis labels.
  /// </summary>
  public class LinGridLines : FrameworkElement
  {
    public static readonly DependencyProperty NYProperty =
      DependencyProperty.Register("NY", typeof(int), typeof(LinGridLines), new FrameworkPropertyMetadata(1, FrameworkPropertyMetadataOptions.AffectsRender));

    public int NY
    {
      get { return (int)GetValue(NYProperty); }
      set { SetValue(NYProperty, value); }
    }

    protected override void OnRender(DrawingContext dc)
    {
      FrameworkElement parent = Parent as FrameworkElement;
      double w = ActualWidth > 0 || parent == null ? ActualWidth : parent.ActualWidth;
      double h = ActualHeight > 0 || parent == null ? ActualHeight : parent.ActualHeight;
      int ny = Math.Max(NY, 1);
      for (int i = 0; i <= ny; i++)
        dc.DrawLine(GridLines.LinePen, new Point(0, i * h / ny), new Point(w, i * h / ny));
      for (int i = 0; i <= 10; i++)
        dc.DrawLine(i % 5 == 0 ? GridLines.MainPen : GridLines.LinePen, new Point(i * w / 10, 0), new Point(i * w / 10, h));
    }
  }
}
