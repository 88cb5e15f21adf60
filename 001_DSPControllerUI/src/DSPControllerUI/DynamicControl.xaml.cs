/*
 * Hosts a WPF panel for editing one channel's limiter. Threshold, attack, release, type and bypass
 * are kept in a DSP.MDYNAMICS value and mirrored into text boxes, a type combo box and a bypass
 * check box. The stored threshold is absolute, but the panel shows it relative to the selected
 * amplifier's gain and also as a peak voltage, so an amplifier change (from the preset table, a
 * "User (N dB)" entry or the sensitivity bits) rewrites the display. User edits pass through the
 * value handlers into the private setters and then raise a bubbling Parameter event, while
 * amplifier changes raise an Amplifier event. The enable_events flag gates both: it starts false,
 * becomes true on Loaded or after any public Set call, and is cleared while host-driven values are
 * applied.
 */
namespace DSPControllerUI {
    using System;
    using System.Collections.Generic;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Media;
    using System.Globalization;
    using System.Runtime.InteropServices;
    using System.Windows.Input;
    using System.IO;

    public partial class DynamicControl : UserControl {
        /// <summary>
        /// Local view of DSP.LIMITERTYPE, cast by number: USER is 0 and SUB is 4. These numbers are
        /// also the limtype combo box indices used by AttackOrReleaseChangedCheckType and
        /// limtype_SelectionChanged.
        /// </summary>
        private enum LIMTYPE {
            USER,
            HI,
            MID,
            LO,
            SUB
        }

        /// <summary>
        /// One amplifier preset: the gain in dB used to convert the threshold, the label shown in
        /// and matched against the amplifier combo box, and the brand that decides whether SetBrand
        /// lists it.
        /// </summary>
        struct SET {
            public int gain;
            public string label;
            public DEVICE.BRAND brandflag;
        }

        /// <summary>
        /// Current limiter settings. The displays are rebuilt from this value, and it is the value
        /// sent with Parameter events and copied to the clipboard.
        /// </summary>
        DSP.MDYNAMICS dynamics;
        DEVICE.BRAND brand;
        /// <summary>
        /// Set by the first SetBrand call so the amplifier list is filled once; later calls return
        /// early.
        /// </summary>
        bool initialzed;
        /// <summary>
        /// Amplifier gain in dB, subtracted from the stored threshold for display. It stays 35
        /// until a preset, a user value or a sensitivity setting replaces it.
        /// </summary>
        public float gain = 35.0f;
        /// <summary>
        /// Last accepted amplifier label. amplifier_PreviewKeyDown restores it when typed text is
        /// rejected or Escape is pressed.
        /// </summary>
        string comboboxlabel;
        /// <summary>
        /// Displayed threshold: the stored threshold minus gain, rounded to 0.1. AmpGain adds gain
        /// back to it to recover the absolute value.
        /// </summary>
        public float threshold;
        /// <summary>
        /// While false, RaiseEvent and AmplifierChanged raise nothing and limtype_SelectionChanged
        /// does nothing. It is false until Loaded and is cleared around every host-driven update.
        /// </summary>
        bool enable_events;

        // amplifier type settings
        static List<SET> l = new List<SET>();

        /// <summary>
        /// Builds the shared preset table once for the type. SetBrand keeps this order, so the two
        /// NEUTRAL entries lead the list for every brand. Labels are later matched exactly, so the
        /// trailing spaces in some labels are part of the key. Typed user gains use the "User (N
        /// dB)" form that AmplifierChanged parses, not the plain "User" entry.
        /// </summary>
        static DynamicControl() {
            SET set;

            set.gain = 39;
            set.label = "User";
            set.brandflag = DEVICE.BRAND.NEUTRAL;
            l.Add(set);

            set.gain = 39;
            set.label = "Default (39 dB)";
            set.brandflag = DEVICE.BRAND.NEUTRAL;
            l.Add(set);

            set.gain = 34;
            set.label = "S900";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 35;
            set.label = "S1200";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 32;
            set.label = "CL800";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 32;
            set.label = "CL1200 ";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 32;
            set.label = "CL1600 ";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 32;
            set.label = "CL2000 ";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 32;
            set.label = "LX1600 ";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 32;
            set.label = "LX2200 ";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 32;
            set.label = "LX3000 ";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 35;
            set.label = "L1000 (0dBu)";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 29;
            set.label = "L1000 (+6dBu)";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 26;
            set.label = "L1000 (26dB)";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 37;
            set.label = "L1600 (0dBu)";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 31;
            set.label = "L1600 (+6dBu)";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 26;
            set.label = "L1600 (26dB)";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 39;
            set.label = "L2400 (0dBu)";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 33;
            set.label = "L2400 (+6dBu)";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 26;
            set.label = "L2400 (26dB)";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 39;
            set.label = "H 2500 (0dBu)";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 32;
            set.label = "H 2500 (32dB)";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 35;
            set.label = "H 2500 (35dB)";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 42;
            set.label = "H 5000 (0dBu)";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 32;
            set.label = "H 5000 (32dB)";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 35;
            set.label = "H 5000 (35dB)";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 32;
            set.label = "SL900";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 32;
            set.label = "SL1200 ";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 32;
            set.label = "SL1800 ";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 32;
            set.label = "SL2400 ";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 32;
            set.label = "DSA8204";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 32;
            set.label = "DSA8206";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 32;
            set.label = "DSA8209";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 32;
            set.label = "DSA8212";
            set.brandflag = DEVICE.BRAND.GALLADEX;
            l.Add(set);

            set.gain = 34;
            set.label = "Q44";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 35;
            set.label = "Q66";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 32;
            set.label = "CP1200";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 32;
            set.label = "CP1800";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 32;
            set.label = "CP2200";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 32;
            set.label = "CP3000S";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 32;
            set.label = "CP4000S";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 35;
            set.label = "P1200 (0dBu)";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 29;
            set.label = "P1200 (+6dBu)";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 26;
            set.label = "P1200 (26dB)";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 37;
            set.label = "P2000 (0dBu)";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 31;
            set.label = "P2000 (+6dBu)";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 26;
            set.label = "P2000 (26dB)";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 39;
            set.label = "P3000 (0dBu)";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 33;
            set.label = "P3000 (+6dBu)";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 26;
            set.label = "P3000 (26dB)";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 39;
            set.label = "TG5 (0dBu)";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 32;
            set.label = "TG5 (32dB)";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 35;
            set.label = "TG5 (35dB)";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 42;
            set.label = "TG7 (0dBu)";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 32;
            set.label = "TG7 (32dB)";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 35;
            set.label = "TG7 (35dB)";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 32;
            set.label = "Q44 MKII";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 32;
            set.label = "Q66 MKII";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 32;
            set.label = "Q99";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 32;
            set.label = "Q1212";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 32;
            set.label = "CPS2.4";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 32;
            set.label = "CPS2.6";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 32;
            set.label = "CPS2.9";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);

            set.gain = 32;
            set.label = "CPS2.12";
            set.brandflag = DEVICE.BRAND.EV;
            l.Add(set);
        }

        /// <summary>
        /// Copies leading digits, '.', ',' and '-' from s, turns commas into dots, and stops at the
        /// first other character, so "-3.5 dBu" parses to -3.5 and "1,5" to 1.5. If no number leads
        /// the text, the empty string fails to parse and the method returns false with fval 0. s
        /// itself is not changed despite ref.
        /// </summary>
        bool GetGainFromString(ref string s, out float fval) {
            fval = 0;
            string num = "";

            foreach(char c in s) {
                if((c < '0' || c > '9') && c != '.' && c != ',' && c != '-') {
                    break;
                }
                if( c == ',') {
                    num += '.';
                }
                else {
                    num += c;
                }
            }
            return float.TryParse(num, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out fval);
        }

        /// <summary>
        /// Works like GetGainFromString but for times. A '-' ends the number, so a negative entry
        /// yields an empty string and false. A comma is kept as is, and the invariant culture with
        /// AllowThousands reads it as a group separator, so "1,5 ms" gives 15.
        /// </summary>
        bool GetTimeFromString(ref string s, out float fval) {
            fval = 0;
            string num = "";

            foreach(char c in s) {
                if((c < '0' || c > '9') && c != '.' && c != ',') {
                    break;
                }
                num += c;
            }
            return float.TryParse(num, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out fval);
        }

        public DynamicControl() {
            this.InitializeComponent();
        }

        /// <summary>
        /// Events stay suppressed until the control is loaded, so values pushed in before that
        /// raise nothing.
        /// </summary>
        void UserControl_Loaded(object sender, RoutedEventArgs e) {
            enable_events = true;
        }

        // Amplifier
        public event RoutedEventHandler Amplifier {
            add {
                AddHandler(DynamicControl.AmplifierEvent, value);
            }
            remove {
                RemoveHandler(DynamicControl.AmplifierEvent, value);
            }
        }
        /// <summary>
        /// Raised by AmplifierChanged with the matched or user label while events are enabled. It
        /// bubbles, so a parent can handle it for every channel.
        /// </summary>
        public static RoutedEvent AmplifierEvent =
            EventManager.RegisterRoutedEvent("Amplifier", RoutingStrategy.Bubble,
                typeof(RoutedEventHandler), typeof(DynamicControl));

        // Parameter
        public event RoutedEventHandler Parameter {
            add {
                AddHandler(DynamicControl.ParameterEvent, value);
            }
            remove {
                RemoveHandler(DynamicControl.ParameterEvent, value);
            }
        }
        /// <summary>
        /// Raised by RaiseEvent with the current dynamics after a user edit; it bubbles like
        /// AmplifierEvent.
        /// </summary>
        public static RoutedEvent ParameterEvent =
            EventManager.RegisterRoutedEvent("Parameter", RoutingStrategy.Bubble,
                typeof(RoutedEventHandler), typeof(DynamicControl));

        // Caption
        public string Caption {
            get {
                return (string)GetValue(CaptionProperty);
            }
            set {
                SetValue(CaptionProperty, value);
            }
        }
        /// <summary>
        /// Any change runs ChangeCaption, which copies the text into channellabel.
        /// </summary>
        public static readonly DependencyProperty CaptionProperty =
            DependencyProperty.Register(
                "Caption",
                typeof(string),
                typeof(DynamicControl),
                new FrameworkPropertyMetadata(ChangeCaption)
                    );

        public static void ChangeCaption(DependencyObject source, DependencyPropertyChangedEventArgs e) {
            (source as DynamicControl).UpdateCaption(e.NewValue.ToString());
        }

        /// <summary>
        /// Assigning Caption here sets the value it already holds, so WPF does not invoke the
        /// change callback again and there is no recursion.
        /// </summary>
        void UpdateCaption(string caption) {
            Caption = caption;
            this.channellabel.Content = this.Caption;
        }

        // IsNotBypassed
        public bool IsNotBypassed {
            get {
                return (bool)GetValue(IsNotBypassedProperty);
            }
            set {
                SetValue(IsNotBypassedProperty, value);
            }
        }
        /// <summary>
        /// The control's own code neither reads nor writes this property; the limiter bypass state
        /// lives in dynamics and limiterbypass.
        /// </summary>
        public static readonly DependencyProperty IsNotBypassedProperty =
            DependencyProperty.Register("IsNotBypassed", typeof(bool),
                typeof(DynamicControl), new FrameworkPropertyMetadata());

        // parameter
        public void SetParameter(ref DSP.MDYNAMICS dynamics) {
            // Applies a full set from the host with events off, so none of the intermediate setter
            // calls raise Parameter. enable_events is left true afterwards, whatever it was
            // before.
            enable_events = false;
            parameter(ref dynamics);
            enable_events = true;
        }

        // SetBrand
        public void SetBrand(DEVICE.BRAND b) {
            // Only the first call counts, because the combo box is built once and a later brand
            // leaves the old list in place.
            if(initialzed) {
                return;
            }
            initialzed = true;
            this.brand = b;

            // clear amplifier
            this.amplifier.SelectedIndex = -1;
            // The selection is reset before clearing, so any SelectionChanged this causes finds a
            // null SelectedValue and does nothing.
            this.amplifier.Items.Clear();

            // Keeps presets of the given brand plus the neutral ones, in table order. A combo box
            // index therefore differs from the index in l.
            foreach(SET set in l) {
                if(set.brandflag == b || set.brandflag == DEVICE.BRAND.NEUTRAL) {
                    this.amplifier.Items.Add(set.label);
                }
            }
        }
        /// <summary>
        /// Applies a gain derived from the sensitivity setting. A gain of 0 stands for the 0 dBu
        /// setting and is replaced by a device-dependent value: 39 when devicetype contains "TG-5"
        /// or "H 2500", 42 for "TG-7" or "H 5000", and 35 otherwise.
        /// </summary>
        void AmpGain(float g, string devicetype)
        {   
            if (g == 0.0)
            {
                if (devicetype.Contains("TG-5") || devicetype.Contains("H 2500"))
                {
                    g = 39;
                }
                else if (devicetype.Contains("TG-7") || devicetype.Contains("H 5000"))
                {
                    g = 42;
                }
                else
                {
                    g = 35.0f;
                }
            }

            // On a change, the absolute threshold is recovered from the displayed value and
            // re-applied under the new gain. The stored threshold and the voltage stay, and only
            // the dBu reading moves. Example: stored 35.0 with gain 35 shows 0.0; switching to 32
            // re-stores 35.0 and shows 3.0. The recovered value carries the 0.1 rounding of the
            // display, and SetTresh keeps events off.
            if (this.gain != g)
            {
                float fval = this.threshold + this.gain;
                this.gain = g;
                SetTresh(fval);
            }
        }
        
        /// <summary>
        /// Reads the input sensitivity from the two low bits of the byte; for example, 0x06 &amp;
        /// 0x3 = 2 selects 0 dBu. Value 3 applies 35 dB but leaves s empty, which clears dbLabel.
        /// </summary>
        public void setAmplifierGain(byte sens_audioin_dummy8, string devicetype)
        {
            int index = sens_audioin_dummy8 & 0x3;
            string s = "";
            switch (index)
            {
                case 0:
                    s = "35 dB";
                    AmpGain(35.0f, "");
                    break;
                case 1:
                    s = "32 dB";
                    AmpGain(32.0f, "");
                    break;
                case 2:
                    s = "0 dBu";
                    AmpGain(0.0f, devicetype);
                    break;
                default:
                    AmpGain(35.0f, "");            // defaults to 35 dB
                    break;
            }
            // The label is written only when its text differs.
            if (this.dbLabel.Content.ToString() != s)
            {
                this.dbLabel.Content = s;
            }

        }

        // SetAmplifier
        public void SetAmplifier(string amp) {
            // Applies a host-chosen label with events off, so AmplifierChanged raises no Amplifier
            // event. A label that is not recognised (-1) changes nothing, not even comboboxlabel.
            enable_events = false;
            int index = AmplifierChanged(amp);
            if(index > -1) {
                amplifier.Text = amp;

                // A label with no matching item, such as "User (45 dB)", leaves SelectedIndex at
                // -1. Making the box editable lets that text show, and a list match turns editing
                // back off.
                if(amplifier.SelectedIndex==-1) {
                    amplifier.Text = amp;
                    amplifier.IsEditable = true;
                }
                else {
                    amplifier.IsEditable = false;
                }

                this.comboboxlabel = amp;
            }
            enable_events = true;
        }

        // SetAttack
        public void SetAttack(float fval) {
            // Each Set wrapper calls its private setter with events off, so host-driven values
            // update the display without echoing a Parameter event back.
            enable_events = false;
            attack(fval);
            enable_events = true;
        }
        // SetRelease
        public void SetRelease(float fval) {
            enable_events = false;
            release(fval);
            enable_events = true;
        }
        // SetLimType
        public void SetLimType(DSP.LIMITERTYPE t) {
            enable_events = false;
            type(t);
            enable_events = true;
        }
        // SetTresh
        public void SetTresh(float fval) {
            enable_events = false;
            tresh(fval);
            enable_events = true;
        }
        // SetBypass
        public void SetBypass(bool b) {
            // Without the flag, the check box change inside bypass would raise Parameter through
            // limiterbypass_Checked or limiterbypass_Unchecked.
            enable_events = false;
            bypass(b);
            enable_events = true;
        }
        /// <summary>
        /// Only reflects state: it ticks templimiteractive and swaps the note text, touching
        /// neither dynamics nor enable_events.
        /// </summary>
        public void SetLimiterActivated(bool set) {
            templimiteractive.IsChecked = set;

            if( set) { // active
                note.Text = "Note:\nTEMP Limiter parameters\nincluded in Speaker Setting";
            }
            else {
                note.Text = "Note:\nTEMP Limiter parameters not included in Speaker Setting or Bypassed";
            }
        }
        /// <summary>
        /// Copies limitereq and the limiter fields from value. type runs first and sets the preset
        /// attack and release; the explicit attack and release then overwrite them, and the last
        /// check selects the combo entry matching the final pair. Events are not disabled here, so
        /// when pastedynamics_Click calls this directly, a bypass change also raises Parameter
        /// through the check box handler.
        /// </summary>
        void parameter(ref DSP.MDYNAMICS value) {
            this.dynamics.limitereq = value.limitereq; ;
            type(value.limiter.type);
            attack(value.limiter.attack);
            tresh(value.limiter.threshold);
            release(value.limiter.release);
            bypass(value.limiter.bypass);
        }
        /// <summary>
        /// The type is not stored; it exists only as an attack/release pair (HI 0/50, MID 0/100, LO
        /// 5/150, SUB 10/200, anything else 0/150) that AttackOrReleaseChangedCheckType maps back
        /// to an index. Because attack runs before release, the new attack is briefly checked
        /// against the old release; HI to MID, for example, passes through index 1 before landing
        /// on 2.
        /// </summary>
        void type(DSP.LIMITERTYPE t) {
            switch((LIMTYPE)t) {
                case LIMTYPE.HI:
                    attack(0);
                    release(50);
                    break;
                case LIMTYPE.MID:
                    attack(0);
                    release(100);
                    break;
                case LIMTYPE.LO:
                    attack(5.0f);
                    release(150);
                    break;
                case LIMTYPE.SUB:
                    attack(10);
                    release(200f);
                    break;
                default:
                    attack(0);
                    release(150f);
                    break;

            }
        }
        /// <summary>
        /// Inverse of type: the exact preset pairs select indices 1 to 4. Any other pair, including
        /// the default 0/150, selects 0. The comparisons are exact against whole numbers, and
        /// attack and release are stored rounded to 0.1.
        /// </summary>
        void AttackOrReleaseChangedCheckType() {
            if (dynamics.limiter.attack == 0 && dynamics.limiter.release == 50) {
                limtype.SelectedIndex = 1;
            }
            else if (dynamics.limiter.attack == 0 && dynamics.limiter.release == 100) {
                limtype.SelectedIndex = 2;
            }
            else if (dynamics.limiter.attack == 5 && dynamics.limiter.release == 150) {
                limtype.SelectedIndex = 3;
            }
            else if (dynamics.limiter.attack == 10 && dynamics.limiter.release == 200) {
                limtype.SelectedIndex = 4;
            }
            else {
                limtype.SelectedIndex = 0;
            }
        }

        /// <summary>
        /// Stores the absolute threshold without limits, then shows it two ways. One is relative to
        /// gain in dBu, shown red outside -9 to 21. The other is a peak voltage, sqrt(2) x 0.775 x
        /// 10^(threshold/20). With gain 35 and a stored 35.0 that gives 0.0 dBu and 56.23 x 1.414 x
        /// 0.775 = about 61.6, shown as 62 Vpk.
        /// </summary>
        void tresh(float fval) {
            this.dynamics.limiter.threshold = fval;

            // correct unit from dBu to dB (input type)
            threshold = (float)Math.Round((double)(dynamics.limiter.threshold - this.gain),1);
            // This is the same -9 to 21 range the dBu and voltage handlers clamp to. Values
            // outside it can come from the host, from paste or from a gain change, and they are
            // shown but kept.
            if (threshold < -9 || threshold > 21)
                this.treshvalue.Foreground = Brushes.Red;
            else
                this.treshvalue.Foreground = Brushes.Black;
            string s = threshold.ToString("F1", CultureInfo.InvariantCulture) + " dBu";
            this.treshvalue.Text = s;

            s = ((Math.Sqrt(2.0) * Math.Pow(10.0, dynamics.limiter.threshold / 20f)) * 0.775).ToString("F0", CultureInfo.InvariantCulture) + " Vpk";
            this.amptreshvalue.Text = s;
        }
        /// <summary>
        /// Clamps to 0-50 ms and rounds to 0.1 before storing and showing; for example, 62.3
        /// becomes 50.0 ms.
        /// </summary>
        void attack(float fval) {
            if( fval <0) {
                fval = 0f;
            }
            else if( fval > 50) {
                fval = 50;
            }
            this.dynamics.limiter.attack = (float)Math.Round((double)fval, 1);
            string s = dynamics.limiter.attack.ToString("F1", CultureInfo.InvariantCulture) + " ms";
            this.attackvalue.Text = s;

            // check limiter type
            bool e = enable_events;
            if(e) {
                this.enable_events = false;
            }
            this.AttackOrReleaseChangedCheckType();
            if(e) {
                this.enable_events = true;
            }

        }
        /// <summary>
        /// Clamps to 10-1000 ms and rounds to 0.1, so a step down from 10.0 stays 10.0.
        /// </summary>
        void release(float fval) {
            if( fval < 10 ) {
                fval = 10;
            }
            else if( fval >1000 ) {
                fval = 1000;
            }
            this.dynamics.limiter.release = (float)Math.Round((double)fval, 1);
            string s = dynamics.limiter.release.ToString("F1", CultureInfo.InvariantCulture) + " ms";
            this.relvalue.Text = s;

            // check limiter type
            bool e = enable_events;
            if( e ) {
                this.enable_events = false;
            }
            this.AttackOrReleaseChangedCheckType();
            if( e) {
                this.enable_events = true;
            }
        }
        /// <summary>
        /// Setting IsChecked to a new value fires limiterbypass_Checked or limiterbypass_Unchecked,
        /// which call back here with the same value. The box then no longer changes, so the cycle
        /// ends; whether a Parameter event follows depends on enable_events.
        /// </summary>
        void bypass(bool ival) {
            this.dynamics.limiter.bypass = ival;
                this.limiterbypass.IsChecked = this.dynamics.limiter.bypass;
        }


        /// <summary>
        /// Steps the voltage reading down by 1 V and converts it back to an absolute threshold. The
        /// 0.1 V floor keeps Log10 defined. Example: 62 Vpk - 1 = 61, 61 / 1.096 = 55.66, and 20 x
        /// log10 of that is 34.91 dB.
        /// </summary>
        private void ampthreshvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = amptreshvalue.Text;
            if (GetGainFromString(ref s, out fval))
            {
                fval -= 1.0f;
                if (fval <= 0)
                    fval = 0.1f;

                double dval = 20 * Math.Log10(fval / (Math.Sqrt(2) * 0.775));
                // Clamps to gain-9 through gain+21, the same bounds as the dBu reading; with gain
                // 35 that is 26 to 56 dB.
                if (dval < (-9.0f + gain))
                    dval = -9.0f + gain;
                else if (dval > (21.0f + gain))
                    dval = 21.0f + gain;


                tresh((float)dval);
                RaiseEvent();
            }
            else
            {
                // On a parse failure the text is written back as read, because GetGainFromString
                // leaves s as it was.
                amptreshvalue.Text = s;
            }
        }

        /// <summary>
        /// Mirror of ValueDown with a +1 V step: 62 Vpk becomes 63, and 20 x log10(63 / 1.096) is
        /// about 35.19 dB.
        /// </summary>
        private void ampthreshvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = amptreshvalue.Text;
            if (GetGainFromString(ref s, out fval))
            {
                fval += 1.0f;
                if (fval <= 0)
                    fval = 0.1f;

                double dval = 20 * Math.Log10(fval / (Math.Sqrt(2) * 0.775));
                if (dval < (-9.0f + gain))
                    dval = -9.0f + gain;
                else if (dval > (21.0f + gain))
                    dval = 21.0f + gain;


                tresh((float)dval);
                RaiseEvent();
            }
            else
            {
                amptreshvalue.Text = s;
            }
        }

        /// <summary>
        /// Takes a typed voltage as it is. Zero or negative input becomes 0.1 V, which converts to
        /// about -20.8 dB and is then raised to the gain-9 floor.
        /// </summary>
        private void ampthreshvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = amptreshvalue.Text;
            if (GetGainFromString(ref s, out fval))
            {
                if (fval <= 0)
                    fval = 0.1f;

                double dval = 20 * Math.Log10(fval / (Math.Sqrt(2) * 0.775));
                if (dval < (-9.0f + gain))
                    dval = -9.0f + gain;
                else if (dval > (21.0f + gain))
                    dval = 21.0f + gain;

                tresh((float)dval);
                RaiseEvent();
            }
            else
            {
                amptreshvalue.Text = s;
            }
        }

        /// <summary>
        /// Discards the edit by redisplaying the stored threshold.
        /// </summary>
        private void ampthreshvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            tresh(dynamics.limiter.threshold);
        }

        /// <summary>
        /// Steps the dBu reading down by 0.1, clamps it to -9 to 21, and adds gain to get the
        /// absolute threshold; 0.0 with gain 35 stores 34.9.
        /// </summary>
        private void threshvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = treshvalue.Text;
            if (GetGainFromString(ref s, out fval))
            {
                fval -= 0.1f;
                if (fval < -9.0f)
                    fval = -9.0f;
                else if (fval > 21f)
                    fval = 21.0f;

                // correct unit from dBu to dB (input type)
                fval += this.gain;
                tresh(fval);
                RaiseEvent();
            }
            else
            {
                treshvalue.Text = s;
            }

        }

        /// <summary>
        /// Up-step counterpart: 21.0 stays 21.0, and 0.0 with gain 35 stores 35.1.
        /// </summary>
        private void threshvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = treshvalue.Text;
            if (GetGainFromString(ref s, out fval))
            {
                fval += 0.1f;
                if (fval < -9.0f)
                    fval = -9.0f;
                else if (fval > 21f)
                    fval = 21.0f;

                // correct unit from dBu to dB (input type)
                fval += this.gain;
                tresh(fval);
                RaiseEvent();
            }
            else
            {
                treshvalue.Text = s;
            }
        }

        /// <summary>
        /// A typed dBu value is clamped the same way, so 30 becomes 21 and stores 56 with gain 35.
        /// </summary>
        private void threshvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = treshvalue.Text;
            if (GetGainFromString(ref s, out fval))
            {
                if (fval < -9.0f)
                    fval = -9.0f;
                else if (fval > 21f)
                    fval = 21.0f;

                // correct unit from dBu to dB (input type)
                fval += this.gain;
                tresh(fval);
                RaiseEvent();
            }
            else
            {
                treshvalue.Text = s;
            }
        }

        private void threshvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            tresh(dynamics.limiter.threshold);
        }

        /// <summary>
        /// Steps attack down by 1 ms, and attack clamps the result, so 0.0 stays 0.0.
        /// GetTimeFromString stops at '-', so negative text fails and is written back.
        /// </summary>
        private void attackvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = attackvalue.Text;
            if (GetTimeFromString(ref s, out fval))
            {
                fval -= 1.0f;
                attack(fval);
                RaiseEvent();
            }
            else
            {
                attackvalue.Text = s;
            }

        }

        private void attackvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = attackvalue.Text;
            if (GetTimeFromString(ref s, out fval))
            {
                fval += 1.0f;
                attack(fval);
                RaiseEvent();
            }
            else
            {
                attackvalue.Text = s;
            }
        }

        /// <summary>
        /// Uses GetGainFromString, so a typed negative value parses and attack then clamps it to 0.
        /// </summary>
        private void attackvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = attackvalue.Text;
            if (GetGainFromString(ref s, out fval))
            {
                attack(fval);
                RaiseEvent();
            }
            else
            {
                attackvalue.Text = s;
            }
        }

        private void attackvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            attack(dynamics.limiter.attack);
        }

        /// <summary>
        /// Release steps of 1 ms, clamped by release to 10-1000.
        /// </summary>
        private void relvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = relvalue.Text;
            if (GetTimeFromString(ref s, out fval))
            {
                fval -= 1.0f;
                release(fval);
                RaiseEvent();
            }
            else
            {
                relvalue.Text = s;
            }
        }

        private void relvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = relvalue.Text;
            if (GetTimeFromString(ref s, out fval))
            {
                fval += 1.0f;
                release(fval);
                RaiseEvent();
            }
            else
            {
                relvalue.Text = s;
            }
        }

        /// <summary>
        /// Unlike the other ValueChanged handlers, an unparseable entry here redisplays the stored
        /// release instead of writing the text back.
        /// </summary>
        private void relvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = relvalue.Text;
            if (GetTimeFromString(ref s, out fval))
            {
                release(fval);
                RaiseEvent();
            }
            else
            {
                release(dynamics.limiter.release);
            }
        }

        private void relvalue_ValueCacelled(object sender, RoutedEventArgs e)
        {
            release(dynamics.limiter.release);
        }

        /// <summary>
        /// Reached both from clicks and from bypass setting IsChecked. RaiseEvent fires only while
        /// events are enabled, so host updates through SetBypass stay silent.
        /// </summary>
        private void limiterbypass_Checked(object sender, RoutedEventArgs e)
        {
            bypass(true);
            RaiseEvent();
        }

        private void limiterbypass_Unchecked(object sender, RoutedEventArgs e)
        {
            bypass(false);
            RaiseEvent();
        }
        
        /// <summary>
        /// Sole source of Parameter events. It attaches the current dynamics, so handlers receive
        /// all limiter fields, not only the one that changed.
        /// </summary>
        private void RaiseEvent()
        {
            if (enable_events)
            {
                // Raise a parameter event
                DynamicsParameterEventArgs args;

                args = new DynamicsParameterEventArgs(DynamicControl.ParameterEvent);
                args.dynmaics = dynamics;
                RaiseEvent(args);
            }
        }

        public static RoutedCommand CopyDynamicsCommand = new RoutedCommand("CopyDynamicsCommand", typeof(EQControl));
        public static RoutedCommand PasteDynamicsCommand = new RoutedCommand("PasteDynamicsCommand", typeof(EQControl));

        public void CopyDynamicsCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyDynamicsCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            System.Console.WriteLine("CopyDynamicsCommandExecuted");
        }

        /// <summary>
        /// Paste is offered only while the clipboard holds data in the "MDYNAMICS2" format that
        /// copydynamics_Click writes.
        /// </summary>
        public void PasteDynamicsCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = Clipboard.ContainsData("MDYNAMICS2");
        }

        public void PasteDynamicsCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// Reads Marshal.SizeOf(MDYNAMICS) bytes from the clipboard stream into unmanaged memory
        /// and rebuilds the struct from them, so the bytes must come from copydynamics_Click with
        /// the same struct layout. Returns quietly when the format is absent.
        /// </summary>
        private void pastedynamics_Click(object sender, RoutedEventArgs e)
        {
            MemoryStream stream = (MemoryStream)Clipboard.GetData("MDYNAMICS2");
            if (stream == null) return;
            DSP.MDYNAMICS data = new DSP.MDYNAMICS();

            int mysize = Marshal.SizeOf(data);
            byte[] mybytes = new byte[mysize];
            stream.Read(mybytes, 0, mysize);
            IntPtr ptr = Marshal.AllocHGlobal(mysize);
            Marshal.Copy(mybytes, 0, ptr, mysize);
            data = (DSP.MDYNAMICS)Marshal.PtrToStructure(ptr, typeof(DSP.MDYNAMICS));
            Marshal.FreeHGlobal(ptr);

            // Calling parameter rather than SetParameter keeps events enabled, and RaiseEvent then
            // sends a Parameter event with the pasted values.
            parameter(ref data);
            RaiseEvent();
        }

        /// <summary>
        /// Serialises the current dynamics byte for byte. It marshals the struct into unmanaged
        /// memory, copies that into a managed array, wraps it in a MemoryStream and puts it on the
        /// clipboard under the "MDYNAMICS2" name that paste checks for.
        /// </summary>
        private void copydynamics_Click(object sender, RoutedEventArgs e)
        {
            DSP.MDYNAMICS data = new DSP.MDYNAMICS();
            data = this.dynamics;
            int mysize = Marshal.SizeOf(data);
            byte[] mybytes = new byte[mysize];
            MemoryStream stream = new MemoryStream(mysize);
            IntPtr ptr = Marshal.AllocHGlobal(mysize);

            Marshal.StructureToPtr(data, ptr, true);
            Marshal.Copy(ptr, mybytes, 0, mysize);
            stream.Write(mybytes, 0, mysize);
            Clipboard.SetData("MDYNAMICS2", stream);
            Marshal.FreeHGlobal(ptr);
        }

        /// <summary>
        /// Turns events off while type sets the preset pair, so attack and release raise nothing,
        /// then raises a single Parameter event. Index changes made by the setters arrive with
        /// events off and are ignored here.
        /// </summary>
        private void limtype_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)
            {
                enable_events = false;
                type((DSP.LIMITERTYPE)limtype.SelectedIndex);
                enable_events = true;
                RaiseEvent();
            }
        }
        /// <summary>
        /// Looks up the label in the full preset table. On the first exact match it adopts that
        /// gain, refreshes the threshold display and returns the index within l, not within the
        /// combo box. Otherwise it accepts "User (N dB)": "User (45 dB)" splits on '(' into "User "
        /// and "45 dB)", then on ' ' into "45", giving gain 45. Anything else returns -1 and leaves
        /// gain alone.
        /// </summary>
        int AmplifierChanged(string newamp) {
            int i = 0;

            foreach(SET set in l) { 
                if( set.label == newamp) {
                    // The stored threshold is kept; the following tresh call only rederives the
                    // dBu reading under this gain, so the Vpk value stays.
                    gain = set.gain;

                    // this will adjust threshold 
                    tresh(dynamics.limiter.threshold);

                    // Host-driven calls through SetAmplifier run with events off, so only user
                    // choices raise Amplifier.
                    if(enable_events) {
                        // Raise a parameter event
                        DynamicsAmplifierEventArgs args;

                        args = new DynamicsAmplifierEventArgs(DynamicControl.AmplifierEvent);
                        args.amplifier = newamp;
                        RaiseEvent(args);
                    }
                    return i;
                }
                ++i;
            }

            // user defined dB value?
            if( newamp.Length > 4 && newamp.Substring(0,4) == "User") {
                // Needs exactly one '('. Text without a bracketed number falls through to -1.
                string[] s1 = newamp.Split('(');
                if(s1.Length == 2) {
                    s1 = s1[1].Split(' ');
                    int ival;
                    if(Int32.TryParse(s1[0], out ival)) {
                        // The clamped gain is stored, but the label keeps the typed number; "User
                        // (0 dB)", for example, uses 1 dB.
                        if( ival < 1) {
                            ival = 1;
                        }
                        else if(ival > 80) {
                            ival = 80;
                        }
                        gain = ival;

                        // this will adjust threshold 
                        tresh(dynamics.limiter.threshold);

                        if(enable_events) {
                            // Raise a parameter event
                            DynamicsAmplifierEventArgs args;

                            args = new DynamicsAmplifierEventArgs(DynamicControl.AmplifierEvent);
                            args.amplifier = newamp;
                            RaiseEvent(args);
                        }
                        // Returns 1 for any user value, and the callers only test for -1.
                        return 1;
                    }
                }
            }
            return -1;
        }
        private void amplifier_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The items are preset labels from l, so the table lookup in AmplifierChanged finds
            // them.
            if(amplifier.SelectedValue !=null) {
                string newamp = amplifier.SelectedValue.ToString();
                AmplifierChanged(newamp);
            }
        }


        /// <summary>
        /// Return or Tab commits typed text. A whole number N becomes the label "User (N dB)" and
        /// is applied with events on, so an Amplifier event follows, and IsEditable is left as it
        /// is. Any other text restores the last accepted label through SetAmplifier.
        /// </summary>
        private void amplifier_PreviewKeyDown(object sender, KeyEventArgs e) {
            if( e.Key == Key.Return || e.Key == Key.Tab) {
                e.Handled = true;
                int ival;
                if(Int32.TryParse(amplifier.Text, out ival)) {
                    string userlabel = "User (" + ival.ToString() + " dB)";
                    if(AmplifierChanged(userlabel) > -1) {
                        this.comboboxlabel = userlabel;
                    }
                }
                else {
                    this.SetAmplifier(comboboxlabel);
                }
            }
            else if(e.Key == Key.Escape) {
                // Escape acts only while the box is editable, that is, while a user label is
                // shown, and reverts to comboboxlabel.
                if(amplifier.IsEditable == true) {
                    this.SetAmplifier(comboboxlabel);
                    e.Handled = true;
                }
            }
        }
    }
}
