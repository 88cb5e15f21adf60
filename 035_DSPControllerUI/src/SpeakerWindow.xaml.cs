/*
 * Hosts one speaker control and keeps it, the device and a Bode plot in step. Loading, clearing or
 * changing the speaker count updates globaldevicedata, sends the channel's speaker string to the
 * device, and updates the control or plot. OnTimer refreshes the control when speakerchanged is
 * set elsewhere. Radio buttons and visibility changes drive the plot's channel, scale and
 * magnitude or phase view. globaldevicedata and bodeplot are public fields that the handlers
 * dereference, so they must be assigned first.
 */
using System;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace DSPControllerUI
{
	/// <summary>
	/// Interaction logic for SpeakerWindow.xaml
	/// </summary>
	public partial class SpeakerWindow : UserControl
	{
		public DEVICE globaldevicedata;
		public Bodeplot bodeplot;
		public bool speakerchanged;

		public static RoutedCommand CopySpeakerCommand = new RoutedCommand("CopySpeakerCommand", typeof(SpeakerWindow));
		public static RoutedCommand PasteSpeakerCommand = new RoutedCommand("PasteSpeakerCommand", typeof(SpeakerWindow));

		StringBuilder sb = new StringBuilder();
		private int channel;
		SpeakerControl[] speakercontrols = new SpeakerControl[1];

		public SpeakerWindow()
		{
			this.InitializeComponent();

			speakercontrols[0] = speaker1;
		}

		private void InitializeControl(double w, double h)
		{
		}

		void UserControl_Loaded(object sender, RoutedEventArgs e)
		{
			speakercontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle");

		}

		/// <summary>
		/// Clears speakerchanged and copies the speaker count and model name for channel 0, the
		/// only entry in speakercontrols; always returns 0.
		/// </summary>
		public int OnTimer(int wParam, int lParam)
		{
			if (speakerchanged)
			{
				speakerchanged = false;
				for (int channel = 0; channel < 1; channel++)
				{
					speakercontrols[channel].SetNrOfSpk(globaldevicedata.nrofspk[channel]);
					speakercontrols[channel].speakerfile.Content = globaldevicedata.model[channel];
				}
			}
			return 0;
		}

		void speaker_LoadSpeaker(object sender, RoutedEventArgs e)
		{
			SpeakerControl control = sender as SpeakerControl;
			SpeakerParameterEventArgs para = e as SpeakerParameterEventArgs;
			// The control's Tag holds its channel index, used for the device data arrays, the
			// device message and speakercontrols.
			int i = int.Parse(control.Tag.ToString());
			int c = i;
			try
			{
				// Only a nonzero result from LoadSpeakerFile sends the speaker string and
				// refreshes the control; any exception in the block is caught and ignored.
				if (bodeplot.LoadSpeakerFile(c, para.speakerfile) != 0)
				{
					sb.Length = 0;
					sb.Append(globaldevicedata.speaker[c]);
					// Setting Length past the content pads with '\0' characters, so the device
					// gets a 128-character buffer; a longer speaker string would be cut to 128.
					sb.Length = 128;
					DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.SPEAKER, c, 0, sb);
					speakercontrols[c].SetNrOfSpk(globaldevicedata.nrofspk[c]);
					speakercontrols[c].speakerfile.Content = globaldevicedata.model[c];
				}
			}
			catch
			{
			}

		}

		void speaker_ClearSpeaker(object sender, RoutedEventArgs e)
		{
			SpeakerControl control = sender as SpeakerControl;
			int i = int.Parse(control.Tag.ToString());
			int c = i;
			// The speaker string is file,count: here an empty file name with one speaker.
			globaldevicedata.speaker[c] = ",1";
			speakercontrols[i].speakerfile.Content = globaldevicedata.model[c] = "No Speaker";
			speakercontrols[i].SetNrOfSpk(1);
			sb.Length = 0;
			sb.Append(globaldevicedata.speaker[c]);
			sb.Length = 128;
			DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.SPEAKER, c, 0, sb);
			bodeplot.ClearSpeaker(c);
		}

		void speaker_NrOfSpeakerChanged(object sender, RoutedEventArgs e)
		{
			SpeakerControl control = sender as SpeakerControl;
			SpeakerParameterEventArgs para = e as SpeakerParameterEventArgs;

			int c = int.Parse(control.Tag.ToString());
			globaldevicedata.nrofspk[c] = para.nrofspk;

			// Keeps the file part and replaces the count, so "name,2" with a new count of 3
			// becomes "name,3".
			string[] file = globaldevicedata.speaker[c].Split(new char[] { ',' });
			globaldevicedata.speaker[c] = file[0] + "," + globaldevicedata.nrofspk[c];

			sb.Length = 0;
			sb.Append(globaldevicedata.speaker[c]);
			sb.Length = 128;
			DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.SPEAKER, c, 0, sb);
		}

		void db_Click(object sender, RoutedEventArgs e)
		{
			// Show50db is on whenever the 25 dB button is not checked.
			bodeplot.Show50db = !rb25db.IsChecked.Value;
		}

		void magnitudebtn_Click(object sender, RoutedEventArgs e)
		{
			bodeplot.ShowMagnitude = magnitudebtn.IsChecked.Value;
		}

		void channel_Click(object sender, RoutedEventArgs e)
		{
			int c = int.Parse((sender as RadioButton).Tag.ToString());
			Channel = c;
		}

		public void BringSpeakerToForeground(int c)
		{
			bodeplot.ActiveChannel = c;
		}

		/// <summary>
		/// Setting Channel also makes it the plot's active channel.
		/// </summary>
		public int Channel
		{
			set
			{
				channel = value;
				BringSpeakerToForeground(value);
			}
			get { return channel; }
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

		void pastespeaker_Click(object sender, RoutedEventArgs e)
		{
			MenuItem item = sender as MenuItem;
			int c = int.Parse(item.Tag.ToString());
		}

		void copyspeaker_Click(object sender, RoutedEventArgs e)
		{
			MenuItem item = sender as MenuItem;
			int c = int.Parse(item.Tag.ToString());
		}

		private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
			// On show, sets the plot to speaker data with the result, sum and speaker overlays
			// off, restores the active channel, and sets the toggle buttons from the plot's
			// current scale and view.
			if ((bool)e.NewValue)
			{
				bodeplot.Visibility = Visibility.Visible;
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
				bodeplot.Visibility = Visibility.Collapsed;
			}
		}
	}
}
