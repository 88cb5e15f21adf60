/*
 * Draws a vertical column of dB labels on a canvas, spaced evenly from Min to Max and positioned
 * as if the canvas height spanned ScaleMin to ScaleMax. The labels are rebuilt only when the
 * canvas size changes. The Min, Max, ScaleMin, ScaleMax and Nr setters only store values, so they
 * must be set before layout, or be followed by a resize, to take effect.
 */
namespace DSPControllerUI
{
  using System.Windows.Controls;
  using System.Windows.Media;
  using System.Windows;
  using WPFQuasaRel;

  public class Axis2 : Canvas
  {
    static Axis2()
    {
      OrientationProperty =
        DependencyProperty.Register("Orientation", typeof(Orientation), typeof(Axis2));
     }

    public static readonly DependencyProperty OrientationProperty;
    public Orientation Orientation
    {
      get { return ((Orientation)(GetValue(OrientationProperty))); }
      set { SetValue(OrientationProperty, value); }
    }

    double min, max;
    public double Min { get { return min; } set { min = value; } }
    double scalemin, scalemax;
    public double ScaleMin { get { return scalemin; } set { scalemin = value; } }
    public double Max { get { return max; } set { max = value; } }
    public double ScaleMax { get { return scalemax; } set { scalemax = value; } }
    int nr;
    public int Nr { get { return nr; } set { nr = value; } }

    private void CreateScale()
    {
      this.Children.Clear();

      // Nr must be 2 or more; with 0 no label is drawn, with 1 it divides by zero.
      double range = (max - min) / (nr - 1);
      // Deriving each value from its index avoids accumulating floating-point step errors; Min
      // -20, Max 20 and Nr 5 give -20, -10, 0, 10 and 20.
      for (int n = 0; n < nr; n++)
      {
        double a = min + n * range;
        Label l = new Label();
        l.Foreground = System.Windows.Media.Brushes.White;
        l.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
        l.VerticalAlignment = System.Windows.VerticalAlignment.Center;
        l.VerticalContentAlignment = System.Windows.VerticalAlignment.Center;
        l.Padding = new Thickness(0);
        l.Height = 20;
        l.FontSize = 8;
        this.Children.Add(l);
        // ScaleMax must differ from ScaleMin for this mapping, and half the 20-unit label height
        // is subtracted to center the text on its value.
        double bottom = (a - scalemin) * (this.ActualHeight / (scalemax - scalemin)) - l.Height / 2;
        l.Content = a.ToString(System.Globalization.CultureInfo.InvariantCulture) + " dB";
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
    }
    protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
    {
      base.OnRenderSizeChanged(sizeInfo);
      this.Children.Clear();
      CreateScale();
    }
  }
}
