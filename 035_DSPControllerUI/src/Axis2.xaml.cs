/*
 * Draws a vertical dB tick scale on a Canvas from the Min, Max, ScaleMin, ScaleMax and Nr
 * settings. OnRenderSizeChanged is the only caller of CreateScale, so new settings take effect at
 * the next resize, and label positions follow ActualHeight.
 */
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace DSPControllerUI
{
	public class Axis2 : Canvas
	{
		double min;
		double max;
		double scalemin, scalemax;
		int nr;
		public static readonly DependencyProperty OrientationProperty;

		static Axis2()
		{
			OrientationProperty = DependencyProperty.Register("Orientation",
				typeof(Orientation), typeof(Axis2));
		}

		public Axis2()
		{
		}

		public Orientation Orientation
		{
			set { SetValue(OrientationProperty, value); }
			get { return (Orientation)GetValue(OrientationProperty); }
		}

		/// <summary>
		/// Plain fields rather than dependency properties: setting them redraws nothing by itself.
		/// </summary>
		public double Min
		{
			set { min = value; }
			get { return min; }
		}

		public double ScaleMin
		{
			set { scalemin = value; }
			get { return scalemin; }
		}

		public double Max
		{
			set { max = value; }
			get { return max; }
		}

		public double ScaleMax
		{
			set { scalemax = value; }
			get { return scalemax; }
		}

		public int Nr
		{
			set { nr = value; }
			get { return nr; }
		}

		private void CreateScale()
		{
			Children.Clear();

			// Counting by index gives exactly nr labels spaced evenly from Min to Max whatever the
			// rounding in range; for Min -20, Max 20 and Nr 5 the step is 10. An Nr of 0 or less
			// adds no labels.
			double range = (max - min) / (nr - 1);
			for (int i = 0; i < nr; i++)
			{
				double t = min + i * range;
				Label control = new Label();

				control.Foreground = Brushes.White;
				control.HorizontalAlignment = HorizontalAlignment.Right;
				control.VerticalAlignment = VerticalAlignment.Center;
				control.VerticalContentAlignment = VerticalAlignment.Center;
				control.Padding = new Thickness(0);
				control.Height = 20;
				control.FontSize = 8;

				Children.Add(control);

				// For example, with height 100, ScaleMin -25 and ScaleMax 25, t = 20 gives 45*2 - 10
				// = 80 from the bottom.
				double v = (t - scalemin) * (ActualHeight / (scalemax - scalemin)) - control.Height / 2;

				control.Content = t.ToString(CultureInfo.InvariantCulture) + " dB";
				Canvas.SetRight(control, 5);
				Canvas.SetBottom(control, v);
			}

			Label tmp = new Label();

			tmp.Foreground = Brushes.White;
			tmp.HorizontalAlignment = HorizontalAlignment.Right;
			tmp.VerticalAlignment = VerticalAlignment.Center;
			tmp.VerticalContentAlignment = VerticalAlignment.Center;
			tmp.HorizontalContentAlignment = HorizontalAlignment.Center;
			tmp.Padding = new Thickness(0); ;
			tmp.Width = 80;
			tmp.Height = 16;
			tmp.FontSize = 10;
		}

		protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
		{
			base.OnRenderSizeChanged(sizeInfo);

			Children.Clear();

			CreateScale();
		}
	}
}
