/*
 * Code-behind for a WPF limiter panel. It keeps a working copy of a dynamics parameter block and
 * shows the limiter's threshold, attack, release and bypass. It also lets the user pick an
 * amplifier whose gain shifts how the threshold is displayed. The stored limiter threshold is an
 * absolute dBu level. The panel shows it both as that level minus the amplifier gain and as a peak
 * voltage, and edits in either view are converted back before tresh stores them. Public Set
 * methods and SetParameter load values with enable_events cleared, so only user edits raise the
 * bubbling ParameterEvent, while accepted amplifier choices raise AmplifierEvent.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Input;
using System.Globalization;

namespace DSPControllerUI
{
    public partial class DynamicControl
    {
        #region constants
        /// <summary>
        /// Range in dBu for the displayed threshold, which is the stored threshold minus the
        /// amplifier gain; the dBu step and typed-entry handlers clamp to it, and tresh paints the
        /// value red outside it.
        /// </summary>
        const Int32 LIMITERMAX = 21;
        const Int32 LIMITERMIN = -19;
        /// <summary>
        /// Range in peak volts for the voltage view of the threshold; the voltage handlers clamp
        /// stepped or typed values to 5..500 Vpk before converting them back to dBu.
        /// </summary>
        const Int32 LIMITERMAX_IN_V = 500;
        const Int32 LIMITERMIN_IN_V = 5;
        #endregion constants

        #region members

        /// <summary>
        /// Working copy of the parameter block; the limiter fields are edited here, and this block
        /// is what ParameterEvent carries and what the copy and paste handlers marshal.
        /// </summary>
        DSP.MDYNAMICS dynamics;
        DEVICE.BRAND brand;
        /// <summary>
        /// Set by the first SetBrand call; later calls return at once, so the amplifier list is
        /// built only once per control.
        /// </summary>
        bool initialzed;
        /// <summary>
        /// Last amplifier label accepted by SetAmplifier; Return or Tab with non-numeric text, and
        /// Escape in an editable box, restore the combo box to it.
        /// </summary>
        private string comboboxlabel = "";

        /// <summary>
        /// Displayed threshold: the stored limiter threshold minus gain, rounded to one decimal by
        /// tresh, which rewrites it on every threshold or gain change.
        /// </summary>
        public Single threshold;
        /// <summary>
        /// Amplifier gain in dB; AmplifierChanged sets it from the table or a custom entry, and
        /// AmpGain sets it for setAmplifierGain.
        /// </summary>
        public Single gain;

        /// <summary>
        /// Local view of the limiter type values; type casts DSP.LIMITERTYPE to it, so its numeric
        /// order must match that type and the items of the limiter type combo box.
        /// </summary>
        private enum LIMTYPE : int
        { USER = 0, HI = 1, MID = 2, LO = 3, SUB = 4 };

        /// <summary>
        /// One amplifier table entry: gain in dB, the text shown in the combo box and matched by
        /// AmplifierChanged, and the brand it belongs to.
        /// </summary>
        private struct SET
        {
            public int gain;
            public String label;
            public DEVICE.BRAND brandflag;
        }

        /// <summary>
        /// Table shared by all instances and filled once by the static constructor; its order
        /// decides which entry AmplifierChanged finds first and the index it returns.
        /// </summary>
        static List<SET> l = new List<SET>();

        /// <summary>
        /// Builds the table by reusing one struct variable; because SET is a struct, each Add
        /// stores a copy, so changing s afterwards leaves added entries untouched. Some labels end
        /// with a space, and because matching in AmplifierChanged is exact, that space is part of
        /// the label a caller must pass.
        /// </summary>
        static DynamicControl()
        {
            SET s = new SET();
            s.gain = 39;
            // Index 0 is the plain "User" entry with the 39 dB gain; custom gains use the "User (N
            // dB)" form that AmplifierChanged parses separately.
            s.label = "User";
            s.brandflag = DEVICE.BRAND.NEUTRAL;
            l.Add(s);
            s.gain = 39;
            s.label = "Default (39 dB)";
            s.brandflag = DEVICE.BRAND.NEUTRAL;
            l.Add(s);
            s.gain = 34;
            s.label = "S900";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 35;
            s.label = "S1200";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 32;
            s.label = "CL800";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 32;
            s.label = "CL1200 ";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 32;
            s.label = "CL1600 ";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 32;
            s.label = "CL2000 ";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 32;
            s.label = "LX1600 ";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 32;
            s.label = "LX2200 ";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 32;
            s.label = "LX3000 ";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 35;
            s.label = "L1000 (0dBu)";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 29;
            s.label = "L1000 (+6dBu)";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 26;
            s.label = "L1000 (26dB)";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 37;
            s.label = "L1600 (0dBu)";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 31;
            s.label = "L1600 (+6dBu)";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 26;
            s.label = "L1600 (26dB)";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 39;
            s.label = "L2400 (0dBu)";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 33;
            s.label = "L2400 (+6dBu)";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 26;
            s.label = "L2400 (26dB)";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 39;
            s.label = "H 2500 (0dBu)";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 32;
            s.label = "H 2500 (32dB)";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 35;
            s.label = "H 2500 (35dB)";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 42;
            s.label = "H 5000 (0dBu)";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 32;
            s.label = "H 5000 (32dB)";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 35;
            s.label = "H 5000 (35dB)";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 32;
            s.label = "SL900";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 32;
            s.label = "SL1200 ";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 32;
            s.label = "SL1800 ";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 32;
            s.label = "SL2400 ";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 32;
            s.label = "DSA8204";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 32;
            s.label = "DSA8206";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 32;
            s.label = "DSA8209";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 32;
            s.label = "DSA8212";
            s.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(s);
            s.gain = 34;
            s.label = "Q44";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 35;
            s.label = "Q66";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 32;
            s.label = "CP1200";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 32;
            s.label = "CP1800";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 32;
            s.label = "CP2200";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 32;
            s.label = "CP3000S";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 32;
            s.label = "CP4000S";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 35;
            s.label = "P1200 (0dBu)";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 29;
            s.label = "P1200 (+6dBu)";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 26;
            s.label = "P1200 (26dB)";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 37;
            s.label = "P2000 (0dBu)";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 31;
            s.label = "P2000 (+6dBu)";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 26;
            s.label = "P2000 (26dB)";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 39;
            s.label = "P3000 (0dBu)";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 33;
            s.label = "P3000 (+6dBu)";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 26;
            s.label = "P3000 (26dB)";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 39;
            s.label = "TG5 (0dBu)";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 32;
            s.label = "TG5 (32dB)";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 35;
            s.label = "TG5 (35dB)";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 42;
            s.label = "TG7 (0dBu)";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 32;
            s.label = "TG7 (32dB)";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 35;
            s.label = "TG7 (35dB)";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 32;
            s.label = "Q44 MKII";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 32;
            s.label = "Q66 MKII";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 32;
            s.label = "Q99";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 32;
            s.label = "Q1212";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 32;
            s.label = "CPS2.4";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 32;
            s.label = "CPS2.6";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 32;
            s.label = "CPS2.9";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
            s.gain = 32;
            s.label = "CPS2.12";
            s.brandflag = DEVICE.BRAND.EV;
            l.Add(s);
        }

        /// <summary>
        /// Gate for RaiseEvent, AmplifierEvent and limtype_SelectionChanged. It starts false; the
        /// Loaded handler sets it, and each public Set method clears it and sets it back to true on
        /// exit, whatever its value was before.
        /// </summary>
        bool enable_events;

        /// <summary>
        /// Bubbling event raised by AmplifierChanged with the accepted label whenever a table or
        /// custom amplifier is applied while events are enabled.
        /// </summary>
        public static RoutedEvent AmplifierEvent = EventManager.RegisterRoutedEvent("Amplifier", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(DynamicControl));
        /// <summary>
        /// Bubbling event raised by RaiseEvent with the current parameter block after a user edit.
        /// </summary>
        public static RoutedEvent ParameterEvent = EventManager.RegisterRoutedEvent("Parameter", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(DynamicControl));
        #endregion

        #region helpers
        /// <summary>
        /// Parses the leading number of a display text such as "9.0 dBu" or "123 Vpk". Characters
        /// are taken up to the first one that is not a digit, dot, comma or minus; commas become
        /// dots, and the result is parsed with the invariant culture. Example: "-1,5 dBu" gives
        /// "-1.5" and -1.5. Text with no leading number, such as " dBu", leaves an empty string, so
        /// TryParse fails and fval is 0. The ref string is only read.
        /// </summary>
        Boolean GetGainFromString(ref String s, out Single fval)
        {
            fval = 0.0f;
            String sval = "";
            foreach (char ch in s)
            {
                // Stops at the first space or unit character, so trailing units never reach the
                // parser.
                if (((ch < '0') || (ch > '9')) && (ch != '.') && (ch != ',') && (ch != '-'))
                    break;
                if (ch == ',')
                    sval += '.';
                else
                    sval += ch;
            }

            return (Single.TryParse(sval, System.Globalization.NumberStyles.Float | System.Globalization.NumberStyles.AllowThousands, CultureInfo.InvariantCulture.NumberFormat, out fval));
        }

        /// <summary>
        /// Unlike GetGainFromString, '-' is not accepted, so negative times do not parse. A comma
        /// becomes a dot, as in GetGainFromString.
        /// </summary>
        Boolean GetTimeFromString(ref String s, out Single fval)
        {
            fval = 0.0f;
            String sval = "";
            foreach (char ch in s)
            {
                // Example: "150 ms" yields 150, while "-5 ms" stops at the first character and
                // fails to parse.
                if (((ch < '0') || (ch > '9')) && (ch != '.') && (ch != ','))
                    break;
                if (ch == ',')
                    sval += '.';
                else
                    sval += ch;
            }

            return (Single.TryParse(sval, System.Globalization.NumberStyles.Float | System.Globalization.NumberStyles.AllowThousands, CultureInfo.InvariantCulture.NumberFormat, out fval));
        }
        #endregion helpers

        #region constructor
        public DynamicControl()
        {
            InitializeComponent();
        }
        /*! \brief Dynamic control loaded */
        void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Turns events on once the control has loaded; before that, nothing is raised unless a
            // Set method has already run and left the flag true.
            enable_events = true;
        }
        #endregion


        // Provide CLR accessors for the event
        public event RoutedEventHandler Amplifier
        {
            add { AddHandler(AmplifierEvent, value); }
            remove { RemoveHandler(AmplifierEvent, value); }
        }

        public event RoutedEventHandler Parameter
        {
            add { AddHandler(ParameterEvent, value); }
            remove { RemoveHandler(ParameterEvent, value); }
        }

        #region caption
        /// <summary>
        /// Registering ChangeCaption means every Caption change, whether from code or from a
        /// binding, is copied to the channel label.
        /// </summary>
        public static readonly DependencyProperty CaptionProperty = DependencyProperty.Register("Caption", typeof(string), typeof(DynamicControl), new FrameworkPropertyMetadata(new PropertyChangedCallback(ChangeCaption)));

        public string Caption
        {
            get
            {
                return (string)GetValue(CaptionProperty);
            }
            set
            {
                SetValue(CaptionProperty, value);
            }
        }

        /// <summary>
        /// Static callback for the Caption property; it forwards the new value to the instance
        /// whose property changed.
        /// </summary>
        public static void ChangeCaption(DependencyObject source, DependencyPropertyChangedEventArgs e)
        {
            (source as DynamicControl).UpdateCaption(e.NewValue.ToString());
        }

        void UpdateCaption(String caption)
        {
            // Setting Caption to the value it already holds does not call ChangeCaption again,
            // because a dependency property callback runs only when the value actually changes.
            Caption = caption;
            channellabel.Content = Caption;
        }
        #endregion

        public static readonly DependencyProperty IsNotBypassedProperty =
            DependencyProperty.Register("IsNotBypassed", typeof(bool), typeof(DynamicControl), new FrameworkPropertyMetadata());

        public bool IsNotBypassed
        {
            get { return (bool)GetValue(IsNotBypassedProperty); }
            set { SetValue(IsNotBypassedProperty, value); }
        }

        /// <summary>
        /// Loads a complete parameter block from outside, with events suppressed so the loaded
        /// values are not reported back as user edits.
        /// </summary>
        public void SetParameter(ref DSP.MDYNAMICS dynamics)
        {
            enable_events = false;
            parameter(ref dynamics);
            // The checkbox and note are driven by the thermal limiter's bypass field, 0 meaning
            // active; parameter itself does not store that part of the block.
            SetLimiterActivated(dynamics.thermolimiter.bypass == 0);
            enable_events = true;
        }

        /*! \brief change the main static member from brands */
        public void SetBrand(DEVICE.BRAND b)
        {
            // Only the first call counts; a later brand is ignored and the list keeps the first
            // brand's entries.
            if (initialzed == true)
                return;
            initialzed = true;
            brand = b;
            // - 1 == empty field editing 
            amplifier.SelectedIndex = -1;
            // The selection is cleared before the items are replaced, so the combo box shows an
            // empty field.
            amplifier.Items.Clear();
            foreach (SET s in l)
            {
                // NEUTRAL entries are listed for every brand, so the User and default rows come
                // first, followed by the brand's own entries in table order.
                if ((s.brandflag == b) || (s.brandflag == DEVICE.BRAND.NEUTRAL))
                    amplifier.Items.Add(s.label);
            }
        }

        /*! \brief member change from AmpGain */
        void AmpGain(Single g, String devicetype)
        {
            // Keeps the stored absolute threshold and moves only the displayed one. Example:
            // threshold 9.0 with gain 32 gives thr 41; with a new gain of 35, SetTresh(41) keeps
            // 41 stored and shows 6.0 dBu. An unchanged gain does nothing. SetTresh leaves
            // enable_events true on return.
            if (gain != g)
            {
                // thr must be computed with the old gain before gain is replaced; swapping these
                // two lines would rebuild the threshold from the new gain.
                Single thr = threshold + gain;
                gain = g;
                SetTresh(thr); // gives threshold = thresh - gain
            }
        }

        /// <summary>
        /// Applies a numeric gain and updates the dB label. A gain of 0 shows "-". "F00" formats
        /// with no decimals, so 32.4 shows "32 dB". The label is written only when its text would
        /// change.
        /// </summary>
        public void setAmplifierGain(Single ampgain)
        {
            AmpGain(ampgain, "");
            String dbStr = gain.ToString("F00", CultureInfo.InvariantCulture.NumberFormat) + " dB";
            if (gain == 0.0)
                dbLabel.Content = "-";
            else if (dbLabel.Content.ToString() != dbStr)
                dbLabel.Content = dbStr;
        }

        /// <summary>
        /// Sets the amplifier from a label. AmplifierChanged returns the table index of a match, 1
        /// for an accepted "User (N dB)" entry, or -1; on -1 the combo box is left as it was.
        /// </summary>
        public void SetAmplifier(String amp)
        {
            enable_events = false;
            Int32 index = AmplifierChanged(amp);
            if (index > -1)
            {
                // If the text is not one of the combo box items, SelectedIndex stays -1 and the
                // box becomes editable so the custom text can be shown and edited; a listed label
                // makes it read-only again.
                amplifier.Text = amp;
                // is a user entry
                if (amplifier.SelectedIndex == -1)
                {
                    amplifier.Text = amp;
                    amplifier.IsEditable = true;
                }
                else
                    amplifier.IsEditable = false;
                // Remembered so the key handler can restore this label after an invalid or
                // cancelled entry.
                comboboxlabel = amp;
            }
            // Events are turned on again even if they were off before the call.
            enable_events = true;
        }

        /// <summary>
        /// Each of these Set methods wraps its helper with enable_events set false and then true,
        /// so nothing raised inside reaches listeners; they load values rather than report user
        /// edits.
        /// </summary>
        public void SetAttack(Single fval)
        {
            enable_events = false;
            attack(fval);
            enable_events = true;
        }

        public void SetRelease(Single fval)
        {
            enable_events = false;
            release(fval);
            enable_events = true;
        }

        /// <summary>
        /// Applying a preset type also replaces attack and release, as type shows.
        /// </summary>
        public void SetLimType(DSP.LIMITERTYPE t)
        {
            enable_events = false;
            type(t);
            enable_events = true;
        }

        /// <summary>
        /// fval is the absolute threshold; the displayed value becomes fval minus the current gain.
        /// </summary>
        public void SetTresh(Single fval)
        {
            enable_events = false;
            tresh(fval);
            enable_events = true;
        }

        public void SetBypass(Boolean b)
        {
            enable_events = false;
            bypass(b);
            enable_events = true;
        }

        /// <summary>
        /// Shows whether the thermal limiter settings take part in the speaker setting; only the
        /// checkbox and the note text change, not the parameter block.
        /// </summary>
        public void SetLimiterActivated(bool set)
        {
            templimiteractive.IsChecked = set;
            if (set)
                note.Text = "Note:\n" +
                            "TEMP Limiter parameters\n" +
                            "included in Speaker Setting";
            else
                note.Text = "Note:\n" +
                            "TEMP Limiter parameters not included in Speaker Setting or Bypassed";
        }
        /*! \brief helper function for limiter parameter stuff */
        void parameter(ref DSP.MDYNAMICS value)
        {
            // Only limitereq and the limiter fields are taken from value; the other fields of the
            // working copy keep their values.
            dynamics.limitereq = value.limitereq;

            // The type goes first because a preset type overwrites attack and release; the
            // explicit attack and release calls that follow restore the values carried in value.
            // The threshold is displayed with the current gain.
            type(value.limiter.type);
            attack(value.limiter.attack);
            tresh(value.limiter.threshold);
            release(value.limiter.release);
            bypass(value.limiter.bypass);
        }
        void type(DSP.LIMITERTYPE t)
        {
            // The type is stored before the switch, so a USER type keeps the existing attack and
            // release.
            dynamics.limiter.type = t;
            switch ((LIMTYPE)t)
            {
                case LIMTYPE.USER:
                    break;
                // Presets in ms, attack then release: HI 0 and 50, MID 0 and 100, LO 5 and 150,
                // SUB 10 and 200; any other value uses 0 and 150.
                case LIMTYPE.HI:
                    attack(0.0f);
                    release(50.0f);
                    break;
                case LIMTYPE.MID:
                    attack(0.0f);
                    release(100.0f);
                    break;
                case LIMTYPE.LO:
                    attack(5.0f);
                    release(150.0f);
                    break;
                case LIMTYPE.SUB:
                    attack(10.0f);
                    release(200.0f);
                    break;
                // Reached for values outside the named ones, for example -1 from a limiter type
                // combo box with no selection.
                default:
                    attack(0.0f);
                    release(150.0f);
                    break;
            }
        }

        private void AttackOrReleaseChangedCheckType()
        {
        }

        /// <summary>
        /// Central threshold setter: stores fval as the absolute limiter threshold, derives the
        /// displayed threshold, and rewrites both text views. Every threshold path ends here,
        /// including gain changes and cancelled edits.
        /// </summary>
        void tresh(Single fval)
        {
            dynamics.limiter.threshold = fval;
            // Example: a stored 41.0 with gain 32 gives a displayed 9.0 dBu.
            threshold = (Single)Math.Round(dynamics.limiter.threshold - gain, 1);
            // The dBu handlers clamp to this range before calling, so red appears after voltage
            // edits or gain changes. Example: 500 Vpk is about 53.18 dBu; with gain 32 the
            // displayed value rounds to 21.2, above 21, so it turns red.
            if ((threshold < LIMITERMIN) || (threshold > LIMITERMAX))
                treshvalue.Foreground = System.Windows.Media.Brushes.Red;
            else
                treshvalue.Foreground = System.Windows.Media.Brushes.Black;

            String sVal = threshold.ToString("F1", CultureInfo.InvariantCulture.NumberFormat) + " dBu";
            treshvalue.Text = sVal;

            // Converts the absolute threshold to peak volts: 10^(dBu/20) times 0.775 V gives RMS
            // volts, and multiplying by the square root of 2 gives the peak. Example: 41 dBu gives
            // about 86.96 V RMS and about 122.98 V peak, shown as "123 Vpk".
            double resulting_voltage = (Math.Sqrt(2) * Math.Pow(10.0f, (dynamics.limiter.threshold / 20.0f)) * 0.775);

            sVal = resulting_voltage.ToString("F0", CultureInfo.InvariantCulture.NumberFormat) + " Vpk";
            amptreshvalue.Text = sVal;
        }

        /// <summary>
        /// Clamps attack to 0..50 ms and rounds it to 0.1 ms. Example: 0.2 plus a 0.1 step gives
        /// 0.3000001 in floating point, which is stored as 0.3; a step down from 0 gives -0.1,
        /// which is clamped to 0.
        /// </summary>
        void attack(Single fval)
        {
            if (fval < 0)
                fval = 0;
            else if (fval > 50)
                fval = 50;
            dynamics.limiter.attack = (Single)Math.Round(fval, 1);

            // Default formatting drops trailing zeros, so 5 shows as "5 ms" and 0.3 as "0.3 ms".
            String sVal = dynamics.limiter.attack.ToString(CultureInfo.InvariantCulture.NumberFormat) + " ms";
            attackvalue.Text = sVal;

            // The current flag is saved and restored around the call, so enable_events is the same
            // afterwards as before.
            bool change = enable_events;
            if (change)
                enable_events = false;
            AttackOrReleaseChangedCheckType();
            if (change)
                enable_events = true;
        }

        /// <summary>
        /// Clamps release to 10..1000 ms and rounds it to 0.1 ms. Example: stepping down from "10
        /// ms" gives 9, which is stored as 10.
        /// </summary>
        void release(Single fval)
        {
            if (fval < 10)
                fval = 10;
            else if (fval > 1000)
                fval = 1000;

            dynamics.limiter.release = (Single)Math.Round(fval, 1);

            String sVal = dynamics.limiter.release.ToString(CultureInfo.InvariantCulture.NumberFormat) + " ms";
            relvalue.Text = sVal;

            bool change = enable_events;
            if (change)
                enable_events = false;
            AttackOrReleaseChangedCheckType();
            if (change)
                enable_events = true;
        }

        /// <summary>
        /// Stores the flag and mirrors it in the checkbox. SetBypass and SetParameter keep
        /// enable_events false while this runs, so any RaiseEvent reached through the checkbox
        /// change does nothing.
        /// </summary>
        void bypass(Boolean ival)
        {
            dynamics.limiter.bypass = ival;
            limiterbypass.IsChecked = dynamics.limiter.bypass;
        }

        /*! \brief decrement Vpk of amplifier threshold control */
        void ampthreshvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            // Steps the peak-voltage view down by 1 V. The value is clamped to 5..500 V, converted
            // back to dBu as 20 log10(V / (sqrt 2 × 0.775)), and passed to tresh as the absolute
            // threshold, with no gain subtracted. Example: "123 Vpk" becomes 122 V, about 40.93
            // dBu, and the view then shows "122 Vpk".
            Single fval;
            String sVal = amptreshvalue.Text;
            // If no number can be read, the text is written back as it was read, and nothing is
            // stored or raised.
            if (GetGainFromString(ref sVal, out fval) == true)
            {
                const Single inc = (Single)1.0;
                fval -= inc;
                // The comparisons include the bounds, so a value exactly at a limit is reassigned
                // that same limit.
                if (fval <= LIMITERMIN_IN_V)
                    fval = LIMITERMIN_IN_V;
                else if (fval >= LIMITERMAX_IN_V)
                    fval = LIMITERMAX_IN_V;

                double voltage_at_all_pins_of_dsp = 20.0 * Math.Log10((fval / (Math.Sqrt(2) * 0.775)));

                tresh((Single)voltage_at_all_pins_of_dsp);
                RaiseEvent();
            }
            else
                amptreshvalue.Text = sVal;
        }

        /// <summary>
        /// Same as the down handler, with a +1 V step.
        /// </summary>
        void ampthreshvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            Single fval;
            String sVal = amptreshvalue.Text;
            if (GetGainFromString(ref sVal, out fval) == true)
            {
                const Single inc = (Single)1.0;
                fval += inc;
                if (fval <= LIMITERMIN_IN_V)
                    fval = LIMITERMIN_IN_V;
                else if (fval >= LIMITERMAX_IN_V)
                    fval = LIMITERMAX_IN_V;

                double voltage_at_all_pins_of_dsp = 20.0 * Math.Log10((fval / (Math.Sqrt(2) * 0.775)));

                tresh((Single)voltage_at_all_pins_of_dsp);
                RaiseEvent();
            }
            else
                amptreshvalue.Text = sVal;
        }

        /// <summary>
        /// Applies a typed voltage without stepping; clamping and conversion match the step
        /// handlers. Example: 5 V is about 13.18 dBu.
        /// </summary>
        void ampthreshvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            Single fval;
            String sVal = amptreshvalue.Text;
            if (GetGainFromString(ref sVal, out fval) == true)
            {
                if (fval <= LIMITERMIN_IN_V)
                    fval = LIMITERMIN_IN_V;
                else if (fval >= LIMITERMAX_IN_V)
                    fval = LIMITERMAX_IN_V;

                double voltage_at_all_pins_of_dsp = 20.0 * Math.Log10((fval / (Math.Sqrt(2) * 0.775)));

                tresh((Single)voltage_at_all_pins_of_dsp);
                RaiseEvent();
            }
            else
                amptreshvalue.Text = sVal;
        }

        /// <summary>
        /// Cancel redraws both views from the stored threshold and discards the typed text.
        /// </summary>
        void ampthreshvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            tresh(dynamics.limiter.threshold);
        }
        /*! \brief decrement 0.1 dB of threshold control */
        void threshvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            // Steps the displayed dBu threshold down by 0.1 dB. The clamp to -19..21 applies to
            // the displayed value, and gain is added back before tresh so the stored value stays
            // absolute. Example: "9.0 dBu" with gain 32 gives 8.9, stored as 40.9 and shown again
            // as 8.9 dBu.
            Single fval;
            String sVal = treshvalue.Text;
            if (GetGainFromString(ref sVal, out fval) == true)
            {
                const Single inc = 0.1f;
                fval -= inc;

                if (fval < LIMITERMIN)
                    fval = LIMITERMIN;
                else if (fval > LIMITERMAX)
                    fval = LIMITERMAX;

                // Adding gain reverses the subtraction in tresh; without it the displayed value
                // would be stored as the absolute threshold.
                fval += gain;
                tresh(fval);
                RaiseEvent();
            }
            else
                treshvalue.Text = sVal;
        }

        /// <summary>
        /// Same as the down handler, with a +0.1 dB step.
        /// </summary>
        void threshvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            Single fval;
            String sVal = treshvalue.Text;
            if (GetGainFromString(ref sVal, out fval) == true)
            {
                const Single inc = 0.1f;
                fval += inc;
                if (fval < LIMITERMIN)
                    fval = LIMITERMIN;
                else if (fval > LIMITERMAX)
                    fval = LIMITERMAX;

                fval += gain;
                tresh(fval);
                RaiseEvent();
            }
            else
                treshvalue.Text = sVal;
        }

        /// <summary>
        /// Applies a typed displayed threshold with the same clamp and gain handling. Example:
        /// typing 30 with gain 32 is clamped to 21 and stored as 53.
        /// </summary>
        void threshvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            Single fval;
            String sVal = treshvalue.Text;
            if (GetGainFromString(ref sVal, out fval) == true)
            {
                if (fval < LIMITERMIN)
                    fval = LIMITERMIN;
                else if (fval > LIMITERMAX)
                    fval = LIMITERMAX;

                fval += gain;
                tresh(fval);
                RaiseEvent();
            }
            else
                treshvalue.Text = sVal;
        }

        void threshvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            tresh(dynamics.limiter.threshold);
        }
        /*! \brief decrement of attack control */
        void attackvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            // Steps attack down by 0.1 ms, and attack clamps and rounds the result.
            // GetTimeFromString is used here, so text with a leading minus fails to parse and is
            // written back unchanged.
            Single fval;
            String sVal = attackvalue.Text;
            if (GetTimeFromString(ref sVal, out fval) == true)
            {
                const Single inc = 0.1f;
                fval -= inc;
                attack(fval);
                RaiseEvent();
            }
            else
                attackvalue.Text = sVal;
        }

        /// <summary>
        /// Same as the down handler, with a +0.1 ms step.
        /// </summary>
        void attackvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            Single fval;
            String sVal = attackvalue.Text;
            if (GetTimeFromString(ref sVal, out fval) == true)
            {
                const Single inc = 0.1f;
                fval += inc;
                attack(fval);
                RaiseEvent();
            }
            else
                attackvalue.Text = sVal;
        }

        void attackvalue_ValueChanged(object sender, RoutedEventArgs e)
        {

            Single fval;
            String sVal = attackvalue.Text;
            // Typed attack text is parsed with GetGainFromString, which accepts a minus sign; an
            // entry such as "-3" parses, and attack then clamps it to 0.
            if (GetGainFromString(ref sVal, out fval) == true)
            {
                attack(fval);
                RaiseEvent();
            }
            else
                attackvalue.Text = sVal;
        }

        /// <summary>
        /// Redisplays the stored attack and discards the typed text.
        /// </summary>
        void attackvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            attack(dynamics.limiter.attack);
        }
        /*! \brief decrement release control */
        void relvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            // Steps release down by 1 ms; release clamps the result to 10..1000.
            Single fval;
            String sVal = relvalue.Text;
            if (GetTimeFromString(ref sVal, out fval) == true)
            {
                const Single inc = 1.0f;
                fval -= inc;
                release(fval);
                RaiseEvent();
            }
            else
                relvalue.Text = sVal;
        }

        /// <summary>
        /// Same as the down handler, with a +1 ms step.
        /// </summary>
        void relvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            Single fval;
            String sVal = relvalue.Text;
            if (GetTimeFromString(ref sVal, out fval) == true)
            {
                const Single inc = 1.0f;
                fval += inc;
                release(fval);
                RaiseEvent();
            }
            else
                relvalue.Text = sVal;
        }

        void relvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            Single fval;
            String sVal = relvalue.Text;
            // On a parse failure the stored release is redisplayed, instead of the typed text
            // being written back as the other handlers do.
            if (GetTimeFromString(ref sVal, out fval) == true)
            {
                release(fval);
                RaiseEvent();
            }
            else
            {
                release(dynamics.limiter.release);
            }
        }

        void relvalue_ValueCacelled(object sender, RoutedEventArgs e)
        {
            // restore the values
            release(dynamics.limiter.release);
        }
        /*! \brief change the bypass button */
        void limiterbypass_Checked(object sender, RoutedEventArgs e)
        {
            // A user click reports the change. If this runs because bypass set the checkbox during
            // SetBypass or SetParameter, enable_events is false and RaiseEvent does nothing.
            bypass(true);
            RaiseEvent();
        }
        /*! \brief change the bypass button */
        void limiterbypass_Unchecked(object sender, RoutedEventArgs e)
        {
            bypass(false);
            RaiseEvent();
        }

        /*! \brief general event representer - all input parameters leads to an event */
        void RaiseEvent()
        {
            // The only place ParameterEvent is raised. Every user edit handler calls it after
            // storing the change, and it is silent while enable_events is false.
            if (enable_events)
            {
                DynamicsParameterEventArgs newEventArgs = new DynamicsParameterEventArgs(DynamicControl.ParameterEvent);
                // The event args carry the current working parameter block, including limitereq
                // and the limiter fields.
                newEventArgs.dynmaics = dynamics;
                RaiseEvent(newEventArgs);
            }
        }

        // copy limiter parameters
        /*! \brief clipbiard copy */
        public static RoutedCommand CopyDynamicsCommand = new RoutedCommand("CopyDynamicsCommand", typeof(EQControl));
        /*! \brief clipbiard copyr */
        public void CopyDynamicsCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Copy is always offered.
            e.CanExecute = true;
        }
        /*! \brief clipbiard copyr */
        public void CopyDynamicsCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            Console.WriteLine("CopyDynamicsCommandExecuted");
        }

        // paste limiter parameters
        /*! \brief Clipboard paste */
        public static RoutedCommand PasteDynamicsCommand = new RoutedCommand("PasteDynamicsCommand", typeof(EQControl));
        public void PasteDynamicsCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Paste is offered only when the clipboard holds data under the "MLIMITER" format,
            // which copydynamics_Click writes.
            e.CanExecute = Clipboard.ContainsData("MLIMITER");
        }

        public void PasteDynamicsCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            // Only marks the command handled; reading the clipboard happens in
            // pastedynamics_Click.
            e.Handled = true;
        }

        /// <summary>
        /// Reads the block that copydynamics_Click writes: a byte stream of the marshalled size of
        /// DSP.MDYNAMICS, copied to unmanaged memory and rebuilt as the structure. The clipboard
        /// data is cast directly, so it must be a MemoryStream.
        /// </summary>
        void pastedynamics_Click(object sender, RoutedEventArgs e)
        {
            MemoryStream ms = (MemoryStream)Clipboard.GetData("MLIMITER");
            if (ms == null)
                return;
            DSP.MDYNAMICS new_dynamics = new DSP.MDYNAMICS();
            // The byte count comes from the marshalled layout, so copy and paste match only while
            // both sides use the same DSP.MDYNAMICS layout.
            int len = Marshal.SizeOf(new_dynamics);
            byte[] managedArray = new byte[len];
            ms.Read(managedArray, 0, len);
            IntPtr buf = Marshal.AllocHGlobal(len);
            Marshal.Copy(managedArray, 0, buf, len);
            new_dynamics = (DSP.MDYNAMICS)Marshal.PtrToStructure(buf, typeof(DSP.MDYNAMICS));
            // The unmanaged buffer is freed as soon as the structure has been rebuilt.
            Marshal.FreeHGlobal(buf);

            // The current limitereq is kept, so pasting transfers only the limiter fields;
            // parameter applies them, and RaiseEvent reports the result if events are enabled.
            new_dynamics.limitereq = dynamics.limitereq;
            parameter(ref new_dynamics);
            RaiseEvent();
        }

        /// <summary>
        /// Puts the limiter fields on the clipboard as raw bytes. A fresh block is used so that
        /// only limiter carries data; the other fields keep default values, and paste replaces
        /// limitereq with the target's own.
        /// </summary>
        void copydynamics_Click(object sender, RoutedEventArgs e)
        {
            DSP.MDYNAMICS layout = new DSP.MDYNAMICS();
            layout.limiter = dynamics.limiter;
            int len = Marshal.SizeOf(layout);
            byte[] managedArray = new byte[len];
            MemoryStream ms = new MemoryStream(len);
            IntPtr buf = Marshal.AllocHGlobal(len);
            // The structure is marshalled to unmanaged memory and then copied into the stream as a
            // byte block. The buffer is freed before SetData.
            Marshal.StructureToPtr(layout, buf, true);
            // The bytes are copied out of unmanaged memory before the buffer is freed.
            Marshal.Copy(buf, managedArray, 0, len);
            Marshal.FreeHGlobal(buf);
            ms.Write(managedArray, 0, len);
            // The stream is stored under the format name that PasteDynamicsCommandCanExecute and
            // pastedynamics_Click look for.
            Clipboard.SetData("MLIMITER", ms);
        }

        /// <summary>
        /// Uses the combo box index as the limiter type, so the items must be in LIMTYPE order. The
        /// change is ignored while enable_events is false; otherwise events are held off during
        /// type, and one ParameterEvent follows.
        /// </summary>
        void limtype_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)
            {
                enable_events = false;
                type((DSP.LIMITERTYPE)(sender as ComboBox).SelectedIndex);
                enable_events = true;
                RaiseEvent();
            }
        }

        /*! \brief constant change combobox selection */
        Int32 AmplifierChanged(String newamp)
        {
            // Resolves an amplifier label to a gain. The first exact label match in the table sets
            // gain, refreshes the threshold views and raises AmplifierEvent if events are enabled.
            // It returns the table index, which counts NEUTRAL and other-brand entries and so need
            // not equal the combo box index.
            Int32 index = 0;
            foreach (SET s in l)
            {
                if (s.label == newamp)
                {
                    gain = s.gain;
                    // Running tresh again on the stored threshold keeps the absolute value and
                    // recomputes the displayed one for the new gain.
                    tresh(dynamics.limiter.threshold);
                    if (enable_events)
                    {
                        DynamicsAmplifierEventArgs newEventArgs = new DynamicsAmplifierEventArgs(DynamicControl.AmplifierEvent);
                        // initialize DelegateEventArgs       
                        newEventArgs.amplifier = newamp;
                        // RoutedEvent arguments
                        RaiseEvent(newEventArgs);
                    }
                    return index;
                }
                index++;
            }
            // try custom entry
            if ((newamp.Length > 4) &&
                (newamp.Substring(0, 4) == "User"))
            {
                // A custom entry must read like "User (45 dB)": splitting on '(' gives "User " and
                // "45 dB)", and splitting the second part on a space gives "45". The plain label
                // "User" never gets here, because it matches table index 0 first.
                int val;
                String[] sval;
                sval = newamp.Split('(');
                if (sval.Length == 2)
                {
                    sval = sval[1].Split(' ');
                    // A missing space, as in "User (45dB)", leaves "45dB)", which does not parse,
                    // so the method returns -1.
                    if (int.TryParse(sval[0], out val) == true)
                    {
                        // The custom gain is clamped to 1..80 dB, so "User (90 dB)" gives 80 and
                        // "User (0 dB)" gives 1.
                        if (val < 1)
                            val = 1;
                        else if (val > 80)
                            val = 80;
                        gain = val;
                        tresh(dynamics.limiter.threshold);
                        if (enable_events)
                        {
                            DynamicsAmplifierEventArgs newEventArgs = new DynamicsAmplifierEventArgs(DynamicControl.AmplifierEvent);
                            // initialize DelegateEventArgs       
                            newEventArgs.amplifier = newamp;
                            // RoutedEvent arguments
                            RaiseEvent(newEventArgs);
                        }
                        // Custom entries return 1; callers in this class only compare the result
                        // with -1 or ignore it.
                        return 1;
                    }
                }
            }
            // Neither a table label nor a valid custom form: gain, views and events are left
            // unchanged.
            return -1;
        }

        void amplifier_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // SelectedValue is null when the selection is cleared, as SetBrand does, so a cleared
            // selection changes nothing.
            if (amplifier.SelectedValue != null)
            {
                String newamp;
                newamp = amplifier.SelectedValue.ToString();
                // The return value is ignored, and comboboxlabel is not updated on this path.
                AmplifierChanged(newamp);
            }
        }

        /*! \brief keyboard entry pressed */
        void amplifier_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            // Return or Tab accepts the typed text: a plain integer N becomes "User (N dB)" and is
            // applied, which clamps it to 1..80; any other text restores the last accepted label.
            // Marking the key handled keeps Tab from moving focus.
            if ((e.Key == Key.Return) || (e.Key == Key.Tab))
            {
                e.Handled = true;
                Int32 ival;
                // Example: typing 45 applies "User (45 dB)" with gain 45; comboboxlabel is not
                // changed here, so a later Escape returns to the earlier label.
                if (Int32.TryParse(amplifier.Text, out ival) == true)
                    AmplifierChanged("User (" + ival.ToString() + " dB)"); /* yields User + NG*/
                else
                    SetAmplifier(comboboxlabel);
            }
            else if (e.Key == Key.Escape)
            {
                // Escape acts only while the box is editable, that is, after SetAmplifier has
                // shown a custom entry; in the read-only state the key passes through.
                if (amplifier.IsEditable == true)
                {
                    SetAmplifier(comboboxlabel);
                    e.Handled = true;
                }
            }
        }
    }
}
