/*
 * Drives a user control for editing line-array delay, trim and polarity, where each channel's
 * delay is shown both in a parameter control and as a speaker image whose horizontal position on a
 * canvas is proportional to the delay. All edits go into the shared globaldevicedata structure and
 * are then pushed to the device through the native fn*Command exports. Dragging a speaker image,
 * editing the ArrayDelayControl, changing the delay unit or changing the air temperature all end
 * by updating the stored values, resending them and repositioning the speaker. The host must
 * assign globaldevicedata (and bodeplot for edits) before the control loads, because nearly every
 * handler reads it.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Runtime.InteropServices;
using DSP;
using System.Xml.Serialization;
using System.Windows.Media.Effects;
using System.Windows.Interop;
using System.Globalization;
using System.Runtime.CompilerServices;
using QuasaRel;
using System.Windows.Controls.Primitives;

namespace DSPControllerUI
{
	/// <summary>
	/// Interaction logic for LineArrayDelayWindow.xaml
	/// </summary>
	public partial class LineArrayDelayWindow : UserControl
	{
		/// <summary>
		/// Sends a whole MDELAY structure by reference for channel c; used for LINEARRAYDELAY
		/// writes.
		/// </summary>
		[DllImport("TGXDSPUI")]
		static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref MDELAY ptr);
		/// <summary>
		/// Sends a single float parameter; its return value of 1 is treated as success by
		/// WriteDelayTemp.
		/// </summary>
		[DllImport("TGXDSPUI")]
		static extern int fnFloatCommand(long h, CMD cmd, int c, int idx, float val);
		[DllImport("TGXDSPUI")]
		static extern int fnIntCommand(long h, CMD cmd, int c, int idx, int val);

		public static RoutedCommand CopyDelayCommand = new RoutedCommand
			("CopyDelayCommand", typeof(LineArrayEQWindow));

		public static RoutedCommand PasteDelayCommand = new RoutedCommand
			("PasteDelayCommand", typeof(LineArrayEQWindow));

		/// <summary>
		/// Shared device state supplied by the host; holds the delay, trim, polarity, temperature
		/// arrays and the device handle hdev.
		/// </summary>
		public DEVICE globaldevicedata;
		/// <summary>
		/// Delay in milliseconds that maps to the right edge of the diagram, matching XAxis.Stop in
		/// the constructor.
		/// </summary>
		float fDelayMax = 500f;
		int fingerprint;
		/// <summary>
		/// Remembered index of the temperature unit combo (0 = °C, 1 = °F), restored by
		/// SetDelayOptions.
		/// </summary>
		int tu;
		int channel;

		public Bodeplot bodeplot;
		/// <summary>
		/// Drag state: chan is the speaker being hovered or dragged, X and value are the mouse X
		/// and delay captured when the drag starts.
		/// </summary>
		ALSALIX.DragOperation drag = new ALSALIX.DragOperation();

		/// <summary>
		/// Each of these per-channel arrays has one slot, wired to the single set of XAML elements
		/// in the constructor.
		/// </summary>
		ArrayDelayControl[] delaycontrols = new ArrayDelayControl[1];
		Image[] speaker = new Image[1];
		Label[] label = new Label[1];
		RowDefinition[] row = new RowDefinition[1];
		string[] uri = new string[1];

		string bypassimageuri = String.Format("pack://application:,,,/DSPControllerUI;component/images/speakergray.png");
		/// <summary>
		/// Starts false, so combo selection events are ignored until SetDelayOptions has run once.
		/// </summary>
		bool enable_events;

		public LineArrayDelayWindow() 
		{  
			InitializeComponent();
			drag.tag = -1;
			drag.chan = 0;
			
			delaycontrols[0] = delay1;

			speaker[0] = SpeakerGreen;
			uri[0] = String.Format("pack://application:,,,/ALSALIX;component/images/speakergreen.png");

			label[0] = label1;
			row[0] = row1;

			// Axis ticks every 100 up to 500, the same range as fDelayMax, so speaker positions
			// line up with the scale.
			XAxis.Step = 100;
			XAxis.Stop = 500;

			// The text of these entries must match the strings in selectEntry and
			// convertEntryToDelayUnit, which map them to DELAYUNIT values.
			delayunit.Items.Add("ms");
			delayunit.Items.Add("ft");
			delayunit.Items.Add("in");
			delayunit.Items.Add("m");
			delayunit.Items.Add("cm");
			delayunit.Items.Add("us");
			delayunit.Items.Add("s");
		}

		public void setNrOfChannels()
		{
			// On tgx devices the caption is taken from the tgx label table for the current
			// channel.
			if (globaldevicedata.tgx) {
				delaycontrols[0].Caption = globaldevicedata.tgxchannellabel[channel].ToUpper();
			}
			// Runs only when nrofchannels is 0 or less; with 0 it removes the single label row,
			// otherwise the loop body never executes.
			for (int i = globaldevicedata.nrofchannels; i < 1; i++) {
				labelgrid.RowDefinitions.Remove(row[i]);
			}
			grid.NY = globaldevicedata.nrofchannels;
			for (int i = 0; i < globaldevicedata.nrofchannels; i++) {
				// Divides the grid height minus a 40 px margin into nrofchannels + 1 slots; e.g.
				// height 240 and one channel gives 100 px speakers placed at top 5.
				speaker[i].Height = (grid.Height - 40)/(globaldevicedata.nrofchannels + 1);
				speaker[i].SetValue(Canvas.TopProperty, 5 + i*(230.0/globaldevicedata.nrofchannels));
			}
		}

		private void UserControl_Loaded(object sender, RoutedEventArgs e)
		{
			delaycontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle");

			// SetDelayOptions runs first so the unit combo reflects the stored unit before the
			// delay and other values are displayed.
			SetDelayOptions();
			SetDelay(Channel);
			UpdateTrim(Channel);
			UpdatePolarity(Channel);
		}

		private void selectEntry(DELAYUNIT ival)
		{
			switch (ival) {
				case DELAYUNIT.MS:
					delayunit.SelectedValue = "ms";
					break;
				case DELAYUNIT.FEET:
					delayunit.SelectedValue = "ft";
					break;
				case DELAYUNIT.INCH:
					delayunit.SelectedValue = "in";
					break;
				case DELAYUNIT.MTR:
					delayunit.SelectedValue = "m";
					break;
				case DELAYUNIT.CM:
					delayunit.SelectedValue = "cm";
					break;
				case DELAYUNIT.US:
					delayunit.SelectedValue = "us";
					break;
				case DELAYUNIT.SEC:
					delayunit.SelectedValue = "s";
					break;
				// An unknown unit clears the selection, which makes convertEntryToDelayUnit return
				// false afterwards.
				default:
					delayunit.SelectedIndex = -1;
					break;
			}
		}

		/// <summary>
		/// Returns false and leaves unit untouched when nothing is selected or the text is not one
		/// of the seven known entries, so callers preset unit to MS as the fallback.
		/// </summary>
		private bool convertEntryToDelayUnit(ref DELAYUNIT unit)
		{
			// convert ComboBox entry to DELAYUNIT
			string s = delayunit.SelectedItem == null ? "" : delayunit.SelectedItem.ToString();

			switch (s) {
				case "ms":
					unit = DELAYUNIT.MS;
					return true;
				case "ft":
					unit = DELAYUNIT.FEET;
					return true;
				case "in":
					unit = DELAYUNIT.INCH;
					return true;
				case "m":
					unit = DELAYUNIT.MTR;
					return true;
				case "cm":
					unit = DELAYUNIT.CM;
					return true;
				case "us":
					unit = DELAYUNIT.US;
					return true;
				case "s":
					unit = DELAYUNIT.SEC;
					return true;
				default:
					return false;
			}
		}

		public void UpdateTrim(int c)
		{
			// Only the currently selected channel is shown in the single delay control; other
			// channels are ignored.
			if (c == Channel) {
				delaycontrols[0].SetTrim(globaldevicedata.arraytrim[c]);
			}
		}

		public void UpdatePolarity(int c)
		{
			if (c == Channel) {
				delaycontrols[0].SetPol(globaldevicedata.arraypolarity[c]);
			}
		}

		public void SetDelayOptions()
		{
			// Events are suppressed while the combo boxes are set up, so that selecting the
			// stored unit does not convert or resend delays.
			enable_events = false;

			tempunit.SelectedIndex = tu;
			// Every channel shares one unit, so channel 0's unit selects the combo entry.
			this.selectEntry(globaldevicedata.linearraydelay[0].unit);

			enable_events = true;
		}


		private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
		{
		}

		private void diagram_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
			// Refreshes the temperature text each time the diagram becomes visible, since it may
			// have changed elsewhere.
			if ((bool)e.NewValue) {
				SetTempValue(globaldevicedata.delaytemp);
			}
		}

		private void AddEffect()
		{
			DropShadowEffect effect = new DropShadowEffect { Color = Colors.White, ShadowDepth = 0, BlurRadius = 6 };
 
			speaker[drag.chan].Effect = effect;
		}

		private void RemoveEffect()
		{
			speaker[drag.chan].Effect = null;
		}

		private void diagram_IsMouseDirectlyOverChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
			Image img = sender as Image;
			// The image's Tag carries the channel index as text.
			int c = Int32.Parse(img.Tag.ToString());

			// The glow effect is used only on Windows NT version 6 or later.
			bool aeroenabled = Environment.OSVersion.Platform == PlatformID.Win32NT && Environment.OSVersion.Version.Major >= 6;
			if ((bool)e.NewValue) {
				// mouse did just enter speaker image
				Channel = c;
				SetDelay(Channel);
				UpdateTrim(Channel);
				UpdatePolarity(Channel);
				speaker[c].Cursor = Cursors.Hand;
				// highlight channel options
				delaycontrols[0].channellabel.Foreground = new SolidColorBrush(Colors.Black);

				// Remembering the hovered channel here is what lets diagram_MouseMove start a drag
				// on it.
				drag.chan = c;

				if (aeroenabled) {
					AddEffect();
				}
			}
			else {
				// mouse did leave speaker image
 				if (!diagram.IsMouseCaptured) {
					delaycontrols[0].channellabel.Foreground = new SolidColorBrush(Colors.White);

					if (aeroenabled) {
						// A legacy BitmapEffect, if present, is cleared instead of the Effect.
						if (speaker[drag.chan].BitmapEffect == null) {
							RemoveEffect();
						} else {
							speaker[drag.chan].BitmapEffect = null;
						}
					}
				}
			}
		}

		private void diagram_MouseMove(object sender, MouseEventArgs e)
		{
			Canvas canvas = sender as Canvas;

			Point mousepos = e.GetPosition(canvas);
			// Ignores moves at or past the diagram's right edge.
			if (mousepos.X >= diagram.Width - 0) {
				return;
			}

			// Two phases: without capture, a left press over the hovered speaker records the start
			// point and captures the mouse; with capture, each move turns the horizontal offset
			// into a new delay.
			if (diagram.IsMouseCaptured) {
				// moving pan pot
				if (e.LeftButton == MouseButtonState.Pressed) {
					double dx = mousepos.X - drag.X;
					if (dx != 0) {
						// calculate the max delay that can be set
						float maxdelay = DSP.Delay.DelayInUnit(0.5f, globaldevicedata.linearraydelay[drag.chan].unit, globaldevicedata.delaytemp);
						// display position - limit to ends of diagram
						float d = (float)(drag.value + dx * maxdelay / (diagram.Width - speaker[0].Source.Width));
						if (d > maxdelay) {
							d = maxdelay;
						} else if (d < 0) {
							d = 0;
						}
						globaldevicedata.linearraydelay[drag.chan].delayvalue = d;
						// Without an open device handle the value is still stored and displayed
						// but not sent.
						if (globaldevicedata.hdev != 0) {
							fnPtrCommand(globaldevicedata.hdev, CMD.LINEARRAYDELAY, drag.chan, 0, ref globaldevicedata.linearraydelay[drag.chan]);
						}
						if (drag.chan == Channel) {
							delaycontrols[0].SetDelay(globaldevicedata.linearraydelay[drag.chan].delayvalue);
							delaycontrols[0].SetBypass(globaldevicedata.linearraydelay[drag.chan].bypass);
						}
						UpdateSpeakerPosition(drag.chan);
						// Recomputes the plotted response for this channel after each drag step.
						bodeplot.CalculateFilter00(DATATYPE.LINEARRAYDELAY, drag.chan);
					}
				}
			}
			else {
				// need to check that we are on speaker image
				if (drag.chan > -1 && speaker[drag.chan].IsMouseDirectlyOver) {
					if (e.LeftButton == MouseButtonState.Pressed) {
						diagram.Cursor = Cursors.Hand;
						drag.X = mousepos.X;
						drag.value = globaldevicedata.linearraydelay[drag.chan].delayvalue;
						diagram.CaptureMouse();
					}
				}
			}
		}

		private void UpdateSpeakerPosition(int c)
		{	
			// Guards calls that can occur before the host has assigned the device data.
			if (globaldevicedata == null) {
				return;
			}

			// update position of images
			float ms = DSP.Delay.DelayInMS(globaldevicedata.linearraydelay[c].delayvalue, globaldevicedata.linearraydelay[c].unit, globaldevicedata.delaytemp);
			double w = diagram.Width - speaker[0].Source.Width;
			// Left edge = ms / 500 × travel width; e.g. 250 ms with 500 px travel places the image
			// at 250 px.
			Canvas.SetLeft(speaker[c], ms / fDelayMax * w);
		}

		private void MouseButtonUp()
		{
			// Only acts when a drag was in progress; the final reposition snaps the image to the
			// stored delay.
			if (diagram.IsMouseCaptured) {
				diagram.ReleaseMouseCapture();
				diagram.Cursor = Cursors.Arrow;
	
				bool aeroenabled = Environment.OSVersion.Platform == PlatformID.Win32NT && Environment.OSVersion.Version.Major >= 6;
				if (aeroenabled) {
					if (speaker[drag.chan].BitmapEffect == null) {
						RemoveEffect();
					} else {
						speaker[drag.chan].BitmapEffect = null;
					}
				}

				delaycontrols[0].channellabel.Foreground = new SolidColorBrush(Colors.White); ;

				speaker[drag.chan].Cursor = Cursors.Hand;
				UpdateSpeakerPosition(drag.chan);
			}
		}

		private void diagram_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
		{
			MouseButtonUp();
		}	

		private void delay_Parameter(object sender, RoutedEventArgs e)
		{
			ArrayDelayParameterEventArgs arg = e as ArrayDelayParameterEventArgs;
			ArrayDelayControl a = sender as ArrayDelayControl;
			// The control's Tag is set to the channel by the Channel setter, so it identifies
			// which entry to update.
			int c = Int32.Parse(a.Tag.ToString());

			// The image is swapped only when bypass actually changes, to the grey picture when
			// bypassed.
			if (globaldevicedata.linearraydelay[c].bypass != arg.delay.bypass) {
				globaldevicedata.linearraydelay[c].bypass = arg.delay.bypass;
				string s = uri[c];
				if (arg.delay.bypass) {
					s = bypassimageuri;
				}
				speaker[c].Source = new BitmapImage(new Uri(s));
			}
			globaldevicedata.linearraydelay[c].delayvalue = arg.delay.delayvalue;
			globaldevicedata.linearraydelay[c].unit = arg.delay.unit;
			// Sent unconditionally, unlike the drag path which checks hdev first.
			fnPtrCommand(globaldevicedata.hdev,CMD.LINEARRAYDELAY, c, 0, ref globaldevicedata.linearraydelay[c]);
			// The stored values are echoed back so the control shows what was written.
			delaycontrols[0].SetDelay(globaldevicedata.linearraydelay[c].delayvalue);
			delaycontrols[0].SetBypass(globaldevicedata.linearraydelay[c].bypass);

			globaldevicedata.arraypolarity[c] = arg.ploarity;
			fnIntCommand(globaldevicedata.hdev, CMD.ARRAYPOLARITY, c, 0, globaldevicedata.arraypolarity[c]);

			globaldevicedata.arraytrim[c] = arg.trim;
			fnFloatCommand(globaldevicedata.hdev, CMD.ARRAYTRIM, c, 0, globaldevicedata.arraytrim[c]);

			UpdateSpeakerPosition(c);
			bodeplot.CalculateFilter00(DATATYPE.LINEARRAYDELAY, c);
		}

		/// <summary>
		/// Stores the temperature in °C and shows it rounded in the selected unit; e.g. 21.7 °C
		/// shows as 71 °F with index 1.
		/// </summary>
		public void SetTempValue(float f)
		{
			globaldevicedata.delaytemp = f;
			if (tempunit.SelectedIndex == 0) {
				tempvalue.Text = System.Math.Round(globaldevicedata.delaytemp, 0) + " °C";
			} else {
				tempvalue.Text = System.Math.Round(globaldevicedata.delaytemp * 1.8 + 32, 0) + " °F";
			}
		}

		public void SetDelay(int c)
		{
			// Compares with the field, not the property; only the shown channel's control is
			// refreshed, while the image and position are always updated.
			if (c == channel) {
				delaycontrols[0].SetParameter(ref globaldevicedata.linearraydelay[c]);
			}

			string s = uri[c];
			if (globaldevicedata.linearraydelay[c].bypass) {
				s = bypassimageuri;
			}
			speaker[c].Source = new BitmapImage(new Uri(s));

			UpdateSpeakerPosition(c);
		}

		private void SetAllDelayControls()
		{
			selectEntry(globaldevicedata.linearraydelay[0].unit);
			delaycontrols[0].SetParameter(ref globaldevicedata.linearraydelay[channel]);
		}

		/// <summary>
		/// Converts each delay to ms using its old unit and oldtemp, then re-expresses it in the
		/// newly selected unit at the current temperature, so the physical delay is preserved.
		/// </summary>
		private void UpdateDelayValues(float oldtemp)
		{
			// Falls back to MS when the combo selection cannot be mapped.
			DELAYUNIT newunit = DELAYUNIT.MS;
			this.convertEntryToDelayUnit(ref newunit);

			for (int i = 0; i < 1; i++) {
				float ms = DSP.Delay.DelayInMS(globaldevicedata.linearraydelay[i].delayvalue, globaldevicedata.linearraydelay[i].unit, oldtemp);
				globaldevicedata.linearraydelay[i].unit = newunit;
				globaldevicedata.linearraydelay[i].delayvalue = DSP.Delay.DelayInUnit(ms / 1000.0f, newunit, globaldevicedata.delaytemp);
			}
		}

		private void WriteAllDelays()
		{
			for (int i = 0; i < 1; i++) {
				fnPtrCommand(globaldevicedata.hdev, CMD.LINEARRAYDELAY, i, 0, ref globaldevicedata.linearraydelay[i]);
			}
		}

		private void WriteDelayTemp()
		{
			// The display and controls are refreshed only when the device call returns 1.
			if (fnFloatCommand(globaldevicedata.hdev, CMD.DELAYTEMP, 0, 0, globaldevicedata.delaytemp) == 1) {
				this.SetTempValue(globaldevicedata.delaytemp);
				this.SetAllDelayControls();
			}
		}


		public int Channel
		{
			get { return channel; }
			set
			{
				channel = value;
				// Tag is set so delay_Parameter can recover the channel from its sender.
				delaycontrols[0].Caption = globaldevicedata.tgx ? globaldevicedata.tgxchannellabel[channel].ToUpper() : globaldevicedata.ipxchannellabel[channel].ToUpper();
				delaycontrols[0].Tag = channel;
				// Channels 0 to 7 each get a colour style; any other value keeps the previous
				// style.
				switch (channel) {
					case 0:
						delaycontrols[0].channellabel.Style = (Style)this.FindResource("GreenLabelStyle");
						break;
					case 1:
						delaycontrols[0].channellabel.Style = (Style)this.FindResource("OrangeLabelStyle");
						break;
					case 2:
						delaycontrols[0].channellabel.Style = (Style)this.FindResource("RedLabelStyle");
						break;
					case 3:
						delaycontrols[0].channellabel.Style = (Style)this.FindResource("YellowLabelStyle");
						break;
					case 4:
						delaycontrols[0].channellabel.Style = (Style)this.FindResource("LightBlueLabelStyle");
						break;
					case 5:
						delaycontrols[0].channellabel.Style = (Style)this.FindResource("MagentaLabelStyle");
						break;
					case 6:
						delaycontrols[0].channellabel.Style = (Style)this.FindResource("WhiteLabelStyle");
						break;
					case 7:
						delaycontrols[0].channellabel.Style = (Style)this.FindResource("GrayLabelStyle");
						break;
				}
				UpdateTrim(Channel);
				UpdatePolarity(Channel);
				SetAllDelayControls();
			}
		}

		private void channel_Click(object sender, RoutedEventArgs e)
		{
			RadioButton a = sender as RadioButton;
			int c = Int32.Parse(a.Tag.ToString());
			Channel = c;

			SetDelay(c);
			UpdateTrim(Channel);
			UpdatePolarity(Channel);
		}

		#region DelayCommandHandlers

		public void CopyDelayCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			e.CanExecute = true;
		}
		public void CopyDelayCommandExecuted(object sender, ExecutedRoutedEventArgs e)
		{

		}

		public void PasteDelayCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			// Paste is enabled only when the clipboard holds data in the custom "DELAY" format.
			e.CanExecute = Clipboard.ContainsData("DELAY");
		}
		public void PasteDelayCommandExecuted(object sender, ExecutedRoutedEventArgs e)
		{
			e.Handled = true;
		}

		#endregion

		private void pastedelay_Click(object sender, RoutedEventArgs e)
		{

		}

		private void copydelay_Click(object sender, RoutedEventArgs e)
		{

		}

		private void delayunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			// Converts the stored delays to the new unit before refreshing the controls and
			// sending, so the device receives consistent values.
			if (enable_events) {
				UpdateDelayValues(globaldevicedata.delaytemp);
				SetAllDelayControls();
				WriteAllDelays();
				// convert ComboBox entry to DELAYUNIT
				DELAYUNIT unit = DELAYUNIT.MS;
				this.convertEntryToDelayUnit(ref unit);
				XAxis.SetDelayUnit = unit;
			}
		}

		private void tempunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			if (enable_events) {
				// Remembered so SetDelayOptions can restore the same unit later.
				tu = tempunit.SelectedIndex;
				SetTempValue(globaldevicedata.delaytemp);
			}
		}

		/// <summary>
		/// Keeps digits, '.', ',' and '-' (comma turned into a dot), skips spaces and stops at the
		/// first other character; e.g. "21,5 °C" parses as 21.5. The string itself is not changed.
		/// </summary>
		private bool GetTempFromString(ref string s, out float fval)
		{
			fval = 0;
			string valstr = "";
			foreach (char c in s) {
				if ((c >= '0' && c <= '9') || (c == '.') || (c == ',') || (c == '-')) {
					if (c == ',') {
						valstr += '.';
					} else {
						valstr += c;
					}
				} else if (c != ' ') {
					break;
				}
			}
			return float.TryParse(valstr, NumberStyles.Float, CultureInfo.InvariantCulture, out fval);
		}

		private void tempvalue_ValueDown(object sender, RoutedEventArgs e)
		{
			float fval;
			string s = tempvalue.Text;

			if (GetTempFromString(ref s, out fval)) {
				// Steps one degree in the displayed unit, then converts °F to °C; e.g. "70 °F"
				// becomes 71 °F, about 21.7 °C.
				fval -= 1;
				if (tempunit.SelectedIndex == 1) {
					fval = (fval - 32) * 5.0f/9.0f;
				}
				// The temperature is held within -20 to 60 °C.
				if (fval < -20)
					fval = -20;
				else if (fval > 60)
					fval = 60;

				// update window
				SetTempValue(fval);
				WriteDelayTemp();
			} else {
				SetTempValue(globaldevicedata.delaytemp);
			}
		}

		private void tempvalue_ValueUp(object sender, RoutedEventArgs e)
		{
			float fval;
			string s = tempvalue.Text;

			if (GetTempFromString(ref s, out fval)) {
				fval += 1;
				if (tempunit.SelectedIndex == 1) {
					fval = (fval - 32) * 5.0f / 9.0f;
				}
				if (fval < -20)
					fval = -20;
				else if (fval > 60)
					fval = 60;

				// update window
				SetTempValue(fval);
				WriteDelayTemp();
			} else {
				SetTempValue(globaldevicedata.delaytemp);
			}
		}

		/// <summary>
		/// Same conversion and clamping as the step handlers, but takes the typed value without
		/// stepping.
		/// </summary>
		private void tempvalue_ValueChanged(object sender, RoutedEventArgs e)
		{
			float fval;
			string s = tempvalue.Text;

			if (GetTempFromString(ref s, out fval)) {
				if (tempunit.SelectedIndex == 1) {
					fval = (fval - 32) * 5.0f / 9.0f;
				}
				if (fval < -20)
					fval = -20;
				else if (fval > 60)
					fval = 60;
 
				// update window
				SetTempValue(fval);
				WriteDelayTemp();
			} else {
				SetTempValue(globaldevicedata.delaytemp);
			}
		}

		/// <summary>
		/// Discards the edit by redisplaying the stored temperature.
		/// </summary>
		private void tempvalue_ValueCancelled(object sender, RoutedEventArgs e)
		{
			SetTempValue(globaldevicedata.delaytemp);
		}	
	}
}
