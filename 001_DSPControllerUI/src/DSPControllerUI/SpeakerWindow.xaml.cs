/*
 * Manages a single speaker channel, keeping three things in step: the per-channel speaker string
 * in globaldevicedata, the Bodeplot graph and the device. The speaker string has the form
 * "file,count", and ",1" means no speaker with one unit. Events from the SpeakerControl rewrite
 * that string and send it to the device through fnPtrCommand with CMD.SPEAKER, while the plot
 * loads or clears the speaker curve. Radio buttons select the channel, the 25/50 dB range and
 * magnitude versus phase on the shared plot, and the plot is reconfigured each time the control
 * becomes visible.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media.Animation;
using DSP;
using IRISToolkit;

namespace DSPControllerUI
{
    public partial class SpeakerWindow : UserControl
    {
        [DllImport("RCM28DSPUI", EntryPoint = "fnPtrCommand")]
        private static extern Boolean fnPtrCommand(Int64 h, CMD cmd, Int32 c, Int32 idx, StringBuilder sb);

        public static RoutedCommand CopySpeakerCommand = new RoutedCommand("CopySpeakerCommand", typeof(SpeakerWindow));
        public static RoutedCommand PasteSpeakerCommand = new RoutedCommand("PasteSpeakerCommand", typeof(SpeakerWindow));

        public DEVICE globaldevicedata;
        public Bodeplot bodeplot;
        /// <summary>
        /// Holds one control; the channel number taken from a control's Tag indexes this array and
        /// the globaldevicedata arrays.
        /// </summary>
        SpeakerControl[] speakercontrols = new SpeakerControl[1];
        Int32 channel;
        StringBuilder sb;
        
        public SpeakerWindow()
        {
            InitializeComponent();
            speakercontrols[0] = speaker1;
        }

        void InitializeControl(Double w, Double h)
        {
            if (globaldevicedata != null)
            {
                for (Int32 i = 0; i < 1; i++)
                {
                    String[] speaker = globaldevicedata.speaker[i].Split(',');
                    globaldevicedata.nrofspk[i] = Convert.ToInt32(speaker[1]);
                    bodeplot.LoadSpeakerFile(i, speaker[0]);
                }
            }
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            speakercontrols[0].channellabel.Style = this.FindResource("GreenLabelStyle") as Style;
        }

        /// <summary>
        /// Acts only when the stored string splits into exactly two fields. A count below 1 is
        /// raised to 1, so "file,0" becomes one unit, and a non-numeric count makes Convert.ToInt32
        /// throw FormatException.
        /// </summary>
        public void SetSpeaker(Int32 c, String s)
        {
            String[] speaker = globaldevicedata.speaker[c].Split(',');
            if (speaker.Length == 2)
            {
                globaldevicedata.nrofspk[c] = Convert.ToInt32(speaker[1]);
                if (globaldevicedata.nrofspk[c] < 1)
                    globaldevicedata.nrofspk[c] = 1;
                // An empty file part, as in ",1", clears the curve and shows "No Speaker" rather
                // than loading a file.
                if (speaker[0] == "")
                {
                    bodeplot.ClearSpeaker(c);
                    globaldevicedata.model[c] = "No Speaker";
                }
                else
                    bodeplot.LoadSpeakerFile(c, speaker[0]);
                speakercontrols[c].SetNrOfSpk(globaldevicedata.nrofspk[c]);
                speakercontrols[c].speakerfile.Content = globaldevicedata.model[c];
                // Recomputes the speaker filter curve after the file or count changes.
                bodeplot.CalculateFilter0(DATATYPE.SPEAKER, c);
            }
        }

        private void speaker_LoadSpeaker(object sender, RoutedEventArgs e)
        {
            SpeakerControl sc = sender as SpeakerControl;
            SpeakerParameterEventArgs speakerargs = e as SpeakerParameterEventArgs;
            Int32 c = Int32.Parse(sc.Tag.ToString());
            Int32 ch = c;

            try
            {
                // A nonzero return from LoadSpeakerFile counts as success. Only then is the
                // channel's stored speaker string sent to the device and the control refreshed.
                // Any exception is shown in a message box instead of propagating.
                if (bodeplot.LoadSpeakerFile(ch, speakerargs.speakerfile) != 0)
                {
                    sb = new StringBuilder(globaldevicedata.speaker[ch]);
                    fnPtrCommand(globaldevicedata.hdev, CMD.SPEAKER, ch, 0, sb);
                    speakercontrols[ch].SetNrOfSpk(globaldevicedata.nrofspk[ch]);
                    speakercontrols[ch].speakerfile.Content = globaldevicedata.model[ch];
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Load Speaker", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private void speaker_ClearSpeaker(object sender, RoutedEventArgs e)
        {
            SpeakerControl sc = sender as SpeakerControl;
            Int32 c = Int32.Parse(sc.Tag.ToString());
            Int32 ch = c;

            // The reset string uses an empty file and a count of one, matching the empty-file case
            // in SetSpeaker.
            globaldevicedata.speaker[ch] = ",1";
            speakercontrols[c].speakerfile.Content = globaldevicedata.model[ch] = "No Speaker";
            speakercontrols[c].SetNrOfSpk(1);
            sb = new StringBuilder(globaldevicedata.speaker[ch]);
            fnPtrCommand(globaldevicedata.hdev, CMD.SPEAKER, ch, 0, sb);
            bodeplot.ClearSpeaker(ch);
        }

        /// <summary>
        /// Keeps the file part and replaces the count, e.g. "a.spk,2" with a new count of 4 becomes
        /// "a.spk,4". This handler does not clamp the count.
        /// </summary>
        private void speaker_NrOfSpeakerChanged(object sender, RoutedEventArgs e)
        {
            SpeakerControl sc = sender as SpeakerControl;
            SpeakerParameterEventArgs speakerargs = e as SpeakerParameterEventArgs;
            Int32 c = Int32.Parse(sc.Tag.ToString());
            Int32 ch = c;

            globaldevicedata.nrofspk[ch] = speakerargs.nrofspk;

            String[] speaker = globaldevicedata.speaker[ch].Split(',');

            globaldevicedata.speaker[ch] = speaker[0] + "," + globaldevicedata.nrofspk[ch].ToString();
            sb = new StringBuilder(globaldevicedata.speaker[ch]);
            fnPtrCommand(globaldevicedata.hdev, CMD.SPEAKER, ch, 0, sb);
        }

        private void db_Click(object sender, RoutedEventArgs e)
        {
            // The 50 dB range is shown whenever the 25 dB button is not checked.
            bodeplot.Show50db = (bool)!rb25db.IsChecked;
        }

        private void magnitudebtn_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowMagnitude = (Boolean)magnitudebtn.IsChecked;
        }

        private void channel_Click(object sender, RoutedEventArgs e)
        {
            Int32 i = Int32.Parse((sender as RadioButton).Tag.ToString());
            Channel = i;
        }

        public void BringSpeakerToForeground(Int32 c)
        {
            bodeplot.ActiveChannel = c;
        }

        /// <summary>
        /// Setting the channel also makes it the plot's active channel.
        /// </summary>
        public Int32 Channel
        {
            get { return channel; }
            set
            {
                channel = value;
                BringSpeakerToForeground(value);
            }
        }
        public void CopySpeakerCommandCanExecute(Object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopySpeakerCommandExecuted(Object sender, ExecutedRoutedEventArgs e)
        {
        }

        public void PasteSpeakerCommandCanExecute(Object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = false;
        }

        public void PasteSpeakerCommandExecuted(Object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        void pastespeaker_Click(object sender, RoutedEventArgs e)
        {
            MenuItem mi = sender as MenuItem;
            Int32 dest = Int32.Parse(mi.Tag.ToString());
        }

        void copyspeaker_Click(object sender, RoutedEventArgs e)
        {
            MenuItem mi = sender as MenuItem;
            Int32 dest = Int32.Parse(mi.Tag.ToString());
        }

        /// <summary>
        /// Because bodeplot is a public field set from outside, each show re-applies the speaker
        /// view and re-reads the dB and magnitude toggles from the plot. Setting IsChecked from
        /// code does not raise Click, so db_Click and magnitudebtn_Click are not triggered back.
        /// </summary>
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if ((Boolean)e.NewValue)
            {
                bodeplot.Visibility = System.Windows.Visibility.Visible;
                bodeplot.Format = DATATYPE.SPEAKER;
                bodeplot.ShowResult = false;
                bodeplot.ShowSum = false;
                bodeplot.ShowSpeaker = false;
                bodeplot.ActiveChannel = Channel;
                rb25db.IsChecked = !bodeplot.Show50db;
                rb50db.IsChecked = bodeplot.Show50db;
                magnitudebtn.IsChecked = bodeplot.ShowMagnitude;
                phasebtn.IsChecked = !bodeplot.ShowMagnitude;
            }
            else
                bodeplot.Visibility = System.Windows.Visibility.Hidden;
        }
    }
}
