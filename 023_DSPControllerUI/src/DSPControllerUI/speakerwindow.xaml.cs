/*
 * A WPF user control for viewing and editing the speaker assigned to each output channel, one
 * channel at a time. A single SpeakerControl stands in for every channel. Choosing a channel sets
 * Channel, and BringSpeakerToForeground then retargets that control's Tag, caption and label style
 * and reapplies the channel's stored speaker string through SetSpeaker. Load, clear and count
 * edits write to globaldevicedata, send the channel's speaker string through fnPtrCommand, and
 * update bodeplot. Both globaldevicedata and bodeplot are public fields that must be assigned
 * before the control loads, because the handlers dereference them.
 */
using System;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media.Animation;
using System.Runtime.InteropServices;


namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for SpeakerWindow.xaml
    /// </summary>
    public partial class SpeakerWindow : System.Windows.Controls.UserControl
    {
        #region TGX Mod
        
        /// <summary>
        /// One SpeakerControl serves all channels: its Tag is rewritten with the active channel
        /// index, so the speaker handlers read the channel from Tag.
        /// </summary>
        private SpeakerControl[] speakercontrols=new SpeakerControl[1];
        /// <summary>
        /// Channel selector buttons indexed by channel number 0 to 7, filled in the constructor
        /// after InitializeComponent has created them.
        /// </summary>
        public RadioButton[] outp=new RadioButton[8];
        /// <summary>
        /// Each call in this file passes the device handle, CMD.SPEAKER, the channel, 0 and a
        /// buffer holding that channel's "file,count" speaker string. The return value is not read.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI")]
        private static extern bool fnPtrCommand(long h, CMD cmd, int c, int idx,StringBuilder sb);
        public static RoutedCommand CopySpeakerCommand = new RoutedCommand("CopySpeakerCommand", typeof(SpeakerWindow));
        public static RoutedCommand PasteSpeakerCommand = new RoutedCommand("PasteSpeakerCommand", typeof(SpeakerWindow));
        public DEVICE globaldevicedata;
        public Bodeplot bodeplot;
        /// <summary>
        /// Replaced with a fresh builder before every native call.
        /// </summary>
        private StringBuilder sb;
        
        #endregion //TGX Mod

        public SpeakerWindow()
        {     
            InitializeComponent();
            speakercontrols[0] = speaker1;//TGX Mod
            outp[0] = out1;//TGX Mod
            outp[1] = out2;//TGX Mod
            outp[2] = out3;//TGX Mod
            outp[3] = out4;//TGX Mod
            outp[4] = out5;//TGX Mod
            outp[5] = out6;//TGX Mod
            outp[6] = out7;//TGX Mod
            outp[7] = out8;//TGX Mod
        }

		#region TGX Mod

        /// <summary>
        /// With nrofchannels 4, out1 to out4 get the upper-cased tgx labels when tgx is set, and
        /// out5 to out8 are hidden. This method only hides buttons and never makes one visible
        /// again.
        /// </summary>
        public void setNrOfChannels()
        {
            if (globaldevicedata.tgx == true)
            {
                for (int c = 0; c < globaldevicedata.nrofchannels; c++)
                {
                    outp[c].Content = globaldevicedata.tgxchannellabel[c].ToUpper();
                }
                // Uses the current channel field, so the caption matches the channel already in
                // the foreground.
                speakercontrols[0].Caption = globaldevicedata.tgxchannellabel[channel].ToUpper();
            }
            for (int c = globaldevicedata.nrofchannels; c < 8; c++)
            {
                outp[c].Visibility = System.Windows.Visibility.Hidden;
            }
        }
        #endregion //TGX Mod


    private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Shows the current channel once the named elements exist.
            BringSpeakerToForeground(Channel);
        }

        /// <summary>
        /// Reads speaker[c] as "file,count". For "name,3" the count becomes 3 and the file is
        /// loaded into the plot. For "name,0" the count is clamped to 1. For ",1" the plot's
        /// speaker is cleared and the model is set to "No Speaker". A string without exactly one
        /// comma changes nothing, and a non-numeric count makes Convert.ToInt32 throw.
        /// </summary>
        public void SetSpeaker(int c,string s)
        {
            string[] p = globaldevicedata.speaker[c].Split(',');
            if (p.Length == 2)
            {
                globaldevicedata.nrofspk[c] = Convert.ToInt32(p[1]);
                if (globaldevicedata.nrofspk[c] < 1)
                {
                    globaldevicedata.nrofspk[c] = 1;
                }
                if (p[0] == "")
                {
                    bodeplot.ClearSpeaker(c);
                    globaldevicedata.model[c] = "No Speaker";
                }
                else
                {
                    bodeplot.LoadSpeakerFile(c, p[0]);
                }
                // Only the channel in the foreground has its controls refreshed. Other channels
                // update only the stored data and the plot.
                if (c == Channel)
                {                
                    speakercontrols[0].SetNrOfSpk(globaldevicedata.nrofspk[c]);
                    speakercontrols[0].speakerfile.Content = globaldevicedata.model[c];
                }
                bodeplot.CalculateFilter0(DATATYPE.SPEAKER, c);
            }
        }

        /// <summary>
        /// A non-zero result from LoadSpeakerFile counts as success, and speaker[ch] is then sent
        /// to the device. On failure nothing is sent. Exceptions are reported in a message box
        /// instead of propagating.
        /// </summary>
        private void speaker_LoadSpeaker(object sender, RoutedEventArgs e)
        {
            SpeakerControl s=sender as SpeakerControl;
            SpeakerParameterEventArgs args = e as SpeakerParameterEventArgs;
            int c = int.Parse(s.Tag.ToString());
            int ch = c;//TGX Mod
            try
            {
                if (bodeplot.LoadSpeakerFile(ch, args.speakerfile) != 0)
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
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Load Speaker", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private void speaker_ClearSpeaker(object sender, RoutedEventArgs e)
        {
            SpeakerControl s = sender as SpeakerControl;
            int c = int.Parse(s.Tag.ToString());
            int ch = c;//TGX Mod
            // ",1" means no file and one speaker. It is stored before the send, so the device
            // receives the cleared string.
            globaldevicedata.speaker[ch] = ",1";
            if (channel == ch)
            {
                speakercontrols[0].speakerfile.Content = globaldevicedata.model[ch] = "No Speaker";
                speakercontrols[0].SetNrOfSpk(1);
            }
            sb = new StringBuilder(globaldevicedata.speaker[ch]);
            fnPtrCommand(globaldevicedata.hdev, CMD.SPEAKER, ch, 0, sb);
            bodeplot.ClearSpeaker(ch);
        }

        /// <summary>
        /// Keeps the file part and replaces only the count: "name,2" with a new count of 4 becomes
        /// "name,4", which is then sent to the device.
        /// </summary>
        private void speaker_NrOfSpeakerChanged(object sender, RoutedEventArgs e)
        {
            SpeakerControl s = sender as SpeakerControl;
            SpeakerParameterEventArgs args = e as SpeakerParameterEventArgs;
            int c = int.Parse(s.Tag.ToString());
            int ch = c;//TGX Mod
            globaldevicedata.nrofspk[ch] = args.nrofspk;
            string[] p = globaldevicedata.speaker[ch].Split(',');
            globaldevicedata.speaker[ch] =p[0]+","+globaldevicedata.nrofspk[ch].ToString();
            sb = new StringBuilder(globaldevicedata.speaker[ch]);
            fnPtrCommand(globaldevicedata.hdev, CMD.SPEAKER, ch, 0, sb);
        }

        private void db_Click(object sender, RoutedEventArgs e)
        {
            // Checking the 25 dB button turns Show50db off. The 50 dB button is its complement.
            bodeplot.Show50db = !rb25db.IsChecked.Value;
        }

        private void magnitudebtn_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowMagnitude = magnitudebtn.IsChecked.Value;
        }

        private void channel_Click(object sender, RoutedEventArgs e)
        {
            // Each radio button's Tag holds its channel index. Assigning Channel triggers the full
            // foreground refresh.
            int c = int.Parse((sender as RadioButton).Tag.ToString());
                Channel = c;//TGX Mod
        }

        /// <summary>
        /// Channels 1 to 7 get distinct label styles. Channel 0 and any other value fall to the
        /// green style. SetSpeaker then reapplies the stored string, which reloads the speaker file
        /// into the plot and recalculates its filter.
        /// </summary>
        public void BringSpeakerToForeground(int c)
        {
            bodeplot.ActiveChannel = c;
            // Reads the channel field. When called from the Channel setter, that field already
            // holds the new value.
            speakercontrols[0].Caption = globaldevicedata.tgx ? globaldevicedata.tgxchannellabel[channel].ToUpper() : globaldevicedata.ipxchannellabel[channel].ToUpper();//TGX Mod
            speakercontrols[0].Tag = c;
            switch (Channel)
            {
                case 1: speakercontrols[0].channellabel.Style = (Style)FindResource("OrangeLabelStyle"); break;
                case 2: speakercontrols[0].channellabel.Style = (Style)FindResource("RedLabelStyle"); break;
                case 3: speakercontrols[0].channellabel.Style = (Style)FindResource("YellowLabelStyle"); break;
                case 4: speakercontrols[0].channellabel.Style = (Style)FindResource("LightBlueLabelStyle"); break;
                case 5: speakercontrols[0].channellabel.Style = (Style)FindResource("MagentaLabelStyle"); break;
                case 6: speakercontrols[0].channellabel.Style = (Style)FindResource("WhiteLabelStyle"); break;
                case 7: speakercontrols[0].channellabel.Style = (Style)FindResource("GrayLabelStyle"); break;
                default: speakercontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle"); break;
            }
            SetSpeaker(Channel, globaldevicedata.speaker[Channel]);
        }
        public int Channel
        {
            get { return channel; }
            // The setter refreshes even when the value is unchanged, so assigning the same channel
            // reloads its speaker.
            set { channel = value; BringSpeakerToForeground(value); }
        }
        private int channel;

        #region Copy Paste
        public void CopySpeakerCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopySpeakerCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {

        }

        public void PasteSpeakerCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Paste is always reported as unavailable.
            e.CanExecute = false;
        }

        public void PasteSpeakerCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }
        #endregion

        private void pastespeaker_Click(object sender, RoutedEventArgs e)
        {
            MenuItem mi = sender as MenuItem;
            int c = int.Parse(mi.Tag.ToString());
        }

        private void copyspeaker_Click(object sender, RoutedEventArgs e)
        {
            MenuItem mi = sender as MenuItem;
            int c = int.Parse(mi.Tag.ToString());
        }
        /// <summary>
        /// When the control becomes visible, the plot is switched to speaker format with the
        /// result, sum and speaker overlays off. The dB and magnitude/phase buttons are then set
        /// from the plot's stored state rather than their own. When the control is hidden, the plot
        /// is hidden too.
        /// </summary>
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue)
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
            {
                bodeplot.Visibility = System.Windows.Visibility.Hidden;
            }

        }
    }
}
