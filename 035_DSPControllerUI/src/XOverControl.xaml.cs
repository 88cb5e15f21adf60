/*
 * Edits one crossover channel: low and high pass filter type and frequency, trim, polarity, delay
 * with its unit and bypass, and mute. The values live in the private xover record, which mirrors
 * what is on screen. Public Set* methods load values with enable_events turned off, so setting the
 * controls from code reports nothing back. User edits parse the box text, step and clamp the
 * value, write it through a private helper that updates both xover and the display, then bubble
 * ParameterEvent carrying xover. Mute and the trim fader raise their own events, and copy and
 * paste move the whole record through the clipboard as marshaled bytes under the format name
 * XOVEREX.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for XOverControl.xaml
    /// </summary>
    public partial class XOverControl : UserControl
    {
        /// <summary>
        /// Dependency Property for handling of crossover parameter changing event
        /// </summary>
        public static new RoutedEvent ParameterEvent = EventManager.RegisterRoutedEvent("Parameter", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(XOverControl));

        /// <summary>
        /// event
        /// </summary>
        public new event RoutedEventHandler Parameter
        {
            // Handlers attached here receive XOverParameterEventArgs from RaiseEvent(), which
            // carries the whole xover record, or XOverParameterEventArgs2 from RaiseEvent2(),
            // which carries none.
            add { AddHandler(ParameterEvent, value); }
            remove { RemoveHandler(ParameterEvent, value); }
        }


        /// <summary>
        /// Dependency Property for handling of mute changed event
        /// </summary>
        public static RoutedEvent MuteChangedEvent = EventManager.RegisterRoutedEvent("MuteChanged", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(XOverControl));

        /// <summary>
        /// event
        /// </summary>
        public event RoutedEventHandler MuteChanged
        {
            // Raised by mute_Checked and mute_Unchecked with an XOverParameterEventArgs2 whose
            // mute flag gives the new state; SetMute does not raise it.
            add { AddHandler(MuteChangedEvent, value); }
            remove { RemoveHandler(MuteChangedEvent, value); }
        }

        /// <summary>
        /// Dependency Property for handling of trim changed event
        /// </summary>
        public static RoutedEvent TrimChangedEvent = EventManager.RegisterRoutedEvent("TrimChanged", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(XOverControl));

        /// <summary>
        /// event
        /// </summary>
        public event RoutedEventHandler TrimChanged
        {
            // Raised only by trimfader_ValueChanged, whose args get no field set, so a handler
            // learns that the fader moved but not to what value.
            add { AddHandler(TrimChangedEvent, value); }
            remove { RemoveHandler(TrimChangedEvent, value); }
        }


        /// <summary>
        /// Dependency Property
        /// </summary>
        public static readonly DependencyProperty CaptionProperty =
                DependencyProperty.Register("Caption", typeof(string), typeof(XOverControl), new FrameworkPropertyMetadata(ChangeCaption));

        /// <summary>
        /// Caption
        /// </summary>
        public string Caption
        {
            get { return (string)GetValue(CaptionProperty); }
            set { SetValue(CaptionProperty, value); }
        }
        /// <summary>
        /// change the caption in the object
        /// </summary>
        /// <param name="source"></param>
        /// <param name="e"></param>
        public static void ChangeCaption(DependencyObject source, DependencyPropertyChangedEventArgs e)
        {
            XOverControl control = source as XOverControl;

            control.UpdateCaption(e.NewValue.ToString());
        }

        /// <summary>
        /// change the caption in the object
        /// </summary>
        /// <param name="caption">sets caption</param>
        private void UpdateCaption(string caption)
        {
            // Setting Caption to the value it already holds does not run ChangeCaption again,
            // because WPF calls the changed callback only when the value differs, so this does not
            // recurse.
            Caption = caption;
            channellabel.Content = Caption;
        }

        /// <summary>
        /// Dependency Property
        /// </summary>
        public static readonly DependencyProperty IsNotBypassedProperty =
                DependencyProperty.Register("IsNotBypassed", typeof(bool), typeof(XOverControl), new FrameworkPropertyMetadata());

        /// <summary>
        /// IsNotBypassed
        /// </summary>
        public bool IsNotBypassed
        {
            // bypassdelay() sets this to the opposite of xover.delay.bypass whenever the bypass is
            // written.
            get { return (bool)GetValue(IsNotBypassedProperty); }
            set { SetValue(IsNotBypassedProperty, value); }
        }

        /// <summary>
        /// The constructor for XOverControl
        /// </summary>
        public XOverControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// False from construction until Loaded and during every Set* call. Every path that raises
        /// an event checks it (mute_Checked, mute_Unchecked, trimfader_ValueChanged, RaiseEvent,
        /// RaiseEvent2), so a control changed from code reports nothing while it is false.
        /// </summary>
        private bool enable_events;
        /// <summary>
        /// The channel's current parameter record. Each private helper writes its field here as
        /// well as to the display, RaiseEvent() sends it out, copyxover_Click puts it on the
        /// clipboard, and the Cancelled handlers and failed parses restore the display from it.
        /// </summary>
        DSP.XOVEREXPARAMETER xover;

        /// <summary>
        /// call when the control is loaded
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Events stay off until the control is loaded, so values set before then are not
            // reported.
            enable_events = true;
        }

        /// <summary>
        /// Loads the mute value
        /// </summary>
        /// <param name="b">mute value</param>
        public void SetMute(bool b)
        {
            // Each Set* method brackets its helper this way and leaves enable_events true
            // afterwards, even when it is called before Loaded.
            enable_events = false;
            mute(b);
            enable_events = true;
        }

        private void mute(bool m)
        {
            // Changing IsChecked raises Checked or Unchecked only when the state actually changes,
            // and during SetMute those handlers find enable_events false.
            mutebutton.IsChecked = m;
        }

        private void mute_Checked(object sender, RoutedEventArgs e)
        {
            // Reports a user click on the mute button; the args carry only the mute state, not the
            // xover record.
            if(enable_events == true) {
                XOverParameterEventArgs2 eventArgs = new XOverParameterEventArgs2(MuteChangedEvent);
                eventArgs.mute = true;
                RaiseEvent(eventArgs);
            }
        }

        private void mute_Unchecked(object sender, RoutedEventArgs e)
        {
            if(enable_events == true) {
                XOverParameterEventArgs2 eventArgs = new XOverParameterEventArgs2(MuteChangedEvent);
                eventArgs.mute = false;
                RaiseEvent(eventArgs);
            }
        }

        /// <summary>
        /// Loads the trim value
        /// </summary>
        /// <param name="l">trim value</param>
        public void SetTrim(float l)
        {
            // Goes through trim(), so an out-of-range value is clamped and then stored and shown
            // in its clamped form.
            enable_events = false;
            trim(l);
            enable_events = true;
        }

        private void trim(float l)
        {
            // Clamps to -30..+6 dB before rounding to one decimal, so 7.26 becomes 6 and -12.34
            // becomes -12.3, shown as "-12.3 dB".
            if(l > 6) {
                l = 6;
            } else if(l < -30) {
                l = -30;
            }
            // The rounded value is what goes into xover.trim, so later steps start from exactly
            // what is displayed.
            l = (float)Math.Round(l, 1);
            xover.trim = l;
            // Invariant culture keeps '.' as the decimal mark, which GetGainFromString reads back;
            // that parser also accepts ','.
            string s = l.ToString(CultureInfo.InvariantCulture) + " dB";
            trimvalue.Text = s;
        }

        /// <summary>
        /// load parameter
        /// </summary>
        /// <param name="xover">parameter</param>
        private void parameter(ref DSP.XOVEREXPARAMETER xover)
        {
            // The argument hides the field of the same name, but each helper writes the field.
            // Only the fields listed here are copied into xover, with trim clamped and rounded and
            // delay rounded. delay() labels with the old unit, then unit() stores the loaded unit
            // and relabels, so the final text pairs both loaded values.
            lptype(xover.xover.lopass.type);
            hptype(xover.xover.hipass.type);
            lpfreq(xover.xover.lopass.freq);
            hpfreq(xover.xover.hipass.freq);
            trim(xover.trim);
            pol(xover.inv);
            delay(xover.delay.delayvalue);
            unit(xover.delay.unit);
            bypassdelay(xover.delay.bypass);
        }

        /// <summary>
        /// Loads all crossover parameters
        /// </summary>
        /// <param name="xover">parameter</param>
        public void SetParameter(ref DSP.XOVEREXPARAMETER xover)
        {
            // The ref argument is only read; the caller's record is not changed.
            enable_events = false;
            parameter(ref xover);
            enable_events = true;
        }

        /// <summary>
        /// Loads the low pass filter type
        /// </summary>
        /// <param name="t">filter type</param>
        public void SetLpType(DSP.XOVERTYPE t)
        {
            enable_events = false;
            // lptype() sets lpfilter.SelectedIndex, which runs lpfilter_SelectionChanged when the
            // index differs; that handler writes the same type again, and its RaiseEvent() is
            // silenced by the flag.
            lptype(t);
            enable_events = true;
        }

        /// <summary>
        /// Loads the high pass filter type
        /// </summary>
        /// <param name="t">filter type</param>
        public void SetHpType(DSP.XOVERTYPE t)
        {
            enable_events = false;
            hptype(t);
            enable_events = true;
        }

        /// <summary>
        /// Loads the low pass frequency
        /// </summary>
        /// <param name="fval">frequency</param>
        public void SetLpFreq(float fval)
        {
            enable_events = false;
            // lpfreq() shows a rounded value but stores fval as given, so 999.7 displays as "1
            // kHz" while xover keeps 999.7.
            lpfreq(fval);
            enable_events = true;
        }

        /// <summary>
        /// Loads the high pass frequency
        /// </summary>
        /// <param name="fval">frequency</param>
        public void SetHpFreq(float fval)
        {
            enable_events = false;
            hpfreq(fval);
            enable_events = true;
        }

        /// <summary>
        /// Loads the polarity
        /// </summary>
        /// <param name="ival">polarity</param>
        public void SetPol(int ival)
        {
            enable_events = false;
            pol(ival);
            enable_events = true;
        }

        /// <summary>
        /// update
        /// </summary>
        /// <param name="fval">delay time</param>
        public void SetDelay(float fval)
        {
            enable_events = false;
            delay(fval);
            enable_events = true;
        }

        /// <summary>
        /// update
        /// </summary>
        /// <param name="u">delay unit</param>
        public void SetDelayUnit(DSP.DELAYUNIT u)
        {
            enable_events = false;
            // Only the unit and its label change while the stored number stays, so 2.5 with unit
            // MS switched to FEET reads "2.5 feet".
            unit(u);
            enable_events = true;
        }

        /// <summary>
        /// update
        /// </summary>
        /// <param name="b">delay bypass</param>
        public void SetDelayBypass(bool b)
        {
            enable_events = false;
            // Setting the bypass checkbox runs delaybypass_Checked or delaybypass_Unchecked, whose
            // RaiseEvent() is silenced here.
            bypassdelay(b);
            enable_events = true;
        }


        /// <summary>
        /// Passed as the third argument of both DSP.Delay conversions in the delay step and
        /// typed-value handlers; it is fixed at 20 in this class.
        /// </summary>
        private float delaytemp = 20.0F;
        /// <summary>
        /// Upper clamp for the delay, in the units DSP.Delay.DelayInMS returns; the lower clamp is
        /// 0.
        /// </summary>
        private float Max = 20.0F;

        private void trimvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            float fval;

            string s = trimvalue.Text;
            // If the text does not parse, it is written back as read, so the box keeps its content
            // and nothing is raised.
            if(GetGainFromString(ref s, out fval) == true) {
                // Steps 0.1 dB in the shown value: "-3 dB" parses to -3, becomes -3.1 and is shown
                // as "-3.1 dB"; at -30 the step is clamped back to -30.
                fval -= 0.1F;
                if(fval < -30) {
                    fval = -30;
                } else if(fval > 6.0F) {
                    fval = 6.0F;
                }
                trim(fval);
                RaiseEvent();
            } else {
                trimvalue.Text = s;
            }
        }

        private void trimvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            float fval;

            string s = trimvalue.Text;
            if(GetGainFromString(ref s, out fval) == true) {
                // At "6 dB" the step gives 6.1, which the clamp returns to 6, yet the event is
                // still raised.
                fval += 0.1F;
                if(fval < -30) {
                    fval = -30;
                } else if(fval > 6.0F) {
                    fval = 6.0F;
                }
                trim(fval);
                RaiseEvent();
            } else {
                trimvalue.Text = s;
            }
        }

        private void trimvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            float fval;

            string s = trimvalue.Text;
            // Typed text is clamped to -30..+6 before trim() rounds it, so typing "10" commits and
            // reports 6 dB.
            if(GetGainFromString(ref s, out fval) == true) {
                if(fval < -30) {
                    fval = -30;
                } else if(fval > 6.0F) {
                    fval = 6.0F;
                }
                trim(fval);
                RaiseEvent();
            } else {
                // Unparsable text is replaced by the last stored trim, and no event is raised.
                trim(xover.trim);
            }
        }

        private void trimvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            // Discards the typed text by redrawing the stored trim; no event is raised.
            trim(xover.trim);
        }

        private void hpfreqvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            int ival;

            string s = hpfreqvalue.Text;
            // GetFreqFromString already applies a "k" suffix, so "2 kHz" arrives here as 2000.
            if(GetFreqFromString(ref s, out ival) == true) {
                // Whole-kilohertz values above 1000 step by 1000, all others by 1: 3000 goes to
                // 2000 and 2000 to 1000, but 1000 goes to 999 and 1500 to 1499.
                if((ival % 1000) == 0 && ((ival) > 1000)) {
                    ival -= 1000;
                } else {
                    ival -= 1;
                }
                // Both filters share the range 20 Hz to 20 kHz.
                if(ival < 20) {
                    ival = 20;
                } else if(ival > 20000) {
                    ival = 20000;
                }
                hpfreq(ival);
                RaiseEvent();
            } else {
                hpfreqvalue.Text = s;
            }
        }

        private void hpfreqvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            int ival;

            string s = hpfreqvalue.Text;
            if(GetFreqFromString(ref s, out ival) == true) {
                // Up from 2000 gives 3000; 1000 is not above 1000 and goes to 1001; 20000 goes to
                // 21000 before the clamp pulls it back to 20000.
                if((ival % 1000) == 0 && ((ival) > 1000)) {
                    ival += 1000;
                } else {
                    ival += 1;
                }
                if(ival < 20) {
                    ival = 20;
                } else if(ival > 20000) {
                    ival = 20000;
                }
                hpfreq(ival);
                RaiseEvent();
            } else {
                hpfreqvalue.Text = s;
            }
        }

        private void hpfreqvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            int ival;

            string s = hpfreqvalue.Text;
            if(GetFreqFromString(ref s, out ival) == true) {
                if(ival < 20) {
                    ival = 20;
                } else if(ival > 20000) {
                    ival = 20000;
                }
                hpfreq(ival);
                RaiseEvent();
            } else {
                // Unparsable text is replaced by the stored high-pass frequency truncated to int,
                // and nothing is raised.
                hpfreq((int)xover.xover.hipass.freq);
            }
        }

        private void hpfreqvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            hpfreq((int)xover.xover.hipass.freq);
        }

        private void hpfreq(float fval)
        {
            // val is fval rounded half up to whole hertz and is used only for display; the field
            // keeps fval unchanged.
            int val = (int)(fval + 0.5F);
            xover.xover.hipass.freq = fval;
            int unit = 0;
            // Exact multiples of 1000 are shown in kHz, so 2000 shows "2 kHz" while 2500 shows
            // "2500 Hz"; a value of 0 also takes this branch and shows "0 kHz".
            if((val % 1000) == 0) {
                val /= 1000;
                unit = 1;
            }
            string s = val.ToString(CultureInfo.InvariantCulture);
            if(unit == 1) {
                s += " kHz";
            } else {
                s += " Hz";
            }
            hpfreqvalue.Text = s;
        }

        /// <summary>
        /// The low-pass handlers use the same stepping, 20..20000 clamping and fallbacks as the
        /// high-pass ones, applied to lpfreqvalue and xover.xover.lopass.
        /// </summary>
        private void lpfreqvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            int ival;

            string s = lpfreqvalue.Text;
            if(GetFreqFromString(ref s, out ival) == true) {
                if((ival % 1000) == 0 && ((ival) > 1000)) {
                    ival -= 1000;
                } else {
                    ival -= 1;
                }
                if(ival < 20) {
                    ival = 20;
                } else if(ival > 20000) {
                    ival = 20000;
                }
                lpfreq(ival);
                RaiseEvent();
            } else {
                lpfreqvalue.Text = s;
            }
        }

        private void lpfreqvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            int ival;

            string s = lpfreqvalue.Text;
            if(GetFreqFromString(ref s, out ival) == true) {
                if((ival % 1000) == 0 && ((ival) > 1000)) {
                    ival += 1000;
                } else {
                    ival += 1;
                }
                if(ival < 20) {
                    ival = 20;
                } else if(ival > 20000) {
                    ival = 20000;
                }
                lpfreq(ival);
                RaiseEvent();
            } else {
                lpfreqvalue.Text = s;
            }
        }

        private void lpfreqvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            int ival;

            string s = lpfreqvalue.Text;
            if(GetFreqFromString(ref s, out ival) == true) {
                if(ival < 20) {
                    ival = 20;
                } else if(ival > 20000) {
                    ival = 20000;
                }
                lpfreq(ival);
                RaiseEvent();
            } else {
                lpfreq((int)xover.xover.lopass.freq);
            }
        }

        private void lpfreqvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            lpfreq((int)xover.xover.lopass.freq);
        }

        /// <summary>
        /// Formats the same way as hpfreq(), but stores into the low-pass field.
        /// </summary>
        private void lpfreq(float fval)
        {
            int val = (int)(fval + 0.5F);
            xover.xover.lopass.freq = fval;
            int unit = 0;
            if((val % 1000) == 0) {
                val /= 1000;
                unit = 1;
            }
            string s = val.ToString(CultureInfo.InvariantCulture);
            if(unit == 1) {
                s += " kHz";
            } else {
                s += " Hz";
            }
            lpfreqvalue.Text = s;
        }

        private void delayvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            float fval;

            string s = delayvalue.Text;
            // Passing xover.delay.unit by ref lets a unit word typed in the box, such as "ms" or
            // "feet", switch the stored unit before the value is converted; text with no
            // recognised unit word leaves the unit as it was.
            if(GetDelayFromString(ref s, out fval, ref xover.delay.unit) == true) {
                // The 0.1 step is in the displayed unit. The result is converted with DelayInMS,
                // clamped to 0..Max and converted back with DelayInUnit after dividing by 1000, so
                // stepping past either end lands on the limit expressed in the current unit.
                fval -= 0.1F;
                float ffval = DSP.Delay.DelayInMS(fval, xover.delay.unit, delaytemp);
                if(ffval < 0) {
                    ffval = 0;
                } else if(ffval > Max) {
                    ffval = Max;
                }
                // delay() then rounds the converted value to one decimal for both storage and
                // display.
                delay(DSP.Delay.DelayInUnit((ffval / 1000.0F), xover.delay.unit, delaytemp));
                RaiseEvent();
            } else {
                delayvalue.Text = s;
            }
        }

        private void delayvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            float fval;

            string s = delayvalue.Text;
            if(GetDelayFromString(ref s, out fval, ref xover.delay.unit) == true) {
                fval += 0.1F;
                float ffval = DSP.Delay.DelayInMS(fval, xover.delay.unit, delaytemp);
                if(ffval < 0) {
                    ffval = 0;
                } else if(ffval > Max) {
                    ffval = Max;
                }
                delay(DSP.Delay.DelayInUnit((ffval / 1000.0F), xover.delay.unit, delaytemp));
                RaiseEvent();
            } else {
                delayvalue.Text = s;
            }
        }

        private void delayvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            float fval;

            string s = delayvalue.Text;
            if(GetDelayFromString(ref s, out fval, ref xover.delay.unit) == true) {
                // A typed value takes the same conversion and clamp as a step, so an oversized
                // entry in any unit is cut to Max before it is stored.
                float ffval = DSP.Delay.DelayInMS(fval, xover.delay.unit, delaytemp);
                if(ffval < 0) {
                    ffval = 0;
                } else if(ffval > Max) {
                    ffval = Max;
                }
                delay(DSP.Delay.DelayInUnit((ffval / 1000.0F), xover.delay.unit, delaytemp));
                RaiseEvent();
            } else {
                // Unparsable text reverts to the stored delay and its unit label, and no event is
                // raised.
                delay(xover.delay.delayvalue);
            }
        }

        private void delayvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            delay(xover.delay.delayvalue);
        }

        private void delay(float fval)
        {
            // Rounding here keeps the stored delay equal to the number in the text, so the step
            // handlers read back exactly what xover holds.
            xover.delay.delayvalue = (float)Math.Round(fval, 1);
            string s =
                xover.delay.delayvalue.ToString(CultureInfo.InvariantCulture) + " " + GetDelayUnit(ref xover.delay.unit);
            delayvalue.Text = s;
        }

        private void unit(DSP.DELAYUNIT unit)
        {
            xover.delay.unit = unit;
            // GetDelayUnit returns an empty string for any unit outside its switch, which leaves
            // the number followed by a lone space.
            string s =
                xover.delay.delayvalue.ToString(CultureInfo.InvariantCulture) + " " + GetDelayUnit(ref xover.delay.unit);
            delayvalue.Text = s;
        }

        private void delaybypass_Checked(object sender, RoutedEventArgs e)
        {
            // These handlers go through bypassdelay(), so xover, the checkbox and IsNotBypassed
            // change even while enable_events is false; only the report is suppressed.
            bypassdelay(true);
            RaiseEvent();
        }

        private void delaybypass_Unchecked(object sender, RoutedEventArgs e)
        {
            bypassdelay(false);
            RaiseEvent();
        }

        private void hpfilter_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The index is cast straight to DSP.XOVERTYPE, so the combo's item order must follow
            // that enum's numbering; with nothing selected the index is -1.
            hptype((DSP.XOVERTYPE)hpfilter.SelectedIndex);
            RaiseEvent();
        }

        private void lpfilter_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            lptype((DSP.XOVERTYPE)lpfilter.SelectedIndex);
            RaiseEvent();
        }

        private void pol(int ival)
        {
            // Polarity is stored as the raw combo index, so item order defines the values sent in
            // xover.inv.
            xover.inv = ival;
            polarity.SelectedIndex = ival;
        }

        private void polarity_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            pol(polarity.SelectedIndex);
            RaiseEvent();
        }

        private void lptype(DSP.XOVERTYPE ival)
        {
            xover.xover.lopass.type = ival;
            lpfilter.SelectedIndex = (int)ival;
        }

        private void hptype(DSP.XOVERTYPE ival)
        {
            xover.xover.hipass.type = ival;
            hpfilter.SelectedIndex = (int)ival;
        }


        private void bypassdelay(bool ival)
        {
            xover.delay.bypass = ival;
            xoverdelaybypass.IsChecked = ival;
            // Keeps the record, the checkbox and IsNotBypassed in step, with IsNotBypassed always
            // the opposite of the bypass flag.
            IsNotBypassed = !ival;
        }

        /// <summary>
        /// update the parameter for the trim fader
        /// </summary>
        /// <param name="sender">the trim fader</param>
        /// <param name="e">event</param>
        private void trimfader_ValueChanged(object sender, RoutedPropertyChangedEventArgs<double> e)
        {
            if(enable_events == true) {
                XOverParameterEventArgs2 eventArgs = new XOverParameterEventArgs2(TrimChangedEvent);
                RaiseEvent(eventArgs);
            }
        }


        private void RaiseEvent()
        {
            if(enable_events == true) {
                XOverParameterEventArgs eventArgs = new XOverParameterEventArgs(ParameterEvent);
                // Handlers get the record with every field as last written by a helper, including
                // the delay unit possibly switched by a typed unit word.
                eventArgs.xover = xover;
                RaiseEvent(eventArgs);
            }
        }

        private void RaiseEvent2()
        {
            if(enable_events == true) {
                // Raises ParameterEvent with XOverParameterEventArgs2 and no parameter data,
                // unlike RaiseEvent().
                XOverParameterEventArgs2 eventArgs = new XOverParameterEventArgs2(ParameterEvent);
                RaiseEvent(eventArgs);
            }
        }

        void GetDelayUnit(ref string s, ref DSP.DELAYUNIT unit)
        {
            // Maps unit letters gathered by GetDelayFromString, ignoring case: a bare "m" or a
            // word starting "mt" or "me" gives MTR, "ms" gives MS, and "samples", "feet", "inch",
            // "cm" and "us" map back to their units. "s", which is the SEC label, matches no
            // branch, so the unit passed in is kept; empty or unknown text also keeps it.
            if(string.Compare(s, "m", true) == 0) {
                unit = DSP.DELAYUNIT.MTR;
            } else if(s.StartsWith("ms", StringComparison.CurrentCultureIgnoreCase)) {
                unit = DSP.DELAYUNIT.MS;
            } else if(s.StartsWith("sa", StringComparison.CurrentCultureIgnoreCase)) {
                unit = DSP.DELAYUNIT.SMP;
            } else if(s.StartsWith("f", StringComparison.CurrentCultureIgnoreCase)) {
                unit = DSP.DELAYUNIT.FEET;
            } else if(s.StartsWith("i", StringComparison.CurrentCultureIgnoreCase)) {
                unit = DSP.DELAYUNIT.INCH;
            } else if(s.StartsWith("mt", StringComparison.CurrentCultureIgnoreCase)) {
                unit = DSP.DELAYUNIT.MTR;
            } else if(s.StartsWith("me", StringComparison.CurrentCultureIgnoreCase)) {
                unit = DSP.DELAYUNIT.MTR;
            } else if(s.StartsWith("c", StringComparison.CurrentCultureIgnoreCase)) {
                unit = DSP.DELAYUNIT.CM;
            } else if(s.StartsWith("u", StringComparison.CurrentCultureIgnoreCase)) {
                unit = DSP.DELAYUNIT.US;
            } else if(s.StartsWith("se", StringComparison.CurrentCultureIgnoreCase)) {
                unit = DSP.DELAYUNIT.SEC;
            }
        }

        private string GetDelayUnit(ref DSP.DELAYUNIT unit)
        {
            string s;

            // Produces the labels shown after the delay number, which the step handlers feed back
            // through the parser above.
            switch(unit) {
                default:
                    s = "";
                    break;
                case DSP.DELAYUNIT.MS:
                    s = "ms";
                    break;
                case DSP.DELAYUNIT.SMP:
                    s = "samples";
                    break;
                case DSP.DELAYUNIT.FEET:
                    s = "feet";
                    break;
                case DSP.DELAYUNIT.INCH:
                    s = "inch";
                    break;
                case DSP.DELAYUNIT.MTR:
                    s = "mtr";
                    break;
                case DSP.DELAYUNIT.CM:
                    s = "cm";
                    break;
                case DSP.DELAYUNIT.US:
                    s = "us";
                    break;
                case DSP.DELAYUNIT.SEC:
                    s = "s";
                    break;
            }

            return s;
        }

        private bool GetDelayFromString(ref string s, out float fval, ref DSP.DELAYUNIT unit)
        {
            // Scans left to right: digits build the number, the first '.' or ',' becomes the
            // decimal point, letters anywhere are gathered into the unit word, and spaces are
            // skipped. Any other character, such as a second point or a minus sign, ends the scan,
            // so "12,5 ms" gives 12.5 and "ms", while "-5 ms" gives no digits.
            int pointSeen = 0;
            string ss = "";
            string u = "";

            foreach(char c in s) {
                if(c >= '0' && c <= '9') {
                    ss += c;
                    continue;
                } else if(c == '.' || c == ',') {
                    if(pointSeen == 0) {
                        if(c == ',') {
                            ss += '.';
                        } else {
                            ss += c;
                        }
                        pointSeen = 1;
                        continue;
                    }
                }
                if((c >= 'a' && c <= 'z') || (c >= 'A' && c <= 'Z')) {
                    u += c;
                } else if(c != ' ') {
                    break;
                }
            }
            // TryParse of an empty string fails, so text with no leading digits returns false with
            // fval 0 and the unit untouched.
            if(float.TryParse(ss, NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent, CultureInfo.InvariantCulture,
                        out fval) == true) {
                GetDelayUnit(ref u, ref unit);
                return true;
            }
            return false;
        }

        private bool GetFreqFromString(ref string s, out int ival)
        {
            // Collects digits, '.' and ',' (turned into '.') while skipping spaces. A 'k' or 'K'
            // ends the scan and scales the value by 1000, and any other character just ends it, so
            // "1,5 kHz" gives 1500 and "250 Hz" gives 250.
            int kilo = 0;
            float fval;
            string ss = "";
            ival = 0;
            foreach(char c in s) {
                if((c >= '0' && c <= '9') || c == '.' || c == ',') {
                    if(c == ',') {
                        ss += '.';
                    } else {
                        ss += c;
                    }
                } else if(c == 'k' || c == 'K') {
                    kilo = 1;
                    break;
                } else if(c != ' ') {
                    break;
                }
            }
            fval = 0;
            if(float.TryParse(ss, NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent, CultureInfo.InvariantCulture,
                          out fval) == true) {
                if(kilo == 1) {
                    fval *= 1000;
                }
                // Rounds half up to whole hertz, so "99.6 Hz" gives 100.
                ival = (int)(fval + 0.5F);
                return true;
            }
            return false;
        }

        private bool GetGainFromString(ref string s, out float fval)
        {
            fval = 0;
            string ss = "";
            foreach(char c in s) {
                // Takes the leading run of digits, '.', ',' and '-' and stops at the first other
                // character, including a space, so "-12.5 dB" yields "-12.5" and "dB 3" yields an
                // empty string that fails to parse.
                if((c < '0' || c > '9') && (c != '.' && c != ',' && c != '-')) {
                    break;
                }
                if(c == ',') {
                    ss += '.';
                } else {
                    ss += c;
                }
            }
            // The sign may only lead, so text such as "3-1" fails to parse and the caller falls
            // back.
            if(float.TryParse(ss, NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent, CultureInfo.InvariantCulture,
                          out fval) == true) {
                return true;
            }
            return false;
        }

        public DEVICE globaldevicedata;

        /// <summary>
        /// Its Executed handler only writes a trace line to the console; the copying itself is done
        /// by copyxover_Click.
        /// </summary>
        public static RoutedCommand CopyXOverFilterCommand = new RoutedCommand("CopyXOverFilterCommand", typeof(EQControl));
        public void CopyXOverFilterCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyXOverFilterCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            Console.WriteLine("CopyXOverFilterCommandExecuted");
        }

        public static RoutedCommand PasteXOverFilterCommand = new RoutedCommand("PasteXOverFilterCommand", typeof(EQControl));
        public void PasteXOverFilterCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Paste is enabled only while the clipboard holds data under the XOVEREX format, the
            // one copyxover_Click writes.
            if(System.Windows.Clipboard.ContainsData("XOVEREX") == true) {
                e.CanExecute = true;
            } else {
                e.CanExecute = false;
            }
        }

        public void PasteXOverFilterCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            // Only marks the command handled; pastexover_Click applies the pasted values.
            e.Handled = true;
        }

        private void pastexover_Click(object sender, RoutedEventArgs e)
        {
            // If the clipboard has no XOVEREX data, or the data is not a MemoryStream, nothing
            // happens.
            MemoryStream memstm = System.Windows.Clipboard.GetData("XOVEREX") as MemoryStream;
            if(memstm == null) {
                return;
            }
            DSP.XOVEREXPARAMETER xov = new DSP.XOVEREXPARAMETER();
            // The byte count is the marshaled size of the record, the same size copyxover_Click
            // writes. The bytes pass through an unmanaged buffer because PtrToStructure reads from
            // a pointer, and that buffer is freed right after.
            int size = Marshal.SizeOf(xov);

            byte[] prm = new byte[size];
            memstm.Read(prm, 0, size);
            IntPtr p = Marshal.AllocHGlobal(size);
            Marshal.Copy(prm, 0, p, size);
            xov = (DSP.XOVEREXPARAMETER)Marshal.PtrToStructure(p, typeof(DSP.XOVEREXPARAMETER));
            Marshal.FreeHGlobal(p);
            // Loads the pasted values through SetParameter(), with enable_events turned off, so the
            // single RaiseEvent below reports the whole pasted set once.
            SetParameter(ref xov);
            RaiseEvent();
        }

        private void copyxover_Click(object sender, RoutedEventArgs e)
        {
            DSP.XOVEREXPARAMETER xov = new DSP.XOVEREXPARAMETER();
            xov = xover;
            // Builds a marshaled byte image of the current record, Marshal.SizeOf bytes long,
            // which is the length pastexover_Click reads back.
            int size = Marshal.SizeOf(xov);
            byte[] prm = new byte[size];

            MemoryStream memstm = new MemoryStream(size);

            IntPtr p = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(xov, p, true);

            Marshal.Copy(p, prm, 0, size);
            memstm.Write(prm, 0, size);
            // pastexover_Click reads this back as a MemoryStream under the same format name.
            System.Windows.Clipboard.SetData("XOVEREX", memstm);
            Marshal.FreeHGlobal(p);
        }
    }
}
