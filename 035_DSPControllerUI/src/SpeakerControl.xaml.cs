/*
 * Provides a user control for one speaker channel, with a caption label, a button that opens a
 * native speaker-file dialog from the Analyze library, a clear button and a numeric field for the
 * number of speakers. Results leave the control as bubbling routed events carrying
 * SpeakerParameterEventArgs: LoadSpeaker with the chosen file path, ClearSpeaker, and
 * NrOfSpeakerChanged with the new count. enable_events stays false until the control loads and is
 * switched off inside SetNrOfSpk, so programmatic updates raise no count event. The copy and paste
 * commands have handlers that only report whether they can run or mark the event handled.
 */
using System;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;

using System.Runtime.InteropServices;

/// <summary>
/// Shared event data for all three SpeakerControl events; each event fills only the field it needs
/// and leaves the other at its default.
/// </summary>
public class SpeakerParameterEventArgs : RoutedEventArgs
{
    /// <summary>
    /// Set only for NrOfSpeakerChanged.
    /// </summary>
    public int nrofspk = 0;

    /// <summary>
    /// Set only for LoadSpeaker, to the path returned by the native dialog.
    /// </summary>
    public String speakerfile = null;

    public SpeakerParameterEventArgs(RoutedEvent e)
        : base(e)
    { }
}

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for SpeakerControl.xaml
    /// </summary>
    public partial class SpeakerControl : UserControl
    {
        // Register the routed event
        public static RoutedEvent LoadSpeakerEvent = EventManager.RegisterRoutedEvent(
            "LoadSpeaker", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(SpeakerControl));

        public static RoutedEvent ClearSpeakerEvent = EventManager.RegisterRoutedEvent(
            "ClearSpeaker", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(SpeakerControl));

        public static RoutedEvent NrOfSpeakerChangedEvent = EventManager.RegisterRoutedEvent(
            "NrOfSpeakerChanged", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(SpeakerControl));

        public event RoutedEventHandler LoadSpeaker
        {
            add { AddHandler(LoadSpeakerEvent, value); }
            remove { RemoveHandler(LoadSpeakerEvent, value); }
        }

        public event RoutedEventHandler ClearSpeaker
        {
            add { AddHandler(ClearSpeakerEvent, value); }
            remove { RemoveHandler(ClearSpeakerEvent, value); }
        }

        public event RoutedEventHandler NrOfSpeakerChanged
        {
            add { AddHandler(NrOfSpeakerChangedEvent, value); }
            remove { RemoveHandler(NrOfSpeakerChangedEvent, value); }
        }

        // Dependency property - Caption
        public static readonly DependencyProperty CaptionProperty =
            DependencyProperty.Register("Caption", typeof(string),
            typeof(SpeakerControl), new FrameworkPropertyMetadata(
            new PropertyChangedCallback(ChangeCaption)));

        public string Caption
        {
            get { return (string)GetValue(CaptionProperty); }
            set { SetValue(CaptionProperty, value); }
        }

        /// <summary>
        /// Property-changed callback registered with CaptionProperty; it forwards the new value to
        /// the instance so the label follows the property.
        /// </summary>
        public static void ChangeCaption(DependencyObject source,
            DependencyPropertyChangedEventArgs e)
        {
            (source as SpeakerControl).UpdateCaption(e.NewValue as string);
        }

        /// <summary>
        /// Copies the caption into the channel label.
        /// </summary>
        private void UpdateCaption(string caption)
        {
            SetCurrentValue(CaptionProperty, caption);
            channellabel.Content = Caption;
        }
        
        /// <summary>
        /// Copy is always reported as executable.
        /// </summary>
        public void CopySpeakerCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        /// <summary>
        /// Only writes a line to the console; nothing is copied.
        /// </summary>
        public void CopySpeakerCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            Console.WriteLine("CopySpeakerCommandExecuted");
        }

        public static RoutedCommand CopySpeakerCommand = new RoutedCommand("CopySpeakerCommand", typeof(EQControl));
        public static RoutedCommand PasteSpeakerCommand = new RoutedCommand("PasteSpeakerCommand", typeof(EQControl));


        /// <summary>
        /// Paste is always reported as not executable, so bound controls stay disabled.
        /// </summary>
        public void PasteSpeakerCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = false;
        }

        public void PasteSpeakerCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// Native dialog from the Analyze library. A nonzero return means a file was picked, and
        /// its name is written into the StringBuilder passed in.
        /// </summary>
        [DllImport("Analyze")]
        extern static int a_SpeakerDlg(IntPtr h, bool visible, StringBuilder filename);

        public SpeakerControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Walks up the logical tree to an object whose class derives directly from Window. The
        /// control must sit in such a window, because a null parent along the way throws when
        /// GetType is called.
        /// </summary>
        private Window GetTopParent()
        {
            DependencyObject tmp = Parent;

            while (tmp.GetType().BaseType != typeof(Window))
                tmp = LogicalTreeHelper.GetParent(tmp);

            return tmp as Window;
        }

        bool enable_events = false;

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            enable_events = true;
        }
        private void loadspeaker_Click(object sender, RoutedEventArgs e)
        {
            // Buffer capacity of 1024 characters for the file name the native dialog writes.
            StringBuilder sb = new StringBuilder(1024);
            bool picked = false;
            try
            {
                
                // The dialog is parented to the top window's native handle. Any exception, such as
                // a missing library or entry point, shows a message and leaves picked false.
                picked = 0 != a_SpeakerDlg((new WindowInteropHelper(GetTopParent())).Handle, true, sb);
            }
            catch
            {
                MessageBox.Show("Can not load Speakerfile dialog!", "Error");
            }
            if (picked)
            {
                SpeakerParameterEventArgs newEventArgs = new SpeakerParameterEventArgs(SpeakerControl.LoadSpeakerEvent);
                newEventArgs.speakerfile = sb.ToString();
                RaiseEvent(newEventArgs);
            }
        }

        /// <summary>
        /// Raises ClearSpeaker unconditionally; enable_events does not gate it.
        /// </summary>
        private void clearspeaker_Click(object sender, RoutedEventArgs e)
        {
            SpeakerParameterEventArgs newEventArgs = new SpeakerParameterEventArgs(SpeakerControl.ClearSpeakerEvent);
            RaiseEvent(newEventArgs);
        }
        /// <summary>
        /// Sets the displayed count without raising NrOfSpeakerChanged.
        /// </summary>
        public void SetNrOfSpk(int v)
        {
            enable_events = false;
            nrofspk(v);
            enable_events = true;
        }
        /// <summary>
        /// Clamps to 1..100 for display only.
        /// </summary>
        private void nrofspk(int v)
        {
            if (v < 1) v = 1;
            else if (v > 100) v = 100;
            nrofspeaker.Text = v.ToString();
        }
        /// <summary>
        /// Raises NrOfSpeakerChanged with the count, but only after the control has loaded and
        /// outside SetNrOfSpk.
        /// </summary>
        private void RaiseEvent(int v)
        {
            if (enable_events)
            {
                SpeakerParameterEventArgs newEventArgs = new SpeakerParameterEventArgs(SpeakerControl.NrOfSpeakerChangedEvent);
                newEventArgs.nrofspk = v;
                RaiseEvent(newEventArgs);
            }
        }

        /// <summary>
        /// Typed input is parsed as an integer (no decimal point allowed), clamped to 1..10,
        /// redisplayed and reported.
        /// </summary>
        private void nrofspeaker_ValueChanged(object sender, RoutedEventArgs e)
        {
            string s = nrofspeaker.Text;
            int v = 0;
            if (Int32.TryParse(s,
                            System.Globalization.NumberStyles.AllowLeadingWhite |
                            System.Globalization.NumberStyles.AllowTrailingWhite |
                            System.Globalization.NumberStyles.AllowLeadingSign |
                            System.Globalization.NumberStyles.AllowThousands,
                            System.Globalization.CultureInfo.InvariantCulture, out v))
            {
                if (v < 1) v = 1;
                else if (v > 10) v = 10;
                nrofspk(v);
                RaiseEvent(v);
            }
            else
            {
                // Unparsable text is written back unchanged and no event is raised.
                nrofspeaker.Text = s;
            }
        }
        /// <summary>
        /// For example, 1 becomes 0 and is clamped back to 1, so the event still fires with 1.
        /// </summary>
        private void nrofspeaker_ValueDown(object sender, RoutedEventArgs e)
        {
            string s = nrofspeaker.Text;
            int v = 0;
            if (Int32.TryParse(s,
                            System.Globalization.NumberStyles.AllowLeadingWhite |
                            System.Globalization.NumberStyles.AllowTrailingWhite |
                            System.Globalization.NumberStyles.AllowLeadingSign |
                            System.Globalization.NumberStyles.AllowThousands,
                            System.Globalization.CultureInfo.InvariantCulture, out v))
            {
                --v;
                if (v < 1) v = 1;
                else if (v > 10) v = 10;
                nrofspk(v);
                RaiseEvent(v);
            }
            else
            {
                nrofspeaker.Text = s;
            }
        }

        /// <summary>
        /// For example, 10 becomes 11 and is clamped to 10, and the event fires with 10.
        /// </summary>
        private void nrofspeaker_ValueUp(object sender, RoutedEventArgs e)
        {
            string s = nrofspeaker.Text;
            int v = 0;
            if (Int32.TryParse(s,
                            System.Globalization.NumberStyles.AllowLeadingWhite |
                            System.Globalization.NumberStyles.AllowTrailingWhite |
                            System.Globalization.NumberStyles.AllowLeadingSign |
                            System.Globalization.NumberStyles.AllowThousands,
                            System.Globalization.CultureInfo.InvariantCulture, out v))
            {
                ++v;
                if (v < 1) v = 1;
                else if (v > 10) v = 10;
                nrofspk(v);
                RaiseEvent(v);
            }
            else
            {
                nrofspeaker.Text = s;
            }
        }

        private void pastespeaker_Click(object sender, RoutedEventArgs e)
        {
        }

        private void copyspeaker_Click(object sender, RoutedEventArgs e)
        {
        }


    }
}
