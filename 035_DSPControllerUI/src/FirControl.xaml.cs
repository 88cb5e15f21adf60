/*
 * A WPF user control that shows and edits one FIR filter's high-pass and low-pass frequencies,
 * bypass, mute and trim, and reports user changes as bubbling routed events that carry
 * FirParameterEventArgs. Frequencies live in the private firheader. Text-box and up/down handlers
 * read the display text with GetFreqFromString, clamp it to 20–20000 Hz, write it back through
 * hpfreq or lpfreq, which reformat the text and store the value, and then call RaiseEvent, which
 * sends the whole header together with mute and trim. The enable_events flag stays false until
 * Loaded, and the public Set methods clear it around their updates so that programmatic changes do
 * not come back as events. The load, export, clear, copy and paste buttons only raise events,
 * leaving the work to handlers further up the tree.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media.Animation;
using DSP;
using DSPControllerUI.Custom_Dialogs;

/// <summary>
/// One argument type serves all nine events, and each raise fills only its own fields: Parameter
/// sets firheader, mute and trim, BypassFir sets bypass, MuteChanged sets mute and TrimChanged sets
/// trim. Load, export, clear, copy and paste set none, so their fields keep default values.
/// </summary>
public class FirParameterEventArgs : RoutedEventArgs
{
    public FIRHEADER firheader;
    public bool bypass;
    public bool mute;
    public float trim;

    /// <summary>
    /// The routed event passed in decides which event these arguments are raised as.
    /// </summary>
    public FirParameterEventArgs(RoutedEvent e) : base(e)
    {
    }
}

namespace DSPControllerUI
{
	// user control for parameter input of a fir filter
	public partial class FirControl : UserControl
	{
		#region attributes
		// event definition
		public static readonly DependencyProperty CaptionProperty = DependencyProperty.Register("Caption", typeof(string), typeof(FirControl), new FrameworkPropertyMetadata(new PropertyChangedCallback(ChangeCaption)));

		/// <summary>
		/// Every event uses RoutingStrategy.Bubble, so one handler on a parent can serve several
		/// FirControl instances and tell them apart by e.Source.
		/// </summary>
		public static RoutedEvent ParameterEvent = EventManager.RegisterRoutedEvent("Parameter", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(FirControl));
		public static RoutedEvent ClearFirEvent = EventManager.RegisterRoutedEvent("ClearFir", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(FirControl));
		public static RoutedEvent LoadFirEvent = EventManager.RegisterRoutedEvent("LoadFir", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(FirControl));
		public static RoutedEvent ExportFirEvent = EventManager.RegisterRoutedEvent("ExportFir", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(FirControl));
		public static RoutedEvent BypassFirEvent = EventManager.RegisterRoutedEvent("BypassFir", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(FirControl));
        public static RoutedEvent MuteChangedEvent = EventManager.RegisterRoutedEvent("MuteChanged", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(FirControl));
		public static RoutedEvent TrimChangedEvent = EventManager.RegisterRoutedEvent("TrimChanged", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(FirControl));
        public static RoutedEvent CopyFirEvent = EventManager.RegisterRoutedEvent("CopyFir", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(FirControl));
        public static RoutedEvent PasteFirEvent = EventManager.RegisterRoutedEvent("PasteFir", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(FirControl));


        /// <summary>
        /// The CanExecute and Executed handlers for these commands are the public methods near the
        /// end of the class.
        /// </summary>
        public static System.Windows.Input.RoutedCommand CopyFirFilterCommand = new System.Windows.Input.RoutedCommand("CopyFirFilterCommand", typeof(FirControl));
        public static System.Windows.Input.RoutedCommand PasteFirFilterCommand = new System.Windows.Input.RoutedCommand("PasteFirFilterCommand", typeof(FirControl));


		/// <summary>
		/// Holds the filter currently shown. hpfreq and lpfreq write fhp and flp into it, the
		/// up/down and typed-input checks compare against it, and RaiseEvent sends it.
		/// </summary>
		private FIRHEADER firheader;
		/// <summary>
		/// Starts false so that value changes made while the control is being built, such as the
		/// trim slider's first ValueChanged, raise no events; UserControl_Loaded turns it on.
		/// </summary>
		private bool enable_events = false;
		#endregion

		#region constructor and event handlers
		public FirControl ()
		{
			InitializeComponent();
		}

		private void UserControl_Loaded (object sender, RoutedEventArgs e)
		{
			enable_events = true;
		}

		public string Caption
		{
			get { return (string)GetValue(CaptionProperty); }
			set { SetValue(CaptionProperty, value); }
		}

		/// <summary>
		/// Static property-changed callback that forwards the new value to the instance. Setting
		/// Caption again inside UpdateCaption with an equal value does not call this callback
		/// again.
		/// </summary>
		static public void ChangeCaption (DependencyObject source, DependencyPropertyChangedEventArgs e)
		{
			(source as FirControl).UpdateCaption(e.NewValue.ToString());
		}
		#endregion

		#region helper functions
		private void UpdateCaption (string caption)
		{
			Caption = caption;

			channellabel.Content = Caption;
		}

		// parses the string in s for an integer frequency value in Hz and returns the absolut value
		// s : frequency string, ival : int return value
		// returns true of success
		// valid string examples: 20Hz, 10 kHz, 20.000 Hz
		private bool GetFreqFromString(ref string s, out int ival)
		{
			ival = 0;
			int kF = 0;
			string ValString = "";
			char c;

			foreach(char c_loopVariable in s)
			{
				c = c_loopVariable;
				if((c >= '0' && c <= '9') || c == '.' || c == ',') // allow digits and decimal separator
				{
					if(c == ',')
					{
						ValString += '.';
					}
					else
					{
						ValString += c;
					}
				}
				else if(c == 'k' || c == 'K') // catch k
				{
					kF = 1;
					break;
				}
				else if(c == ' ')
				{
				}
				else
				{
					break;
				}
			}
			float Val = 0;
			if(float.TryParse(ValString, System.Globalization.NumberStyles.AllowLeadingWhite | System.Globalization.NumberStyles.AllowTrailingWhite | System.Globalization.NumberStyles.AllowLeadingSign | System.Globalization.NumberStyles.AllowDecimalPoint | System.Globalization.NumberStyles.AllowThousands | System.Globalization.NumberStyles.AllowExponent, System.Globalization.CultureInfo.InvariantCulture, out Val))
			{
				if(kF == 1)
				{
					Val *= 1000;
				}
				// Rounds half up to whole hertz, for example 999.6 gives 1000.
				ival = (int)(Val + 0.5);
				return true;
			}

			return false;
		}

		// set the controller to the appropriche type
		private void type (FIRTYPES firtype)
		{
			// Shows only the frequency boxes that apply to the filter type; any unlisted type
			// hides both.
			switch (firtype)
			{
				case FIRTYPES.LOPASS:
					hpf.Visibility = Visibility.Hidden;
					hpflabel.Visibility = Visibility.Hidden;
					lpf.Visibility = Visibility.Visible;
					lpflabel.Visibility = Visibility.Visible;
					break;
				case FIRTYPES.HIPASS:
					hpf.Visibility = Visibility.Visible;
					hpflabel.Visibility = Visibility.Visible;
					lpf.Visibility = Visibility.Hidden;
					lpflabel.Visibility = Visibility.Hidden;
					break;
				case FIRTYPES.BANDPASS:
					hpf.Visibility = Visibility.Visible;
					hpflabel.Visibility = Visibility.Visible;
					lpf.Visibility = Visibility.Visible;
					lpflabel.Visibility = Visibility.Visible;
					break;
				default:
					hpf.Visibility = Visibility.Hidden;
					hpflabel.Visibility = Visibility.Hidden;
					lpf.Visibility = Visibility.Hidden;
					lpflabel.Visibility = Visibility.Hidden;
					break;
			}
		}

		// set hpfreq controller to float frequency
		private void hpfreq (float fval)
		{
			// The display is rounded to whole hertz, but fhp keeps the unrounded float. Whole
			// thousands are shown in kHz, so 2000 gives "2 kHz" and 1500 gives "1500 Hz".
			int ival = (int)(fval + 0.5);
			firheader.fhp = fval;
			int kH = 0;

			if(ival % 1000 == 0)
			{
				ival /= 1000;
				kH = 1;
			}
			string s_num = ival.ToString(System.Globalization.CultureInfo.InvariantCulture);

			if(kH == 1)
			{
				s_num += (" kHz");
			}
			else
			{
				s_num += (" Hz");
			}
			hpf.Text = s_num;
        }

		// set lpfreq controller to float frequency
		private void lpfreq (float fval)
		{
			// Same formatting as hpfreq, but it writes flp and the lpf box.
			int ival = (int)(fval + 0.5);
			firheader.flp = fval;
			int kH = 0;

			if(ival % 1000 == 0)
			{
				ival /= 1000;
				kH = 1;
			}
			string s_num = ival.ToString(System.Globalization.CultureInfo.InvariantCulture);

			if(kH == 1)
			{
				s_num += (" kHz");
			}
			else
			{
				s_num += (" Hz");
			}
			lpf.Text = s_num;
        }
		#endregion

		#region frequency input event handlers

		// hpf down
		private void hpf_ValueDown (object sender, RoutedEventArgs e)
		{
            int ival;
            string txt = hpf.Text;

			if(GetFreqFromString(ref txt, out ival))
			{
				// At a whole kHz value above 1 kHz the step is 1 kHz, otherwise it is 1 Hz. So 5
				// kHz goes to 4000 and shows "4 kHz", while 1000 goes to 999. Lowering the
				// high-pass edge cannot cross the low-pass edge, so there is no cross-check here.
				if(ival % 1000 == 0 && ival > 1000)
				{
					ival -= 1000;
				}
				else
				{
					ival--;
				}
				if(ival < 20)
				{
					ival = 20;
				}
				else if(ival > 20000)
				{
					ival = 20000;
				}
				hpfreq(ival);
				RaiseEvent();
			}
			else
			{
				// Text that cannot be parsed is left as it was and no event is raised.
				hpf.Text = txt;
            }
        }

		// lpf down
		private void lpf_ValueDown (object sender, RoutedEventArgs e)
		{
            int ival;
            string txt = lpf.Text;

			if(GetFreqFromString(ref txt, out ival))
			{
				if(ival % 1000 == 0 && ival > 1000)
				{
					ival -= 1000;
				}
				else
				{
					ival--;
				}
				if(ival < 20)
				{
					ival = 20;
				}
				else if(ival > 20000)
				{
					ival = 20000;
				}
				// Unless the type value is 0, lowering lp is accepted only while it stays above
				// the stored hp; otherwise the text stays unchanged.
				if(firheader.type == 0 || ival > firheader.fhp)
				{
					lpfreq(ival);
					RaiseEvent();
				}
				else
				{
					lpf.Text = txt;
                }
            }
			else
			{
				lpf.Text = txt;
			}
        }

		// hpf up
		private void hpf_ValueUp (object sender, RoutedEventArgs e)
		{
            int ival;
            string txt = hpf.Text;

			if(GetFreqFromString(ref txt, out ival))
			{
				// Uses the same step rule as the down handlers, so 4 kHz goes to 5000 and 999 goes
				// to 1000.
				if(ival % 1000 == 0 && ival > 1000)
				{
					ival += 1000;
				}
				else
				{
					ival++;
				}
				if(ival < 20)
				{
					ival = 20;
				}
				else if(ival > 20000)
				{
					ival = 20000;
				}
				// Unless the type value is 1, raising hp is accepted only while it stays below the
				// stored lp.
				if(firheader.type == 1 || ival < firheader.flp)
				{
					hpfreq(ival);
					RaiseEvent();
				}
				else
				{
					hpf.Text = txt;
                }
            }
			else
			{
				hpf.Text = txt;
			}
        }

		// lpf up
		private void lpf_ValueUp (object sender, RoutedEventArgs e)
		{
            int ival;
            string txt = lpf.Text;

			if(GetFreqFromString(ref txt, out ival))
			{
				// Raising the low-pass edge cannot cross the high-pass edge, so there is only the
				// 20–20000 clamp.
				if(ival % 1000 == 0 && ival > 1000)
				{
					ival += 1000;
				}
				else
				{
					ival++;
				}
				if(ival < 20)
				{
					ival = 20;
				}
				else if(ival > 20000)
				{
					ival = 20000;
				}
				lpfreq(ival);
				RaiseEvent();
			}
			else
			{
				lpf.Text = txt;
            }
        }

		// textbox change for hp
		private void hpf_ValueChanged (object sender, RoutedEventArgs e)
		{
            int ival;
            string txt = hpf.Text;

			if(GetFreqFromString(ref txt, out ival))
            {
				// Typed values outside the range are clamped rather than rejected, so "50 kHz"
				// becomes 20000.
				if(ival < 20)
				{
					ival = 20;
				}
				else if(ival > 20000)
				{
					ival = 20000;
				}
				// Unless the type value is 1, typed input is accepted only if it keeps hp below the
				// stored lp. Otherwise the display is rewritten from the stored value, so the text
				// never shows an unaccepted frequency.
				if(firheader.type == 1 || ival < firheader.flp)
				{
					hpfreq(ival);
					RaiseEvent();
				}
				else
				{
					hpfreq(firheader.fhp);
                }
            }
			else
			{
				// Unparseable text is replaced by the stored fhp formatted again.
				hpfreq(firheader.fhp);
            }
        }

		// textbox change for lp
		private void lpf_ValueChanged (object sender, RoutedEventArgs e)
		{
            int ival;
            string txt = lpf.Text;

			if(GetFreqFromString(ref txt, out ival))
            {
				if(ival < 20)
				{
					ival = 20;
				}
				else if(ival > 20000)
				{
					ival = 20000;
				}
				// Unless the type value is 0, typed input is accepted only if it keeps lp above the
				// stored hp. Otherwise the display reverts to the stored value.
				if(firheader.type == 0 || ival > firheader.fhp)
				{
					lpfreq(ival);
					RaiseEvent();
				}
				else
				{
					lpfreq(firheader.flp);
				}
			}
			else
			{
				// Unparseable text is replaced by the stored flp formatted again.
				lpfreq(firheader.flp);
            }
		}
		#endregion

		#region parameter
		// exported nonevent functions for parameter setting
		public void SetParameter (ref FIRHEADER fh)
		{
			// The previous flag value is restored instead of being set to true, so calls made
			// before Loaded keep events off. The other Set methods follow the same pattern.
			bool was_enabled = enable_events;
			enable_events = false;

			parameter(ref fh);

			enable_events = was_enabled;
		}

		public void SetBypass (bool b)
		{
			bool was_enabled = enable_events;
			enable_events = false;

			firbypass.IsChecked = b;

			enable_events = was_enabled;
		}

		public void SetLpFreq (float fval)
		{
			bool was_enabled = enable_events;
			enable_events = false;

			lpfreq(fval);

			enable_events = was_enabled;
		}

		public void SetHpFreq (float fval)
		{
			bool was_enabled = enable_events;
			enable_events = false;

			hpfreq(fval);

			enable_events = was_enabled;
		}

		private void parameter (ref FIRHEADER fh)
		{
			firheader = fh;
			lpfreq(firheader.flp);
			hpfreq(firheader.fhp);
			type((FIRTYPES)firheader.type);
            // header is a char array; trailing NUL padding is trimmed before it is shown as the
            // info text.
            firinfo.Content = new string(firheader.header).TrimEnd('\0');
        }
		#endregion

		#region event processing
		Window GetTopParent ()
		{
			// Walks up the logical tree from Parent until it reaches an element whose direct base
			// type is Window, that is, an instance of a class derived from Window rather than
			// Window itself.
			System.Windows.DependencyObject win = Parent;
			do
			{
				win = LogicalTreeHelper.GetParent(win);
			} while(win.GetType().BaseType != typeof(Window));

			return win as Window;
		}

        private void generate_Click(object sender, RoutedEventArgs e)
        {
            Custom_Dialogs.GenerateFirDialog dlg = new Custom_Dialogs.GenerateFirDialog();

            // The top window owns the modal dialog, and the dialog gets its resources so it uses
            // the same styles.
            dlg.Owner = GetTopParent();
            dlg.ShowInTaskbar = false;

            // The dialog receives the current header and a reference to this control.
            dlg.SetParameter(ref firheader);
            
            dlg.fircontrol = this;
            dlg.Resources = dlg.Owner.Resources;
            dlg.ShowDialog();
        }

        public void generate_Parameter(ref FIRHEADER fh)
        {
            // Unlike SetParameter, this raises a Parameter event (still subject to enable_events)
            // and leaves the info label unchanged. The switch gives the same visibility result as
            // type().
            firheader = fh;

            switch(firheader.type)
            {
                case (byte)FIRTYPES.LOPASS:
                    hpf.Visibility = Visibility.Hidden;
                    hpflabel.Visibility = Visibility.Hidden;
                    lpf.Visibility = Visibility.Visible;
                    lpflabel.Visibility = Visibility.Visible;
                    break;
                case (byte)FIRTYPES.HIPASS:
                    hpf.Visibility = Visibility.Visible;
                    hpflabel.Visibility = Visibility.Visible;
                    lpf.Visibility = Visibility.Hidden;
                    lpflabel.Visibility = Visibility.Hidden;
                    break;
                case (byte)FIRTYPES.BANDPASS:
                    hpf.Visibility = Visibility.Visible;
                    hpflabel.Visibility = Visibility.Visible;
                    lpf.Visibility = Visibility.Visible;
                    lpflabel.Visibility = Visibility.Visible;
                    break;
                default:
                    hpf.Visibility = Visibility.Hidden;
                    hpflabel.Visibility = Visibility.Hidden;
                    lpf.Visibility = Visibility.Hidden;
                    lpflabel.Visibility = Visibility.Hidden;
                    break;
            }
            hpfreq(firheader.fhp);
            lpfreq(firheader.flp);
            RaiseEvent();
        }

		private void loadfir_Click (object sender, RoutedEventArgs e)
		{
			FirParameterEventArgs ev = new FirParameterEventArgs(LoadFirEvent);

			RaiseEvent(ev);
		}

		private void exportfir_Click (object sender, RoutedEventArgs e)
		{
			FirParameterEventArgs ev = new FirParameterEventArgs(ExportFirEvent);

			RaiseEvent(ev);
		}

		private void clearfir_Click (object sender, RoutedEventArgs e)
		{
			FirParameterEventArgs ev = new FirParameterEventArgs(ClearFirEvent);

			RaiseEvent(ev);
		}

		private void bypass_Checked (object sender, RoutedEventArgs e)
		{
			// The check keeps SetBypass from turning a programmatic IsChecked change into a
			// BypassFir event.
			if(enable_events)
			{
				FirParameterEventArgs ev = new FirParameterEventArgs(BypassFirEvent);
				ev.bypass = true;

				RaiseEvent(ev);
			}
		}

		private void bypass_Unchecked (object sender, RoutedEventArgs e)
		{
			if(enable_events)
			{
				FirParameterEventArgs ev = new FirParameterEventArgs(BypassFirEvent);
				ev.bypass = false;

				RaiseEvent(ev);
			}
		}

		// event declaration
		public event RoutedEventHandler Parameter
		{
			add { AddHandler(ParameterEvent, value); }
			remove { RemoveHandler(ParameterEvent, value); }
		}
		public event RoutedEventHandler ClearFir
		{
			add { AddHandler(ClearFirEvent, value); }
			remove { RemoveHandler(ClearFirEvent, value); }
		}
		public event RoutedEventHandler LoadFir
		{
			add { AddHandler(LoadFirEvent, value); }
			remove { RemoveHandler(LoadFirEvent, value); }
		}
		public event RoutedEventHandler ExportFir
		{
			add { AddHandler(ExportFirEvent, value); }
			remove { RemoveHandler(ExportFirEvent, value); }
		}
		public event RoutedEventHandler BypassFir
		{
			add { AddHandler(BypassFirEvent, value); }
			remove { RemoveHandler(BypassFirEvent, value); }
		}
        public event RoutedEventHandler MuteChanged
        {
            add { AddHandler(MuteChangedEvent, value); }
            remove { RemoveHandler(MuteChangedEvent, value); }
        }
		public event RoutedEventHandler TrimChanged
		{
			add { AddHandler(TrimChangedEvent, value); }
			remove { RemoveHandler(TrimChangedEvent, value); }
		}
        public event RoutedEventHandler CopyFir
        {
            add { AddHandler(CopyFirEvent, value); }
            remove { RemoveHandler(CopyFirEvent, value); }
        }
        public event RoutedEventHandler PasteFir
        {
            add { AddHandler(PasteFirEvent, value); }
            remove { RemoveHandler(PasteFirEvent, value); }
        }

		// if enabled raise event
		private void RaiseEvent ()
		{
			// This parameterless overload is separate from UIElement.RaiseEvent(RoutedEventArgs)
			// and always builds a Parameter event from the current state.
			if(enable_events)
			{
				FirParameterEventArgs ev = new FirParameterEventArgs(ParameterEvent);
				ev.firheader = firheader;
				// IsChecked is a nullable bool, and a null value converts to false.
				ev.mute = Convert.ToBoolean(mutebutton.IsChecked);
				ev.trim = (float)trimfader.Value;

				RaiseEvent(ev);
			}
		}

		// mute and trim control
		public void SetMute (bool b)
		{
			bool was_enabled = enable_events;
			enable_events = false;

			mute(b);

			enable_events = was_enabled;
		}

		void mute (bool m)
		{
			mutebutton.IsChecked = m;
		}

		private void mute_Checked (object sender, RoutedEventArgs e)
		{
			if(enable_events)
			{
				FirParameterEventArgs ev = new FirParameterEventArgs(MuteChangedEvent);
				ev.mute = true;

				RaiseEvent(ev);
			}
		}

		private void mute_Unchecked (object sender, RoutedEventArgs e)
		{
			if(enable_events)
			{
				FirParameterEventArgs ev = new FirParameterEventArgs(MuteChangedEvent);
				ev.mute = false;

				RaiseEvent(ev);
			}
		}

		public void SetTrim (float l)
		{
			bool was_enabled = enable_events;
			enable_events = false;

			trim(l);

			enable_events = was_enabled;
		}

		void trim (float l)
		{
			// Clamps to the range -30 to 6 before setting the slider, so 8 becomes 6.
			if(l > 6f)
			{
				l = 6f;
			}
			else if(l < -30f)
			{
				l = -30f;
			}

			trimfader.Value = l;
		}

		private void trimfader_ValueChanged (object sender, RoutedPropertyChangedEventArgs<double> e)
		{
			Slider sl = sender as Slider;
			// The readout updates even while events are disabled, with one decimal in invariant
			// culture, so -12 shows "-12.0".
			trimdisplay.Content = sl.Value.ToString("F01", System.Globalization.CultureInfo.InvariantCulture);

			if(enable_events)
			{
				FirParameterEventArgs ev = new FirParameterEventArgs(TrimChangedEvent);
				ev.trim = (float)trimfader.Value;
				RaiseEvent(ev);
			}
		}

        // copy & paste enable check & handler
        public void CopyFirFilterCommandCanExecute(object sender, System.Windows.Input.CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyFirFilterCommandExecuted(object sender, System.Windows.Input.ExecutedRoutedEventArgs e)
        {
        }

        public void PasteFirFilterCommandCanExecute(object sender, System.Windows.Input.CanExecuteRoutedEventArgs e)
        {
            // Paste is enabled only while the clipboard holds data in the "FIR" format.
            e.CanExecute = Clipboard.ContainsData("FIR");
        }

        public void PasteFirFilterCommandExecuted(object sender, System.Windows.Input.ExecutedRoutedEventArgs e)
        {
            // Marks the command handled so it stops routing.
            e.Handled = true;
        }

        private void pastefir_Click(object sender, RoutedEventArgs e)
        {
            FirParameterEventArgs ev = new FirParameterEventArgs(PasteFirEvent);

            RaiseEvent(ev);
        }

        private void copyfir_Click(object sender, RoutedEventArgs e)
        {
            FirParameterEventArgs ev = new FirParameterEventArgs(CopyFirEvent);

            RaiseEvent(ev);
        }

        private void level_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Space)
			{
				// Space resets trim to 0 with events off, so the slider's ValueChanged stays
				// silent, and then raises a single TrimChanged explicitly.
				bool was_enabled = enable_events;
				enable_events = false;
				trim(0);
				enable_events = was_enabled;

				if(enable_events)
				{
					FirParameterEventArgs ev = new FirParameterEventArgs(TrimChangedEvent);
					ev.trim = (float)trimfader.Value;
					RaiseEvent(ev);
				}
			}
        }

		private void level_MouseWheel(object sender, MouseWheelEventArgs e)
        {
			if(enable_events)
			{
				// Each wheel notch moves the trim by 1 whatever the size of Delta. Events are off
				// during the change so that only the explicit TrimChanged below is raised. trim()
				// then clamps the result, so wheeling up at 6 stays at 6.
				enable_events = false;
				if(e.Delta > 0)
				{
					trimfader.Value += 1.0;
				}
				else
				{
					trimfader.Value -= 1.0;
				}
				trim((float)trimfader.Value);
				enable_events = true;

				if(enable_events)
				{
					FirParameterEventArgs ev = new FirParameterEventArgs(TrimChangedEvent);
					ev.trim = (float)trimfader.Value;
					RaiseEvent(ev);
				}
			}
        }
		#endregion
	}
}
