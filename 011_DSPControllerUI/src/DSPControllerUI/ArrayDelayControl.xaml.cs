/*
 * A WPF user control that edits one delay channel's delay amount, unit and bypass flag, plus a
 * trim gain and a polarity choice. User edits arrive as text-box and control events. Text is
 * parsed, clamped, rounded to 0.1 and written back into the text box, and then a bubbling
 * Parameter routed event carries the whole current state. The public Set methods update the
 * display with enable_events turned off so that programmatic updates raise no event. Copy and
 * paste move the MDELAY fields through the clipboard as raw marshalled bytes under the Format
 * name.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Globalization;
using System.IO;
using System.Windows.Input;
using System.Runtime.InteropServices;
using DSP;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for ArrayDelayControl.xaml
    /// </summary>
    public partial class ArrayDelayControl : UserControl
    {
       
        /// <summary>
        /// Current delay state. delay(), unit() and bypass() write into it, RaiseEvent sends it and
        /// copydelay_Click serialises it. Its unit is passed by ref to the parser, so a typed unit
        /// suffix changes it.
        /// </summary>
        private MDELAY mdelay;
        /// <summary>
        /// Last accepted trim in dB, always within -30..6 and rounded to 0.1. It is used to restore
        /// the text after bad input or a cancel.
        /// </summary>
        private float trimvalue;
        private int invvalue;
        /// <summary>
        /// False until Loaded fires and during every Set method, and RaiseEvent does nothing while
        /// it is false. Control events triggered by programmatic updates therefore stay silent.
        /// </summary>
        private bool enable_events;
        /// <summary>
        /// Bubbles up the tree. Handlers receive ArrayDelayParameterEventArgs holding delay, trim,
        /// polarity and ID.
        /// </summary>
        public static RoutedEvent ParameterEvent = EventManager.RegisterRoutedEvent("Parameter", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(ArrayDelayControl));

        public event RoutedEventHandler Parameter
        {
            add { AddHandler(ParameterEvent, value); }
            remove { RemoveHandler(ParameterEvent, value); }
        }

        public static readonly DependencyProperty CaptionProperty = DependencyProperty.Register(

        "Caption", typeof(string), typeof(ArrayDelayControl),
        new FrameworkPropertyMetadata(
        new PropertyChangedCallback(ChangeCaption)));

        public string Caption
        {
            set { SetValue(CaptionProperty, value); }
            get { return (string)GetValue(CaptionProperty); }
        }

        /// <summary>
        /// Forwards each new Caption value to UpdateCaption so the label follows the property.
        /// </summary>
        public static void ChangeCaption(DependencyObject source,
                                   DependencyPropertyChangedEventArgs e)
        {
            ArrayDelayControl ig = source as ArrayDelayControl;
            ig.UpdateCaption(e.NewValue.ToString());
        }

        void UpdateCaption(string caption)
        {
            Caption = caption;
            channellabel.Content = Caption;
        }


        /// <summary>
        /// Written only by bypass(), as the negation of the bypass flag.
        /// </summary>
        public static readonly DependencyProperty IsNotBypassedProperty = DependencyProperty.Register(

            "IsNotBypassed", typeof(Boolean), typeof(ArrayDelayControl),
            new FrameworkPropertyMetadata());

        public bool IsNotBypassed
        {
            set { SetValue(IsNotBypassedProperty, value); }
            get { return (bool)GetValue(IsNotBypassedProperty); }
        }

        /// <summary>
        /// Serves both as the clipboard data format name for copy and paste and as the key that
        /// picks the context menu wording.
        /// </summary>
        public static readonly DependencyProperty FormatProperty = DependencyProperty.Register(

            "Format", typeof(string), typeof(ArrayDelayControl),
            new FrameworkPropertyMetadata("MASTERDELAY"));

        public string Format
        {
            set { SetValue(FormatProperty, value); }
            get { return (string)GetValue(FormatProperty); }
        }

        /// <summary>
        /// Upper clamp, compared with the value from Delay.DelayInMS. With no default in the
        /// metadata it is 0 for a float, so it must be set, or every edited delay clamps to 0.
        /// </summary>
        public static readonly DependencyProperty MaxProperty = DependencyProperty.Register(
            "Max", typeof(float), typeof(ArrayDelayControl),
            new FrameworkPropertyMetadata());

        public float Max
        {
            set { SetValue(MaxProperty, value); }
            get { return (float)GetValue(MaxProperty); }
        }

        public static RoutedCommand CopyDelayCommand = new RoutedCommand("CopyDelayCommand", typeof(ArrayDelayControl));
        public static RoutedCommand PasteDelayCommand = new RoutedCommand("PasteDelayCommand", typeof(ArrayDelayControl));
        /// <summary>
        /// Fixed value passed as the third argument to every Delay conversion. Nothing in this
        /// class changes it.
        /// </summary>
        private float delaytemp = 20.0f;

        /// <summary>
        /// Maps a suffix to a unit, ignoring case, and the order of the tests matters. An exact "m"
        /// means MTR while "ms…" means MS, and "sa…" (SMP) and "u…" (US) are tested before the
        /// catch-all "s…" (SEC). An empty or unrecognised suffix such as "mm" leaves unit
        /// unchanged.
        /// </summary>
        void GetDelayUnit(ref string s, ref DELAYUNIT unit)
        {
            if (string.Compare(s, "m", true) == 0)
                unit = DELAYUNIT.MTR;
            else if (s.StartsWith("ms", true, null))
                unit = DELAYUNIT.MS;
            else if (s.StartsWith("sa", true, null))
                unit = DELAYUNIT.SMP;
            else if (s.StartsWith("f", true, null))
                unit = DELAYUNIT.FEET;
            else if (s.StartsWith("i", true, null))
                unit = DELAYUNIT.INCH;
            else if (s.StartsWith("c", true, null))
                unit = DELAYUNIT.CM;
			else if (s.StartsWith("u", true, null))
				unit = DELAYUNIT.US;
			else if (s.StartsWith("s", true, null))
                unit = DELAYUNIT.SEC;
        }

        /// <summary>
        /// Scans the text once. Digits and the first '.' or ',' (stored as '.') build the number,
        /// letters build the unit suffix, spaces are skipped, and any other character ends the
        /// scan. For example "12,5 ms" gives 12.5 and MS, and "1.2.3" stops at the second '.' and
        /// gives 1.2.
        /// </summary>
        bool GetDelayFromString(ref string s, out float fval, ref DELAYUNIT unit)
        {
            int fp = 0;
            string ss1 = "", ss = "";
            fval = 0.0f;
            foreach (char chrachter in s)
            {
                if (chrachter >= '0' && chrachter <= '9')
                    ss1 = ss1 + chrachter;
                else if ((chrachter == '.' || chrachter == ',') && fp == 0)
                {
                    if (chrachter == ',')
                        ss1 = ss1 + '.';
                    else
                        ss1 = ss1 + chrachter;
                    fp = 1;
                }
                else if (chrachter >= 'a' && chrachter <= 'z' || chrachter >= 'A' && chrachter <= 'Z')
                    ss = ss + chrachter;
                else if (chrachter == ' ')
                    continue;
                else
                    break;
            }
            // A '-' ends the scan, so "-5 ms" leaves ss1 empty and parsing fails. Letters between
            // digits are collected apart, so "1m2" reads as 12 with suffix "m".
            if (float.TryParse(ss1, NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite |
                                    NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint |
                                    NumberStyles.AllowThousands | NumberStyles.AllowExponent,
                                    CultureInfo.InvariantCulture, out fval))
            {
                // The unit changes only after the number parses, so bad text never alters
                // mdelay.unit.
                GetDelayUnit(ref ss, ref unit);
                return true;
            }
            return false;
        }

        public ArrayDelayControl()
        {
            InitializeComponent();
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Enabling events only here keeps the Checked and SelectionChanged events fired while
            // the XAML initialises from raising Parameter.
            enable_events = true;
        }

        /// <summary>
        /// Steps down by 0.1 in the displayed unit. The value is converted to milliseconds, clamped
        /// to 0..Max, and the clamped value divided by 1000 is converted back, so "5 ms" becomes
        /// 4.9 ms. Unparseable text is replaced by the last accepted value.
        /// </summary>
        private void delayvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            float fv;
            string s = delayvalue.Text;
            if (GetDelayFromString(ref s, out fv, ref mdelay.unit))
            {
            fv = fv - 0.1f;
            var m = Delay.DelayInMS(fv, mdelay.unit, delaytemp);
            if (m < 0)
                m = 0;
            else if (m > Max)
                m = Max;    
            delay(Delay.DelayInUnit(m / 1000, mdelay.unit, delaytemp));
            RaiseEvent();
            }
            else
                delay(mdelay.delayvalue); //reset wrong text
        }

        /// <summary>
        /// Same path as ValueDown, but adds 0.1 before the clamp.
        /// </summary>
        private void delayvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            float fv;
            string s = delayvalue.Text;
            if (GetDelayFromString(ref s, out fv, ref mdelay.unit))
            {
            fv = fv + 0.1f;
            var m = Delay.DelayInMS(fv, mdelay.unit, delaytemp);
            if (m < 0)
                m = 0;
            else if (m > Max)
                m = Max;    
            delay(Delay.DelayInUnit(m / 1000, mdelay.unit, delaytemp));
            RaiseEvent();
            }
            else
                delay(mdelay.delayvalue); //reset wrong text
        }

        /// <summary>
        /// Applies the typed value through the same convert, clamp, convert-back and round path,
        /// with no step.
        /// </summary>
        private void delayvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            float fv;
            string s = delayvalue.Text;
            if (GetDelayFromString(ref s, out fv, ref mdelay.unit))
            {

            var m = Delay.DelayInMS(fv, mdelay.unit, delaytemp);
            if (m < 0)
                m = 0;
            else if (m > Max)
                m = Max;    
            delay(Delay.DelayInUnit(m / 1000, mdelay.unit, delaytemp));
            RaiseEvent();
            }
            else
                delay(mdelay.delayvalue); //reset wrong text
        }

        /// <summary>
        /// Rewrites the text from the stored value, dropping the edit.
        /// </summary>
        private void delayvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            delay(mdelay.delayvalue);
        }

        /// <summary>
        /// Programmatic IsChecked changes through SetBypass also land here, but RaiseEvent is muted
        /// then.
        /// </summary>
        private void delaybypass_Checked(object sender, RoutedEventArgs e)
        {
            bypass(true);
            RaiseEvent();
        }

        private void delaybypass_Unchecked(object sender, RoutedEventArgs e)
        {
            bypass(false);
            RaiseEvent();
        }

        /// <summary>
        /// The public setters wrap the private ones with enable_events off so that callers pushing
        /// state in get no Parameter event back.
        /// </summary>
        public void SetTrim(float l)
        {
            enable_events = false;
            trim(l);
            enable_events = true;
        }
        /// <summary>
        /// Clamps to [-30, 6] dB, then rounds to one decimal. For example 7 shows "6 dB" and
        /// -12.345 shows "-12.3 dB".
        /// </summary>
        void trim(float l)
        {
            if (l > 6.0f)
                l = 6;
            else if (l < -30)
                l = -30.0f;    
            l = (float)Math.Round(l,1);
            trimvalue = l;
            string s = l.ToString(CultureInfo.InvariantCulture) + " dB";
            trimctrl.Text = s;
        }

        /// <summary>
        /// Stores the polarity as the combo box index. When SelectedIndex changes,
        /// polarity_SelectionChanged fires, so SetPol mutes events around this call.
        /// </summary>
        void pol(int ival)
        {
            invvalue = ival;
            polarityctrl.SelectedIndex = ival;
        }

        public void SetPol(int ival)
        {
            enable_events = false;
            pol(ival);
            enable_events = true;
        }
        private void polarity_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            pol(polarityctrl.SelectedIndex);
            RaiseEvent();
        }

        /// <summary>
        /// For example "-29.95 dB" parses to -29.95, steps to -30.05 and is clamped to -30. Bad
        /// text restores trimvalue.
        /// </summary>
        private void trimvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            float fv;
            string s = trimctrl.Text;
            if (GetGainFromString(ref s, out fv))
            {
            fv = fv - 0.1f;
            if (fv < -30)
                fv = -30;
            else if (fv > 6)
                fv = 6; 
            trim(fv);
            RaiseEvent();
            }
            else
                trim(trimvalue); //reset wrong text
        }

        private void trimvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            float fv;
            string s = trimctrl.Text;
            if (GetGainFromString(ref s, out fv))
            {
            fv = fv + 0.1f;
            if (fv < -30)
                fv = -30;
            else if (fv > 6)
                fv = 6;
            trim(fv);
            RaiseEvent();
            }
            else
                trim(trimvalue); //reset wrong text
        }

        /// <summary>
        /// Clamps the typed gain before trim(), which clamps and rounds again.
        /// </summary>
        private void trimvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            float fv;
            string s = trimctrl.Text;
            if (GetGainFromString(ref s, out fv))
            {
            if (fv < -30.0f)
                fv = -30.0f;
            else if (fv > 6.0)
                fv = 6.0f;
            trim(fv);
            RaiseEvent();
            }
            else
                trim(trimvalue); //reset wrong text
        }

        /// <summary>
        /// Keeps only the leading run of digits, '.', ',' and '-', with ',' turned into '.', and
        /// stops at the first other character, space included. "3,5 dB" gives 3.5. A leading space
        /// leaves the string empty and fails, and so do "1.2.3" and "1-2".
        /// </summary>
        bool GetGainFromString(ref string s, out float fval)
        {
            fval = 0.0f;
            string ss = "";
            foreach (char chrachter in s)
            {
                if ((chrachter >= '0' && chrachter <= '9') || chrachter == '.' || chrachter == ',' || chrachter == '-')
                {
                    if (chrachter == ',')
                        ss = ss + '.';
                    else
                        ss = ss + chrachter;
                }
                else
                    break;
            }
            return float.TryParse(ss, NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite |
                                    NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint |
                                    NumberStyles.AllowThousands | NumberStyles.AllowExponent,
                                    CultureInfo.InvariantCulture, out fval);
        }

        private void trimvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            trim(trimvalue);
        }

        /// <summary>
        /// Builds the payload from the stored fields, not from the text boxes. Tag must hold an
        /// integer string, since int.Parse turns it into the event's ID.
        /// </summary>
        void RaiseEvent()
        {
            if (enable_events)
            {
                var args = new ArrayDelayParameterEventArgs(ParameterEvent);
                args.delay = mdelay;
                args.ploarity = invvalue;
                args.trim = trimvalue;
                args.ID = int.Parse(Tag.ToString());
                RaiseEvent(args);
            }
        }
        /// <summary>
        /// Sets delay, then unit, then bypass, and leaves trim and polarity alone. unit()
        /// re-renders the text, so the final text shows the new number with the new unit.
        /// </summary>
        public void SetParameter(ref MDELAY dly)
        {
            enable_events = false;
            delay(dly.delayvalue);
            unit(dly.unit);
            bypass(dly.bypass);
            enable_events = true;
        }

        public void SetDelay(float fval)
        {
            enable_events = false;
            delay(fval);
            enable_events = true;
        }

        public void SetUnit(DELAYUNIT u)
        {
            enable_events = false;
            unit(u);
            enable_events = true;
        }

        public void SetBypass(bool b)
        {
            enable_events = false;
            bypass(b);
            enable_events = true;
        }

        /// <summary>
        /// Rounds to 0.1 in the current unit and renders the number with the label from
        /// Delay.GetDelayUnit, using invariant culture so the decimal point is always '.'.
        /// </summary>
        void delay(float fval)
        {
            mdelay.delayvalue = (float)Math.Round(fval, 1);
            string s = mdelay.delayvalue.ToString(CultureInfo.InvariantCulture) + " " + Delay.GetDelayUnit(ref mdelay.unit);
            delayvalue.Text = s;
        }

        /// <summary>
        /// Changes only the unit label. The stored number is not converted, so 10 in MS shown as
        /// FEET stays 10.
        /// </summary>
        void unit(DELAYUNIT unit)
        {
            mdelay.unit = unit;
            string s = mdelay.delayvalue.ToString(CultureInfo.InvariantCulture) + " " + Delay.GetDelayUnit(ref mdelay.unit);
            delayvalue.Text = s;
        }

        /// <summary>
        /// Keeps the field, the checkbox and IsNotBypassed in step.
        /// </summary>
        void bypass(bool bval)
        {
            mdelay.bypass = bval;
            delaybypass.IsChecked = bval;
            IsNotBypassed = !bval;
        }

        /// <summary>
        /// Copy is always enabled, and this handler only writes a console line. The clipboard work
        /// happens in copydelay_Click.
        /// </summary>
        public void CopyDelayCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyDelayCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            Console.WriteLine("CopyDelayCommandExecuted");
        }

        /// <summary>
        /// Paste is enabled only while the clipboard holds data under this control's Format name,
        /// so only data copied under the same Format can be pasted.
        /// </summary>
        public void PasteDelayCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = Clipboard.ContainsData(Format);
        }

        public void PasteDelayCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// Reverses copydelay_Click. It reads Marshal.SizeOf(MDELAY) bytes from the stored stream,
        /// copies them into an unmanaged block and marshals them back into an MDELAY. Delay, unit
        /// and bypass are then applied, and the Parameter event is raised because enable_events is
        /// not turned off.
        /// </summary>
        private void pastedelay_Click(object sender, RoutedEventArgs e)
        {
            MemoryStream stream = (MemoryStream)Clipboard.GetData(Format);
            MDELAY cpbd = new MDELAY();
            int size = Marshal.SizeOf(cpbd);
            byte[] bytes = new byte[size];
            stream.Read(bytes, 0, size);
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.Copy(bytes, 0, ptr, size);
            cpbd = (MDELAY)Marshal.PtrToStructure(ptr, typeof(MDELAY));
            Marshal.FreeHGlobal(ptr);
            delay(cpbd.delayvalue);
            unit(cpbd.unit);
            bypass(cpbd.bypass);
            RaiseEvent();
        }

        /// <summary>
        /// Marshals the current MDELAY into unmanaged memory, copies that block into a byte array,
        /// writes it to a MemoryStream and puts the stream on the clipboard under the Format name.
        /// </summary>
        private void copydelay_Click(object sender, RoutedEventArgs e)
        {
            MDELAY cpbd = new MDELAY();
            cpbd = mdelay;
            int size = Marshal.SizeOf(cpbd);
            byte[] bytes = new byte[size];
            MemoryStream stream = new MemoryStream(size);
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(cpbd, ptr, true);
            Marshal.Copy(ptr, bytes, 0, size);
            Marshal.FreeHGlobal(ptr);
            stream.Write(bytes, 0, size);
            Clipboard.SetData(Format, stream);
        }

        /// <summary>
        /// Renames the first two context menu items to match Format. Any other Format value leaves
        /// the headers as they are. The sender must be a Label whose context menu has at least two
        /// MenuItems.
        /// </summary>
        private void Label_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            Label l = sender as Label;
            MenuItem mi = (MenuItem)l.ContextMenu.Items.GetItemAt(0);
            if (Format == "MASTERDELAY")
            {
                mi.Header = "Copy User Delay";
                mi = (MenuItem)l.ContextMenu.Items.GetItemAt(1);
                mi.Header = "Paste User Delay";
            }
            else
            {
                if (Format == "LINEARRAYDELAY")
                {
                    mi.Header = "Copy LineArray Delay";
                    mi = (MenuItem)l.ContextMenu.Items.GetItemAt(1);
                    mi.Header = "Paste LineArray Delay";
                }
                else
                {
                    if (Format == "OUTPUTDELAY")
                    {
                        mi.Header = "Copy Output Delay";
                        mi = (MenuItem)l.ContextMenu.Items.GetItemAt(1);
                        mi.Header = "Paste Output Delay";
                    }
                }
            }
        }
    }

    /// <summary>
    /// Carries nothing beyond the routed event itself.
    /// </summary>
    public class ArrayDelayValueEventArgs : RoutedEventArgs
    {
        public ArrayDelayValueEventArgs(RoutedEvent e) : base(e)
        {

        }
    }

    public class ArrayDelayBypassEventArgs : RoutedEventArgs
    {
        public ArrayDelayBypassEventArgs(RoutedEvent e) : base(e)
        {

        }
    }

    /// <summary>
    /// Payload of the Parameter event, filled in by RaiseEvent from the control's stored state.
    /// </summary>
    public class ArrayDelayParameterEventArgs : RoutedEventArgs
    {
        public MDELAY delay;
        public float trim;
        /// <summary>
        /// The polarity combo box's selected index.
        /// </summary>
        public int ploarity;
        /// <summary>
        /// Parsed from the raising control's Tag.
        /// </summary>
        public int ID;

        public ArrayDelayParameterEventArgs(RoutedEvent e) : base(e)
        {

        }
    }
}
