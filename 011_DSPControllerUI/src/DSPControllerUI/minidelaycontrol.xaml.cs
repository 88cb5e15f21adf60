/*
 * A WPF control that shows one channel's delay. When it loads, it binds one of the device data's
 * three delay arrays, chosen by Format. It then draws a loudspeaker shape whose horizontal
 * position is the channel's delay in proportion to Max, and shows a label coloured by the bypass
 * flag. Copy turns the channel's MDELAY into raw bytes on the clipboard, using the Format string
 * as the clipboard format name. Paste turns those bytes back into an MDELAY, stores it in the
 * bound array, sends it through the native fnPtrCommand and redraws. globaldevicedata must be set
 * before Loaded, or nothing binds.
 */
using System;
using System.Runtime.InteropServices;

using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace DSPControllerUI
{
	/// <summary>
	/// Interaction logic for MiniDelayControl.xaml
	/// </summary>
	public partial class MiniDelayControl : UserControl
	{
		/// <summary>
		/// Shared device state assigned from outside; SetDelay does nothing while it is null.
		/// </summary>
		public DEVICE globaldevicedata = null;
		int fingerprint = 0;
        /// <summary>
        /// Holds the same array object as the chosen device array, so writes through it change the
        /// device data. It stays null if Format matches none of the three names.
        /// </summary>
        private DSP.MDELAY[] delay = null;

		/// <summary>
		/// Native entry taking the device handle, a command code, a channel, an index and the
		/// record by reference; PasteDelay always passes index 0.
		/// </summary>
		[DllImport("TGXDSPUI")]
		static extern int fnPtrCommand(long h, CMD cmd, int c, int idx,
			ref DSP.MDELAY ptr);
		
		/// <summary>
		/// Channel indexes the bound array.
		/// </summary>
		public static readonly DependencyProperty ChannelProperty =
			DependencyProperty.Register("Channel", typeof(int), typeof(MiniDelayControl),
			new FrameworkPropertyMetadata());
		/// <summary>
		/// Max is the delay that maps the loudspeaker to the diagram's right edge.
		/// </summary>
		public static readonly DependencyProperty MaxProperty =
			DependencyProperty.Register("Max", typeof(Double), typeof(MiniDelayControl),
			new FrameworkPropertyMetadata());
		public static readonly DependencyProperty FilterColorProperty =
			DependencyProperty.Register("FilterColor", typeof(Color), typeof(MiniDelayControl),
			new FrameworkPropertyMetadata(new PropertyChangedCallback(ChangeFilterColor)));
		/// <summary>
		/// Format picks the array and also names the clipboard format, so copy and paste only pair
		/// between controls with the same Format.
		/// </summary>
		public static readonly DependencyProperty FormatProperty =
			DependencyProperty.Register("Format", typeof(string), typeof(MiniDelayControl),
			new FrameworkPropertyMetadata("MASTERDELAY"));

		public static RoutedCommand CopyEQFilterBankCommand = 
			new RoutedCommand("CopyEQFilterBankCommand", typeof(MiniDelayControl));
		public static RoutedCommand PasteEQFilterBankCommand =
			new RoutedCommand("PasteEQFilterBankCommand", typeof(MiniDelayControl));
		
		/// <summary>
		/// Changes only in InitializeControl; it picks the context menu headers.
		/// </summary>
		DATATYPE datatype = DSPControllerUI.DATATYPE.MASTERDELAY;

		public MiniDelayControl()
		{
			InitializeComponent();
			// Without this Max would keep the double default 0, and the division in
			// UpdateSpeakerPosition would give infinity or NaN.
			Max = 1000.0;
		}
		/// <summary>
		/// Sizes the shape from the height only, with integer division, and centres it vertically
		/// at the left edge. For example, h=100 gives height 50, width 25 and top 25.
		/// </summary>
		private void InitializeSpeakers(int w, int h)
		{
			if(w == 0)
				return;

			loudspeaker.Height = h / 2;
			loudspeaker.Width = h / 4;
			Canvas.SetLeft(loudspeaker, 0);
			Canvas.SetTop(loudspeaker, h/2 - h/4);
		}
		private void InitializeControl()
		{
			// Binds only once, so a later change to Format or globaldevicedata does not rebind.
			if (globaldevicedata != null && delay == null)
			{
				if (Format == "MASTERDELAY")
				{
					delay = globaldevicedata.masterdelay;
					datatype = DATATYPE.MASTERDELAY;
				}
				else if (Format == "LINEARRAYDELAY")
				{
					delay = globaldevicedata.linearraydelay;
					datatype = DATATYPE.LINEARRAYDELAY;
				}
				else if (Format == "OUTPUTDELAY")
				{
					delay = globaldevicedata.outputdelay;
					datatype = DATATYPE.OUTPUTDELAY;
				}
			}
		}
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
		{
			InitializeControl();
		}

		private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
			// Refreshes only when the control becomes visible after layout has given the diagram a
			// width.
			if ((Boolean)e.NewValue == true && diagram.ActualWidth > 0.0)
			{
				SetDelay(Channel);
			}
		}

		private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
		{
			// The shape is resized before it is positioned because the position depends on its
			// width.
			InitializeSpeakers((int)diagram.ActualWidth, (int)diagram.ActualHeight);
			SetDelay(Channel);
		}

		private void UpdateSpeakerPosition(int c)
		{
			if (delay == null)
				return;
			// Example: m=250 and Max=1000, with a diagram 225 wide and a shape 25 wide, give w=200
			// and left=50. The position is not clamped, so delays above Max move the shape past
			// the right edge.
			float m = DSP.Delay.DelayInMS(delay[c].delayvalue, delay[c].unit, 20.0f);
			double w = diagram.ActualWidth-loudspeaker.Width;
			Canvas.SetLeft(loudspeaker, m / Max * w);
		}
		/// <summary>
		/// Like UpdateSpeakerPosition, this does nothing until InitializeControl has bound the
		/// array.
		/// </summary>
		public void UpdateLeds()
		{
			if (delay == null)
				return;
			// Reads the Channel property, not the channel passed to SetDelay.
			if (delay[Channel].bypass)
			{
				delaylabel.Background = (System.Windows.Media.Brush)FindResource("minicontrolgray");
				loudspeaker.Fill = new SolidColorBrush(System.Windows.Media.Colors.Gray);
			}
			else
			{
				delaylabel.Background = (System.Windows.Media.Brush)FindResource("minicontrolgreen");
				loudspeaker.Fill = new SolidColorBrush(FilterColor);
			}
			// Writes one decimal place in invariant culture, so 12.5 shows as "12.5", followed by
			// the unit text.
			delaylabel.Content = delay[Channel].delayvalue.ToString("F01", System.Globalization.CultureInfo.InvariantCulture) +
				" " + DSP.Delay.GetDelayUnit(ref delay[Channel].unit);
		}
		/// <summary>
		/// ch only affects the position; the label and colours follow Channel.
		/// </summary>
		public void SetDelay(int ch)
		{
			if(diagram.ActualWidth > 0 && globaldevicedata != null)
			{
				UpdateSpeakerPosition(ch);
				UpdateLeds();
			}
		}
        public int Channel
        {
            get { return (int)GetValue(ChannelProperty); }
            set { SetValue(ChannelProperty, value); }
		}
        public Double Max
        {
            get { return (Double)GetValue(MaxProperty); }
            set { SetValue(MaxProperty, value); }
		}
		public Color FilterColor
		{
			get { return (Color)GetValue(FilterColorProperty); }
			set { SetValue(FilterColorProperty, value); }
		}
		/// <summary>
		/// Repaints the shape even when it is bypassed; the next UpdateLeds sets it back to gray.
		/// </summary>
		public static void ChangeFilterColor(DependencyObject source, DependencyPropertyChangedEventArgs e)
		{
			(source as MiniDelayControl).loudspeaker.Fill = new SolidColorBrush((Color)e.NewValue);
		}

		public string Format
		{
			get { return (string)GetValue(FormatProperty); }
			set { SetValue(FormatProperty, value); }
		}
        public void CopyEQFilterBankCommandPreviewCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{

		}
		/// <summary>
		/// Copy is always enabled, and paste only when the clipboard holds data under Format. The
		/// Executed handlers only mark the event handled; the work happens in the click handlers.
		/// </summary>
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
		public void PasteEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			e.CanExecute = Clipboard.ContainsData(Format);
		}
		public void PasteEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
		{
			e.Handled = true;
		}
		/// <summary>
		/// Stores the pasted delay first, so the array element passed by ref to the device is the
		/// same one the display reads afterwards. "CHANNELDELAY" sends the same command as
		/// "MASTERDELAY". Any other Format falls back to the MASTERDELAY
		/// command set before the switch.
		/// </summary>
		public void PasteDelay(ref DSP.MDELAY mdly)
		{
			delay[Channel] = mdly;
			CMD type = CMD.MASTERDELAY;

			switch(Format)
			{
				case "MASTERDELAY":
					type = CMD.MASTERDELAY;
					break;
				case "CHANNELDELAY":
					type = CMD.MASTERDELAY;
					break;
				case "LINEARRAYDELAY":
					type = CMD.LINEARRAYDELAY;
					break;			
				case "OUTPUTDELAY":
					type = CMD.OUTPUTDELAY;
					break;
			}

			fnPtrCommand(globaldevicedata.hdev, type, Channel, 0, ref delay[Channel]);
			UpdateSpeakerPosition(Channel);
			UpdateLeds();

		}
		private void pasteeqbank_Click(object sender, RoutedEventArgs e)
		{
			// Reads up to Marshal.SizeOf bytes from the stream, copies them into an unmanaged
			// block, rebuilds the record with PtrToStructure and frees the block.
			MemoryStream clipstr = (MemoryStream)Clipboard.GetData(Format);
			DSP.MDELAY clipmdly = new DSP.MDELAY();
			int clipsize = Marshal.SizeOf(clipmdly);
			byte[] buff = new byte[clipsize];

			clipstr.Read(buff, 0, buff.Length);

			IntPtr mptr2 = Marshal.AllocHGlobal(clipsize);
			Marshal.Copy(buff, 0, mptr2, clipsize);
			clipmdly = (DSP.MDELAY)Marshal.PtrToStructure(mptr2, typeof(DSP.MDELAY));
			Marshal.FreeHGlobal(mptr2);

			PasteDelay(ref clipmdly);

		}

		private void copyeqbank_Click(object sender, RoutedEventArgs e)
		{
			DSP.MDELAY mdly = new DSP.MDELAY();
			int size = Marshal.SizeOf(mdly);

			// The current channel's record is marshalled into unmanaged memory, copied out as
			// bytes and written to a stream stored on the clipboard.
			mdly = delay[Channel];

			byte[] buff = new byte[size];
			MemoryStream ms = new MemoryStream(size);

			IntPtr mptr = Marshal.AllocHGlobal(size);
			Marshal.StructureToPtr(mdly, mptr, true);
			Marshal.Copy(mptr, buff, 0, size);
			Marshal.FreeHGlobal(mptr);
			ms.Write(buff, 0, size);
			Clipboard.SetData(Format, ms);
		}

		/// <summary>
		/// Expects the menu's first two items to be copy and paste, and relabels them from
		/// datatype.
		/// </summary>
		private void Grid_ContextMenuOpening(object sender, ContextMenuEventArgs e)
		{
			Grid grd = sender as Grid;
			MenuItem item = (MenuItem)grd.ContextMenu.Items.GetItemAt(0);
			switch(datatype)
			{
				case DATATYPE.MASTERDELAY:
					item.Header = "Copy User Delay";
                    item = (MenuItem)grd.ContextMenu.Items.GetItemAt(1);
					item.Header = "Paste User Delay";
					break;
				case DATATYPE.OUTPUTDELAY:
					item.Header = "Copy Output Delay";
					item = (MenuItem)grd.ContextMenu.Items.GetItemAt(1);
					item.Header = "Paste Output Delay";
					break;
				case DATATYPE.LINEARRAYDELAY:
					item.Header = "Copy LineArray Delay";
					item = (MenuItem)grd.ContextMenu.Items.GetItemAt(1);
					item.Header = "Paste LineArray Delay";
					break;

			}
		}

	}
}
