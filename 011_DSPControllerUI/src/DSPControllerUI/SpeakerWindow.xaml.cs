/*
 * Displays the speaker settings of one selected channel at a time in a single SpeakerControl and
 * drives a shared Bodeplot set to speaker mode. Each channel's speaker is stored in
 * globaldevicedata.speaker as a "file,count" string. The clear and count-change handlers rewrite
 * that string, and these handlers and a successful load send it to the device through the native
 * fnPtrCommand with CMD.SPEAKER. Setting Channel retags and recolours the control, then reapplies
 * that channel's speaker through SetSpeaker. The public fields bodeplot and globaldevicedata must
 * be assigned before the control is shown or a channel is chosen.
 */
using System;
using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Controls;
using System.Text;
using System.Runtime.InteropServices;
using System.Windows.Input;
using System.Windows.Markup;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for SpeakerWindow.xaml
    /// </summary>
    public partial class SpeakerWindow : UserControl
    {
        [DllImport("TGXDSPUI")]
        private static extern bool fnPtrCommand(long h, CMD cmd, int c, int idx, StringBuilder sb);

        /// <summary>
        /// One control serves every channel; its Tag is set to the displayed channel, and the event
        /// handlers read it back as the channel index.
        /// </summary>
        private SpeakerControl[] speakercontrols = new SpeakerControl[1];

        public DEVICE globaldevicedata;
        public Bodeplot bodeplot;
        int channel;
        public static RoutedCommand CopySpeakerCommand = new RoutedCommand("CopySpeakerCommand", typeof(SpeakerWindow));
        public static RoutedCommand PasteSpeakerCommand = new RoutedCommand("PasteSpeakerCommand", typeof(SpeakerWindow));
        /// <summary>
        /// Buffer for the speaker string passed to the native call; it is rebuilt from the stored
        /// string before every send.
        /// </summary>
        StringBuilder sb;


        public SpeakerWindow()
        {
            InitializeComponent();
            speakercontrols[0] = speaker1;
        }

        private void InitializeControl(double w, double h)
        {
            if (globaldevicedata != null)
            {
                for (int i = 0; i < 1; i++)
                {
                    if (globaldevicedata.speaker[i] != null)
                    {
                        string s = globaldevicedata.speaker[i];
                        string[] speaker = s.Split(',');
                        globaldevicedata.nrofspk[i] = Convert.ToInt32(speaker[1]);
                        bodeplot.LoadSpeakerFile(i, speaker[0]);
                    }
                }
            }
        }


        /// <summary>
        /// Updates the caption only for tgx devices, using the channel field; for other devices the
        /// caption stays as BringSpeakerToForeground set it.
        /// </summary>
        public void setNrOfChannels()
        {
            if (globaldevicedata.tgx)
            {
                speakercontrols[0].Caption = globaldevicedata.tgxchannellabel[channel].ToUpper();
            }
        }


        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Green is the style BringSpeakerToForeground gives channel 0, so the first look
            // matches that channel.
            speakercontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle");
        }

        public void SetSpeaker(int c, string s)
        {
            // Works from globaldevicedata.speaker[c]. Only a value with exactly two comma fields
            // is applied: "xyz,2" gives file xyz and count 2, while "a,b,c" or a value with no
            // comma changes nothing.
            string[] speaker = globaldevicedata.speaker[c].Split(',');
            if (speaker.Length == 2)
            {
                // Convert.ToInt32 throws on a non-numeric count; a count of 0 or below is stored
                // as 1.
                globaldevicedata.nrofspk[c] = Convert.ToInt32(speaker[1]);
                if (globaldevicedata.nrofspk[c] < 1) globaldevicedata.nrofspk[c] = 1;

                // An empty file part, as in the ",1" written by speaker_ClearSpeaker, clears the
                // curve and sets the model to No Speaker.
                if (speaker[0] == "")
                {
                    bodeplot.ClearSpeaker(c);
                    globaldevicedata.model[c] = "No Speaker";
                }
                else
                {
                    bodeplot.LoadSpeakerFile(c, speaker[0]);
                }


                // The visible control is updated only when c is the channel on display, but the
                // filter is recalculated for every channel that is applied.
                if (c == Channel)
                {
                    speakercontrols[0].SetNrOfSpk(globaldevicedata.nrofspk[c]);
                    speakercontrols[0].speakerfile.Content = globaldevicedata.model[c];
                }

                bodeplot.CalculateFilter0(DATATYPE.SPEAKER, c);
            }
        }

        private void speaker_LoadSpeaker(object sender, RoutedEventArgs e)
        {
            SpeakerControl sc = sender as SpeakerControl;
            SpeakerParameterEventArgs parameterEvent = e as SpeakerParameterEventArgs;
            // The control's Tag, set in BringSpeakerToForeground, is the channel being edited.
            int tag = int.Parse(sc.Tag.ToString());
            int ch = tag;

            // Exceptions inside this block, such as event args that are not
            // SpeakerParameterEventArgs, are swallowed and nothing further happens.
            try
            {
                // The device is told only when LoadSpeakerFile returns nonzero, and the string
                // sent is whatever speaker[ch] holds after that call.
                if (bodeplot.LoadSpeakerFile(ch, parameterEvent.speakerfile) != 0)
                {
                    sb = new StringBuilder(globaldevicedata.speaker[ch]);
                    fnPtrCommand(globaldevicedata.hdev, CMD.SPEAKER, ch, 0, sb);
                    if (Channel == ch)
                    {
                        speakercontrols[0].SetNrOfSpk(globaldevicedata.nrofspk[ch]);
                        speakercontrols[0].speakerfile.Content = globaldevicedata.model[ch];
                    }
                }
            }
            catch
            {
            }
        }

        private void speaker_ClearSpeaker(object sender, RoutedEventArgs e)
        {
            SpeakerControl sc = sender as SpeakerControl;
            int tag = int.Parse(sc.Tag.ToString());
            int ch = tag;
            // ",1" means an empty file with one speaker, the form SetSpeaker treats as no speaker.
            globaldevicedata.speaker[ch] = ",1";
            if (channel == ch)
            {
                // Only the displayed channel's control is reset, and the chained assignment also
                // stores No Speaker in model[ch].
                speakercontrols[0].speakerfile.Content = globaldevicedata.model[ch] = "No Speaker";
                speakercontrols[0].SetNrOfSpk(1);
            }
            // The new string is sent before the plot curve is cleared.
            sb = new StringBuilder(globaldevicedata.speaker[ch]);
            fnPtrCommand(globaldevicedata.hdev, CMD.SPEAKER, ch, 0, sb);
            bodeplot.ClearSpeaker(ch);

        }

        private void speaker_NrOfSpeakerChanged(object sender, RoutedEventArgs e)
        {
            SpeakerControl sc = sender as SpeakerControl;
            SpeakerParameterEventArgs parameterEvent = e as SpeakerParameterEventArgs;
            int tag = int.Parse(sc.Tag.ToString());
            // Keeps the file part and replaces the count, so "xyz,2" with a new count of 4 becomes
            // "xyz,4", which is then sent to the device.
            globaldevicedata.nrofspk[tag] = parameterEvent.nrofspk;
            string[] speaker = globaldevicedata.speaker[tag].Split(',');
            globaldevicedata.speaker[tag] = speaker[0] + "," + globaldevicedata.nrofspk[tag];
            sb = new StringBuilder(globaldevicedata.speaker[tag]);
            fnPtrCommand(globaldevicedata.hdev, CMD.SPEAKER, tag, 0, sb);
        }

        private void db_Click(object sender, RoutedEventArgs e)
        {
            // Show50db is true unless rb25db is checked; IsChecked.Value throws if the state is
            // null.
            bodeplot.Show50db = !rb25db.IsChecked.Value;
        }


        private void magnitudebtn_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowMagnitude = magnitudebtn.IsChecked.Value;
        }



        private void channel_Click(object sender, RoutedEventArgs e)
        {
            int ch = int.Parse((sender as RadioButton).Tag.ToString());
            // Assigning the property rather than the field triggers BringSpeakerToForeground.
            Channel = ch;
        }


        /// <summary>
        /// Points the plot and the control at channel c, picks the label colour and reapplies the
        /// stored speaker. The caption uses the tgx or ipx label list indexed by the channel field,
        /// which equals c when this is called from the Channel setter.
        /// </summary>
        public void BringSpeakerToForeground(int c)
        {
            bodeplot.ActiveChannel = c;
            speakercontrols[0].Caption = globaldevicedata.tgx ? globaldevicedata.tgxchannellabel[channel].ToUpper() : globaldevicedata.ipxchannellabel[channel].ToUpper();
            speakercontrols[0].Tag = c;

            // Channels 1 to 7 each get their own label style, and 0 or any other value gets green.
            switch (Channel)
            {
                case 1:
                    speakercontrols[0].channellabel.Style = (Style)FindResource("OrangeLabelStyle");
                    break;
                case 2:
                    speakercontrols[0].channellabel.Style = (Style)FindResource("RedLabelStyle");
                    break;
                case 3:
                    speakercontrols[0].channellabel.Style = (Style)FindResource("YellowLabelStyle");
                    break;
                case 4:
                    speakercontrols[0].channellabel.Style = (Style)FindResource("LightBlueLabelStyle");
                    break;
                case 5:
                    speakercontrols[0].channellabel.Style = (Style)FindResource("MagentaLabelStyle");
                    break;
                case 6:
                    speakercontrols[0].channellabel.Style = (Style)FindResource("WhiteLabelStyle");
                    break;
                case 7:
                    speakercontrols[0].channellabel.Style = (Style)FindResource("GrayLabelStyle");
                    break;
                default:
                    speakercontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle");
                    break;
            }
            // Reapplies the stored speaker string so that the count, model and filter match the
            // new channel.
            SetSpeaker(this.Channel, globaldevicedata.speaker[Channel]);
        }

        public int Channel
        {
            get { return channel; }
            set
            {
                // The field is set first because BringSpeakerToForeground reads both channel and
                // Channel.
                channel = value;
                BringSpeakerToForeground(value);
            }
        }


        public void CopySpeakerCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopySpeakerCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        public void PasteSpeakerCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = false;
        }

        public void PasteSpeakerCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        private void pastespeaker_Click(object sender, RoutedEventArgs e)
        {
            MenuItem mi = sender as MenuItem;
            int ch = int.Parse(mi.Tag.ToString());
        }

        private void copyspeaker_Click(object sender, RoutedEventArgs e)
        {
            MenuItem mi = sender as MenuItem;
            int ch = int.Parse(mi.Tag.ToString());

        }


        /// <summary>
        /// Each time this view becomes visible, the shared plot is switched to speaker view and the
        /// scale and view toggles are synced from its current settings; hiding the view collapses
        /// the plot.
        /// </summary>
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            bool visible = (bool)e.NewValue;
            if (visible)
            {
                bodeplot.Visibility = Visibility.Visible;
                bodeplot.Format = DATATYPE.SPEAKER;
                bodeplot.ShowResult = false;
                bodeplot.ShowSum = false;
                bodeplot.ShowSpeaker = false;
                // ActiveChannel is reset to this view's channel.
                bodeplot.ActiveChannel = this.Channel;
                rb25db.IsChecked = !bodeplot.Show50db;
                rb50db.IsChecked = bodeplot.Show50db;
                magnitudebtn.IsChecked = bodeplot.ShowMagnitude;
                phasebtn.IsChecked = !bodeplot.ShowMagnitude;
            }
            else
            {
                bodeplot.Visibility = Visibility.Collapsed;
            }
        }
    }
}
