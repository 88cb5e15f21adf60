namespace DSPControllerUI
{
  using System.Windows;
  using System.Windows.Media;

  /// <summary>
  /// Grid of the impedance (load) diagram: log frequency lines as in the Bode plot and log impedance
  /// lines at 1, 10, 100 ... up to the ImpVAxis default range of 10 kOhm.
  /// </summary>
  public class ImpGridLines : GridLines
  {
    protected override void OnRender(DrawingContext dc)
    {
      Size s = PlotSize();
      DrawFrequencyLines(dc, s);
      for (double imp = 1; imp <= 10000; imp *= 10)
      {
        double y = s.Height - ImpVAxis.GetPointForImp(s.Height, imp, 10000);
        dc.DrawLine(MainPen, new Point(0, y), new Point(s.Width, y));
      }
    }
  }
}
