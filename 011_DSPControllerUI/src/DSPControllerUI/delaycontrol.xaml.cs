/*
 * Edits one delay setting, made of a value, a unit and a bypass flag held in mdelay, through a
 * text field that accepts typed values such as "12,5 ms", arrow clicks and a bypass box. Each edit
 * is parsed, clamped in milliseconds against Max, written back into mdelay and the display, then
 * reported upward as a bubbling Parameter event tagged with the control's numeric Tag. The public
 * Set methods let the owner push values in with enable_events switched off so no event is raised,
 * and events also stay off until the control has loaded. The whole delay can be copied to and
 * pasted from the clipboard as marshalled bytes stored under the Format string.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media.Animation;
using System.Windows.Threading;
using System.Runtime.InteropServices;
using QuasaRel;
using System.Windows.Markup;
using System.Globalization;
using System.IO;


namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for delaycontrol.xaml
    /// </summary>
    public partial class DelayControl : UserControl
    {
        #region variables

        /// <summary>
        /// Passed to every conversion to and from milliseconds in DSP.Delay; nothing in this class
        /// changes it.
        /// </summary>
        private float delaytemp = 20;
        /// <summary>
        /// Amount one arrow click adds or removes, in the current unit; SetUnit makes it 0.001 for
        /// SEC and 0.1 for every other unit.
        /// </summary>
        private float step_= 0.1f ;
        /// <summary>
        /// Last accepted delay state; the display text, the bypass box and every raised event are
        /// taken from it.
        /// </summary>
        private DSP.MDELAY mdelay;

        /// <summary>
        /// Bubbles from this control to its ancestors and carries the DelayParameterEventArgs built
        /// by RaiseEvent.
        /// </summary>
        public static RoutedEvent ParameterEvent = System.Windows.EventManager.RegisterRoutedEvent(
            "Parameter", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(DelayControl));

        public static readonly DependencyProperty CaptionProperty = DependencyProperty.Register("Caption",
            typeof(string), typeof(DelayControl),
            new FrameworkPropertyMetadata(new PropertyChangedCallback(ChangeCaption)));

        /// <summary>
        /// Kept as the inverse of the bypass flag by bypass().
        /// </summary>
        public static readonly DependencyProperty IsNotBypassedProperty =
              DependencyProperty.Register("IsNotBypassed",
              typeof(bool), typeof(DelayControl),
               new FrameworkPropertyMetadata());

        /// <summary>
        /// Clipboard format name used by copy and paste, and the value that picks the context menu
        /// wording; defaults to MASTERDELAY.
        /// </summary>
        public static readonly DependencyProperty FormatProperty = 
            DependencyProperty.Register("Format", typeof(string), typeof(DelayControl), new FrameworkPropertyMetadata("MASTERDELAY"));

        /// <summary>
        /// Upper limit in milliseconds for every edited value. No default is given, so it is 0
        /// until set and clamping then holds every edit at 0.
        /// </summary>
        public static readonly DependencyProperty MaxProperty =
            DependencyProperty.Register("Max", typeof(float), typeof(DelayControl), new FrameworkPropertyMetadata());


        /// <summary>
        /// Gates RaiseEvent: false until UserControl_Loaded runs and while the Set methods push
        /// values in.
        /// </summary>
        private bool enable_events = false;


        public static RoutedCommand CopyDelayCommand = new RoutedCommand("CopyDelayCommand",typeof(DelayControl));
        public static RoutedCommand PasteDelayCommand = new RoutedCommand("PasteDelayCommand",typeof(DelayControl));

        #endregion

        #region methods

        /// <summary>
        /// Maps unit text to a DSP.DELAYUNIT, ignoring case. Order matters: an exact m is tested
        /// before the ms prefix, and sa and ms before plain s, so "sample" gives SMP and "sec"
        /// gives SEC. Text that matches none of the tests leaves unit as it was.
        /// </summary>
        private void GetDelayUnit(ref string s,ref DSP.DELAYUNIT unit)
        {
            if (String.Compare(s, "m", true) == 0)
            {
                unit = DSP.DELAYUNIT.MTR;
            }
            else if (s.StartsWith("ms", true, null))
            {
                unit = DSP.DELAYUNIT.MS;
            }
            else if (s.StartsWith("sa", true, null))
            {
                unit = DSP.DELAYUNIT.SMP;
            }
            else if (s.StartsWith("f", true, null))
            {
                unit = DSP.DELAYUNIT.FEET;
            }
            else if (s.StartsWith("i", true, null))
            {
                unit = DSP.DELAYUNIT.INCH;
            }
            else if (s.StartsWith("c", true, null))
            {
                unit = DSP.DELAYUNIT.CM;
            }
            else if (s.StartsWith("u", true, null))
            {
                unit = DSP.DELAYUNIT.US;
            }
            else if (s.StartsWith("s", true, null))
            {
                unit = DSP.DELAYUNIT.SEC;
            }

        }
        /// <summary>
        /// Scans s left to right: digits go to the number, the first '.' or ',' becomes '.',
        /// letters go to the unit text and spaces are skipped; a second separator or any other
        /// character ends the scan. For "12,5 ms" the number is "12.5" and the unit MS. A leading
        /// '-' ends the scan at once, so "-5" gives no digits, parsing fails and false is returned
        /// with unit untouched.
        /// </summary>
        private bool GetDelayFromString(ref string s,out float fval,ref DSP.DELAYUNIT unit)
        {
            bool bdecsep = false;
            string sval = "";
            string st = "";

            foreach (char  c in s)
            {
                if ((c>='0')&&(c<='9'))
                {
                    sval+=c;
                    continue;
                }
                if ((c=='.')||(c==','))
                {
                    if (!bdecsep)
                    {
                        if (c == ',') sval += '.';
                        else sval += c;
                        bdecsep = true;
                        continue;
                    }
                    else break;
                }
                if (((c>='a')&&(c<='z'))||((c>='A')&&(c<='Z')))
                {
                    st += c;
                    continue;
                }
                if (c == ' ') continue;
                break;
            }

            // Invariant culture makes the '.' inserted above always read as the decimal point; the
            // unit is only updated when the number parses.
            if (float.TryParse(sval,NumberStyles.Float|NumberStyles.AllowThousands,CultureInfo.InvariantCulture,out fval))
            { 
                GetDelayUnit(ref st, ref unit);
                return true;
            }
            else return false;  
            

        }
       
       
        #endregion

        #region properties

        public event System.Windows.RoutedEventHandler Parameter
        {
            add { this.AddHandler(ParameterEvent, value); }
            remove { this.RemoveHandler(ParameterEvent, value); }
        }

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
        /// Property-changed callback for Caption; it hands the new value to UpdateCaption on the
        /// changed control.
        /// </summary>
        public static void ChangeCaption(DependencyObject source, DependencyPropertyChangedEventArgs e)
        {
            (source as DelayControl).UpdateCaption(e.NewValue.ToString());

        }

        /// <summary>
        /// Setting Caption to the value it already has does not fire the callback again in WPF, so
        /// this only copies the text into channellabel.
        /// </summary>
        void UpdateCaption(string caption)
        {
            Caption = caption;
            channellabel.Content = Caption;
        }
        public bool IsNotBypassed
        {
            get { return (bool)GetValue(IsNotBypassedProperty); }
            set { SetValue(IsNotBypassedProperty, value); }
        }
        public string Format
        {
            get { return (string)GetValue(FormatProperty); }
            set { SetValue(FormatProperty, value); }
        }
        public float Max
        {
            get { return (float)GetValue(MaxProperty); }
            set { SetValue(MaxProperty, value); }
        }
        #endregion

                       
        public DelayControl()
        {
            InitializeComponent();

        }

        /// <summary>
        /// Events start only after load, so values set while the control is being built raise
        /// nothing.
        /// </summary>
        void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            enable_events = true;
        }       

        #region Arrows
       /// <summary>
       /// Parses the shown text, lowers it by step_ in its own unit, converts it to milliseconds,
       /// clamps it to 0..Max and shows it converted back into the unit.
       /// </summary>
       void delayvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            float val;
            float valms;


            string sval = delayvalue.Text;

            // mdelay.unit is passed by ref, so a unit typed into the text replaces the control's
            // unit before the conversion.
            if (GetDelayFromString(ref sval, out val,ref mdelay.unit))
            {
                val -= step_;
                valms = DSP.Delay.DelayInMS(val, mdelay.unit, delaytemp);
                if (valms<0)valms=0;
                else if (valms>Max) valms=Max;

                // The clamped milliseconds are divided by 1000 before DelayInUnit turns them back
                // into mdelay.unit; delay() then rounds and displays the result.
                delay(DSP.Delay.DelayInUnit(valms/1000.0f,mdelay.unit,delaytemp));
                RaiseEvent();


            }
            else
            {
                // Parsing failed and GetDelayFromString does not change sval, so the same text is
                // written back and no event is raised.
                delayvalue.Text = sval;
            }

        }


        /// <summary>
        /// Same steps as ValueDown, but adds step_.
        /// </summary>
        void delayvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            float val;
            float valms;
            string sval = delayvalue.Text;
            if (GetDelayFromString(ref sval, out val, ref mdelay.unit))
            {
                val += step_;
                valms = DSP.Delay.DelayInMS(val, mdelay.unit, delaytemp);
                if (valms < 0) valms = 0;
                else if (valms > Max) valms = Max;

                delay(DSP.Delay.DelayInUnit(valms / 1000.0f, mdelay.unit, delaytemp));
                RaiseEvent();
            }
            else
            {
                delayvalue.Text = sval;
            }
        }


        /// <summary>
        /// Applies a typed value with the same parse and clamp as the arrows but no step;
        /// unparsable text is replaced by the last accepted value from mdelay.
        /// </summary>
        void delayvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            float val;
            float valms;

            string sval = delayvalue.Text;
            if (GetDelayFromString(ref sval, out val, ref mdelay.unit))
            {
                valms = DSP.Delay.DelayInMS(val, mdelay.unit, delaytemp);

                if (valms < 0) valms = 0;
                else if (valms > Max) valms = Max;
                delay(DSP.Delay.DelayInUnit(valms / 1000.0f, mdelay.unit, delaytemp));
                RaiseEvent();

            }
            else
            {
                delay(mdelay.delayvalue);
            }
        }
        /// <summary>
        /// Discards the edit by showing the last accepted value again.
        /// </summary>
        void delayvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            delay(mdelay.delayvalue);
        }

        void delaybypass_Checked(object sender, RoutedEventArgs e)
        {
            
            bypass(true);
            RaiseEvent();
        }


        void delaybypass_Unchecked(object sender, RoutedEventArgs e)
        {
            bypass(false);
            RaiseEvent();
        }
        #endregion


        /// <summary>
        /// Raises Parameter with the current mdelay and an ID only while enable_events is true. Tag
        /// must hold something whose string form parses as an int, or int.Parse throws.
        /// </summary>
        void RaiseEvent()
        {
            if (enable_events)
            {

                DelayParameterEventArgs args = new DelayParameterEventArgs(ParameterEvent);
                args.delay = mdelay;
                args.ID = int.Parse(this.Tag.ToString());
           
                RaiseEvent(args);
            }
        }
        /// <summary>
        /// Loads value, unit and bypass from the owner without raising Parameter; the value is
        /// shown first and then relabelled by SetUnit.
        /// </summary>
        public void SetParameter(ref DSP.MDELAY dly)
        {
            enable_events = false;
            delay(dly.delayvalue);
            SetUnit(dly.unit);
            enable_events = false;
            bypass(dly.bypass);
            enable_events = true;
        }

        /// <summary>
        /// Pushes only the value, keeping the current unit, without raising Parameter.
        /// </summary>
        public void SetDelay(float fval)
        {
            enable_events = false;
            delay(fval);
            enable_events = true;
        }

        /// <summary>
        /// Changes the unit label and arrow step without converting the stored number: a value of
        /// 20 stays 20 in the new unit.
        /// </summary>
        public void SetUnit(DSP.DELAYUNIT u)
        {
            enable_events = false;
            if (u == DSP.DELAYUNIT.SEC) step_ = 0.001f;
            else step_ = 0.1f;
            unit(u);
            // Re-enabling here also re-enables events inside SetParameter, which turns them off
            // again before bypass is applied.
            enable_events = true;
        }

        /// <summary>
        /// Setting delaybypass.IsChecked fires Checked or Unchecked when the state changes, and
        /// those handlers call RaiseEvent; events are off here so a change made by the owner is not
        /// reported back.
        /// </summary>
        public void SetBypass(bool b)
        {
            enable_events = false;
            bypass(b);
            enable_events = true;
        }
        #region privatesets
        /// <summary>
        /// Stores the value rounded to three decimals, e.g. 12.34567 becomes 12.346, and shows it
        /// in invariant "G" format followed by a space and the unit text from
        /// DSP.Delay.GetDelayUnit.
        /// </summary>
        void delay(float fval)
        {

            mdelay.delayvalue = (float)Math.Round((double)fval, 3);
            string sval = mdelay.delayvalue.ToString("G",CultureInfo.InvariantCulture)+" "+ DSP.Delay.GetDelayUnit(ref mdelay.unit);


            delayvalue.Text = sval;
        }
        /// <summary>
        /// Only the unit changes; the stored number keeps its value and is shown with the new unit
        /// text.
        /// </summary>
        void unit(DSP.DELAYUNIT unit)
        {
            mdelay.unit = unit;

            string sval = mdelay.delayvalue.ToString(CultureInfo.InvariantCulture) + " " + DSP.Delay.GetDelayUnit(ref mdelay.unit);


            delayvalue.Text = sval;
        }
        /// <summary>
        /// Keeps mdelay.bypass, the checkbox and IsNotBypassed in step.
        /// </summary>
        void bypass(bool bval)
        {
            mdelay.bypass = bval;


            delaybypass.IsChecked = bval;
            IsNotBypassed=!bval;
        }
        #endregion

        // Copy - Paste through the system clipboard
        private void copydelay_Click(object sender, RoutedEventArgs e)
        {
            // Copies mdelay into unmanaged memory with Marshal.StructureToPtr, then into a byte
            // array of Marshal.SizeOf bytes, and puts those bytes on the clipboard in a
            // MemoryStream.
            DSP.MDELAY dly=new DSP.MDELAY();
            dly = mdelay;

            int datasize = Marshal.SizeOf(dly);
            byte[] bytes = new byte[datasize];
            System.IO.MemoryStream ms = new MemoryStream(datasize);

            IntPtr ptr = Marshal.AllocHGlobal(datasize);
            Marshal.StructureToPtr(dly, ptr, true);
            Marshal.Copy(ptr, bytes, 0, datasize);
            Marshal.FreeHGlobal(ptr);
            ms.Write(bytes, 0, datasize);

            // Keying by Format keeps delays with different Format values from being pasted into
            // one another.
            Clipboard.SetData(Format, ms);

        }
        private void pastedelay_Click(object sender, RoutedEventArgs e)
        {
            // Expects a MemoryStream under Format, reads back the same number of bytes and
            // rebuilds a DSP.MDELAY from them. enable_events is not switched off here, so
            // RaiseEvent reports the pasted state.
            System.IO.MemoryStream ms = (MemoryStream)Clipboard.GetData(Format);

            DSP.MDELAY dly=new DSP.MDELAY();
            int datasize = Marshal.SizeOf(dly);
            byte[] bytes = new byte[datasize];

            ms.Read(bytes, 0, datasize);

            IntPtr ptr = Marshal.AllocHGlobal(datasize);
            Marshal.Copy(bytes, 0, ptr, datasize);
            dly = (DSP.MDELAY)Marshal.PtrToStructure(ptr, typeof(DSP.MDELAY));
            Marshal.FreeHGlobal(ptr);

            delay(dly.delayvalue);
            unit(dly.unit);
            bypass(dly.bypass);

            RaiseEvent();
        }

        #region commands
        public void CopyDelayCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Copy is always available.
            e.CanExecute = true;
        }
        public void CopyDelayCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            // Only writes a console line; the copy itself is done by copydelay_Click.
            Console.WriteLine("CopyDelayCommandExecuted");
        }
        public void PasteDelayCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Paste is offered only when the clipboard holds data under this control's Format.
            e.CanExecute = Clipboard.ContainsData(Format);
        }
        public void PasteDelayCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            // Marks the command handled and does nothing else; pasting is done by
            // pastedelay_Click.
            e.Handled=true;
        }
        #endregion


        // Rename menu items with regard to Format
        private void Label_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            // Relabels the first two items of the label's context menu for the current Format; any
            // other Format leaves the headers unchanged. The sender must be a Label whose menu has
            // MenuItems at positions 0 and 1.
            Label l = sender as Label;
            MenuItem mi = (MenuItem)l.ContextMenu.Items.GetItemAt(0);
            if (Format == "MASTERDELAY")
            {
                mi.Header="Copy User Delay";
                mi = (MenuItem)l.ContextMenu.Items.GetItemAt(1);
                mi.Header="Paste User Delay";
            }
            else if (Format == "LINEARRAYDELAY")
            {
                mi.Header = "Copy LineArray Delay";
                mi = (MenuItem)l.ContextMenu.Items.GetItemAt(1);
                mi.Header = "Paste LineArray Delay";
            }
            else if (Format == "OUTPUTDELAY")
            {
                mi.Header = "Copy Output Delay";
                mi = (MenuItem)l.ContextMenu.Items.GetItemAt(1);
                mi.Header = "Paste Output Delay";
            }
        }

    }

    #region Event classes
    /// <summary>
    /// Carries nothing beyond the routed event itself.
    /// </summary>
    public class DelayValueEventArgs : RoutedEventArgs
    {
         public DelayValueEventArgs(RoutedEvent e)
            : base(e)
        {
        }
    }
    /// <summary>
    /// Carries nothing beyond the routed event itself.
    /// </summary>
    public class DelayBypassEventArgs : RoutedEventArgs
    {
        public DelayBypassEventArgs(RoutedEvent e)
            : base(e)
        {
        }
    }
    
    /// <summary>
    /// Payload of Parameter: the delay state when the event was raised and the ID parsed from the
    /// control's Tag.
    /// </summary>
    public class DelayParameterEventArgs : RoutedEventArgs
    {
        public DSP.MDELAY delay;
        public int ID;

       public DelayParameterEventArgs(RoutedEvent e)
            : base(e)
        {
        }
    }
    #endregion
}
