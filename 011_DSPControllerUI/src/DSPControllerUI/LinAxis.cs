/*
 * Draws a horizontal linear delay scale on a canvas, with labels running from Start to Stop in
 * Step increments and placed between LOffset and the right edge. Each value is converted through
 * DSP.Delay for the current delay unit. A vertical orientation draws nothing. The scale is rebuilt
 * on size changes and when SetDelayUnit is assigned, while MaxValue and StepValue only store
 * values.
 */
namespace DSPControllerUI
{
  using System;
  using System.Windows.Controls;
  using System.Windows.Media;
  using System.Windows;
  using WPFQuasaRel;

  public class LinAxis : Canvas
  {
    static LinAxis()
    {
      OrientationProperty =
        DependencyProperty.Register("Orientation", typeof(Orientation), typeof(LinAxis));
      TitleProperty =
      DependencyProperty.Register("Title", typeof(string), typeof(LinAxis), new PropertyMetadata(new PropertyChangedCallback(TitlePropertyChanged)));
    }

    public double Start;
    /// <summary>
    /// Left margin in pixels where the Start label is placed.
    /// </summary>
    public double LOffset = 18;
    public double Stop = 1000;
    public double Step = 200;

    public DSP.DELAYUNIT delayunit;

    public double MaxValue { get { return Stop; } set { Stop = value; } }
    public DSP.DELAYUNIT SetDelayUnit { get { return delayunit; } set { delayunit = value; if (Orientation != System.Windows.Controls.Orientation.Vertical) CreateXScale(); } }
    public double StepValue { get { return Step; } set { Step = value; } }

    public static readonly DependencyProperty OrientationProperty;
    public Orientation Orientation
    {
      get { return ((Orientation)(GetValue(OrientationProperty))); }
      set { SetValue(OrientationProperty, value); }
    }

    public static readonly DependencyProperty TitleProperty;
    public string Title
    {
      get { return ((string)(GetValue(TitleProperty))); }
      set { SetValue(TitleProperty, value); }
    }
    private static void TitlePropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
    {
    }

    private void CreateXScale()
    {
        this.Children.Clear();

        // Step must be above zero for the loop to end, and Stop must differ from Start; Start 0,
        // Stop 1000 and Step 200 give six labels.
        for (double freq = Start; freq <= Stop; freq += Step)
        {
            // With ActualWidth 518 and LOffset 18, freq 200 maps to 500 * 0.2 + 18 = 118.
            double x = (this.ActualWidth - LOffset) * (freq - Start) / (Stop - Start) + LOffset;
            Label l = new Label();
            l.Foreground = System.Windows.Media.Brushes.White;
            l.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
            l.VerticalAlignment = System.Windows.VerticalAlignment.Center;
            l.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center;
            l.Padding = new Thickness(0);
            l.Width = 70;
            l.FontSize = 10;
            this.Children.Add(l);
            // The value is divided by 1000 before conversion, and the result is rounded to three
            // decimals, which the "G" format then prints without trailing zeros.
            double dn = Math.Round(DSP.Delay.DelayInUnit((float)freq/1000, delayunit, 20), 3);
            l.Content = dn.ToString("G", System.Globalization.CultureInfo.InvariantCulture) + " " + DSP.Delay.GetDelayUnit(ref delayunit);
            SetLeft(l, x - 20);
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
        ln.Content = "DELAY";
        // Centers the title horizontally along the bottom edge.
        SetRight(ln, ActualWidth / 2 - ln.Width / 2);
        SetBottom(ln, 0);
    }
    protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
    {
        base.OnRenderSizeChanged(sizeInfo);
        // Old labels are cleared in both orientations, so a vertical LinAxis stays empty.
        this.Children.Clear();
        if (Orientation == System.Windows.Controls.Orientation.Vertical)
        {
        }
        else
            CreateXScale();
    }
  }
}
