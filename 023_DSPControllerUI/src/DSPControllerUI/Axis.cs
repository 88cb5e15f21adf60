/*
 * Draws labelled scales on WPF canvases for response and delay plots, rebuilding all child labels
 * from the current ActualWidth or ActualHeight each time the control is resized. Axis shows either
 * a vertical phase or gain scale, chosen by Phase and SmallRange and redrawn when either changes,
 * or a horizontal logarithmic frequency scale from 20 Hz to 20 kHz whose positions come from
 * GetPointForFreq. Axis2 draws a vertical dB scale from its Min, Max, ScaleMin, ScaleMax and Nr
 * values, which take effect only at the next resize. LinAxis draws a horizontal delay scale from
 * Start to Stop in Step increments, labelling each tick in the unit chosen through SetDelayUnit.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace DSPControllerUI
{
    // Dependency Property
    public class Axis : System.Windows.Controls.Canvas
    {
        /// <summary>
        /// Orientation picks the scale kind: Vertical gives phase or gain, any other value gives
        /// the frequency scale. It has no change callback, so a new value shows only after the next
        /// resize.
        /// </summary>
        public static readonly DependencyProperty OrientationProperty =
          DependencyProperty.Register("Orientation", typeof(System.Windows.Controls.Orientation), typeof(Axis));

        public Orientation Orientation
        {
            get { return (Orientation)GetValue(OrientationProperty); }
            set { SetValue(OrientationProperty, value); }
        }
        
        //
        // Phase / Gain
        //
        public static readonly DependencyProperty PhaseProperty =
          DependencyProperty.Register("Phase", typeof(bool), typeof(Axis), new PropertyMetadata(PhasePropertyChanged));

        /// <summary>
        /// Selects the vertical scale kind: true draws the phase scale, false the gain scale.
        /// </summary>
        public bool Phase
        {
            get
            {
                return (bool)GetValue(PhaseProperty);
            }
            set
            {
                SetValue(PhaseProperty, value);
            }
        }

        /// <summary>
        /// Rebuilds at once on every change of Phase, calling the phase or gain builder whatever
        /// the current Orientation is.
        /// </summary>
        private static void PhasePropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            var element = obj as Axis;
            if ((bool)e.NewValue == true)
            {
                element.CreatePhaseScale();
            }
            else
            {
                element.CreateGainScale();
            }
        }

        //
        // Range: true => narrow, false => wide
        //
        public static readonly DependencyProperty SmallRangeProperty =
          DependencyProperty.Register("SmallRange", typeof(bool), typeof(Axis), new PropertyMetadata(RangePropertyChanged));

        /// <summary>
        /// Picks the gain span: true gives labels from -10 to 10 dB, false from -20 to 20 dB.
        /// </summary>
        public bool SmallRange
        {
            get
            {
                return (bool)GetValue(SmallRangeProperty);
            }
            set
            {
                SetValue(SmallRangeProperty, value);
            }
        }

        private static void RangePropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            var element = obj as Axis;
            // SmallRange only shapes the gain scale, so a rebuild happens only when the axis is
            // vertical and showing gain; otherwise the value waits for the next gain rebuild.
            if (element.Orientation == System.Windows.Controls.Orientation.Vertical && !element.Phase)
                element.CreateGainScale();
        }

        //
        // Public Functions
        //
        public static double GetPointForFreq(double nrofpoints, double freq)
        {
            // Maps a frequency logarithmically onto 0..nrofpoints-1 across three decades from 20
            // Hz: ln(freq/20)/ln(1000) is 0 at 20 Hz and 1 at 20 kHz. With 601 points, 200 Hz
            // gives ln(10)/ln(1000)*600 = 200 and 1 kHz about 339.8.
            double point = (Math.Log(freq / 20) * (nrofpoints - 1) / Math.Log(1000));
            // Frequencies below 20 Hz, including 0 where the log is negative infinity, clamp to
            // the first point.
            if (point < 0) return 0;
            // Results at or beyond nrofpoints clamp to the last index.
            if (point >= nrofpoints) return nrofpoints - 1;
            return point;
        }

        //
        // Private Functions
        //
        private double min;
        /// <summary>
        /// min, max, scalemin, scalemax and nr are set by each scale builder just before use:
        /// min..max is the labelled range, scalemin..scalemax the range stretched over
        /// ActualHeight, and nr the number of labels.
        /// </summary>
        private double max;
        private double scalemin;
        private double scalemax;
        private int nr;

        /// <summary>
        /// Builds five labels at -180, -90, 0, 90 and 180 degrees (step 360/4 = 90). The labelled
        /// and mapped ranges are equal, so -180 sits on the bottom edge and 180 on the top. A
        /// rotated PHASE title is added last.
        /// </summary>
        private void CreatePhaseScale()
        {
            //cancel any already added label controls
            this.Children.Clear();
            //size the scale
            min = -180;
            max = 180;
            scalemin = -180;
            scalemax = 180;
            nr = 5;
            //create x-axis labels
            double step = ((max - min) / (nr-1));
            // The double counter stays exact because the step is a whole number, and the <= test
            // keeps the max label.
            for (double i = min; i <= max; i = i + step)
            {
                Label l = new Label();
                l.Foreground = Brushes.White;
                l.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
                l.VerticalAlignment = System.Windows.VerticalAlignment.Center;
                l.VerticalContentAlignment = System.Windows.VerticalAlignment.Center;
                //center the label along the x-axis it represents
                l.Padding = new Thickness(0);
                l.Height = 16;
                l.FontSize = 10;
                // Labels are placed from the bottom edge, so values grow upward: (i - scalemin) *
                // ActualHeight/(scalemax - scalemin) minus 8, half the 16 px height, centres the
                // text on its value. With ActualHeight 200, 0° gives 180*200/360 - 8 = 92.
                this.Children.Add(l);
                //scale value to height
                var transpos = (i - scalemin) * (this.ActualHeight / (scalemax - scalemin)) - l.Height / 2;
                l.Content = i.ToString(CultureInfo.InvariantCulture) + " °";
                Canvas.SetRight(l, 5);
                Canvas.SetBottom(l, transpos);
            }

            // Create Y-Axis label 
            Label y = new Label();
            y.Foreground = Brushes.White;
            y.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
            y.VerticalAlignment = System.Windows.VerticalAlignment.Center;
            y.VerticalContentAlignment = System.Windows.VerticalAlignment.Center;
            y.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center;
            //center the label along the x-axis it represents
            y.Padding = new Thickness(0);
            y.Width = 80;
            y.Height = 16;
            y.FontSize = 10;
            this.Children.Add(y);
            y.Content = "PHASE";
            Canvas.SetRight(y, 15);
            // Centres the title vertically by subtracting half its height from half the canvas
            // height.
            Canvas.SetBottom(y, this.ActualHeight / 2 - y.Height / 2);

            // Rotating -90° about the box centre turns the 80x16 title to read upward without
            // moving its centre.
            RotateTransform r = new RotateTransform();
            r.Angle = -90;
            r.CenterX = y.Width / 2;
            r.CenterY = y.Height / 2;
            y.RenderTransform = r;
        }

        /// <summary>
        /// Same layout as the phase scale, but the span depends on SmallRange and the labels carry
        /// no unit; the GAIN [dB] title supplies it.
        /// </summary>
        private void CreateGainScale()
        {
            //cancel any already added label controls
            this.Children.Clear();
            //size the scale
            if (SmallRange == true)
            {
                // Narrow range: labels every 5 dB from -10 to 10, while the mapped span of ±12.5
                // leaves 2.5 dB of margin beyond the outer labels.
                min = -10;
                max = 10;
                scalemin = -12.5;
                scalemax = 12.5;
                nr = 5;
            }
            else
            {
                // Wide range: labels every 10 dB from -20 to 20 within ±25. With ActualHeight 250,
                // the 10 label gets (10+25)*250/50 - 8 = 167.
                min = -20;
                max = 20;
                scalemin = -25;
                scalemax = 25;
                nr = 5;
            }
            //create x-axis labels
            double step = ((max - min) / (nr-1));
            for (double i = min; i <= max; i = i + step)
            {
                Label l = new Label();
                l.Foreground = Brushes.White;
                l.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
                l.VerticalAlignment = System.Windows.VerticalAlignment.Center;
                l.VerticalContentAlignment = System.Windows.VerticalAlignment.Center;
                //center the label along the x-axis it represents
                l.Padding = new Thickness(0);
                l.Height = 16;
                l.FontSize = 10;
                this.Children.Add(l);
                //scale value to height
                var transpos = (i - scalemin) * (this.ActualHeight / (scalemax - scalemin)) - l.Height / 2;
                l.Content = i.ToString(CultureInfo.InvariantCulture);
                Canvas.SetRight(l, 5);
                Canvas.SetBottom(l, transpos);
            }

            // Create Y-Axis label 
            Label y = new Label();
            y.Foreground = Brushes.White;
            y.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
            y.VerticalAlignment = System.Windows.VerticalAlignment.Center;
            y.VerticalContentAlignment = System.Windows.VerticalAlignment.Center;
            y.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center;
            //center the label along the x-axis it represents
            y.Padding = new Thickness(0);
            y.Width = 80;
            y.Height = 16;
            y.FontSize = 10;
            this.Children.Add(y);
            y.Content = "GAIN [dB]";
            Canvas.SetRight(y, 15);
            Canvas.SetBottom(y, this.ActualHeight / 2 - y.Height / 2);

            RotateTransform r = new RotateTransform();
            r.Angle = -90;
            r.CenterX = y.Width / 2;
            r.CenterY = y.Height / 2;
            y.RenderTransform = r;
        }

        /// <summary>
        /// Does not clear Children itself; it relies on OnRenderSizeChanged having done so.
        /// ActualWidth is passed as the point count, so each position is a pixel column.
        /// </summary>
        private void CreateFrequencyScale()
        {
            //Create x-axis markers
            double[] freqmarkers = { 20, 50, 100, 200, 500 };
            foreach (var a in freqmarkers)
            {
                double fr = (double)a;
                Label l = new Label();
                l.Foreground = Brushes.White;
                l.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
                l.VerticalAlignment = System.Windows.VerticalAlignment.Center;
                l.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center;
                //center the label along the x-axis it represents
                l.Padding = new Thickness(0);
                l.Width = 40;
                l.FontSize = 10;
                this.Children.Add(l);
                l.Content = fr.ToString(CultureInfo.InvariantCulture);
                // Subtracting 20 centres the 40 px wide label on its column.
                Canvas.SetLeft(l, GetPointForFreq(this.ActualWidth, fr) - 20);
                Canvas.SetTop(l, 5);
            }
            // kHz markers are multiplied by 1000 before mapping and shown with " k"; 20 k lands on
            // the last column, ActualWidth - 1.
            double[] kfreqmarkers = { 1, 2, 5, 10, 20 };
            foreach (var a in kfreqmarkers)
            {
                double fr = (double)a;
                Label l = new Label();
                l.Foreground = Brushes.White;
                l.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
                l.VerticalAlignment = System.Windows.VerticalAlignment.Center;
                l.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center;
                //center the label along the x-axis it represents
                l.Padding = new Thickness(0);
                l.Width = 40;
                l.FontSize = 10;
                this.Children.Add(l);
                l.Content = fr.ToString(CultureInfo.InvariantCulture) + " k";
                Canvas.SetLeft(l, GetPointForFreq(this.ActualWidth, (1000 * fr)) - 20);
                Canvas.SetTop(l, 5);
            }

            // Create X-Axis lablel 
            Label x = new Label();
            x.Foreground = Brushes.White;
            x.HorizontalAlignment = System.Windows.HorizontalAlignment.Center;            
            x.VerticalContentAlignment = System.Windows.VerticalAlignment.Center;
            x.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center;
            //center the label along the x-axis it represents
            x.Padding = new Thickness(0);
            x.Width = 80;
            x.Height = 16;
            x.FontSize = 10;
            this.Children.Add(x);
            x.Content = "FREQUENCY [Hz]";            
            // An offset from the right of half the canvas width minus half the 80 px title width
            // centres the title horizontally.
            Canvas.SetRight(x, (this.ActualWidth/2) - x.Width/2);
            Canvas.SetBottom(x, 0);
        }

        /// <summary>
        /// Label positions are absolute pixels derived from the actual size, so every resize
        /// discards and rebuilds them. This is also the first point at which that size is known.
        /// </summary>
        protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
        {
            base.OnRenderSizeChanged(sizeInfo);
            this.Children.Clear();
            // A vertical axis shows phase or gain according to Phase; any other orientation shows
            // frequency.
            if (Orientation == System.Windows.Controls.Orientation.Vertical)
            {
                if (Phase)
                    CreatePhaseScale();
                else
                    CreateGainScale();
            }
            else
            {
                CreateFrequencyScale();
            }
        }
    }

    // Dependency Property
    public class Axis2 : System.Windows.Controls.Canvas
    {
        public static readonly DependencyProperty OrientationProperty =
          DependencyProperty.Register("Orientation", typeof(System.Windows.Controls.Orientation), typeof(Axis2));

        public Orientation Orientation
        {
            get { return (Orientation)GetValue(OrientationProperty); }
            set { SetValue(OrientationProperty, value); }
        }

        //
        // Public Properties
        //

        public double Min
        {
            get { return min; }
            set { min = value; }
        }
        public double ScaleMin
        {
            get { return scalemin; }
            set { scalemin = value; }
        }

        public double Max
        {
            get { return max; }
            set { max = value; }
        }
        public double ScaleMax
        {
            get { return scalemax; }
            set { scalemax = value; }
        }

        /// <summary>
        /// Nr is the label count and must be at least 2, because with 1 the step divides by zero.
        /// None of these setters redraws; new values show after the next resize.
        /// </summary>
        public int Nr
        {
            get { return nr; }
            set { nr = value; }
        }

        //
        // Private Functions
        //
        private double min;
        private double max;
        private double scalemin;
        private double scalemax;
        private int nr;

        private void CreateScale()
        {
            //cancel any already added label controls
            this.Children.Clear();

            //create x-axis labels
            double step = ((max - min) / (nr - 1));
            // An integer counter yields exactly Nr labels at Min + n*step, so rounding in step
            // cannot add or drop the last one. With Min -20, Max 0 and Nr 5 the labels are -20,
            // -15, -10, -5 and 0.
            for (int n = 0; n < nr; n++)
            {
                double i = min + n * step;
                Label l = new Label();
                l.Foreground = Brushes.White;
                l.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
                l.VerticalAlignment = System.Windows.VerticalAlignment.Center;
                l.VerticalContentAlignment = System.Windows.VerticalAlignment.Center;
                //center the label along the x-axis it represents
                l.Padding = new Thickness(0);
                l.Height = 20;
                l.FontSize = 8;
                // Positions use the same bottom mapping as Axis, but the labels are 20 px tall, so
                // 10 px is subtracted to centre them.
                this.Children.Add(l);
                //scale value to height
                var transpos = (i - scalemin) * (this.ActualHeight / (scalemax - scalemin)) - l.Height / 2;
                l.Content = i.ToString(CultureInfo.InvariantCulture) + " dB";
                Canvas.SetRight(l, 5);
                Canvas.SetBottom(l, transpos);
            }

            // Create Y-Axis label 
            Label y = new Label();
            y.Foreground = Brushes.White;
            y.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
            y.VerticalAlignment = System.Windows.VerticalAlignment.Center;
            y.VerticalContentAlignment = System.Windows.VerticalAlignment.Center;
            y.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center;
            //center the label along the x-axis it represents
            y.Padding = new Thickness(0);
            y.Width = 80;
            y.Height = 16;
            y.FontSize = 10;
        }

        /// <summary>
        /// Rebuilds on every resize regardless of Orientation.
        /// </summary>
        protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
        {
            base.OnRenderSizeChanged(sizeInfo);
            this.Children.Clear();
            CreateScale();
        }
    }

    public class LinAxis : System.Windows.Controls.Canvas
    {
        public static readonly DependencyProperty OrientationProperty =
          DependencyProperty.Register("Orientation", typeof(System.Windows.Controls.Orientation), typeof(LinAxis));

        public Orientation Orientation
        {
            get { return (Orientation)GetValue(OrientationProperty); }
            set { SetValue(OrientationProperty, value); }
        }


        public static readonly DependencyProperty TitleProperty =
          DependencyProperty.Register("Title", typeof(string), typeof(LinAxis), new PropertyMetadata(TitlePropertyChanged));

        public string Title
        {
            get { return (string)GetValue(TitleProperty); }
            set { SetValue(TitleProperty, value); }
        }

        private static void TitlePropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
        }


        //
        // Variables
        //
        public double LOffset = 18;
        /// <summary>
        /// Tick values run from Start to Stop in Step increments; LOffset is the pixel margin kept
        /// at the left end of the scale.
        /// </summary>
        public double Stop = 1000;
        public double Start = 0;
        public double Step = 200;

        //
        // Public Properties
        //
    
        public double MaxValue
        {
            // Changes Stop without redrawing; StepValue does the same for Step.
            get { return Stop; }
            set { Stop = value; }
        }

        public DSP.DELAYUNIT SetDelayUnit
        {
            get { return delayunit; }
            set
            {
                // Unlike MaxValue and StepValue, changing the unit rebuilds the labels at once
                // from the current ActualWidth.
                delayunit = value;
                CreateXScale();
            }
        }

        public double StepValue
        {
            get { return Step; }
            set { Step = value; }
        }

        //
        // Variables
        //
        public DSP.DELAYUNIT delayunit;

        //
        // Private Functions
        //

        private void CreateXScale()
        {
            //cancel any already added label controls
            this.Children.Clear();
 
            //create x-axis labels
            for (double i = Start; i <= Stop; i = i + Step)
            {
                // Maps i over the width that remains after the left margin. With ActualWidth 418,
                // Start 0, Stop 1000 and i 200, this gives 400*200/1000 + 18 = 98, and the label
                // is then placed 20 px to the left of that.
                double xpos = (this.ActualWidth - LOffset) * i / (Stop-Start) + LOffset;
                Label l = new Label();
                l.Foreground = Brushes.White;
                l.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
                l.VerticalAlignment = System.Windows.VerticalAlignment.Center;
                l.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center;
                //center the label along the x-axis it represents
                l.Padding = new Thickness(0);
                l.Width = 70;
                l.FontSize = 10;
                this.Children.Add(l);

                // The tick value is divided by 1000, converted by DSP.Delay.DelayInUnit for the
                // selected unit, and rounded to three decimals for display.
                var ival = Math.Round(DSP.Delay.DelayInUnit((float)i / 1000f, delayunit, 20f), 3);

                // GetDelayUnit supplies the unit text that follows the number.
                l.Content = ival.ToString("G", CultureInfo.InvariantCulture) + " " + DSP.Delay.GetDelayUnit(ref delayunit);

                Canvas.SetLeft(l, xpos - 20);
                Canvas.SetTop(l, 5);
            }

            // Create X-Axis label 
            Label x = new Label();
            x.Foreground = Brushes.White;
            x.HorizontalAlignment = System.Windows.HorizontalAlignment.Center;            
            x.VerticalContentAlignment = System.Windows.VerticalAlignment.Center;
            x.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center;
            //center the label along the x-axis it represents
            x.Padding = new Thickness(0);
            x.Width = 80;
            x.Height = 16;
            x.FontSize = 10;
            this.Children.Add(x);
            x.Content = "DELAY";            
            Canvas.SetRight(x, (this.ActualWidth/2) - x.Width/2);
            Canvas.SetBottom(x, 0);
        }

        protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
        {
            base.OnRenderSizeChanged(sizeInfo);
            this.Children.Clear();
            // Only a horizontal LinAxis draws; a vertical one is left empty after the clear.
            if (Orientation == System.Windows.Controls.Orientation.Vertical)
            {
                return;
            }
            else
            {
                CreateXScale();
            }
        }
    }
}
