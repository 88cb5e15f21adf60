namespace DSPControllerUI
{
  using System.Windows;
  using System.Windows.Media;
  using System.Windows.Shapes;

  /// <summary>
  /// Loudspeaker icon of the mini delay control: a magnet block with a cone opening to the right,
  /// filled with Fill and drawn in the Width and Height the control gives it.
  /// </summary>
  public class Speaker : Shape
  {
    protected override Geometry DefiningGeometry
    {
      get
      {
        double w = double.IsNaN(Width) ? 0 : Width, h = double.IsNaN(Height) ? 0 : Height;
        StreamGeometry g = new StreamGeometry();
        using (StreamGeometryContext c = g.Open())
        {
          c.BeginFigure(new Point(0, h * 0.35), true, true);
          c.PolyLineTo(new[] { new Point(w * 0.4, h * 0.35), new Point(w, 0), new Point(w, h), new Point(w * 0.4, h * 0.65), new Point(0, h * 0.65) }, true, false);
        }
        g.Freeze();
        return g;
      }
    }
  }
}
