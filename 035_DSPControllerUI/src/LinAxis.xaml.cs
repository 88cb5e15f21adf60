/*
 * Draws a horizontal delay scale on a Canvas: tick labels from Start to Stop in Step increments,
 * each converted to the selected delay unit, plus a centered DELAY title. The scale is rebuilt on
 * each resize and whenever SetDelayUnit is assigned, while MaxValue and StepValue only store
 * values for the next rebuild. A vertical LinAxis stays empty.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace DSPControllerUI
{
	public class LinAxis : Canvas
	{
		public static readonly DependencyProperty OrientationProperty;
		public static readonly DependencyProperty TitleProperty;

		public double Start;
		public double Stop = 1000;
		public double Step = 200;
		/// <summary>
		/// Left margin in pixels; tick positions are spread over the width to its right.
		/// </summary>
		public double LOffset = 18;
		public DSP.DELAYUNIT delayunit;

		static LinAxis()
		{
			OrientationProperty = DependencyProperty.Register("Orientation",
				typeof(Orientation), typeof(LinAxis));

			TitleProperty = DependencyProperty.Register("Title",
				typeof(string), typeof(LinAxis), new PropertyMetadata(TitlePropertyChanged));
		}

		public LinAxis() : base()
		{
		}

		public double MaxValue
		{
			set { Stop = value; }
			get { return Stop; }
		}
		public DSP.DELAYUNIT SetDelayUnit
		{
			set { delayunit = value; CreateXScale(); }
			get { return delayunit; }
		}
		public double StepValue
		{
			set { Step = value; }
			get { return Step; }
		}

		public Orientation Orientation
		{
			set { SetValue(OrientationProperty, value); }
			get { return (Orientation)GetValue(OrientationProperty); }
		}
		public string Title
		{
			set { SetValue(TitleProperty, value); }
			get { return (string)GetValue(TitleProperty); }
		}
		static void TitlePropertyChanged(DependencyObject obj,
			DependencyPropertyChangedEventArgs e)
		{
		}


		private void CreateXScale()
		{
			Children.Clear();

			double min = Start;
			double max = Stop;

			for (double f = min; f <= max; f += Step)
			{
				Label control = new Label();

				control.Foreground = Brushes.White;
				control.HorizontalAlignment = HorizontalAlignment.Right;
				control.VerticalAlignment = VerticalAlignment.Center;
				control.HorizontalContentAlignment = HorizontalAlignment.Center;
				control.Padding = new Thickness(0); ;
				control.Width = 70;
				control.FontSize = 10;

				Children.Add(control);

				// With width 418, Start 0, Stop 1000 and f 500, this gives (400*500)/1000 + 18 =
				// 218, and the 70-pixel label starts 20 pixels before that.
				double pos = ((ActualWidth - LOffset) * (f)) / (max - min) + LOffset;
				// The tick value is divided by 1000 before conversion, and the result is rounded
				// to one decimal for display.
				double temp = Math.Round(DSP.Delay.DelayInUnit((float)f / 1000, delayunit, 20), 1);
				control.Content = temp.ToString("G", CultureInfo.InvariantCulture) + " " + DSP.Delay.GetDelayUnit(ref delayunit);
				Canvas.SetLeft(control, pos - 20);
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

			tmp.Content = "DELAY";
			Canvas.SetRight(tmp, ActualWidth / 2 - tmp.Width / 2);
			Canvas.SetBottom(tmp, 0);

		}

		protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
		{
			base.OnRenderSizeChanged(sizeInfo);

			Children.Clear();

			if (Orientation == Orientation.Vertical)
				return;



			// Horizontal axis
			CreateXScale();
		}
	}
}
