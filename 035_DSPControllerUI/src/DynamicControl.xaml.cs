/*
 * Displays and edits the settings of one limiter: threshold, attack, release, type preset and
 * bypass. It also lets the user pick the amplifier whose gain turns the limiter threshold into the
 * displayed level. The public Set methods write into the private limiter copy with enable_events
 * cleared, so loading values sends no notifications. User edits go through the same private
 * setters and then call RaiseEvent, which bubbles a Parameter event carrying the whole limiter.
 * SetBrand must run before SetAmplifier, because it fills the amplifier list from the static gain
 * table filtered by brand, and amplifier changes raise their own Amplifier event with the chosen
 * label. Copy and paste move the limiter through the clipboard as the raw bytes of a marshalled
 * dynamics struct.
 */
namespace DSPControllerUI {
using System;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using System.Collections.Generic;
using System.IO;
using System.Globalization;
using System.Runtime.InteropServices;

/// <summary>
/// Interaction logic for DynamicControl.xaml
/// </summary>
public partial class DynamicControl : System.Windows.Controls.UserControl {

	/// <summary>
	/// Working copy of the limiter settings; every private setter writes here, and RaiseEvent sends
	/// it out.
	/// </summary>
	DSP.MLIMITER	limiter;
	DEVICE.BRAND	brand;
	bool			initialzed;
	string			comboboxlabel;	// if user text entry fails - restore the ComboBox with this label

	/// <summary>
	/// Amplifier gain in dB; the displayed threshold is limiter.threshold minus this. It starts at
	/// 39, like the Default table entry, and AmplifierChanged replaces it.
	/// </summary>
	public float	gain = 39;
	/// <summary>
	/// Last displayed threshold in dBu, after subtracting gain and rounding to one decimal.
	/// </summary>
	public float	threshold;

	public static RoutedCommand CopyDynamicsCommand = new RoutedCommand("CopyDynamicsCommand", typeof(EQControl));
	public static RoutedCommand PasteDynamicsCommand = new RoutedCommand("PasteDynamicsCommand", typeof(EQControl));

	// Gains for Amplifiers
	struct SET
	{
		public int gain;
		public string label;
		public DEVICE.BRAND brandflag;
	}
	/// <summary>
	/// Gain table shared by all instances and filled once by the static constructor. Its order
	/// gives the index AmplifierChanged returns, and SetBrand shows only entries whose brandflag
	/// matches the brand or is NEUTRAL.
	/// </summary>
	static List<SET> l = new List<SET>();

	/// <summary>
	/// Values are cast to and from DSP.LIMITERTYPE and the limtype SelectedIndex, so those casts
	/// rely on all three having the same order.
	/// </summary>
	enum LIMTYPE {USER=0, HI, MID, LO, SUB};

	/// <summary>
	/// Each Add stores a copy of the struct as it is at that moment, so fields that are not
	/// reassigned carry over. Later labels reuse the previous gain and brandflag until these are
	/// set again.
	/// </summary>
	static DynamicControl()
	{
		SET set;

		 // this control should be BRAND specific (filled inside amplifier ComboBox)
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
		set.label = "CL1200 ";

		set.gain = 32;
		set.brandflag = DEVICE.BRAND.GALLADEX;
		l.Add(set);
		set.label = "CL1600 ";
		l.Add(set);
		set.label = "CL2000 ";
		l.Add(set);
		set.label = "LX1600 ";
		l.Add(set);
		set.label = "LX2200 ";
		l.Add(set);
		set.label = "LX3000 ";
		l.Add(set);
		set.gain = 35;
		set.label = "L1000 (0dBu)";
		l.Add(set);
		set.gain = 29;
		set.label = "L1000 (+6dBu)";
		l.Add(set);
		set.gain = 26;
		set.label = "L1000 (26dB)";
		l.Add(set);
		set.gain = 37;
		set.label = "L1600 (0dBu)";
		l.Add(set);
		set.gain = 31;
		set.label = "L1600 (+6dBu)";
		l.Add(set);
		set.gain = 26;
		set.label = "L1600 (26dB)";
		l.Add(set);
		set.gain = 39;
		set.label = "L2400 (0dBu)";
		l.Add(set);
		set.gain = 33;
		set.label = "L2400 (+6dBu)";
		l.Add(set);
		set.gain = 26;
		set.label = "L2400 (26dB)";
		l.Add(set);
		set.gain = 39;
		set.label = "H 2500 (0dBu)";
		l.Add(set);
		set.gain = 32;
		set.label = "H 2500 (32dB)";
		l.Add(set);
		set.gain = 35;
		set.label = "H 2500 (35dB)";
		l.Add(set);
		set.gain = 42;
		set.label = "H 5000 (0dBu)";
		l.Add(set);
		set.gain = 32;
		set.label = "H 5000 (32dB)";
		l.Add(set);
		set.gain = 35;
		set.label = "H 5000 (35dB)";
		l.Add(set);
		set.gain = 32;
		set.label = "SL900";
		l.Add(set);
		set.label = "SL1200 ";
		l.Add(set);
		set.label = "SL1800 ";
		l.Add(set);
		set.label = "SL2400 ";
		l.Add(set);
		set.label = "DSA8204";
		l.Add(set);
		set.label = "DSA8206";
		l.Add(set);
		set.label = "DSA8209";
		l.Add(set);
		set.label = "DSA8212";
		l.Add(set);

		// The brand flag changes here, and every remaining entry keeps it to the end of the table.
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
		set.label = "CP1800";
		l.Add(set);
		set.label = "CP2200";
		l.Add(set);
		set.label = "CP3000S";
		l.Add(set);
		set.label = "CP4000S";
		l.Add(set);
		set.gain = 35;
		set.label = "P1200 (0dBu)";
		l.Add(set);
		set.gain = 29;
		set.label = "P1200 (+6dBu)";
		l.Add(set);
		set.gain = 26;
		set.label = "P1200 (26dB)";
		l.Add(set);
		set.gain = 37;
		set.label = "P2000 (0dBu)";
		l.Add(set);
		set.gain = 31;
		set.label = "P2000 (+6dBu)";
		l.Add(set);
		set.gain = 26;
		set.label = "P2000 (26dB)";
		l.Add(set);
		set.gain = 39;
		set.label = "P3000 (0dBu)";
		l.Add(set);
		set.gain = 33;
		set.label = "P3000 (+6dBu)";
		l.Add(set);
		set.gain = 26;
		set.label = "P3000 (26dB)";
		l.Add(set);
		set.gain = 39;
		set.label = "TG5 (0dBu)";
		l.Add(set);
		set.gain = 32;
		set.label = "TG5 (32dB)";
		l.Add(set);
		set.gain = 35;
		set.label = "TG5 (35dB)";
		l.Add(set);
		set.gain = 42;
		set.label = "TG7 (0dBu)";
		l.Add(set);
		set.gain = 32;
		set.label = "TG7 (32dB)";
		l.Add(set);
		set.gain = 35;
		set.label = "TG7 (35dB)";
		l.Add(set);
		set.gain = 32;
		set.label = "Q44 MKII";
		l.Add(set);
		set.label = "Q66 MKII";
		l.Add(set);
		set.label = "Q99";
		l.Add(set);
		set.label = "Q1212";
		l.Add(set);
		set.label = "CPS2.4";
		l.Add(set);
		set.label = "CPS2.6";
		l.Add(set);
		set.label = "CPS2.9";
		l.Add(set);
		set.label = "CPS2.12";
		l.Add(set);
	}

	// Strip formatting - just collect the digits - return false and 0 if failed
	bool GetGainFromString(ref string s, out float fval)
	{
		// Copies leading characters while they are digits, '.', ',' or '-', and stops at the first
		// other character, so "12.5 dBu" yields "12.5". Commas become dots, so either decimal mark
		// parses under the invariant culture.
		fval = 0;

		string val = "";
		foreach(char c in s)
		{
			if(c<'0' || c>'9')
				if(c != '.' && c != ',' && c!= '-')
					break;
			if(c == ',')
				val += '.';
			else
					val += c;
		}
		// An empty or malformed result, such as "-" alone or "1.2.3", makes TryParse fail and
		// return false with fval 0. The ref string is never modified.
		return float.TryParse(val,System.Globalization.NumberStyles.Float | System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.InvariantCulture.NumberFormat, out fval);
	}

	// Strip formatting - just collect the digits and .
	bool GetTimeFromString(ref string s, out float fval)
	{
		// Same scan as GetGainFromString but without '-', so "-5 ms" stops at once, leaves an
		// empty string and fails to parse.
		fval = 0;

		string val = "";
		foreach(char c in s)
		{
			if(c<'0' || c>'9')
				if(c != '.'&& c != ',')
					break;
			if(c == ',')
				val += '.';
			else
				val += c;
		}
		return float.TryParse(val,System.Globalization.NumberStyles.Float | System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.InvariantCulture.NumberFormat, out fval);
	}

	public DynamicControl() {
		this.InitializeComponent();
	}

	// Events are enabled once all controls are loaded; see XAML
	void UserControl_Loaded(object sender, System.Windows.RoutedEventArgs e) {
			// enable_events is false by default, so RaiseEvent and AmplifierChanged send nothing
			// while XAML sets the initial values.
			enable_events = true;
	}

	/// <summary>
	/// Gate for outgoing events. The Set methods clear it around their work and then set it to
	/// true, not back to its previous value.
	/// </summary>
	bool enable_events;

	// This control should be minimal - it may not have at the time of the event raised
	public static RoutedEvent AmplifierEvent = EventManager.RegisterRoutedEvent("Amplifier", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(DynamicControl));
	// Parent Control will handle this
	public event RoutedEventHandler Amplifier {
		add { AddHandler(AmplifierEvent,value); }
		remove { RemoveHandler(AmplifierEvent,value); }
	}

	/// <summary>
	/// Raised only through RaiseEvent(), with DynamicsParameterEventArgs carrying the limiter, and
	/// it bubbles up to an ancestor.
	/// </summary>
	public static RoutedEvent ParameterEvent = EventManager.RegisterRoutedEvent("Parameter", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(DynamicControl));
	// Parent Control will handle this
	public event RoutedEventHandler Parameter {
		add { AddHandler(ParameterEvent,value); }
		remove { RemoveHandler(ParameterEvent,value); }
	}

// Dependency properties

	public string Caption {
		get { return (string)GetValue(CaptionProperty); }
		set { SetValue(CaptionProperty, value); }
	}
	/// <summary>
	/// Changes go through ChangeCaption into UpdateCaption, which copies the text into
	/// channellabel.
	/// </summary>
	public static readonly DependencyProperty CaptionProperty = DependencyProperty.Register("Caption", typeof(string), typeof(DynamicControl), new FrameworkPropertyMetadata( new PropertyChangedCallback(ChangeCaption)));
	public static void ChangeCaption( DependencyObject source, DependencyPropertyChangedEventArgs e) {
		(source as DynamicControl).UpdateCaption(e.NewValue.ToString());
	}

	void UpdateCaption(string caption) {
		// Writing back the value just set does not trigger the change callback again, so this does
		// not recurse.
		Caption = caption;
		channellabel.Content = Caption;
	}

	public bool IsNotBypassed {
		get { return (bool)GetValue(IsNotBypassedProperty); }
		set { SetValue(IsNotBypassedProperty, value); }
	}
	/// <summary>
	/// Default metadata with no change callback, so nothing in this class reacts when it changes.
	/// </summary>
	public static readonly DependencyProperty IsNotBypassedProperty = DependencyProperty.Register("IsNotBypassed", typeof(bool), typeof(DynamicControl), new FrameworkPropertyMetadata());


	// Set Limiter parameters directly - control must be initialized (SetBrand())
	public void SetParameter(ref DSP.MLIMITER limiter) {
		enable_events = false;
		parameter(ref limiter);
		enable_events = true;
	}

	// Need to know the brand in order to fill in Amplifier ComboBox (may change Gain)
	public void SetBrand(DEVICE.BRAND b) {
		// The amplifier list is rebuilt from the table so that SetAmplifier can later match by
		// label.
		initialzed = true;
		brand = b;
		amplifier.SelectedIndex = -1; // because of the brand change
		amplifier.Items.Clear();

		// The neutral User and Default entries come first because the table lists them first.
		foreach(SET s in l)
			if(s.brandflag == b || s.brandflag == DEVICE.BRAND.NEUTRAL)
				amplifier.Items.Add(s.label);
	}

	// Set the Amplifier directly - Control must be initialized (SetBrand()) first
	public void SetAmplifier(string amp) {
		enable_events = false;
		// Updates gain and the threshold display; with events off it raises no Amplifier event. A
		// table label or a "User (n dB)" label returns 0 or more, and unrecognised text leaves the
		// combobox as it is.
		int index = AmplifierChanged(amp);
		if(index > -1) {
			amplifier.Text = amp;
			 // user entered gain?
			if(amplifier.SelectedIndex == -1) {
				amplifier.Text = amp;
				amplifier.IsEditable = true;
			}
			else
				amplifier.IsEditable = false;

			comboboxlabel = amp;
		}
		enable_events = true;
	}

	// Attack in ms - important, no events here!!
	public void SetAttack(float fval) {
		enable_events = false;
		// attack clamps to 0..50 ms and may change the limtype selection; with the flag cleared,
		// that selection change sends nothing.
		attack(fval);
		enable_events = true;
	}
	// Release in ms  - important, no events here!!
	public void SetRelease(float fval) {
		enable_events = false;
		// release clamps to 10..1000 ms.
		release(fval);
		enable_events = true;
	}

	// Type  - important, no events here!!
	public void SetLimType(DSP.LIMITERTYPE t) {
		enable_events = false;
		// type overwrites attack and release with the preset times.
		type(t);
		enable_events = true;
	}

	// Threshold in dBu - important, no events here!!
	public void SetTresh(float fval) {
		enable_events = false;
		// Stored as limiter.threshold; the text box shows this value minus gain.
		tresh(fval);
		enable_events = true;
	}

	// Bypass - important, no events here!!
	public void SetBypass(bool b) {
		enable_events = false;
		// Changing limiterbypass.IsChecked raises its Checked or Unchecked event, and with the
		// flag cleared any RaiseEvent from those handlers sends nothing.
		bypass(b);
		enable_events = true;
	}

	public void SetLimiterActivated(bool set) {
		// Unlike the other setters this does not touch enable_events; it only updates the checkbox
		// and the note.
		templimiteractive.IsChecked = set;
		if(set)
			note.Text = "Note:\nTEMP Limiter parameters\nincluded in Speaker Setting";
		else
			note.Text = "Note:\nTEMP Limiter parameters not included in Speaker Setting or Bypassed";
	}

	/// <summary>
	/// The argument shadows the field, and each setter copies its part into the field. Order
	/// matters: type writes the preset times, then the stored attack and release replace them, and
	/// each of those re-derives the limtype selection.
	/// </summary>
	void parameter(ref DSP.MLIMITER limiter) {
		type(limiter.type);
		attack(limiter.attack);
		tresh(limiter.threshold);
		release(limiter.release);
		bypass(limiter.bypass);
	}

	void type(DSP.LIMITERTYPE t) {
		// Values outside the enum go to default, the same as USER: 0 ms attack and 150 ms release.
		// That pair maps back to USER, because LO needs 5/150.
		switch((LIMTYPE)t) {
			case LIMTYPE.HI :	// 50
				attack(0);
				release(50);
				break;
			case LIMTYPE.MID :	// 100
				attack(0);
				release(100);
				break;
			case LIMTYPE.LO :	// 150
				attack(5);
				release(150);
				break;
			case LIMTYPE.SUB :	// 200
				attack(10);
				release(200);
				break;
			case LIMTYPE.USER :
			default :
				attack(0);
				release(150);		//default no type - user is 150
				break;
		}
	}
	/// <summary>
	/// Maps the current attack/release pair back to a preset index, and any other pair, such as
	/// attack 1 with release 50, selects USER. Both values are rounded to one decimal and the
	/// presets are whole numbers, so exact comparison can match.
	/// </summary>
	void AttackOrReleaseChangedCheckType() {
		if(limiter.attack == 0 && limiter.release == 50)		//hi
			limtype.SelectedIndex = (int)LIMTYPE.HI;
		else if(limiter.attack == 0 && limiter.release == 100)	//mid
				limtype.SelectedIndex = (int)LIMTYPE.MID;
		else if(limiter.attack == 5 && limiter.release == 150)	//lo
				limtype.SelectedIndex = (int)LIMTYPE.LO;
		else if(limiter.attack == 10 && limiter.release == 200)	//sub
				limtype.SelectedIndex = (int)LIMTYPE.SUB;
		else
			limtype.SelectedIndex = 	(int)LIMTYPE.USER;

	}
	void tresh(float fval) {
		limiter.threshold = fval;

		// Example: a limiter threshold of 30 with gain 39 shows -9 dBu in black, while 29.9 shows
		// -9.1 dBu in red.
		threshold = (float)Math.Round(limiter.threshold - gain, 1);
		if(threshold < -9f )
			treshvalue.Foreground = Brushes.Red;
		else
			treshvalue.Foreground = Brushes.Black;

		var newval = threshold.ToString(CultureInfo.InvariantCulture) + " dBu";
		treshvalue.Text = newval;

		// Treats limiter.threshold as dBu and converts it to peak volts: 0 dBu is 0.775 V rms,
		// times √2 for peak. For example, 39 gives about 98 Vpk, shown without decimals.
		newval = ((Math.Sqrt(2d) * Math.Pow(10d, limiter.threshold/20f) * 0.775)).ToString("F0", CultureInfo.InvariantCulture) + " Vpk";
		amptreshvalue.Text = newval;
	}

	void attack(float fval) {
		if(fval<0)
			fval = 0;
		else
		if(fval>50)
			fval = 50;

		limiter.attack = (float)Math.Round(fval,1);
		var newval = limiter.attack.ToString(CultureInfo.InvariantCulture) + " ms";
		attackvalue.Text = newval;

		// Silences the limtype change made by AttackOrReleaseChangedCheckType and turns the flag
		// back on only if it was on, so a caller's cleared flag stays cleared.
		bool state = enable_events;
		if(state)
			enable_events = false;

		AttackOrReleaseChangedCheckType();

		if(state)
			enable_events = true;
	}
	void release(float fval) {
		if(fval < 10)
			fval = 10;
		else
		if(fval>1000)
			fval = 1000;

		limiter.release = (float)Math.Round(fval, 1);
		var newval = limiter.release.ToString(CultureInfo.InvariantCulture) + " ms";
		relvalue.Text = newval;

		// Same silencing as in attack.
		bool state = enable_events;
		if(state)
			enable_events = false;

		AttackOrReleaseChangedCheckType();

		if(state)
			enable_events = true;
	}
	void bypass (bool ival) {
		limiter.bypass = ival;
		// If a Checked handler calls back into here, the box already holds the value, so no
		// further event follows.
		limiterbypass.IsChecked = limiter.bypass;
	}

	void ampthreshvalue_ValueDown(object sender, System.Windows.RoutedEventArgs e) {
		float val;
		string s = amptreshvalue.Text;
		if(GetGainFromString(ref s,out val)) {
			// Steps the peak voltage by 1 V before converting back. "98 Vpk" parses as 98, and 97
			// V gives about 38.9 dBu.
			val--;
			if(val<=0) {
				tresh(limiter.threshold);
				return;
			}
			// Inverse of the Vpk display: dBu = 20 * log10(V / (sqrt(2) * 0.775)). A value of 0 or
			// less has no logarithm, so the current threshold is kept.
			double val2 =  20 * Math.Log10(val/(Math.Sqrt(2d) * 0.775));
			tresh((float)val2);
			RaiseEvent();
		}
		else
			amptreshvalue.Text = s;
	}
	void ampthreshvalue_ValueUp(object sender, System.Windows.RoutedEventArgs e) {
		float val;
		string s = amptreshvalue.Text;
		if(GetGainFromString(ref s,out val)) {
			// The reconverted threshold is not rounded, so limiter.threshold keeps fractional dBu
			// while the text shows whole volts.
			val ++;
			if(val<=0) {
				tresh(limiter.threshold);
				return;
			}
			double val2 =  20 * Math.Log10(val/(Math.Sqrt(2d) * 0.775));
			tresh((float)val2);
			RaiseEvent();
		}
		else
			amptreshvalue.Text = s;
	}
	void ampthreshvalue_ValueChanged(object sender, System.Windows.RoutedEventArgs e) {
		float val;
		string s = amptreshvalue.Text;
		// Typed volts are converted directly, with no step.
		if(GetGainFromString(ref s,out val)) {
			if(val<=0) {
				tresh(limiter.threshold);
				return;
			}
			double val2 =  20 * Math.Log10(val/(Math.Sqrt(2d) * 0.775));
			tresh((float)val2);
			RaiseEvent();
		}
		else
			amptreshvalue.Text = s;
	}

	void ampthreshvalue_ValueCancelled(object sender, System.Windows.RoutedEventArgs e) {
		// Redraws both texts from the stored threshold and discards the edit.
		tresh(limiter.threshold);
	}

	void threshvalue_ValueDown(object sender, System.Windows.RoutedEventArgs e) {
		float val;
		string s = treshvalue.Text;
		if(GetGainFromString(ref s,out val)) {
			// The display shows threshold minus gain, so the stepped value has gain added back.
			// With gain 39, -9 shown becomes 29.9 stored.
			val -= .1f;
			val += gain;
			tresh(val);
			RaiseEvent();
		}
		else
			treshvalue.Text = s;
	}
	void threshvalue_ValueUp(object sender, System.Windows.RoutedEventArgs e) {
		float val;
		string s = treshvalue.Text;
		if(GetGainFromString(ref s,out val)) {
			val += .1f;
			val += gain;
			tresh(val);
			RaiseEvent();
		}
		else
			treshvalue.Text = s;
	}
	void threshvalue_ValueChanged(object sender, System.Windows.RoutedEventArgs e) {
		float val;
		string s = treshvalue.Text;
		if(GetGainFromString(ref s,out val)) {
			// The typed display value plus gain gives the stored threshold: "-12 dBu" with gain 32
			// stores 20.
			val += gain;
			tresh(val);
			RaiseEvent();
		}
		else
			treshvalue.Text = s;
	}
	void threshvalue_ValueCancelled(object sender, System.Windows.RoutedEventArgs e) {
		tresh(limiter.threshold);
	}

	void attackvalue_ValueDown(object sender, System.Windows.RoutedEventArgs e) {
		float val;
		string s = attackvalue.Text;
		if(GetTimeFromString(ref s,out val)) {
			// Steps by 1 ms; attack clamps the result, so going below 0 stays at 0.
			val --;
			attack(val);
			RaiseEvent();
		}
		else
			attackvalue.Text = s;
	}
	void attackvalue_ValueUp(object sender, System.Windows.RoutedEventArgs e) {
		float val;
		string s = attackvalue.Text;
		if(GetTimeFromString(ref s, out val)) {
			val ++;
			attack(val);
			RaiseEvent();
		}
		else
			attackvalue.Text = s;
	}
	void attackvalue_ValueChanged(object sender, System.Windows.RoutedEventArgs e) {
		float val;
		string s = attackvalue.Text;
		// This parse accepts '-', and attack then clamps a negative entry to 0.
		if(GetGainFromString(ref s, out val)) {
			attack(val);
			RaiseEvent();
		}
		else
			attackvalue.Text = s;
	}
	void attackvalue_ValueCancelled(object sender, System.Windows.RoutedEventArgs e) {
		// Redraws the stored attack, which is already in range, and discards the edit.
		attack(limiter.attack);
	}

	void relvalue_ValueDown(object sender, System.Windows.RoutedEventArgs e) {
		float val;
		string s = relvalue.Text;
		if(GetTimeFromString(ref s,out val)) {
			// release clamps, so stepping below 10 ms stays at 10.
			val --;
			release(val);
			RaiseEvent();
		}
		else
			relvalue.Text = s;
	}
	void relvalue_ValueUp(object sender, System.Windows.RoutedEventArgs e) {
		float val;
		string s = relvalue.Text;
		if(GetTimeFromString(ref s,out val)) {
			val ++;
			release(val);
			RaiseEvent();
		}
		else
			relvalue.Text = s;
	}
	void relvalue_ValueChanged(object sender, System.Windows.RoutedEventArgs e) {
		float val;
		string s = relvalue.Text;
		// Text that fails to parse, such as an entry starting with '-', is replaced by the stored
		// release.
		if(GetTimeFromString(ref s, out val)) {
			release(val);
			RaiseEvent();
		}
		else
			release(limiter.release);
	}

	void relvalue_ValueCacelled(object sender, System.Windows.RoutedEventArgs e) {
		release(limiter.release);
	}

	void limiterbypass_Checked(object sender, System.Windows.RoutedEventArgs e) {
		// Also reached when bypass sets the checkbox; RaiseEvent then sends only if enable_events
		// is on.
		bypass(true);
		RaiseEvent();
	}

	void limiterbypass_Unchecked(object sender, System.Windows.RoutedEventArgs e) {
		bypass(false);
		RaiseEvent();
	}


	/// <summary>
	/// The single exit for parameter notifications. The args carry the whole limiter, not only the
	/// changed field.
	/// </summary>
	void RaiseEvent() {
		if(enable_events) {
			var args = new DynamicsParameterEventArgs(ParameterEvent);
			args.limiter = limiter;
			RaiseEvent(args);
		}
	}


	public void CopyDynamicsCommandCanExecute(object sender, CanExecuteRoutedEventArgs e) {
		e.CanExecute = true;
	}

	public void CopyDynamicsCommandExecuted(object sender, ExecutedRoutedEventArgs e) {
		Console.WriteLine("CopyDynamicsCommandExecuted");
	}

	public void PasteDynamicsCommandCanExecute(object sender, CanExecuteRoutedEventArgs e) {
		// Paste is enabled only while the clipboard holds data under the MLIMITER format that
		// copydynamics_Click writes.
		e.CanExecute = Clipboard.ContainsData("MLIMITER");
	}

	public void PasteDynamicsCommandExecuted(object sender, ExecutedRoutedEventArgs e) {
		e.Handled =true;
	}

	// paste a whole strip from the Clipboard - its compatible
	void pastedynamics_Click(object sender, System.Windows.RoutedEventArgs e) {
		// stream is generic - if not right type an exception should be raised
		var stream = (MemoryStream)Clipboard.GetData("MLIMITER");
		// Rebuilds the struct from raw bytes: it reads Marshal.SizeOf bytes, copies them to
		// unmanaged memory, marshals them back and frees the block. Only the limiter part is
		// applied.
		DSP.MDYNAMICS  d = new DSP.MDYNAMICS();
		var size = Marshal.SizeOf(d);
		var temp = new byte[size];
		stream.Read(temp, 0, size);
		var p = Marshal.AllocHGlobal(size);
		Marshal.Copy(temp, 0, p, size);
		d = (DSP.MDYNAMICS)Marshal.PtrToStructure(p, typeof(DSP.MDYNAMICS));
		Marshal.FreeHGlobal(p);

		parameter(ref d.limiter);

		// Sends the pasted limiter to the parent.
		RaiseEvent();
	}

	// copy the display to the Clipboard
	void copydynamics_Click(object sender, System.Windows.RoutedEventArgs e) {
		// Wraps the limiter in a dynamics struct so that the clipboard bytes have the layout
		// pastedynamics_Click reads; the other fields keep their defaults.
		var d = new DSP.MDYNAMICS();
		d.limiter = limiter;

		var size = Marshal.SizeOf(d);
		var bytes = new byte[size];
		var stream = new MemoryStream(size);
		var p = Marshal.AllocHGlobal(size);
		Marshal.StructureToPtr(d, p, true);
		Marshal.Copy(p,bytes,0,size);
		stream.Write(bytes, 0, size);
		// The clipboard keeps the MemoryStream under the custom MLIMITER format.
		Clipboard.SetData("MLIMITER", stream);
		Marshal.FreeHGlobal(p);
	}

	/// <summary>
	/// Ignores selection changes made in code while the flag is cleared, such as those from
	/// AttackOrReleaseChangedCheckType.
	/// </summary>
	void limtype_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e) {
		if(!enable_events)
			return;

		enable_events = false;
		// Applying the preset re-evaluates the selection, so this is silenced to avoid re-entering
		// this handler; one Parameter event follows.
		type((DSP.LIMITERTYPE)limtype.SelectedIndex);
		enable_events = true;
		RaiseEvent();
	}

	// returns the index in the gain list, 1 for a valid user gain or -1 if not matched
	int AmplifierChanged(string newamp) {
		// Linear search by exact label. On a match, gain takes the table value, the threshold
		// display is redrawn, and an Amplifier event goes out only when events are on. index stops
		// at the match, so index < l.Count means found.
		int index = 0;
		foreach(SET s in l) {
			if(s.label == newamp) {
				gain = s.gain;
				tresh(limiter.threshold);
				if(!enable_events)
					break;
				var args = new DynamicsAmplifierEventArgs(AmplifierEvent);
				args.amplifier = newamp;
				RaiseEvent(args);
				break;
			}
			index++;
		}
		if(index < l.Count)
			return index;

		// make undefined unique e.g. "User (x)" x [1..80] dB
		if(newamp.Length > 4 && newamp.Substring(0, 4) == "User") {	// only if "User *" with * = brand...
			var items = newamp.Split('(');
			if(items.Length == 2) {
				var items2 = items[1].Split(' ');
				int val;
				if(int.TryParse(items2[0], out val)) {
					if(val < 1)
						val = 1;
					else
					if(val > 80)
						val = 80;
					gain = val;
					tresh(limiter.threshold);
					if(enable_events) {
						var args = new DynamicsAmplifierEventArgs(AmplifierEvent);
						args.amplifier =  newamp;
						RaiseEvent(args);
					}
					return 1;	// valid
				}
			}
		}
		// Any other text leaves gain unchanged.
		return -1;
	}

	// user changed amplifier drop down
	void amplifier_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e) {

		// SelectedValue is null while SetBrand clears the list, so nothing is applied then.
		if( amplifier.SelectedValue != null) {
			string newamp = amplifier.SelectedValue.ToString();
			AmplifierChanged(newamp);
	   }
	}

	void amplifier_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e) {
		if(e.Key == System.Windows.Input.Key.Return || e.Key == System.Windows.Input.Key.Tab) { // user tabbed
			// Handled keeps the key from the ComboBox's own processing.
			e.Handled = true;
			int val;
			// A bare number like "45" becomes "User (45 dB)", and that label replaces the text
			// when accepted.
			if(int.TryParse(amplifier.Text,out val)) {	// assume user just entered number in dB
				string s = "User (" + val.ToString() + " dB)";
				if(AmplifierChanged(s) > 0) {
					amplifier.Text = s;
					return;
				}
			}
			else {	// user alterd text
				// For edited text like "User (45.7dB)", the part after '(' is parsed up to the
				// first character that is not part of a number and cut to an int, here 45.
				string[] items = amplifier.Text.Split(new char[]{'(', ')'});
				if(items.Length >= 2) {
					float f;
					if(GetGainFromString(ref items[1], out f)) {
						val = (int)f;
						AmplifierChanged("User (" + val.ToString() + " dB)");
						return;
					}
					else {
						// No number found, so the last accepted label is restored through
						// SetAmplifier, which silences events.
						SetAmplifier(comboboxlabel);
						return;
					}
				}
				else {
					SetAmplifier(comboboxlabel);
					return;
				}
			}
		}
		else
		if(e.Key == System.Windows.Input.Key.Escape) {
			// Reverts only while the box is editable, that is, showing a user gain; a fixed
			// selection needs no restore.
			if(amplifier.IsEditable == true) {
				SetAmplifier(comboboxlabel);
				e.Handled = true;
			}
		}
	}
}
}
