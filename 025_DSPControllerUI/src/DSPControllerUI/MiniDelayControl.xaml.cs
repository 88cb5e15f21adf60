/*
 * Shows one channel's delay from a delay array of the device data as a loudspeaker shape that
 * slides across a canvas, plus a label with the value and unit, and copies or pastes that
 * channel's delay through the clipboard. Loaded binds the control to the master, line-array or
 * output delay array chosen by Format. Size and visibility changes then call SetDelay, which moves
 * the speaker and recolours the label. Paste writes the new struct into the shared array, sends it
 * to the native fnPtrCommand and redraws. Until the host sets globaldevicedata, drawing is
 * skipped.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Input;
using System.Runtime.InteropServices;
using System.Windows.Controls.Primitives;
using System.IO;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for MiniDelayControl.xaml
    /// </summary>
    public partial class MiniDelayControl : UserControl
    {
        /// <summary>
        /// Host-supplied device data; it must be set before Loaded runs, or InitializeControl never
        /// picks a delay array and the drawing methods do nothing.
        /// </summary>
        public DEVICE globaldevicedata;
        int fingerprint;
        /// <summary>
        /// Points at an array inside globaldevicedata rather than holding its own copy, so a paste
        /// updates the device data itself. It stays null until InitializeControl matches Format.
        /// </summary>
        private DSP.MDELAY[] delay;

        [DllImport("RCM28RemoteAmpsUI")]
        static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref DSP.MDELAY ptr);

        public MiniDelayControl()
        {
            InitializeComponent();
            // Gives the horizontal scale a default of 1000 ms at full width; a Max set on the
            // control in XAML is applied after construction and replaces it.
            Max = 1000.0;
        }

        private DATATYPE datatype = DATATYPE.MASTERDELAY;

        /// <summary>
        /// Sizes the speaker from the diagram height with integer division and centres it
        /// vertically. For example, h = 80 gives a 40 by 20 shape with its top at 40 - 20 = 20.
        /// </summary>
        void InitializeSpeakers(int w, int h)
        {
            if (w == 0)
                return;
            loudspeaker.Height = h / 2;
            loudspeaker.Width = h / 4;
            Canvas.SetLeft(loudspeaker, 0);
            Canvas.SetTop(loudspeaker, h / 2 - h / 4);
        }

        void InitializeControl()
        {
            // The delay == null guard binds the control only once, so later Loaded events keep the
            // first array. A Format other than the three checked here leaves delay null and the
            // control blank.
            if (globaldevicedata != null && delay == null)
            {
                if (Format == "MASTERDELAY")
                {
                    delay = globaldevicedata.masterdelay;
                    datatype = DATATYPE.MASTERDELAY;
                    return;
                }
                else if (Format == "LINEARRAYDELAY")
                {
                    delay = globaldevicedata.linearraydelay;
                    datatype = DATATYPE.LINEARRAYDELAY;
                    return;
                }
                if (Format == "OUTPUTDELAY")
                {
                    delay = globaldevicedata.outputdelay;
                    datatype = DATATYPE.OUTPUTDELAY;
                    return;
                }
            }
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            InitializeControl();
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Redraws only when the control becomes visible and the diagram has already been laid
            // out, since the position is computed from ActualWidth.
            if ((bool)(e.NewValue) == true && diagram.ActualWidth > 0.0)
            {
                SetDelay(Channel);
            }
        }

        private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            InitializeSpeakers((int)diagram.ActualWidth, (int)diagram.ActualHeight);
            SetDelay(Channel);
        }

        /// <summary>
        /// Scales the channel's delay in milliseconds against Max across the free width (the
        /// diagram width minus the speaker width). With Max 1000, 250 ms, a 400-wide diagram and a
        /// 20-wide speaker, the left edge goes to 0.25 * 380 = 95. Values above Max push the
        /// speaker past the right edge.
        /// </summary>
        void UpdateSpeakerPosition(int c)
        {
            if (delay == null)
                return;
            float v = DSP.Delay.DelayInMS(delay[c].delayvalue, delay[c].unit, 20);
            double e = diagram.ActualWidth - loudspeaker.Width;
            Canvas.SetLeft(loudspeaker, ((v / (Max)) * e));
        }

        /// <summary>
        /// Uses the Channel property rather than a parameter. A bypassed channel shows grey;
        /// otherwise the label is green and the speaker takes FilterColor.
        /// </summary>
        void UpdateLeds()
        {
            if (delay == null)
                return;
            if (delay[Channel].bypass)
            {
                delaylabel.Background = (Brush)this.FindResource("minicontrolgray");
                loudspeaker.Fill = new SolidColorBrush(Colors.Gray);
            }
            else
            {
                delaylabel.Background = (Brush)this.FindResource("minicontrolgreen");
                loudspeaker.Fill = new SolidColorBrush(FilterColor);
            }
            // Prints one decimal with the invariant culture followed by the unit text, e.g. "12.5"
            // plus the unit.
            delaylabel.Content = delay[Channel].delayvalue.ToString("F01", System.Globalization.CultureInfo.InvariantCulture) + " " + DSP.Delay.GetDelayUnit(ref delay[Channel].unit);
        }

        /// <summary>
        /// The speaker position uses ch, while the label always uses the Channel property.
        /// </summary>
        public void SetDelay(int ch)
        {
            if (diagram.ActualWidth > 0 && globaldevicedata != null)
            {
                UpdateSpeakerPosition(ch);
                UpdateLeds();
            }
        }

        // Channel Dependency Property
        public static readonly DependencyProperty ChannelProperty =
            DependencyProperty.Register("Channel", typeof(int),
            typeof(MiniDelayControl), new FrameworkPropertyMetadata()
        );

        public int Channel
        {
            get { return (int)GetValue(ChannelProperty); }
            set { SetValue(ChannelProperty, value); }
        }

        // Max Dependency Property
        public static readonly DependencyProperty MaxProperty =
            DependencyProperty.Register("Max", typeof(double),
            typeof(MiniDelayControl), new FrameworkPropertyMetadata()
        );

        public double Max
        {
            get { return (double)GetValue(MaxProperty); }
            set { SetValue(MaxProperty, value); }
        }

        // FilterColor Dependency Property
        public static readonly DependencyProperty FilterColorProperty =
            DependencyProperty.Register("FilterColor", typeof(Color),
            typeof(MiniDelayControl), new FrameworkPropertyMetadata(
               new PropertyChangedCallback(ChangeFilterColor))
        );

        public Color FilterColor
        {
            get { return (Color)GetValue(FilterColorProperty); }
            set { SetValue(FilterColorProperty, value); }
        }

        /// <summary>
        /// Repaints the speaker as soon as FilterColor changes, without waiting for the next
        /// SetDelay.
        /// </summary>
        public static void ChangeFilterColor(DependencyObject source, DependencyPropertyChangedEventArgs e)
        {
            MiniDelayControl me = source as MiniDelayControl;
            me.loudspeaker.Fill = new SolidColorBrush((Color)e.NewValue);
        }

        // Format Dependency Property
        public static readonly DependencyProperty FormatProperty =
            DependencyProperty.Register("Format", typeof(string),
            typeof(MiniDelayControl), new FrameworkPropertyMetadata(
                "MASTERDELAY")
        );

        public string Format
        {
            get { return (string)GetValue(FormatProperty); }
            set { SetValue(FormatProperty, value); }
        }

        // Copy EQ Filter bank command
        public static RoutedCommand CopyEQFilterBankCommand = new RoutedCommand("CopyEQFilterBankCommand", typeof(MiniDelayControl));

        public void CopyEQFilterBankCommandPreviewCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {

        }

        public void CopyEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyEQFilterBankCommandPreviewExecuted(object sender, ExecutedRoutedEventArgs e)
        {

        }

        public void CopyEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {

        }

        //Paste EQ Filterbank command
        public static RoutedCommand PasteEQFilterBankCommand = new RoutedCommand("PasteEQFilterBankCommand", typeof(MiniDelayControl));

        public void PasteEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // The clipboard format name is the Format string, so paste is offered only for data
            // copied from a control with the same Format.
            e.CanExecute = Clipboard.ContainsData(Format);
        }

        public void PasteEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// Stores the pasted struct into the shared array, picks the command from Format and passes
        /// that array element by reference to the native call with the device handle and channel;
        /// the return value is ignored. "CHANNELDELAY" maps to the master delay command, and an
        /// unmatched Format keeps the MASTERDELAY default.
        /// </summary>
        public void PasteDelay(ref DSP.MDELAY mdly)
        {
            delay[Channel] = mdly;
            CMD cmd = CMD.MASTERDELAY;
            switch (Format)
            {
                case "MASTERDELAY":
                    cmd = CMD.MASTERDELAY;
                    break;
                case "CHANNELDELAY":
                    cmd = CMD.MASTERDELAY;
                    break;
                case "LINEARRAYDELAY":
                    cmd = CMD.LINEARRAYDELAY;
                    break;
                case "OUTPUTDELAY":
                    cmd = CMD.OUTPUTDELAY;
                    break;
            }
            fnPtrCommand(globaldevicedata.hdev, cmd, Channel, 0, ref delay[Channel]);
            UpdateSpeakerPosition(Channel);
            UpdateLeds();
        }

        private void pasteeqbank_Click(object sender, RoutedEventArgs e)
        {
            // Reverses the copy: reads as many bytes as the marshalled size of MDELAY from the
            // clipboard stream, copies them into unmanaged memory and converts them back to a
            // struct before applying it.
            MemoryStream fs = (MemoryStream)Clipboard.GetData(Format);
            DSP.MDELAY mdly = new DSP.MDELAY();
            int length = Marshal.SizeOf(mdly);
            byte[] buf = new byte[length];
            fs.Read(buf, 0, length);
            IntPtr ptr = Marshal.AllocHGlobal(length);
            Marshal.Copy(buf, 0, ptr, length);
            mdly = (DSP.MDELAY)Marshal.PtrToStructure(ptr, typeof(DSP.MDELAY));
            Marshal.FreeHGlobal(ptr);
            PasteDelay(ref mdly);
        }

        /// <summary>
        /// Serialises the current channel's struct in its marshalled layout: struct to unmanaged
        /// memory, memory to a byte array, bytes to a MemoryStream that is placed on the clipboard
        /// under the Format name.
        /// </summary>
        private void copyeqbank_Click(object sender, RoutedEventArgs e)
        {
            DSP.MDELAY mdly = new DSP.MDELAY();
            int length = Marshal.SizeOf(mdly);
            mdly = delay[Channel];
            byte[] buf = new byte[length];
            MemoryStream fs = new MemoryStream(length);
            IntPtr ptr = Marshal.AllocHGlobal(length);
            Marshal.StructureToPtr(mdly, ptr, true);
            Marshal.Copy(ptr, buf, 0, length);
            fs.Write(buf, 0, length);
            Clipboard.SetData(Format, fs);
            Marshal.FreeHGlobal(ptr);
        }

        /// <summary>
        /// Relies on the grid's context menu holding the copy item at index 0 and the paste item at
        /// index 1, and relabels both for the bound delay type.
        /// </summary>
        private void Grid_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            Grid grid = sender as Grid;
            MenuItem copy = (MenuItem)grid.ContextMenu.Items.GetItemAt(0);
            switch (datatype)
            {
                case DATATYPE.MASTERDELAY:
                    copy.Header = "Copy Master Delay";
                    MenuItem paste = (MenuItem)grid.ContextMenu.Items.GetItemAt(1);
                    paste.Header = "Paste Master Delay";
                    break;
                case DATATYPE.OUTPUTDELAY:
                    copy.Header = "Copy Output Delay";
                    MenuItem pasteout = (MenuItem)grid.ContextMenu.Items.GetItemAt(1);
                    pasteout.Header = "Paste Output Delay";
                    break;
                case DATATYPE.LINEARRAYDELAY:
                    copy.Header = "Copy LineArray Delay";
                    MenuItem pastela = (MenuItem)grid.ContextMenu.Items.GetItemAt(1);
                    pastela.Header = "Paste LineArray Delay";
                    break;
            }
        }
    }
}
