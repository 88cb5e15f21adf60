/*
 * Edits one equalizer filter band in a WPF user control: filter type, slope or order, Q, gain,
 * frequency and bypass, all held in the private eq field. The public Set methods and SetParameter
 * push values in with enable_events cleared, so the display updates without notifying listeners.
 * User edits go through the same private setters after parsing and clamping, and then RaiseEvent
 * bubbles a Parameter routed event carrying eq. enable_events stays false until the control has
 * loaded. A band can also be copied to or pasted from the clipboard as marshalled bytes, under the
 * clipboard format named by Format.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media.Animation;
using System.Globalization;
using DSP;


namespace DSPControllerUI
{
	public partial class EQControl : UserControl
	{
		/// <summary>
		/// Current band settings. Every private setter writes here before refreshing its widget,
		/// and a text edit that fails to parse redraws the widget from the value stored here.
		/// </summary>
		private EQPARAMETER eq;
		/// <summary>
		/// Gates RaiseEvent and filter-list handling. It is false until Loaded and is cleared
		/// around each programmatic update, so those updates raise no Parameter event.
		/// </summary>
		private bool enable_events = false;
		
		/// <summary>
		/// Builds a number from the leading digits and separators, turning commas into dots and
		/// skipping spaces; it stops at the first other character. A 'k' or 'K' multiplies by 1000,
		/// so "1,5 kHz" gives "1.5" and then 1500, and "250 Hz" stops at 'H' and gives 250. A minus
		/// sign is not kept. If no digits are found, the parse fails and the method returns false.
		/// </summary>
		private bool GetFreqFromString(ref string s, out int ival)
		{
			ival = 0;
			int scale = 0;
			string numbers = "";
			char c;
			float fval;

			for (int i = 0; i < s.Length; i++)
			{
				c = s[i];

				if ((c >= '0' && c <= '9') || c == '.' || c == ',')
				{
					if (c == ',')
						numbers += '.';
					else
						numbers += c;
				}
				else
				{
					if (c == 'k' || c == 'K')
					{
						scale = 1;
						break;
					}
					else if (c != ' ')
					{
						break;
					}
				}
			}

			fval = 0;

			if (float.TryParse(numbers, NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out fval))
			{
				if (scale == 1)
					fval *= 1000;

				// Adding 0.5 before the int cast rounds positive values to nearest, so 999.6
				// becomes 1000.
				ival = (int)(fval + 0.5f);

				return true;
			}

			return false;
		}

		/// <summary>
		/// Works like GetFreqFromString but keeps '-' and has no 'k' scaling, so "-3.5 dB" yields
		/// -3.5 and parsing stops at 'd'.
		/// </summary>
		private bool GetGainFromString(ref string s, out float fval)
		{
			fval = 0;
			string numbers = "";
			char c;

			for (int i = 0; i < s.Length; i++)
			{
				c = s[i];

				if ((c >= '0' && c <= '9') || c == '.' || c == ',' || c == '-')
				{
					if (c == ',')
						numbers += '.';
					else
						numbers += c;
				}
				else
				{
					if (c != ' ')
						break;
				}
			}

			return float.TryParse(numbers, NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out fval);
		}

		public EQControl()
		{
			InitializeComponent();

			// selectEntry and convertEntryToFiter work by matching these exact item strings.
			eqfilter.Items.Add("PEQ");
			eqfilter.Items.Add("Loshelv");
			eqfilter.Items.Add("Hishelv");
			eqfilter.Items.Add("Hipass");
			eqfilter.Items.Add("Lopass");
		}

		/// <summary>
		/// Only now do user edits start raising Parameter events, so values set during construction
		/// and initial layout stay silent.
		/// </summary>
		private void UserControl_Loaded(object sender, RoutedEventArgs e)
		{
			enable_events = true;
		}
		 
		public static RoutedEvent ParameterEvent = EventManager.RegisterRoutedEvent("Parameter", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(EQControl));

		public event RoutedEventHandler Parameter
		{
			add { AddHandler(ParameterEvent, value); }
			remove { RemoveHandler(ParameterEvent, value); }
		}

		public string Caption
		{
			get { return (string)GetValue(CaptionProperty); }
			set { SetValue(CaptionProperty, value); }
		}
		/// <summary>
		/// ChangeCaption runs on every change and copies the new text into eqlabel.
		/// </summary>
		public static readonly DependencyProperty CaptionProperty = DependencyProperty.Register(
			"Caption", typeof(string), typeof(EQControl), new FrameworkPropertyMetadata(ChangeCaption));
		public static void ChangeCaption(DependencyObject source, DependencyPropertyChangedEventArgs e)
		{
			EQControl control = source as EQControl;

			control.UpdateCaption(e.NewValue.ToString());
		}
		void UpdateCaption(string caption)
		{
			// Setting the same value again raises no further change in WPF, so this does not call
			// ChangeCaption a second time.
			this.Caption = caption;
			eqlabel.Content = Caption;
		}

		public string Format
		{
			get { return (string)GetValue(FormatProperty); }
			set { SetValue(FormatProperty, value); }
		}
		/// <summary>
		/// Used both as the clipboard data format name for copy and paste and to choose the
		/// context-menu texts. Its default is "MASTEREQ".
		/// </summary>
		public static readonly DependencyProperty FormatProperty = DependencyProperty.Register("Format", typeof(string), typeof(EQControl), new FrameworkPropertyMetadata("MASTEREQ"));

		public bool IsNotBypassed
		{
			get { return (bool)GetValue(IsNotBypassedProperty); }
			set { SetValue(IsNotBypassedProperty, value); }
		}

		/// <summary>
		/// Always the inverse of eq.bypass, kept in step by bypass().
		/// </summary>
		public static readonly DependencyProperty IsNotBypassedProperty = DependencyProperty.Register("IsNotBypassed", typeof(bool), typeof(EQControl), new FrameworkPropertyMetadata());

		/// <summary>
		/// The type is applied first because slope() and q() branch on eq.type, and the slope
		/// before Q because q() caps Q according to the slope. If this order changes, a pasted
		/// filter could get the wrong Q limit or Q visibility.
		/// </summary>
		public void SetParameter(ref EQPARAMETER eq)
		{
			enable_events = false;

			type(eq.type);
			slope(eq.slope);
			q(eq.quality);
			gain(eq.gain);
			freq(eq.freq);
			bypass(eq.bypass);

			enable_events = true;
		}

		public void SetSlope(SLOPE_TYPES ival)
		{
			enable_events = false;
			slope(ival);
			enable_events = true;
		}

		public void SetFreq(float fval)
		{
			enable_events = false;
			freq(fval);
			enable_events = true;
		}

		public void SetQ(float fval)
		{
			enable_events = false;
			q(fval);
			enable_events = true;
		}

		public void SetGain(float fval)
		{
			enable_events = false;
			gain(fval);
			enable_events = true;
		}

		public void SetType(FILTERTYPES ival)
		{
			enable_events = false;
			type(ival);
			enable_events = true;
		}
		
		
		/// <summary>
		/// Slope values map to list indices as value minus one, so the 6 dB item (or "first") sits
		/// at index 0 and the 12 dB item at index 1. A slope of 0 gives index -1, which clears the
		/// selection.
		/// </summary>
		private void slope(SLOPE_TYPES ival)
		{
			eq.slope = ival;

			// If the index changes, eqslope_SelectionChanged runs and calls slope() again with the
			// same value. The index is then unchanged, so the calls stop there.
			eqslope.SelectedIndex = (int)ival - 1;

			if (eq.type == FILTERTYPES.ALLPASS || eq.type == FILTERTYPES.LOPASS || eq.type == FILTERTYPES.HIPASS)
			{
				if (eq.slope == SLOPE_TYPES.SIX_DB_SLOPE)
				{
					qlabel.Visibility = eqq.Visibility = Visibility.Hidden;
				}
				else if (eq.slope == SLOPE_TYPES.TWELVE_DB_SLOPE)
				{
					qlabel.Visibility = eqq.Visibility = Visibility.Visible;
					// Reapplying Q here lets q() enforce its 2.0 cap, which only applies to 12 dB
					// pass filters.
					q(eq.quality);
				}
			}

		}

		/// <summary>
		/// Selects the list item whose text matches the type. Unmatched types clear the selection
		/// with index -1.
		/// </summary>
		void selectEntry(FILTERTYPES ival)
		{
			switch (ival)
			{
				default:
					eqfilter.SelectedIndex = -1;
					break;
				case FILTERTYPES.PEQ:
					eqfilter.SelectedValue = "PEQ";
					break;
				case FILTERTYPES.LOSHELV:
					eqfilter.SelectedValue = "Loshelv";
					break;
				case FILTERTYPES.HISHELV:
					eqfilter.SelectedValue = "Hishelv";
					break;
				case FILTERTYPES.HIPASS:
					eqfilter.SelectedValue = "Hipass";
					break;
				case FILTERTYPES.LOPASS:
					eqfilter.SelectedValue = "Lopass";
					break;
				case FILTERTYPES.ALLPASS:
					eqfilter.SelectedValue = "Allpass";
					break;
				case FILTERTYPES.NOTCH:
					eqfilter.SelectedValue = "Notch";
					break;
				case FILTERTYPES.LOSHELVQ:
					eqfilter.SelectedValue = "LoshelvQ";
					break;
				case FILTERTYPES.HISHELVQ:
					eqfilter.SelectedValue = "HishelvQ";
					break;
				case FILTERTYPES.ASYMMETRIC:
					eqfilter.SelectedValue = "Asymmetric";
					break;
			}
		}

		/// <summary>
		/// Reverse of selectEntry. It returns false and leaves ft unchanged when nothing is
		/// selected or the text is not recognised.
		/// </summary>
		private bool convertEntryToFiter(ref FILTERTYPES ft)
		{
			if (eqfilter.SelectedItem != null)
			{
				string s = eqfilter.SelectedItem.ToString();

				switch (s)
				{
					case "PEQ":
						ft = FILTERTYPES.PEQ;
						return true;
					case "Loshelv":
						ft = FILTERTYPES.LOSHELV;
						return true;
					case "Hishelv":
						ft = FILTERTYPES.HISHELV;
						return true;
					case "Hipass":
						ft = FILTERTYPES.HIPASS;
						return true;
					case "Lopass":
						ft = FILTERTYPES.LOPASS;
						return true;
					case "Allpass":
						ft = FILTERTYPES.ALLPASS;
						return true;
					case "Notch":
						ft = FILTERTYPES.NOTCH;
						return true;
					case "LoshelvQ":
						ft = FILTERTYPES.LOSHELVQ;
						return true;
					case "HishelvQ":
						ft = FILTERTYPES.HISHELVQ;
						return true;
					case "Asymmetric":
						ft = FILTERTYPES.ASYMMETRIC;
						return true;
				}
			}

			return false;
		}

		private void type(FILTERTYPES ival)
		{
			FILTERTYPES oval = eq.type;

			eq.type = ival;

			selectEntry(eq.type);

			// Selection is refreshed anyway, but the layout work below only runs when the type
			// really changes.
			if (eq.type == oval)
				return;

			// Each case sets the label texts, the visibility of gain, Q and slope, and the grid
			// rows, so that only the fields the filter uses are shown, stacked under frequency.
			switch (eq.type)
			{
				case FILTERTYPES.ALLPASS:

					slopelabel.Content = "ORDER";
					eqslope.Items[0] = "first";
					eqslope.Items[1] = "second";
					gainlabel.Visibility = eqgain.Visibility = Visibility.Hidden;
					qlabel.Visibility = eqq.Visibility = Visibility.Hidden;

					slopelabel.Visibility = eqslope.Visibility = Visibility.Visible;
					Grid.SetRow(eqslope, 4);
					Grid.SetRow(slopelabel, 3);

					Grid.SetRow(eqfreq, 6);
					Grid.SetRow(eqfreqlabel, 5);

					// A slope of 0 means none has been set, so these filters start at first order
					// or 6 dB.
					if (eq.slope == 0)
					{
						slope(SLOPE_TYPES.SIX_DB_SLOPE);
					}

					// Writes the field directly, so eqq's text is not refreshed here.
					if (eq.quality > 2f)
						eq.quality = 2f;
					break;

				case FILTERTYPES.LOPASS:
				case FILTERTYPES.HIPASS:

					slopelabel.Content = "SLOPE";
					eqslope.Items[0] = "6dB/Oct";
					eqslope.Items[1] = "12dB/Oct";

					if (eq.slope == 0)
					{
						slope(SLOPE_TYPES.SIX_DB_SLOPE);
					}

					gainlabel.Visibility = eqgain.Visibility = Visibility.Hidden;

					if (eq.slope == SLOPE_TYPES.TWELVE_DB_SLOPE)
						qlabel.Visibility = eqq.Visibility = Visibility.Visible;
					else
						qlabel.Visibility = eqq.Visibility = Visibility.Hidden;

					q(eq.quality);

					slopelabel.Visibility = eqslope.Visibility = Visibility.Visible;
					Grid.SetRow(eqslope, 4);
					Grid.SetRow(slopelabel, 3);

					Grid.SetRow(eqfreq, 6);
					Grid.SetRow(eqfreqlabel, 5);
					break;

				case FILTERTYPES.LOSHELV:
				case FILTERTYPES.HISHELV:

					slopelabel.Content = "SLOPE";
					eqslope.Items[0] = "6dB/Oct";
					eqslope.Items[1] = "12dB/Oct";

					if (eq.slope == 0)
					{
						slope(SLOPE_TYPES.SIX_DB_SLOPE);
					}

					gainlabel.Visibility = eqgain.Visibility = Visibility.Visible;
					qlabel.Visibility = eqq.Visibility = Visibility.Hidden;

					slopelabel.Visibility = eqslope.Visibility = Visibility.Visible;
					Grid.SetRow(eqslope, 8);
					Grid.SetRow(slopelabel, 7);

					Grid.SetRow(eqfreq, 6);
					Grid.SetRow(eqfreqlabel, 5);

					if (eq.quality > 2f)
						eq.quality = 2f;
					break;

				// The PEQ case hides the slope and places Q in rows 7 and 8, the rows that shelves
				// give to the slope.
				case FILTERTYPES.PEQ:

					slopelabel.Content = "SLOPE";
					eqslope.Items[0] = "6dB/Oct";
					eqslope.Items[1] = "12dB/Oct";

					gainlabel.Visibility = eqgain.Visibility = Visibility.Visible;
					qlabel.Visibility = eqq.Visibility = Visibility.Visible;

					slopelabel.Visibility = eqslope.Visibility = Visibility.Hidden;

					Grid.SetRow(eqfreq, 6);
					Grid.SetRow(eqfreqlabel, 5);

					Grid.SetRow(eqq, 8);
					Grid.SetRow(qlabel, 7);
					break;
				
				case FILTERTYPES.NOTCH:

					gainlabel.Visibility = eqgain.Visibility = Visibility.Hidden;
					qlabel.Visibility = eqq.Visibility = Visibility.Visible;

					slopelabel.Visibility = eqslope.Visibility = Visibility.Hidden;

					Grid.SetRow(eqfreq, 4);
					Grid.SetRow(eqfreqlabel, 3);

					Grid.SetRow(eqq, 6);
					Grid.SetRow(qlabel, 5);
					break;

				case FILTERTYPES.LOSHELVQ:
				case FILTERTYPES.HISHELVQ:

					gainlabel.Visibility = eqgain.Visibility = Visibility.Visible;
					qlabel.Visibility = eqq.Visibility = Visibility.Visible;

					slopelabel.Visibility = eqslope.Visibility = Visibility.Hidden;

					Grid.SetRow(eqq, 8);
					Grid.SetRow(qlabel, 7);

					Grid.SetRow(eqslope, 8);
					Grid.SetRow(slopelabel, 7);

					Grid.SetRow(eqfreq, 6);
					Grid.SetRow(eqfreqlabel, 5);
					break;
			}


		}

		private void freq(float fval)
		{
			// The exact float is stored, but the text shows the value rounded to whole hertz, for
			// example 999.6 shows as "1000 Hz".
			int ival = (int)(fval + 0.5f);
			eq.freq = fval;

			eqfreq.Text = ival.ToString(CultureInfo.InvariantCulture) + " Hz";
		}
		private void gain(float fval)
		{
			eq.gain = fval;

			// Shown with one decimal, for example -3 becomes "-3.0 dB".
			eqgain.Text = eq.gain.ToString("F01", CultureInfo.InvariantCulture) + " dB";
		}
		private void q(float fval)
		{
			eq.quality = fval;

			// && binds tighter than ||, so the cap applies to 12 dB high-pass or low-pass, or to
			// any asymmetric or Q-shelf type. For example, 5.0 on a 12 dB low-pass is stored and
			// shown as "2.00".
			if ((eq.type == FILTERTYPES.HIPASS || eq.type == FILTERTYPES.LOPASS) && eq.slope == SLOPE_TYPES.TWELVE_DB_SLOPE ||
				eq.type == FILTERTYPES.ASYMMETRIC || eq.type == FILTERTYPES.LOSHELVQ || eq.type == FILTERTYPES.HISHELVQ)
			{
				if (eq.quality > 2f)
					eq.quality = 2f;
			}

			eqq.Text = eq.quality.ToString("F02", CultureInfo.InvariantCulture);
		}
		/// <summary>
		/// Updates the checkbox and the inverse IsNotBypassed together. Setting IsChecked can fire
		/// the Checked or Unchecked handlers, whose events RaiseEvent drops while enable_events is
		/// false.
		/// </summary>
		private void bypass(bool ival)
		{
			eq.bypass = ival;
			eqbypass.IsChecked = eq.bypass;
			IsNotBypassed = !eq.bypass;
		}

		/// <summary>
		/// Steps the displayed frequency down by 1 Hz, clamps it to 20 to 20000 and notifies
		/// listeners. Unparsable text is replaced by the stored value and no event is raised.
		/// </summary>
		private void eqfreq_ValueDown(object sender, RoutedEventArgs e)
		{
			int ival;
			string s = eqfreq.Text;

			if (GetFreqFromString(ref s, out ival))
			{
				// The step is taken from the text, which freq() shows rounded, so a stored 999.6
				// shown as "1000 Hz" steps to 999.
				ival--;

				if (ival < 20)
					ival = 20;
				else if (ival > 20000)
					ival = 20000;

				freq(ival);

				RaiseEvent();
			}
			else
				freq(eq.freq);
		}

		private void eqfreq_ValueUp(object sender, RoutedEventArgs e)
		{
			int ival;
			string s = eqfreq.Text;

			if (GetFreqFromString(ref s, out ival))
			{
				ival++;

				if (ival < 20)
					ival = 20;
				else if (ival > 20000)
					ival = 20000;

				freq(ival);

				RaiseEvent();
				
			}
			else
				freq(eq.freq);
		}

		/// <summary>
		/// Applies typed text. For example, "25k" parses to 25000, is clamped to 20000 and is then
		/// shown as "20000 Hz".
		/// </summary>
		private void eqfreq_ValueChanged(object sender, RoutedEventArgs e)
		{
			int ival;
			string s = eqfreq.Text;

			if (GetFreqFromString(ref s, out ival))
			{
				if (ival < 20)
					ival = 20;
				else if (ival > 20000)
					ival = 20000;

				freq(ival);

				RaiseEvent();
			}
			else
				freq(eq.freq);
		}

		/// <summary>
		/// Discards the edited text by redrawing the stored frequency.
		/// </summary>
		private void eqfreq_ValueCancelled(object sender, RoutedEventArgs e)
		{
			freq(eq.freq);
		}

		/// <summary>
		/// Gain steps by 0.1 dB and is clamped to -80 to +12 dB. The same range is used by the Up
		/// and Changed handlers.
		/// </summary>
		private void eqgain_ValueDown(object sender, RoutedEventArgs e)
		{
			float fval;
			string s = eqgain.Text;

			if (GetGainFromString(ref s, out fval))
			{
				fval -= 0.1f;

				if (fval < -80f)
					fval = -80f;
				else if (fval > 12f)
					fval = 12f;

				gain(fval);

				RaiseEvent();
			}
			else
				gain(eq.gain);
		}

		private void eqgain_ValueUp(object sender, RoutedEventArgs e)
		{
			float fval;
			string s = eqgain.Text;

			if (GetGainFromString(ref s, out fval))
			{
				fval += 0.1f;

				if (fval < -80f)
					fval = -80f;
				else if (fval > 12f)
					fval = 12f;

				gain(fval);

				RaiseEvent();
			}
			else
				gain(eq.gain);
		}

		private void eqgain_ValueChanged(object sender, RoutedEventArgs e)
		{
			float fval;
			string s = eqgain.Text;

			if (GetGainFromString(ref s, out fval))
			{
				if (fval < -80f)
					fval = -80f;
				else if (fval > 12f)
					fval = 12f;

				gain(fval);

				RaiseEvent();
			}
			else
				gain(eq.gain);
		}

		private void eqgain_ValueCancelled(object sender, RoutedEventArgs e)
		{
			gain(eq.gain);
		}

		private void eqq_ValueDown(object sender, RoutedEventArgs e)
		{
			float fval;
			// Unlike frequency and gain, Q text has no unit, so it is parsed directly after
			// turning a decimal comma into a dot, for example "0,71" gives 0.71.
			string s = eqq.Text.Replace(',', '.');

			if (float.TryParse(s, NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out fval))
			{
				fval -= 0.01f;

				// Q is kept between 0.4 and 40, and q() may then lower it to 2.0 for the types it
				// caps.
				if (fval < 0.4)
					fval = 0.4f;
				else if (fval > 40f)
					fval = 40f;

				q(fval);

				RaiseEvent();
			}
			else
				q(eq.quality);
		}

		private void eqq_ValueUp(object sender, RoutedEventArgs e)
		{
			float fval;
			string s = eqq.Text.Replace(',', '.');

			if (float.TryParse(s, NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out fval))
			{
				fval += 0.01f;

				if (fval < 0.4)
					fval = 0.4f;
				else if (fval > 40f)
					fval = 40f;

				q(fval);

				RaiseEvent();
			}
			else
				q(eq.quality);
		}

		private void eqq_ValueChanged(object sender, RoutedEventArgs e)
		{
			float fval;
			string s = eqq.Text.Replace(',', '.');

			if (float.TryParse(s, NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out fval))
			{
				if (fval < 0.4)
					fval = 0.4f;
				else if (fval > 40f)
					fval = 40f;

				q(fval);

				RaiseEvent();
			}
			else
				q(eq.quality);
		}

		private void eqq_ValueCancelled(object sender, RoutedEventArgs e)
		{
			q(eq.quality);
		}

		private void eqslope_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			// An empty selection is not accepted: the stored slope is selected again and nothing
			// is raised.
			if (eqslope.SelectedIndex < 0)
			{
				eqslope.SelectedIndex = (int)eq.slope - 1;
				return;
			}

			// Index plus one gives the slope value, the inverse of the mapping in slope().
			slope((DSP.SLOPE_TYPES)(eqslope.SelectedIndex + 1));


			RaiseEvent();
		}

		private void eqfilter_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			// This check is needed because selectEntry changes the selection during programmatic
			// updates. Without it, SetType or SetParameter would re-enter type() and raise events.
			if (enable_events)
			{
				FILTERTYPES ft = FILTERTYPES.PEQ;

				if (convertEntryToFiter(ref ft))
				{
					type(ft);

					RaiseEvent();
				}
			}
		}

		private void eqbypass_Checked(object sender, RoutedEventArgs e)
		{
			bypass(true);

			RaiseEvent();
		}

		private void eqbypass_Unchecked(object sender, RoutedEventArgs e)
		{
			bypass(false);

			RaiseEvent();
		}

		/// <summary>
		/// Sends the current eq as a bubbling Parameter event, but only while enable_events is set.
		/// Programmatic updates and handlers that run before Loaded therefore stay silent.
		/// </summary>
		private void RaiseEvent()
		{
			if (enable_events)
			{
				EQParameterEventArgs eventargs = new EQParameterEventArgs(ParameterEvent);
				eventargs.eq = eq;

				RaiseEvent(eventargs);
			}
		}

		public static RoutedCommand CopyEQFilterCommand = new RoutedCommand("CopyEQFilterCommand", typeof(EQControl));
		public static RoutedCommand PasteEQFilterCommand = new RoutedCommand("PasteEQFilterCommand", typeof(EQControl));

		public void CopyEQFilterCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			e.CanExecute = true;
		}

		public void CopyEQFilterCommandExecuted(object sender, ExecutedRoutedEventArgs e)
		{
			Console.WriteLine("CopyEQFilterCommandExecuted");
		}

		public void PasteEQFilterCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			// Paste is offered only while the clipboard holds data under this control's Format, so
			// bands of different formats do not mix.
			e.CanExecute = Clipboard.ContainsData(Format);
		}

		public void PasteEQFilterCommandExecuted(object sender, ExecutedRoutedEventArgs e)
		{
			e.Handled = true;
		}

		/// <summary>
		/// Reads exactly Marshal.SizeOf bytes from the clipboard stream and marshals them back into
		/// a struct through a temporary unmanaged buffer. This mirrors copyeq_Click, so both depend
		/// on the same EQPARAMETER layout. The local eq hides the field of the same name.
		/// </summary>
		private void pasteeq_Click(object sender, RoutedEventArgs e)
		{

			MemoryStream stream = (MemoryStream)(Clipboard.GetData(Format));

			EQPARAMETER eq = new EQPARAMETER();

			int size = Marshal.SizeOf(eq);

			byte[] bytes = new byte[size];

			stream.Read(bytes, 0, size);

			IntPtr ptr = Marshal.AllocHGlobal(size);
			Marshal.Copy(bytes, 0, ptr, size);
			eq = (EQPARAMETER)Marshal.PtrToStructure(ptr, typeof(EQPARAMETER));
			Marshal.FreeHGlobal(ptr);

			// SetParameter applies the pasted values silently, and then a single Parameter event
			// reports the whole change.
			SetParameter(ref eq);

			RaiseEvent();
		}

		/// <summary>
		/// Copies the six band fields into a fresh EQPARAMETER and marshals it to bytes. The bytes
		/// are placed on the clipboard as a MemoryStream under the Format name.
		/// </summary>
		private void copyeq_Click(object sender, RoutedEventArgs e)
		{
			EQPARAMETER eq = new EQPARAMETER();

			eq.bypass = this.eq.bypass;
			eq.freq = this.eq.freq;
			eq.gain = this.eq.gain;
			eq.quality = this.eq.quality;
			eq.type = this.eq.type;
			eq.slope = this.eq.slope;

			int size = Marshal.SizeOf(eq);

			byte[] bytes = new byte[size];

			MemoryStream stream = new MemoryStream(size);

			IntPtr ptr = Marshal.AllocHGlobal(size);
			Marshal.StructureToPtr(eq, ptr, true);
			// The bytes are copied out before FreeHGlobal releases the buffer.
			Marshal.Copy(ptr, bytes, 0, size);
			Marshal.FreeHGlobal(ptr);
			stream.Write(bytes, 0, size);
			Clipboard.SetData(Format, stream);
		}

		/// <summary>
		/// Rewrites the first two context-menu items as copy and paste texts that match Format. Any
		/// other Format leaves the headers as they are.
		/// </summary>
		private void Label_ContextMenuOpening(object sender, ContextMenuEventArgs e)
		{
			Label label = sender as Label;

			MenuItem copy = (MenuItem)label.ContextMenu.Items.GetItemAt(0);


			if (Format == "MASTEREQ")
			{
				copy.Header = "Copy User EQ Filter";

				copy = (MenuItem)label.ContextMenu.Items.GetItemAt(1);

				copy.Header = "Paste User EQ Filter";
			}
			else if (Format == "LINEARRAYEQ")
			{
				copy.Header = "Copy LineArray EQ Filter";

				copy = (MenuItem)label.ContextMenu.Items.GetItemAt(1);

				copy.Header = "Paste LineArray EQ Filter";
			}
			else if (Format == "CHANNELEQ")
			{
				copy.Header = "Copy Speaker EQ Filter";

				copy = (MenuItem)label.ContextMenu.Items.GetItemAt(1);

				copy.Header = "Paste Speaker EQ Filter";
			}


		}
	}
}
