using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace DSPControllerUI
{
    /// <summary>
    /// Signal-flow tile of one delay (Format LINEARRAYDELAY, CHANNELDELAY or MASTERDELAY): a speaker
    /// icon placed along the track by the delay in ms (Max ms at the right edge) and the value with its
    /// unit. Polled like the other mini controls through OnTimer.
    /// </summary>
    public partial class MiniDelayControl : UserControl
    {
        public DEVICE globaldevicedata = null;
        int fingerprint = 0;

        public static readonly DependencyProperty ChannelProperty =
            DependencyProperty.Register("Channel", typeof(int), typeof(MiniDelayControl), new FrameworkPropertyMetadata(0));
        public static readonly DependencyProperty MaxProperty =
            DependencyProperty.Register("Max", typeof(double), typeof(MiniDelayControl), new FrameworkPropertyMetadata(1000.0));
        public static readonly DependencyProperty FormatProperty =
            DependencyProperty.Register("Format", typeof(string), typeof(MiniDelayControl), new FrameworkPropertyMetadata("CHANNELDELAY"));

        public MiniDelayControl()
        {
            InitializeComponent();
        }

        public int Channel
        {
            get { return (int)GetValue(ChannelProperty); }
            set { SetValue(ChannelProperty, value); }
        }
        public double Max
        {
            get { return (double)GetValue(MaxProperty); }
            set { SetValue(MaxProperty, value); }
        }
        public string Format
        {
            get { return (string)GetValue(FormatProperty); }
            set { SetValue(FormatProperty, value); }
        }

        DATATYPE Datatype
        {
            get { return Format == "LINEARRAYDELAY" ? DATATYPE.LINEARRAYDELAY : Format == "MASTERDELAY" ? DATATYPE.MASTERDELAY : DATATYPE.CHANNELDELAY; }
        }
        DSP.MDELAY[] Delays
        {
            get { return Format == "LINEARRAYDELAY" ? globaldevicedata.linearraydelay : Format == "MASTERDELAY" ? globaldevicedata.masterdelay : globaldevicedata.channeldelay; }
        }

        /// <summary>
        /// lParam 0 redraws from the stored delay; another value is a change stamp: the same stamp
        /// again reads nothing, a new one reads the delay from the device and redraws when it came.
        /// </summary>
        public int OnTimer(int wParam, int lParam)
        {
            if (globaldevicedata == null)
                return 0;
            if (lParam != 0)
            {
                if (fingerprint == lParam)
                    return 0;
                fingerprint = lParam;
                if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, Datatype, Channel, 0, ref Delays[Channel]) != 1)
                    return 0;
            }
            UpdateDelay();
            return 0;
        }

        /// <summary>
        /// Takes a pasted delay (preset copy/paste of a whole output channel), writes it to the
        /// device and redraws.
        /// </summary>
        public void PasteDelay(ref DSP.MDELAY mdly)
        {
            Delays[Channel] = mdly;
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, Datatype, Channel, 0, ref Delays[Channel]);
            UpdateDelay();
        }

        private void UpdateDelay()
        {
            DSP.MDELAY d = Delays[Channel];
            double h = diagram.ActualHeight;
            loudspeaker.Height = h / 2;
            loudspeaker.Width = h / 4;
            Canvas.SetTop(loudspeaker, h / 4);
            float ms = DSP.Delay.DelayInMS(d.delayvalue, d.unit, globaldevicedata.delaytemp);
            Canvas.SetLeft(loudspeaker, ms / Max * (diagram.ActualWidth - loudspeaker.Width));
            loudspeaker.Fill = (Brush)FindResource(d.bypass ? "minicontrolgray" : "minicontrolgreen");
            delaylabel.Content = d.delayvalue.ToString("F01", System.Globalization.CultureInfo.InvariantCulture) + " " + DSP.Delay.GetDelayUnit(ref d.unit);
        }

        private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            OnTimer(0, 0);
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue && diagram.ActualWidth > 0)
                OnTimer(0, 0);
        }
    }
}
