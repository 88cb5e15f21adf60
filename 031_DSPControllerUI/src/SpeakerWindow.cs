/*
 * Provides a six-channel speaker editing panel that keeps device data, the shared Bode plot and
 * the device itself in sync. Each SpeakerControl event finds its channel by parsing the control's
 * Tag as an index. It then updates globaldevicedata, sends the channel's speaker string to the
 * device through the reused StringBuilder, and refreshes the plot or the labels. OnTimer repaints
 * all six controls from globaldevicedata whenever speakerchanged has been set. Becoming visible
 * reconfigures the plot for speaker data and copies its display state into the toggle buttons.
 */
namespace DSPControllerUI
{
  using System;
  using System.Linq;
  using System.Text;
  using System.Windows;
  using System.Windows.Input;
  using System.Windows.Media.Effects;
  using System.Windows.Media.Animation;

  using System.Windows.Controls;
  using System.Windows.Resources;

  public partial class SpeakerWindow : UserControl
  {
    /// <summary>
    /// Shared buffer for outgoing speaker strings; each sender clears it, fills it, then pads it
    /// before sending.
    /// </summary>
    private StringBuilder sb = new StringBuilder();
    public static RoutedCommand CopySpeakerCommand = new RoutedCommand("CopySpeakerCommand", typeof(SpeakerWindow));
    public static RoutedCommand PasteSpeakerCommand = new RoutedCommand("PasteSpeakerCommand", typeof(SpeakerWindow));
    /// <summary>
    /// Assigned from outside; it holds per-channel arrays (speaker, model, nrofspk) that are
    /// indexed 0 to 5.
    /// </summary>
    public DEVICE globaldevicedata;
    public Bodeplot bodeplot;
    public bool speakerchanged = false;
    /// <summary>
    /// Holds the six XAML controls in channel order, so index i here matches index i in
    /// globaldevicedata's arrays.
    /// </summary>
    private SpeakerControl[] speakercontrols = new SpeakerControl[6];
    private int channel;
    public SpeakerWindow()
    {
      InitializeComponent();
      speakercontrols[0] = speaker1;
      speakercontrols[1] = speaker2;
      speakercontrols[2] = speaker3;
      speakercontrols[3] = speaker4;
      speakercontrols[4] = speaker5;
      speakercontrols[5] = speaker6;
    }

    private void InitializeControl(double w, double h)
    {
    }

    private void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
      speakercontrols[0].channellabel.Style = (Style)this.FindResource("GreenLabelStyle");
      speakercontrols[1].channellabel.Style = (Style)this.FindResource("OrangeLabelStyle");
      speakercontrols[2].channellabel.Style = (Style)this.FindResource("RedLabelStyle");
      speakercontrols[3].channellabel.Style = (Style)this.FindResource("YellowLabelStyle");
      speakercontrols[4].channellabel.Style = (Style)this.FindResource("LightBlueLabelStyle");
      speakercontrols[5].channellabel.Style = (Style)this.FindResource("MagentaLabelStyle");
    }

    /// <summary>
    /// Does nothing unless speakerchanged is set, and it clears the flag first. It always returns
    /// 0.
    /// </summary>
    public int OnTimer(int wParam, int lParam)
    {
      if (speakerchanged == true)
      {
        speakerchanged = false;
        for (int i = 0; i < 6; i++)
        {
          speakercontrols[i].SetNrOfSpk(globaldevicedata.nrofspk[i]);
          speakercontrols[i].speakerfile.Content = globaldevicedata.model[i];
        }
      }
      return (0);
    }

    void speaker_LoadSpeaker(object sender, RoutedEventArgs e)
    {
      SpeakerControl s = sender as SpeakerControl;
      SpeakerParameterEventArgs arg = e as SpeakerParameterEventArgs;
      // A Tag that is not numeric makes int.Parse throw here.
      int num = int.Parse(s.Tag.ToString());
      int num1 = num;
      try
      {
        int result = bodeplot.LoadSpeakerFile(num1, arg.speakerfile);
        // Any nonzero result counts as a successful load. The device and labels are only updated
        // in that case.
        if (result != 0)
        {
          sb.Length = 0; // clear speaker name
          sb.Append(globaldevicedata.speaker[num1]); // new speaker
          // Raising Length pads the text with '\0' characters, so the device always receives a
          // 128-character buffer.
          sb.Length = 128;
          DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.SPEAKER, num1, 0, sb);

          speakercontrols[num1].SetNrOfSpk(globaldevicedata.nrofspk[num1]);
          speakercontrols[num1].speakerfile.Content = globaldevicedata.model[num1];
        }

      }
      catch
      {
      }
    }

    void speaker_ClearSpeaker(object sender, RoutedEventArgs e)
    {
      SpeakerControl s = sender as SpeakerControl;
      int num = int.Parse(s.Tag.ToString());
      int num1 = num;

      // Speaker strings have the form "file,count". ",1" means an empty file part and one speaker.
      this.globaldevicedata.speaker[num1] = ",1";		// set to 1 speaker and no COF file
      // The chained assignment stores "No Speaker" as the model and shows it in the label at the
      // same time.
      this.speakercontrols[num].speakerfile.Content = this.globaldevicedata.model[num1] = "No Speaker";
      this.speakercontrols[num].SetNrOfSpk(1);
      sb.Length = 0;
      sb.Append(globaldevicedata.speaker[num1]);
      sb.Length = 128;
      DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.SPEAKER, num1, 0, sb);
      this.bodeplot.ClearSpeaker(num1);
    }

    void speaker_NrOfSpeakerChanged(object sender, RoutedEventArgs e)
    {
      SpeakerControl s = sender as SpeakerControl;
      SpeakerParameterEventArgs arg = e as SpeakerParameterEventArgs;
      int num = int.Parse(s.Tag.ToString());

      this.globaldevicedata.nrofspk[num] = arg.nrofspk;

      // This keeps the file part and replaces only the count. For example, "a,2" with nrofspk 4
      // becomes "a,4". A string with no comma is kept whole and gets ",4" added.
      string[] split = this.globaldevicedata.speaker[num].Split(',');
      this.globaldevicedata.speaker[num] = split[0] + ',' + this.globaldevicedata.nrofspk[num].ToString();
      sb.Length = 0;
      sb.Append(globaldevicedata.speaker[num]);
      sb.Length = 128;
      DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.SPEAKER, num, 0, sb);
    }

    private void db_Click(object sender, RoutedEventArgs e)
    {
      // 50 dB scaling is on unless the 25 dB radio button is checked.
      bodeplot.Show50db = (!this.rb25db.IsChecked.Value);
    }

    private void magnitudebtn_Click(object sender, RoutedEventArgs e)
    {
      bodeplot.ShowMagnitude = this.magnitudebtn.IsChecked.Value;
    }

    private void channel_Click(object sender, RoutedEventArgs e)
    {
      int num = int.Parse((sender as RadioButton).Tag.ToString());
      Channel = num;
    }

    public void BringSpeakerToForeground(int c)
    {
      bodeplot.ActiveChannel = c;
    }

    /// <summary>
    /// Setting this also moves the plot's active channel, so the plot and the selected channel stay
    /// aligned.
    /// </summary>
    public int Channel
    {
      set
      {
        channel = value;
        BringSpeakerToForeground(value);
      }
      get
      {
        return (channel);
      }
    }

    public void CopySpeakerCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
      e.CanExecute = true;
    }

    public void CopySpeakerCommandExecuted(Object sender, ExecutedRoutedEventArgs e)
    {
    }

    public void PasteSpeakerCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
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
      int num = int.Parse(mi.Tag.ToString());
    }

    void copyspeaker_Click(object sender, RoutedEventArgs e)
    {
      MenuItem mi = sender as MenuItem;
      int num = int.Parse(mi.Tag.ToString());
    }

    private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
    {
      // On show, the plot is switched to speaker data with the result, sum and speaker curves off.
      // The radio buttons are then set from the plot's current state rather than the other way
      // round.
      if ((bool)e.NewValue == true)
      {
        this.bodeplot.Visibility = Visibility.Visible;
        this.bodeplot.Format = DATATYPE.SPEAKER;
        this.bodeplot.ShowResult = false;
        this.bodeplot.ShowSum = false;
        this.bodeplot.ShowSpeaker = false;
        this.bodeplot.ActiveChannel = this.Channel;
        this.rb25db.IsChecked = !this.bodeplot.Show50db;
        this.rb50db.IsChecked = this.bodeplot.Show50db;
        this.magnitudebtn.IsChecked = this.bodeplot.ShowMagnitude;
        this.phasebtn.IsChecked = !this.bodeplot.ShowMagnitude;
      }
      else
        this.bodeplot.Visibility = Visibility.Hidden;
    }
  }
}
