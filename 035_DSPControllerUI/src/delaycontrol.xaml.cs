/*
 * Provides a WPF user control for editing one delay setting, made of a value, a unit and a bypass
 * flag, all held in the mdelay field. Text that is typed or stepped is parsed into a number and a
 * unit. That number is clamped in milliseconds to the range 0 to Max, converted back to the unit
 * and shown again. The change is then reported through the bubbling Parameter routed event, with
 * the control's integer Tag as ID. The public Set methods update the display with that event
 * suppressed, so changes made by the host are not echoed back. Copy and paste move the whole
 * setting through the clipboard as marshalled bytes, stored under the clipboard format named by
 * Format.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for DelayControl.xaml
    /// </summary>
    public partial class DelayControl : UserControl
    {
        /// <summary>
        /// Bubbling event raised after each user change. It carries a DelayParameterEventArgs with
        /// the current setting and the control's ID.
        /// </summary>
        public static RoutedEvent ParameterEvent = EventManager.RegisterRoutedEvent("Parameter", RoutingStrategy.Bubble,
                                                                                       typeof(RoutedEventHandler),
                                                                                       typeof(DelayControl));
        public static readonly DependencyProperty CaptionProperty =
            DependencyProperty.Register("Caption", typeof(string), typeof(DelayControl),
                                           new FrameworkPropertyMetadata(
                                               new PropertyChangedCallback(ChangeCaption)));

        public static readonly DependencyProperty IsNotBypassedProperty =
            DependencyProperty.Register("IsNotBypassed", typeof(bool), typeof(DelayControl),
                                           new FrameworkPropertyMetadata());

        /// <summary>
        /// Name of the clipboard data format used by copy and paste. It also picks the context menu
        /// wording. Controls that use different formats cannot paste each other's data.
        /// </summary>
        public static readonly DependencyProperty FormatProperty =
            DependencyProperty.Register("Format", typeof(string), typeof(DelayControl),
                                           new FrameworkPropertyMetadata("MASTERDELAY"));

        /// <summary>
        /// Upper limit in milliseconds. Every entered or stepped value is clamped to it after
        /// conversion by DSP.Delay.DelayInMS.
        /// </summary>
        public static readonly DependencyProperty MaxProperty =
            DependencyProperty.Register("Max", typeof(float), typeof(DelayControl),
                                           new FrameworkPropertyMetadata());

        public static RoutedCommand CopyDelayCommand = new RoutedCommand("CopyDelayCommand", typeof(DelayControl));
        public static RoutedCommand PasteDelayCommand = new RoutedCommand("PasteDelayCommand", typeof(DelayControl));

        public DEVICE globaldevicedata;

        private DSP.MDELAY mdelay;

        /// <summary>
        /// Gates RaiseEvent. It stays false until the control has loaded, and it is cleared for the
        /// duration of each Set method.
        /// </summary>
        private bool enable_events;

        public DelayControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Matches the unit text case-insensitively, and the order of checks matters. "m" must
        /// match exactly, so "ms" and "mm" are not taken as metres. "ms" and "sa" are tested before
        /// the catch-all "s", so "sample" gives SMP and "sec" gives SEC. If nothing matches,
        /// including empty text, unit is left unchanged.
        /// </summary>
        private void GetDelayUnit(ref string s, ref DSP.DELAYUNIT unit)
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
        /// Scans the text once. Digits are collected into ds and letters into us, and spaces are
        /// skipped. The first '.' or ',' becomes a decimal point. A second separator, or any other
        /// character such as '-', ends the scan. Example: "12,5 ms" gives ds "12.5" and us "ms", so
        /// the result is 12.5 with the unit MS. Text with no digits fails to parse, returns false
        /// and leaves the unit untouched.
        /// </summary>
        private bool GetDelayFromString(ref string s, out float fval, ref DSP.DELAYUNIT unit)
        {
            int x = 0;
            string ds = "";
            string us = "";
            foreach (char c in s)
            {
                if ((c >= '0') && (c <= '9'))
                {
                    ds += c;
                }
                else
                {
                    if ((c == '.') || (c == ','))
                    {
                        if (x == 0)
                        {
                            if (c == ',')
                            {
                                ds += '.';
                            }
                            else
                            {
                                ds += c;
                            }
                            x = 1;
                        }
                        else
                            break;
                    }
                    else if (((c >= 'a') && (c <= 'z')) || ((c >= 'A') && (c <= 'Z')))
                    {
                        us += c;
                    }
                    else if (c != ' ')
                        break;
                }
            }
            // Invariant culture is used so that the '.' produced above is always read as the
            // decimal point.
            if (float.TryParse(ds, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out fval))
            {
                GetDelayUnit(ref us, ref unit);
                return true;
            }
            return false;
        }


        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            enable_events = true;
        }

        #region Control .Net Extended Event, Property & Method

        public event RoutedEventHandler Parameter
        {
            add
            {
                AddHandler(ParameterEvent, value);
            }
            remove
            {
                RemoveHandler(ParameterEvent, value);
            }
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

        public static void ChangeCaption(DependencyObject source, DependencyPropertyChangedEventArgs e)
        {
            (source as DelayControl).UpdateCaption(e.NewValue.ToString());
        }

        void UpdateCaption(string caption)
        {
            Caption = caption;
            channellabel.Content = Caption;
        }

        public bool IsNotBypassed
        {
            get
            {
                return (bool)GetValue(IsNotBypassedProperty);
            }
            set
            {
                SetValue(IsNotBypassedProperty, value);
            }
        }

        public string Format
        {
            get
            {
                return (string)GetValue(FormatProperty);
            }
            set
            {
                SetValue(FormatProperty, value);
            }
        }

        public float Max
        {
            get
            {
                return (float)GetValue(MaxProperty);
            }
            set
            {
                SetValue(MaxProperty, value);
            }
        }

        float delaytemp = 20.0f;

        /// <summary>
        /// Steps down by 0.1 in the current unit. The result is converted to milliseconds, clamped
        /// to 0..Max, and divided by 1000 before being converted back. Example: "0.05 ms" becomes
        /// -0.05, which is clamped to 0 and shown as 0. Parsing takes mdelay.unit by ref, so any
        /// unit typed into the text replaces the stored unit.
        /// </summary>
        private void delayvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            float fval;
            string stmp = delayvalue.Text;
            if (GetDelayFromString(ref stmp, out fval, ref mdelay.unit))
            {
                fval -= 0.1f;
                float fmsec = DSP.Delay.DelayInMS(fval, mdelay.unit, delaytemp);
                if (fmsec < 0)
                {
                    fmsec = 0;
                }
                else if (fmsec > Max)
                {
                    fmsec = Max;
                }
                delay(DSP.Delay.DelayInUnit((fmsec / 1000.0f), mdelay.unit, delaytemp));
                RaiseEvent();
            }
            else
            {
                // stmp is not modified by the parser, so the text is simply written back as it
                // was.
                delayvalue.Text = stmp;
            }
        }

        /// <summary>
        /// Mirror of ValueDown, stepping up by 0.1. The upper end is limited by Max after
        /// conversion to milliseconds.
        /// </summary>
        private void delayvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            float fval;
            string stmp = delayvalue.Text;
            if (GetDelayFromString(ref stmp, out fval, ref mdelay.unit))
            {
                fval += 0.1f;
                float fmsec = DSP.Delay.DelayInMS(fval, mdelay.unit, delaytemp);
                if (fmsec < 0)
                {
                    fmsec = 0;
                }
                else if (fmsec > Max)
                {
                    fmsec = Max;
                }
                delay(DSP.Delay.DelayInUnit((fmsec / 1000.0f), mdelay.unit, delaytemp));
                RaiseEvent();
            }
            else
            {
                delayvalue.Text = stmp;
            }
        }

        /// <summary>
        /// Commits edited text with the same conversion and clamping used for stepping. If the text
        /// cannot be parsed, the last accepted value is shown again and no event is raised.
        /// </summary>
        private void delayvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            float fval;
            string stmp = delayvalue.Text;
            if (GetDelayFromString(ref stmp, out fval, ref mdelay.unit))
            {
                float fmsec = DSP.Delay.DelayInMS(fval, mdelay.unit, delaytemp);
                if (fmsec < 0)
                {
                    fmsec = 0;
                }
                else if (fmsec > Max)
                {
                    fmsec = Max;
                }
                delay(DSP.Delay.DelayInUnit((fmsec / 1000.0f), mdelay.unit, delaytemp));
                RaiseEvent();
            }
            else
            {
                delay(mdelay.delayvalue);
            }
        }

        /// <summary>
        /// Discards the edit by redisplaying the stored value.
        /// </summary>
        private void delayvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            delay(mdelay.delayvalue);
        }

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
        /// ID comes from the control's Tag, which must hold text that parses as an integer, or
        /// int.Parse throws.
        /// </summary>
        private void RaiseEvent()
        {
            if (enable_events == true)
            {
                DelayParameterEventArgs myargs = new DelayParameterEventArgs(ParameterEvent);
                myargs.delay = mdelay;
                myargs.ID = int.Parse(this.Tag.ToString());
                base.RaiseEvent(myargs);
            }
        }
        #endregion

        /// <summary>
        /// Loads a complete setting from the host. Events are off while the value, unit and bypass
        /// are applied, so none of them raises Parameter.
        /// </summary>
        public void SetParameter(ref DSP.MDELAY dly)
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

        public void SetUnit(DSP.DELAYUNIT u)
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
        /// The value is rounded to one decimal and shown as the number, a space, and the unit text
        /// from DSP.Delay.GetDelayUnit. It is formatted with invariant culture, so
        /// GetDelayFromString can read it back.
        /// </summary>
        void delay(float fval)
        {
            mdelay.delayvalue = (float)Math.Round(fval, 1);
            string s = mdelay.delayvalue.ToString(CultureInfo.InvariantCulture) + " " + DSP.Delay.GetDelayUnit(ref mdelay.unit);
            delayvalue.Text = s;
        }

        /// <summary>
        /// Only the label changes. The stored number is not converted to the new unit.
        /// </summary>
        void unit(DSP.DELAYUNIT unit)
        {
            mdelay.unit = unit;
            string s = mdelay.delayvalue.ToString(CultureInfo.InvariantCulture) + " " + DSP.Delay.GetDelayUnit(ref mdelay.unit);
            delayvalue.Text = s;
        }

        /// <summary>
        /// Setting IsChecked can fire the Checked or Unchecked handlers, which call RaiseEvent, so
        /// the Set methods disable events first. IsNotBypassed is kept as the inverse for bindings.
        /// </summary>
        void bypass(bool bval)
        {
            mdelay.bypass = bval;
            delaybypass.IsChecked = bval;
            IsNotBypassed = !bval;
        }

        public void CopyDelayCommandCanExecute(Object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyDelayCommandExecuted(Object sender, ExecutedRoutedEventArgs e)
        {            
            Console.WriteLine("CopyDelayCommandExecuted");
        }


        /// <summary>
        /// Paste is offered only when the clipboard holds data in this control's Format.
        /// </summary>
        public void PasteDelayCommandCanExecute(Object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = Clipboard.ContainsData(Format);
        }

        public void PasteDelayCommandExecuted(Object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// Reads exactly Marshal.SizeOf(MDELAY) bytes from the clipboard stream and marshals them
        /// back into a struct. Value, unit and bypass are applied with events still enabled, and
        /// one Parameter event is raised at the end.
        /// </summary>
        private void pastedelay_Click(object sender, RoutedEventArgs e)
        {
            System.IO.MemoryStream ms = (System.IO.MemoryStream)Clipboard.GetData(Format);
            DSP.MDELAY mdtmp = new DSP.MDELAY();
            int iSize = System.Runtime.InteropServices.Marshal.SizeOf(mdtmp);
            byte[] bytearray = new byte[iSize];
            ms.Read(bytearray, 0, iSize);
            IntPtr result = System.Runtime.InteropServices.Marshal.AllocHGlobal(iSize);
            System.Runtime.InteropServices.Marshal.Copy(bytearray, 0, result, iSize);
            mdtmp = (DSP.MDELAY)System.Runtime.InteropServices.Marshal.PtrToStructure(result, typeof(DSP.MDELAY));
            System.Runtime.InteropServices.Marshal.FreeHGlobal(result);
            delay(mdtmp.delayvalue);
            unit(mdtmp.unit);
            bypass(mdtmp.bypass);
            RaiseEvent();
        }

        /// <summary>
        /// Marshals the current setting into unmanaged memory, copies those bytes into a
        /// MemoryStream, and places the stream on the clipboard under Format. The unmanaged buffer
        /// is freed after the clipboard call.
        /// </summary>
        private void copydelay_Click(object sender, RoutedEventArgs e)
        {
            DSP.MDELAY mdtmp = new DSP.MDELAY();
            mdtmp = mdelay;
            int iSize = System.Runtime.InteropServices.Marshal.SizeOf(mdtmp);
            byte[] bytearray = new byte[iSize];
            System.IO.MemoryStream ms = new System.IO.MemoryStream(iSize);
            IntPtr result = System.Runtime.InteropServices.Marshal.AllocHGlobal(iSize);
            System.Runtime.InteropServices.Marshal.StructureToPtr(mdtmp, result, true);
            System.Runtime.InteropServices.Marshal.Copy(result, bytearray, 0, iSize);
            ms.Write(bytearray, 0, iSize);
            Clipboard.SetData(Format, ms);
            System.Runtime.InteropServices.Marshal.FreeHGlobal(result);
        }

        /// <summary>
        /// Relabels the first two context menu items, which must be MenuItems, to match the Format.
        /// For any other Format, the existing headers stay.
        /// </summary>
        private void Label_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            Label l = sender as Label;
            MenuItem mi = (MenuItem)l.ContextMenu.Items.GetItemAt(0);
            if (Format == "MASTERDELAY")
            {
                mi.Header = "Copy Master Delay";
                mi = (MenuItem)l.ContextMenu.Items.GetItemAt(1);
                mi.Header = "Paste Master Delay";
            }
            else if (Format == "LINEARRAYDELAY")
            {
                mi.Header = "Copy LineArray Delay";
                mi = (MenuItem)l.ContextMenu.Items.GetItemAt(1);
                mi.Header = "Paste LineArray Delay";
            }
            else if (Format == "CHANNELDELAY")
            {
                mi.Header = "Copy Channel Delay";
                mi = (MenuItem)l.ContextMenu.Items.GetItemAt(1);
                mi.Header = "Paste Channel Delay";
            }
        }

    }

    public class DelayValueEventArgs : RoutedEventArgs
    {
        public DelayValueEventArgs(RoutedEvent e)
            : base(e)
        {
        }
    }

    public class DelayBypassEventArgs : RoutedEventArgs
    {
        public DelayBypassEventArgs(RoutedEvent e)
            : base(e)
        {
        }
    }

    /// <summary>
    /// Payload of the Parameter event. delay holds the setting at the time it was raised, and ID
    /// holds the control's Tag number.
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
}
