/*
 * Shows Dante network status for one device and lets the user pick, for each of eight inputs, a
 * transmitting device and channel to subscribe to. Device and channel lists come from the
 * DanteConfiguration library as comma-separated text in reused StringBuilder buffers. Selections
 * become "channel@device" labels, which are stored in globaldevicedata and sent to the device
 * handle hdev through fnPtrCommand. A System.Timers timer runs while the control is visible and
 * polls every five seconds for the clock master and for device-list changes, pushing UI updates
 * through Dispatcher.Invoke. The enable_events flag mutes the selection handlers whenever code,
 * not the user, changes the combo boxes.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Runtime.InteropServices;
using QuasaRel;
using MDANTE_Control;
using System.Threading;
using System.Globalization;
using System.Text;
using System.Linq;
using System.Windows.Threading;


namespace DSPControllerUI
{
	public partial class OmneoWindow : UserControl
	{
        /// <summary>
        /// Three overloads of the same native entry point differ only in the payload they pass
        /// after the device handle, command, channel and index: a clock status struct, a device
        /// status struct, or a string.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI")]
        static extern Boolean fnPtrCommand(Int64 h, CMD cmd, Int32 c, Int32 idx, ref MDANTE_DEVICE_CLOCK_STATUS p);
        [DllImport("TGXRemoteAmpsUI")]
        static extern Boolean fnPtrCommand(Int64 h, CMD cmd, Int32 c, Int32 idx, ref MDANTE_DEVICE_STATUS p);
        [DllImport("TGXRemoteAmpsUI")]
        static extern Boolean fnPtrCommand(Int64 h, CMD cmd, Int32 c, Int32 idx, String p);
        /// <summary>
        /// timertick treats a true result as "device list changed" and then rebuilds every device
        /// combo box from the text written into s.
        /// </summary>
        [DllImport("DanteConfiguration")]
        static extern bool DCDeviceStringList(ref UInt32 l,	StringBuilder s);
        [DllImport("DanteConfiguration")]
        static extern UInt32 DCRXChannelSubscriptionStringList(string n, StringBuilder s);
        [DllImport("DanteConfiguration")]
        static extern bool DCRXChannelLabelStringList(string n, StringBuilder s);
        [DllImport("DanteConfiguration")]
        static extern bool DCTXChannelLabelStringList(string n, StringBuilder s);
        [DllImport("DanteConfiguration")]
        static extern bool DCDanteDeviceStatus(string n,
            ref MDANTE_DEVICE_STATUS s);
        [DllImport("DanteConfiguration")]
        static extern bool DCDanteClockStatus(string n,
            ref MDANTE_DEVICE_CLOCK_STATUS s);
        /// <summary>
        /// Writes the name of the current clock master into s; the name is shown only when the call
        /// returns true.
        /// </summary>
        [DllImport("DanteConfiguration")]
        static extern bool DCWhoIsMaster(StringBuilder s);

		/// <summary>
		/// Public state shared with the rest of the program: the device handle hdev, eight
		/// subscription labels, device status and clock status; the Set methods copy it into
		/// controls and the handlers write it back and send it.
		/// </summary>
		public DEVICE globaldevicedata;
		/// <summary>
		/// Passed by reference on every poll, so the native side can keep its change marker between
		/// calls.
		/// </summary>
		private UInt32 devicelistchanged = 0;
		/// <summary>
		/// Starts false so nothing is sent before the Set methods have filled the controls; each of
		/// those methods sets it back to true when it finishes.
		/// </summary>
		private bool enable_events = false;

		/// <summary>
		/// Elapsed fires on a thread-pool thread, which is why timertick changes controls only
		/// inside Dispatcher.Invoke.
		/// </summary>
		private System.Timers.Timer timer = new System.Timers.Timer();
		/// <summary>
		/// Re-entrancy guard: if a slow native poll is still running when the next tick fires, that
		/// tick returns at once.
		/// </summary>
		bool intimer = false;

		/// <summary>
		/// Output buffers with room for 2048 characters, reused across native calls; strDeviceList
		/// keeps the last device list between polls.
		/// </summary>
		StringBuilder strDeviceList = new StringBuilder("", 2048);
		StringBuilder strTempDevices = new StringBuilder("", 2048);
		StringBuilder strTempChannels = new StringBuilder("", 2048);
		StringBuilder sb = new StringBuilder("-", 64);
		string currentmaster = "";
		/// <summary>
		/// Indexed by input number 0 to 7, which matches the numeric Tag each combo box carries.
		/// </summary>
		ComboBox[] device = new ComboBox[8];
        ComboBox[] channel = new ComboBox[8];

		public OmneoWindow()
		{
			InitializeComponent();

			device[0] = this.input1device;
			device[1] = this.input2device;
			device[2] = this.input3device;
			device[3] = this.input4device;
			device[4] = this.input5device;
			device[5] = this.input6device;
			device[6] = this.input7device;
			device[7] = this.input8device;

			channel[0] = this.input1channel;
			channel[1] = this.input2channel;
			channel[2] = this.input3channel;
			channel[3] = this.input4channel;
			channel[4] = this.input5channel;
			channel[5] = this.input6channel;
			channel[6] = this.input7channel;
			channel[7] = this.input8channel;

			// Poll period in milliseconds; starting and stopping is left to
			// UserControl_IsVisibleChanged.
			timer.Interval = 5000;
			timer.Elapsed += new System.Timers.ElapsedEventHandler(timertick);
        }

        public void setNrOfChannels()
		{
		}

		public void stoptimer()
		{
			timer.Stop();
		}


        /// <summary>
        /// Polls the master name and the device list, but only while the control is visible.
        /// </summary>
        private void timertick(object sender, EventArgs e)
		{
			if (intimer) return;
			intimer = true;

			if (IsVisible)
			{
				// A fresh buffer is seeded with the last known master before the native call fills
				// it.
				sb = new StringBuilder(currentmaster, 64);
				if (DCWhoIsMaster(sb))
				{
					Dispatcher.Invoke(() =>
					{
						this.currentmaster = sb.ToString();
						master.Content = this.currentmaster;
					});
				}

				if (DCDeviceStringList(ref devicelistchanged, strDeviceList))
				{
					// data device changed
					Dispatcher.Invoke(() =>
					{
						// Events stay off during the rebuild, so restoring the earlier selections
						// does not send subscriptions back to the device.
						enable_events = false;
						UpdateDeviceList();
						enable_events = true;
					});
				}
			}

			intimer = false;
		}

		public void UserControl_Loaded(object sender, RoutedEventArgs e)
		{
			enable_events = false;

			UpdateDeviceList();
			for (int i = 0; i < 8; i++)
			{
				if (device[i] != null)
				{
					SetDanteSubscription(i);
				}
			}

			SetDeviceStatus();
			SetClockStatus();
			SetDeviceStatusFromNetworkview();
		}

		public void UserControl_IsVisibleChanged(object sender, System.Windows.DependencyPropertyChangedEventArgs e)
		{
			if (this.IsVisible)
			{
				sb.Append(currentmaster, 0, currentmaster.Length);
				if (DCWhoIsMaster(sb))
				{
					currentmaster = sb.ToString();
					master.Content = this.currentmaster;
				}
				// Polling is tied to visibility: the timer starts when the control is shown and
				// stops when it is hidden.
				timer.Start();
			}
			else
			{
				timer.Stop();
			}
		}


		private void inputdevice_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			if (enable_events)
			{
				ComboBox cbox = sender as ComboBox;
				// The Tag holds the input index 0 to 7 as text.
				int instance = Int32.Parse(cbox.Tag.ToString());
                
                if (device[instance].SelectedValue != null)
				{
                    UpdateChannelEntries(instance);
				}
                else channel[instance].Items.Clear();

				string selecteddevice = "";
				string selectedchannel = "";
                // Clearing the channel selection leaves SelectedValue null, so selectedchannel
                // stays empty below.
                channel[instance].SelectedIndex = -1;
                if (channel[instance].SelectedValue != null)
				{
					selectedchannel = channel[instance].SelectedValue.ToString();
				}

				if (device[instance].SelectedIndex != 0)
				{
					selecteddevice = device[instance].SelectedValue.ToString();
				}

				globaldevicedata.dantesubscription[instance].label = selectedchannel + "@" + selecteddevice;

				string labeltosend = "";
				// The bare "@" from an empty channel and empty device is sent as an empty string.
				if (globaldevicedata.dantesubscription[instance].label != "@") labeltosend = globaldevicedata.dantesubscription[instance].label;
				// A trailing zero character is appended before the string goes to the native call.
				labeltosend += (char)0;

				if (selectedchannel.Length > 0 || device[instance].SelectedIndex == 0)
				{
					fnPtrCommand(globaldevicedata.hdev, CMD.DANTE_SUBSCRIPTION, instance, 0, labeltosend);
				}
			}
		}


        /// <summary>
        /// Reloads the channel box for input i from the TX channel labels of the selected device,
        /// then restores the previous channel; if that channel is not in the new list, nothing is
        /// selected. If the native call fails, the old items stay.
        /// </summary>
        private void UpdateChannelEntries( int i ) 
        {
            if ( device[i].SelectedValue != null ) 
            {
                string selecteddevice = device[i].SelectedValue.ToString();
                if (DCTXChannelLabelStringList(selecteddevice, strTempChannels))
                {
                    string[] tempchannels = strTempChannels.ToString().Split(',');
                    string selectedchannel = "";

                    if (channel[i].SelectedValue != null)
                    {
                        selectedchannel = channel[i].SelectedValue.ToString();
                    }
                    channel[i].Items.Clear();

                    foreach (string item in tempchannels)
                    {
                            channel[i].Items.Add(item);
                    }

                    channel[i].SelectedValue = selectedchannel;
                }
            }
            else 
            {
                channel[i].Items.Clear();
            }

        }


		private void UpdateDeviceList()
		{
			string[] tempdevices = strDeviceList.ToString().Split(',');

			Array.Sort(tempdevices);
			for (int i = 0; i < 8; i++)
			{
				string selecteddevice = "<none>";
                if (device[i].SelectedValue != null)
				{
                    selecteddevice = device[i].SelectedValue.ToString();
				}

                device[i].Items.Clear();
                device[i].Items.Add("<none>");
            
			    foreach (string item in tempdevices)
			    {
				    if (item.Length > 0)
					    device[i].Items.Add(item);
			    }
                device[i].SelectedValue = selecteddevice;

                UpdateChannelEntries(i);
			}            
		}


		/// <summary>
		/// Records which device was selected when a dropdown opens.
		/// </summary>
		string previousselecteddevice = "";
		private void inputdevice_DropDownOpened(object sender, EventArgs e)
		{
			ComboBox cbox = sender as ComboBox;
			int c = Int32.Parse(cbox.Tag.ToString());
			if (device[c].SelectedItem != null)
			{
				previousselecteddevice = device[c].SelectedItem.ToString();
			}
		}
		

		/// <summary>
		/// Sends "channel@device" using the device box's display text. It returns early when the
		/// channel selection becomes null, for example after the list is cleared or reset, so no
		/// empty label is sent.
		/// </summary>
		private void inputchannel_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			if (enable_events)
			{
				ComboBox cbox = sender as ComboBox;
				int instance = Int32.Parse(cbox.Tag.ToString());

				string selectedchannel = "";
                if (channel[instance].SelectedValue != null)
				{
					selectedchannel = channel[instance].SelectedValue.ToString();
				}
				else return;
				
                globaldevicedata.dantesubscription[instance].label = selectedchannel + "@" + device[instance].Text;

				// send subscription command

				string labeltosend = globaldevicedata.dantesubscription[instance].label + (char)0;
				if (globaldevicedata.hdev != 0)
				{
					fnPtrCommand(globaldevicedata.hdev, CMD.DANTE_SUBSCRIPTION, instance, 0, labeltosend);
				}
			}
		}
		private void inputchannel_DropDownOpened(object sender, EventArgs e)
		{
		}


		/// <summary>
		/// The item text such as "0.5 ms" is split at the space and parsed with invariant culture
		/// to 0.5, then stored as 500 microseconds; the whole device status struct is then sent.
		/// </summary>
		private void latency_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			if (enable_events)
			{
				string[] tmp = latency.SelectedValue.ToString().Split(' ');
				double value = Convert.ToDouble(tmp[0], CultureInfo.InvariantCulture);
                globaldevicedata.devicestatus.latency = (UInt32)(value * 1000);
                if (globaldevicedata.hdev != 0)
                {
                    fnPtrCommand(globaldevicedata.hdev, CMD.DEVICESTATUS, 0, 0, ref globaldevicedata.devicestatus);
                }
			}
		}

		/// <summary>
		/// The checkbox state becomes prefmaster 1 or 0, and the whole clock status struct is sent.
		/// </summary>
		private void set_Click(object sender, RoutedEventArgs e)
		{
			globaldevicedata.clockstatus.prefmaster = (@set.IsChecked.HasValue && @set.IsChecked.Value) ? (ushort)1 : (ushort)0;
            if (globaldevicedata.hdev != 0)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.CLOCKSTATUS, 0, 0, ref globaldevicedata.clockstatus);
            }
		}

        public void SetDanteSubscription(int c)
        {
			enable_events = false;

            if (globaldevicedata.dantesubscription[c].label.ToString().Contains('@'))
            {
            	string[] split = globaldevicedata.dantesubscription[c].label.ToString().Split('@');
                if (device[c].SelectedValue != null && split[1].Length > 1 && device[c].SelectedValue.ToString() != split[1])
            	{
                    device[c].SelectedValue = split[1];
					if (DCTXChannelLabelStringList(split[1], strTempChannels))
					{
						string[] tempchannels = strTempChannels.ToString().Split(',');
						channel[c].Items.Clear();

						foreach (string item in tempchannels)
						{
							if (channel[c].FindName(item) == null)
							{
								channel[c].Items.Add(item);
							}
						}
						channel[c].SelectedValue = split[0];
					}
            	}
                if (device[c].SelectedIndex < 0)
	            {
					device[c].Items.Add(split[1]);
	            	device[c].SelectedValue = split[1];
	            }
				channel[c].SelectedValue = split[0];
				if (channel[c].SelectedIndex < 0)
	            {
					channel[c].Items.Add(split[0]);
                    channel[c].SelectedValue = split[0];
				}
            }
            else
            {
                device[c].SelectedIndex = 0;
                channel[c].SelectedIndex = -1;
            }
			enable_events = true;

		}


		/// <summary>
		/// The XOR is true only when the stored flag and the checkbox disagree, so IsChecked is
		/// assigned only on a mismatch.
		/// </summary>
		public void SetClockStatus()
		{
			enable_events = false;
			if ((globaldevicedata.clockstatus.prefmaster != (ushort)0) ^ @set.IsChecked.Value)
			{
                @set.IsChecked = (globaldevicedata.clockstatus.prefmaster == (ushort)0) ? false : true;
            }

			if ((globaldevicedata.clockstatus.ispreferredmaster != (ushort)0) ^ ismaster.IsChecked.Value)
			{
                @ismaster.IsChecked = (globaldevicedata.clockstatus.ispreferredmaster == (ushort)0) ? false : true;
            }
            enable_events = true;
        }

		private String IPtoString(ref byte[] b)
		{
			if (b == null || b[0] == 0 && b[1] == 0 && b[2] == 0 && b[3] == 0) return "-";
			return b[0].ToString() + "." + b[1].ToString() + "." + b[2].ToString() + "." + b[3].ToString();
		}

		/// <summary>
		/// Formats six bytes as two-digit uppercase hex separated by colons; a null or all-zero MAC
		/// gives "-".
		/// </summary>
		private String MACtoString(ref byte[] b)
		{
			if (b == null || b[0] == 0 && b[1] == 0 && b[2] == 0 && b[3] == 0 && b[4] == 0 && b[5] == 0) return "-";
			return b[0].ToString("X2") + ":" + b[1].ToString("X2") + ":" + b[2].ToString("X2") + ":" + b[3].ToString("X2") + ":" + b[4].ToString("X2") + ":" + b[5].ToString("X2");
		}

		/// <summary>
		/// v is the link speed in Mbit. For 0, interface c is checked further: no MAC gives "NOT
		/// SUPPORTED", a MAC without an IP gives "LINK DOWN", and both present gives "DOWN". Any
		/// other speed gives "-".
		/// </summary>
		private String LinkSpeedtoString(UInt32 v, int c)
		{
			switch (v)
			{
				case 1000: return "1 GBit";
				case 100: return "100 MBit";
				case 10: return "10 MBit";
				case 0:
					if (globaldevicedata.devicestatus.interfacedata[c].mac == null ||
						globaldevicedata.devicestatus.interfacedata[c].mac[0] == 0 && globaldevicedata.devicestatus.interfacedata[c].mac[1] == 0 && globaldevicedata.devicestatus.interfacedata[c].mac[2] == 0 &&
						globaldevicedata.devicestatus.interfacedata[c].mac[3] == 0 && globaldevicedata.devicestatus.interfacedata[c].mac[4] == 0 && globaldevicedata.devicestatus.interfacedata[c].mac[5] == 0)
						return "NOT SUPPORTED";
					if (globaldevicedata.devicestatus.interfacedata[c].ip == null || globaldevicedata.devicestatus.interfacedata[c].ip[0] == 0 &&
						globaldevicedata.devicestatus.interfacedata[c].ip[1] == 0 && globaldevicedata.devicestatus.interfacedata[c].ip[2] == 0 && globaldevicedata.devicestatus.interfacedata[c].ip[3] == 0)
						return "LINK DOWN";
					return "DOWN";
				default: return "-";
			}
		}

		/// <summary>
		/// Above 1000 the value is rounded to the nearest thousand: 2499 gives "2 MBps" and 2500
		/// gives "3 MBps". Exactly 1000 still reads "1000 KBps", and 0 gives "-".
		/// </summary>
		private String UtilSpeedtoString(UInt32 v)
		{
			if (v > 1000) return ((v + 500) / 1000).ToString() + " MBps";
			if (v > 0) return v.ToString() + " KBps";
			return "-";
		}

		/// <summary>
		/// Maps microsecond latencies to the text compared against latency.Text; unlisted values
		/// fall back to a raw count with " us".
		/// </summary>
		private String LatencyToString(UInt32 v)
		{
			switch (v)
			{
				case 150: return "0.15 ms";
				case 250: return "0.25 ms";
				case 500: return "0.5 ms";
				case 1000: return "1 ms";
				case 2000: return "2 ms";
				case 5000: return "5 ms";
				default: return v.ToString() + " us";
			}
		}

		/// <summary>
		/// Selects the latency item matching the stored latency, with events off so
		/// latency_SelectionChanged does not send it straight back.
		/// </summary>
		public void SetDeviceStatus()
		{
			enable_events = false;

			string LatencyText = "";

			LatencyText = LatencyToString(globaldevicedata.devicestatus.latency);
			if (latency.Text != LatencyText) latency.SelectedValue = LatencyText;

			enable_events = true;
		}

		/// <summary>
		/// Interface 0 fills the primary labels and interface 1 the secondary ones. Each label is
		/// written only when its text changes, and the error labels are always set to "-".
		/// </summary>
		public void SetDeviceStatusFromNetworkview()
		{
			enable_events = false;

			string v = "";

			v = IPtoString(ref globaldevicedata.devicestatus.interfacedata[0].ip);
			if (ipaddressprimary.Content.ToString() != v)
				ipaddressprimary.Content = v;
			v = MACtoString(ref globaldevicedata.devicestatus.interfacedata[0].mac);
			if (macaddressprimary.Content.ToString() != v)
				macaddressprimary.Content = v;
			v = LinkSpeedtoString(globaldevicedata.devicestatus.interfacedata[0].linkspeed, 0);
			if (interfacestatusprimary.Content.ToString() != v)
				interfacestatusprimary.Content = v;
			v = UtilSpeedtoString(globaldevicedata.devicestatus.interfacedata[0].txutil);
			if (txutilprimary.Content.ToString() != v)
				txutilprimary.Content = v;
			v = "-";
			if (txerrorsprimary.Content.ToString() != v)
				txerrorsprimary.Content = v;
			v = UtilSpeedtoString(globaldevicedata.devicestatus.interfacedata[0].rxutil);
			if (rxutilprimary.Content.ToString() != v)
				rxutilprimary.Content = v;
			v = "-";
			if (rxerrorsprimary.Content.ToString() != v)
				rxerrorsprimary.Content = v;

			v = IPtoString(ref globaldevicedata.devicestatus.interfacedata[1].ip);
			if (ipaddresssecondary.Content.ToString() != v)
				ipaddresssecondary.Content = v;
			v = MACtoString(ref globaldevicedata.devicestatus.interfacedata[1].mac);
			if (macaddresssecondary.Content.ToString() != v)
				macaddresssecondary.Content = v;
			v = LinkSpeedtoString(globaldevicedata.devicestatus.interfacedata[1].linkspeed, 1);
			if (interfacestatussecondary.Content.ToString() != v)
				interfacestatussecondary.Content = v;
			v = UtilSpeedtoString(globaldevicedata.devicestatus.interfacedata[1].txutil);
			if (txutilsecondary.Content.ToString() != v)
				txutilsecondary.Content = v;
			v = "-";
			if (txerrorssecondary.Content.ToString() != v)
				txerrorssecondary.Content = v;
			v = UtilSpeedtoString(globaldevicedata.devicestatus.interfacedata[1].rxutil);
			if (rxutilsecondary.Content.ToString() != v)
				rxutilsecondary.Content = v;
			v = "-";
			if (rxerrorssecondary.Content.ToString() != v)
				rxerrorssecondary.Content = v;
			v = LatencyToString(globaldevicedata.devicestatus.latency);
			if (latency.Text != v) latency.SelectedValue = v;

			enable_events = true;
		}


	}
}
