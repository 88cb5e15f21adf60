/*
 * Draws the tick labels and rotated title for one axis of a plot as Label children of a Canvas. A
 * vertical axis shows either a five-tick phase scale from -180 to 180 degrees or a five-tick gain
 * scale in dB, chosen by Phase, with SmallRange picking the gain span. A horizontal axis shows a
 * logarithmic frequency scale from 20 Hz to 20 kHz. Every scale places its labels from ActualWidth
 * or ActualHeight, so OnRenderSizeChanged rebuilds the children after each resize, and the Phase
 * and SmallRange callbacks rebuild them when those settings change.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace DSPControllerUI
{
	public class Axis : Canvas
	{
		/// <summary>
		/// Gain-scale settings written by CreateGainScale: labeled values run from min to max in nr
		/// ticks, and scalemin to scalemax is the span mapped onto the full height.
		/// CreatePhaseScale uses locals of the same names and leaves these fields unchanged.
		/// </summary>
		double min;
		double max;
		double scalemin, scalemax;
		int nr;

		public static readonly DependencyProperty OrientationProperty;
		public static readonly DependencyProperty PhaseProperty;
		public static readonly DependencyProperty SmallRangeProperty;

		static Axis()
		{
			OrientationProperty = DependencyProperty.Register("Orientation",
	typeof(Orientation), typeof(Axis));
			PhaseProperty = DependencyProperty.Register("Phase",
	typeof(bool), typeof(Axis),
	new PropertyMetadata(PhasePropertyChanged));
			SmallRangeProperty = DependencyProperty.Register("SmallRange",
	typeof(bool), typeof(Axis),
	new PropertyMetadata(RangePropertyChanged));
		}

		public Axis() : base()
		{
		}

		public Orientation Orientation
		{
			set { SetValue(OrientationProperty, value); }
			get { return (Orientation)GetValue(OrientationProperty); }
		}
		public bool Phase
		{
			set { SetValue(PhaseProperty, value); }
			get { return (bool)GetValue(PhaseProperty); ; }
		}
		/// <summary>
		/// Rebuilds as phase or gain without checking Orientation; the next resize redraws
		/// according to Orientation again.
		/// </summary>
		static void PhasePropertyChanged(DependencyObject obj,
			DependencyPropertyChangedEventArgs e)
		{
			Axis scale = obj as Axis;

			if ((bool)e.NewValue)
				scale.CreatePhaseScale();
			else
				scale.CreateGainScale();
		}
		public bool SmallRange
		{
			set { SetValue(SmallRangeProperty, value); }
			get { return (bool)GetValue(SmallRangeProperty); ; }
		}
		/// <summary>
		/// Only a vertical gain axis depends on SmallRange, so other axes are left as they are.
		/// </summary>
		static void RangePropertyChanged(DependencyObject obj,
			DependencyPropertyChangedEventArgs e)
		{
			Axis scale = obj as Axis;
			if (scale.Orientation == Orientation.Vertical && !scale.Phase)
				scale.CreateGainScale();
		}

		/// <summary>
		/// Maps a frequency onto a point index on a log scale of three decades from 20 Hz: 20 Hz
		/// gives 0 and 20 kHz gives nrofpoints - 1. For nrofpoints 301 and 200 Hz,
		/// ln(10)*300/ln(1000) = 100. Below 20 Hz the result clamps to 0, and results of nrofpoints
		/// or more clamp to nrofpoints - 1. The frequency scale passes ActualWidth, so the result
		/// is a pixel x position.
		/// </summary>
		public static double GetPointForFreq(double nrofpoints, double freq)
		{
			double f = Math.Log(freq / 20) * (nrofpoints - 1) / Math.Log(1000);

			if (f < 0)
				return 0;
			else
				if (f >= nrofpoints)
					return nrofpoints - 1;
				else
					return f;
		}

		private void CreatePhaseScale()
		{
			Children.Clear();

			double min = -180;
			double max = 180;
			double scalemin = -180;
			double scalemax = 180;

			int nr = 5;

			// A step of 90 gives labels at -180, -90, 0, 90 and 180; the step is exact in double,
			// so the tick at 180 is reached.
			double range = (max - min) / (nr - 1);
			for (double t = min; t <= max; t += range)
			{
				Label control = new Label();

				control.Foreground = Brushes.White;
				control.HorizontalAlignment = HorizontalAlignment.Right;
				control.VerticalAlignment = VerticalAlignment.Center;
				control.VerticalContentAlignment = VerticalAlignment.Center;
				control.Padding = new Thickness(0);
				control.Height = 16;
				control.FontSize = 10;

				Children.Add(control);

				// Distance from the bottom is the value's share of the scalemin..scalemax span
				// times the height, minus half the 16-pixel label to center it on the tick; with
				// height 200, t = 0 gives 180*200/360 - 8 = 92.
				double v = (t - scalemin) * (ActualHeight / (scalemax - scalemin)) - control.Height / 2;

				control.Content = t.ToString(CultureInfo.InvariantCulture) + " °";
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

			Children.Add(tmp);

			tmp.Content = "PHASE";
			Canvas.SetRight(tmp, 15);
			Canvas.SetBottom(tmp, ActualHeight / 2 - tmp.Height / 2);

			// Turns the title to read bottom-to-top, rotating about the label's own center so it
			// stays at the middle of the axis.
			RotateTransform rt = new RotateTransform();
			rt.Angle = -90;
			rt.CenterX = tmp.Width / 2;
			rt.CenterY = tmp.Height / 2;
			tmp.RenderTransform = rt;
		}

		private void CreateGainScale()
		{
			Children.Clear();

			// Ticks cover ±10 dB on a ±12.5 dB span, or ±20 dB on ±25 dB, leaving a margin beyond
			// the outer labels; the wide range gives -20, -10, 0, 10, 20.
			if (SmallRange)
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

			double range = (max - min) / (nr - 1);
			for (double t = min; t <= max; t += range)
			{
				Label control = new Label();

				control.Foreground = Brushes.White;
				control.HorizontalAlignment = HorizontalAlignment.Right;
				control.VerticalAlignment = VerticalAlignment.Center;
				control.VerticalContentAlignment = VerticalAlignment.Center;
				control.Padding = new Thickness(0);
				control.Height = 16;
				control.FontSize = 10;

				Children.Add(control);

				double v = (t - scalemin) * (ActualHeight / (scalemax - scalemin)) - control.Height / 2;

				control.Content = t.ToString(CultureInfo.InvariantCulture);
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

			Children.Add(tmp);

			tmp.Content = "GAIN [dB]";
			Canvas.SetRight(tmp, 15);
			Canvas.SetBottom(tmp, ActualHeight / 2 - tmp.Height / 2);

			RotateTransform rt = new RotateTransform();
			rt.Angle = -90;
			rt.CenterX = tmp.Width / 2;
			rt.CenterY = tmp.Height / 2;
			tmp.RenderTransform = rt;
		}

		private void CreateFrequencyScale()
		{
			// Hz labels up to 500, then kHz labels placed at 1000 times their number; each
			// 40-pixel label is shifted left by 20 to center it on its frequency.
			double[] freq1 = { 20, 50, 100, 200, 500 };
			foreach (double f in freq1)
			{
				Label control = new Label();

				control.Foreground = Brushes.White;
				control.HorizontalAlignment = HorizontalAlignment.Right;
				control.VerticalAlignment = VerticalAlignment.Center;
				control.HorizontalContentAlignment = HorizontalAlignment.Center;
				control.Padding = new Thickness(0); ;
				control.Width = 40;
				control.FontSize = 10;

				Children.Add(control);

				control.Content = f.ToString(CultureInfo.InvariantCulture);
				Canvas.SetLeft(control, GetPointForFreq(ActualWidth, f) - 20);
				Canvas.SetTop(control, 5);
			}

			double[] freq2 = { 1, 2, 5, 10, 20 };

			foreach (double f in freq2)
			{
				Label control = new Label();

				control.Foreground = Brushes.White;
				control.HorizontalAlignment = HorizontalAlignment.Right;
				control.VerticalAlignment = VerticalAlignment.Center;
				control.HorizontalContentAlignment = HorizontalAlignment.Center;
				control.Padding = new Thickness(0); ;
				control.Width = 40;
				control.FontSize = 10;

				Children.Add(control);

				control.Content = (f).ToString(CultureInfo.InvariantCulture) + " k";
				Canvas.SetLeft(control, GetPointForFreq(ActualWidth, 1000 * f) - 20);
				Canvas.SetTop(control, 5);
			}

			Label tmp = new Label();

			tmp.Foreground = Brushes.White;
			tmp.HorizontalAlignment = HorizontalAlignment.Center;
			tmp.VerticalContentAlignment = VerticalAlignment.Center;
			tmp.HorizontalContentAlignment = HorizontalAlignment.Center;
			tmp.Padding = new Thickness(0); ;
			tmp.Width = 80;
			tmp.Height = 16;
			tmp.FontSize = 10;

			Children.Add(tmp);

			tmp.Content = "FREQUENCY [Hz]";
			Canvas.SetRight(tmp, ActualWidth / 2 - tmp.Width / 2);
			Canvas.SetBottom(tmp, 0);
		}

		protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
		{
			base.OnRenderSizeChanged(sizeInfo);

			// CreateFrequencyScale does not clear Children itself, so this clear keeps old labels
			// from piling up on each resize.
			Children.Clear();

			if (Orientation == Orientation.Vertical)
			{
				// Vertical axis

				if (Phase)// Show phase data
					CreatePhaseScale();
				else
					CreateGainScale();
			}
			else
			{
				// Horizontal axis
				CreateFrequencyScale();
			}

		}

	}
}
