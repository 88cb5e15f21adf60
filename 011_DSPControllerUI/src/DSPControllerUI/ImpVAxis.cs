/*
 * Draws a logarithmic impedance scale on a vertical canvas, labeling 1, 2, 5, 10, 20, 50 and so on
 * up to Range, with values of 1000 or more written in k. Positions come from GetPointForImp using
 * ActualHeight. The labels are rebuilt when Range changes (default 10000) and on every size
 * change.
 */
namespace DSPControllerUI
{
  using System;
  using System.Windows.Controls;
  using System.Windows.Media;
  using System.Windows;
  using WPFQuasaRel;

  public class ImpVAxis : Canvas
  {
    static ImpVAxis()
    {
      RangeProperty =
        DependencyProperty.Register("Range", typeof(int), typeof(ImpVAxis), new PropertyMetadata(10000,new PropertyChangedCallback(RangePropertyChanged)));
    }

    double min, max;
    double scalemin, scalemax;
    int nr;

    /// <summary>
    /// Maps an impedance logarithmically onto 0 to nrofpoints-1, where 1 gives 0 and max gives
    /// nrofpoints-1; with 201 points and max 10000, an impedance of 100 gives 0.5 * 200 = 100.
    /// Values below the range return -1 and those at nrofpoints or beyond return nrofpoints+1,
    /// which places them just off the canvas. max must be above 1.
    /// </summary>
    public static double GetPointForImp(double nrofpoints, double imp, double max)
    {
      double value = Math.Log(imp / 1) * (nrofpoints - 1) / Math.Log(max);
      if (value < 0) return -1;
      if (value >= nrofpoints) return nrofpoints + 1;
      return value;
    }
    public static readonly DependencyProperty RangeProperty;

    static void RangePropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
    {
      ImpVAxis axis = (obj as ImpVAxis);
      axis.CreateImpScale();
    }

    public int Range
    {
      get { return ((int)(GetValue(RangeProperty))); }
      set { SetValue(RangeProperty, value); }
    }

    private void CreateImpScale()
    {
        this.Children.Clear();
        double[] scale = new double[] { 1, 2, 5 };
        double multip = 1;
        double hz = scale[0];
        int pos = 0;
        // The do-while draws the 1 label even when Range is below 1. pos cycles 0, 1, 2 over the
        // 1-2-5 pattern, and the multiplier grows tenfold each time pos wraps to 0; with Range
        // 10000 the last label is 10000 ("10 k"), and the next value, 20000, ends the loop.
        do
        {
        double nrofpoints = ActualHeight;
        double ypos = GetPointForImp(nrofpoints, hz, Range);
        Label l = new Label();
        l.Foreground = Brushes.White;
        l.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
        l.VerticalAlignment = System.Windows.VerticalAlignment.Center;
        l.VerticalContentAlignment = System.Windows.VerticalAlignment.Center;
        l.Padding = new Thickness(0);
        l.Height = 16;
        l.FontSize = 10;
        this.Children.Add(l);
        double y = ypos - l.Height / 2;

        if (hz >= 1000)
          l.Content = (hz / 1000).ToString(System.Globalization.CultureInfo.InvariantCulture) + " k";
        else
        l.Content = hz.ToString(System.Globalization.CultureInfo.InvariantCulture);
        SetRight(l, 10);
        SetBottom(l, y);
        pos = ++pos % 3;
        if (pos == 0)
            multip = multip * 10;
        hz = scale[pos] * multip;
        } while (hz <= Range);

        Label ln = new Label();
        ln.Foreground = Brushes.White;
        ln.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
        ln.VerticalAlignment = System.Windows.VerticalAlignment.Center;
        ln.VerticalContentAlignment = System.Windows.VerticalAlignment.Center;
        ln.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center;
        ln.Padding = new Thickness(0);
        ln.Width = 120;
        ln.Height = 16;
        ln.FontSize = 10;
        this.Children.Add(ln);
        ln.Content = "IMPEDANCE [Ohm]";
        SetRight(ln, 15);
        SetBottom(ln, this.ActualHeight / 2 - ln.Height / 2);
        RotateTransform r = new RotateTransform();
        r.Angle = -90;
        r.CenterX = ln.Width / 2;
        r.CenterY = ln.Height / 2;
        ln.RenderTransform = r;
    }

    protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
    {
        base.OnRenderSizeChanged(sizeInfo);
      this.Children.Clear();
      CreateImpScale();
    }
  }
}
