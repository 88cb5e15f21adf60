/*
 * Shows and edits the network audio settings of one amplifier held in globaldevicedata: two input
 * subscriptions chosen as device and channel in paired combo boxes, the latency, the preferred
 * clock master flag, and the status of two network interfaces. Readings come from the
 * DanteConfiguration library. Changes go to the device through fnPtrCommand with the handle hdev.
 * A 5 second timer runs while the control is visible and polls the library on a timer thread,
 * passing UI updates through Dispatcher.Invoke. enable_events is cleared whenever the code sets
 * controls itself, so the selection handlers send commands only for user changes.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Runtime.InteropServices;
using System.Timers;
using System.Text;
using System.Threading;
using System.Windows.Threading;
using System.Xml.Linq;
using System.Runtime.Serialization.Json;
using System.Linq;

namespace DSPControllerUI
{
	/// <summary>
	/// Interaction logic for OmneoWindow.xaml
	/// </summary>
	public partial class OmneoWindow : System.Windows.Controls.UserControl
	{
		/// <summary>
		/// Three overloads of one native entry point, differing only in how the last argument is
		/// marshalled: a clock-status struct by reference, a device-status struct by reference, or
		/// a string.
		/// </summary>
		[DllImport("RCM28RemoteAmpsUI")]
		extern static private bool fnPtrCommand(Int64 h, CMD cmd, int c, int idx, ref MDANTE_DEVICE_CLOCK_STATUS p);

		[DllImport("RCM28RemoteAmpsUI")]
		extern static private bool fnPtrCommand(Int64 h, CMD cmd, int c, int idx, ref MDANTE_DEVICE_STATUS p);

		[DllImport("RCM28RemoteAmpsUI")]
		extern static private bool fnPtrCommand(Int64 h, CMD cmd, int c, int idx, string p);

		/// <summary>
		/// Fills s with a comma-separated device list. devicelistchanged is passed by reference on
		/// every call, so its value carries from one call to the next. A true result is what
		/// triggers UpdateDeviceList in timertick.
		/// </summary>
		[DllImport("DanteConfiguration")]
		extern static private bool DCDeviceStringList(ref uint l, StringBuilder s);

		[DllImport("DanteConfiguration")]
		extern static private uint DCRXChannelSubscriptionStringList(string n, StringBuilder s);

		[DllImport("DanteConfiguration")]
		extern static private bool DCRXChannelLabelStringList(string n, StringBuilder s);

		/// <summary>
		/// Fills s with the comma-separated transmit channel labels of device n. A true result is
		/// the only case in which the channel combo is rebuilt from s.
		/// </summary>
		[DllImport("DanteConfiguration")]
		extern static private bool DCTXChannelLabelStringList(string n, StringBuilder s);

		[DllImport("DanteConfiguration")]
		extern static private bool DCDanteDeviceStatus(string n, ref MDANTE_DEVICE_STATUS s);

		[DllImport("DanteConfiguration")]
		extern static private bool DCDanteClockStatus(string n, ref MDANTE_DEVICE_CLOCK_STATUS s);

		[DllImport("DanteConfiguration")]
		extern static private bool DCWhoIsMaster(StringBuilder s);

		/// <summary>
		/// System.Timers.Timer raises Elapsed on a worker thread, which is why timertick reaches
		/// controls only through the Dispatcher.
		/// </summary>
		private System.Timers.Timer timer = new System.Timers.Timer();

		/// <summary>
		/// For a StringBuilder passed to native code, the capacity sizes the output buffer, so
		/// these capacities bound the length of list text the library can return.
		/// </summary>
		private StringBuilder strDeviceList = new StringBuilder("", 2048);
		private StringBuilder strTempDevices = new StringBuilder("", 2048);
		private StringBuilder strTempChannels = new StringBuilder("", 2048);
		/// <summary>
		/// Receives the current master name from DCWhoIsMaster.
		/// </summary>
		private StringBuilder sb = new StringBuilder("-", 64);

		/// <summary>
		/// Selection handlers act only while this is true. Methods that set controls themselves
		/// clear it first and set it true when they finish.
		/// </summary>
		private bool enable_events = false;
		private uint devicelistchanged = 0;
		/// <summary>
		/// Keeps ticks from overlapping when a poll takes longer than the timer interval.
		/// </summary>
		private bool intimer = false;
		private String currentmaster = "";
		/// <summary>
		/// Must be assigned before loading: it supplies the device name, the handle hdev (0 means
		/// no commands are sent), the status structs and the two subscriptions at indexes 0 and 1.
		/// </summary>
		public DEVICE globaldevicedata;

		/// <summary>
		/// Index 0 is input A and index 1 is input B. Handlers find their pair by parsing the
		/// sender's Tag, so each combo's Tag must be "0" or "1".
		/// </summary>
		ComboBox[] device = new ComboBox[2];
		ComboBox[] channel = new ComboBox[2];
		/// <summary>
		/// The interval is set here, but the timer only starts from UserControl_IsVisibleChanged.
		/// </summary>
		public OmneoWindow()
		{
			InitializeComponent();
			device[0] = inputadevice;
			device[1] = inputbdevice;

			channel[0] = inputachannel;
			channel[1] = inputbchannel;

			timer.Interval = 5000;
			timer.Elapsed += new System.Timers.ElapsedEventHandler(timertick);
		}

		public void stoptimer()
		{
			timer.Stop();
		}

		/// <summary>
		/// Polls only while visible. The native calls run on the timer thread. Each UI refresh is
		/// dispatched only when its call returns true, and the device list is rebuilt only then.
		/// </summary>
		private void timertick(Object sender, EventArgs e)
		{
			if (intimer == true)
			{
				return;
			}

			intimer = true;

			if (this.IsVisible == true)
			{
				// The builder is seeded with the last known master before the query.
				sb = new System.Text.StringBuilder(currentmaster, 64);

				if (DCWhoIsMaster(sb) == true)
				{
					this.Dispatcher.Invoke((Action)(() =>
					{
						currentmaster = sb.ToString();
						master.Content = currentmaster;

					}));

				}

				// The refreshed device status updates the network labels. The latency combo is
				// left as it is here.
				if (DCDanteDeviceStatus(globaldevicedata.devicesetting.name, ref globaldevicedata.devicestatus) == true)
				{
					this.Dispatcher.Invoke((Action)(() =>
					{
						SetDeviceStatusFromNetworkview();
					}));
				}

				if (DCDanteClockStatus(globaldevicedata.devicesetting.name, ref globaldevicedata.clockstatus) == true)
				{
					this.Dispatcher.Invoke((Action)(() =>
					{
						SetClockStatus();
					}));
				}

				if (DCDeviceStringList(ref devicelistchanged, strDeviceList) == true)
				{
					this.Dispatcher.Invoke((Action)(() =>
					{
						UpdateDeviceList();
					}));
				}
			}

			intimer = false;
		}

		public void UserControl_Loaded(object sender, RoutedEventArgs e)
		{
			enable_events = false;

			DCDeviceStringList(ref devicelistchanged, strTempDevices);

			for (int i = 0; i < 2; i++)
			{
				string[] devices = strTempDevices.ToString().Split(',');
				Array.Sort(devices);

				device[i].Items.Clear();
				device[i].Items.Add("<none>");

				foreach (string s in devices)
				{
					device[i].Items.Add(s);
				}
			}

			{
				for (int i = 0; i < 2; i++)
				{
					SetDanteSubscription(i);

				}


				SetDeviceStatus();
				SetClockStatus();
				SetDeviceStatusFromNetworkview();
			}
		}

		/// <summary>
		/// On show, master, device and clock status are read once on the UI thread before polling
		/// starts. Hiding the control stops the timer.
		/// </summary>
		public void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
			if (this.IsVisible == true)
			{
				sb.Append(currentmaster, 0, currentmaster.Length);
				if (DCWhoIsMaster(sb) == true)
				{
					currentmaster = sb.ToString();
					master.Content = currentmaster;
				}

				// Without a device name, the status queries are skipped.
				if (globaldevicedata.devicesetting.name.Length > 0)
				{
					if (DCDanteDeviceStatus(globaldevicedata.devicesetting.name, ref globaldevicedata.devicestatus) == true)
					{
						SetDeviceStatus();
					}

					if (DCDanteClockStatus(globaldevicedata.devicesetting.name, ref globaldevicedata.clockstatus) == true)
					{
						SetClockStatus();
					}
				}


				timer.Start();
			}
			else
			{
				timer.Stop();
			}
		}

		/// <summary>
		/// Reloads the matching channel combo with the chosen device's channels and clears the
		/// channel selection. Clearing items fires inputchannel_SelectionChanged, but that handler
		/// returns at once on a null selection, so nothing is sent from there.
		/// </summary>
		private void inputdevice_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			if (enable_events == true)
			{
				int index = int.Parse((sender as ComboBox).Tag.ToString());

				string devicename = "";
				string channelname = "";

				if (device[index].SelectedValue != null)
				{
					devicename = device[index].SelectedValue.ToString();

					if (DCTXChannelLabelStringList(devicename, strTempChannels) == true)
					{
						string[] channels = strTempChannels.ToString().Split(',');

						channel[index].Items.Clear();

						foreach (string i in channels)
						{
							if (channel[index].FindName(i) == null)
							{
								channel[index].Items.Add(i);
							}
						}
					}
					else
					{
						channel[index].Items.Clear();
					}

				}
				else
				{
					channel[index].Items.Clear();
				}

				{
					channelname = "";
					devicename = "";

					{

						channelname = "";
						// With the channel deselected, channelname stays empty, so a real device
						// sends nothing here. Its subscription is sent once a channel is chosen in
						// inputchannel_SelectionChanged.
						channel[index].SelectedIndex = -1;
						if (channel[index].SelectedValue != null)
						{
							channelname = channel[index].SelectedValue.ToString();
						}
						if (device[index].SelectedIndex != 0)
						{
							devicename = device[index].SelectedValue.ToString();
						}

						globaldevicedata.dantesubscription[index].label = channelname + '@' + devicename;
						{
							string label = "";
							if (globaldevicedata.dantesubscription[index].label != "@")
							{
								label = globaldevicedata.dantesubscription[index].label;
							}

							label += '\0';

							if (channelname.Length > 0 || device[index].SelectedIndex == 0)
							{
								fnPtrCommand(globaldevicedata.hdev, CMD.DANTE_SUBSCRIPTION, index, 0, label);
							}

						}
					}
				}
			}
		}

		/// <summary>
		/// Rebuilds both device combos from the polled list while holding events off, then restores
		/// the caller's enable_events state. This keeps the rebuild from sending subscriptions.
		/// </summary>
		private void UpdateDeviceList()
		{
			bool oldstate = enable_events;

			enable_events = false;

			string[] devices = strDeviceList.ToString().Split(',');
			Array.Sort(devices);

			for (int i = 0; i < 2; i++)
			{
				device[i].Items.Clear();
				device[i].Items.Add("<none>");
			}

			foreach (string s in devices)
			{
				for (int j = 0; j < 2; j++)
				{
					device[j].Items.Add(s);
				}
			}

			// The device remembered when a drop-down was opened is removed from both lists if the
			// new network list no longer reports it. The <none> entry is never removed.
			if ((previousselecteddevice != "<none>") && (devices.Contains(previousselecteddevice) == false))
			{
				for (int i = 0; i < 2; i++)
				{
					device[i].Items.Remove(previousselecteddevice);
				}
			}

			for (int i = 0; i < 2; i++)
			{
				if (device[i].SelectedIndex == -1)
				{
					device[i].SelectedIndex = 0;
				}
			}

			enable_events = oldstate;
		}

		/// <summary>
		/// Written when a device drop-down opens and read by UpdateDeviceList.
		/// </summary>
		string previousselecteddevice = "";

		private void inputdevice_DropDownOpened(object sender, EventArgs e)
		{
			int index = int.Parse((sender as ComboBox).Tag.ToString());
			if (device[index].SelectedItem != null)
			{
				previousselecteddevice = device[index].SelectedItem.ToString();
			}
		}

		/// <summary>
		/// Sends the subscription "channel@device", taking the device from the combo's text. For
		/// example, channel "01" on device "amp" sends "01@amp\0". Nothing is sent while hdev is 0.
		/// </summary>
		private void inputchannel_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			if (enable_events == true)
			{
				int index = int.Parse((sender as ComboBox).Tag.ToString());

				string channelname = "";

				if (channel[index].SelectedValue != null)
				{
					channelname = channel[index].SelectedValue.ToString();
				}
				else
				{
					return;
				}

				globaldevicedata.dantesubscription[index].label = channelname + '@' + device[index].Text;

				string label = globaldevicedata.dantesubscription[index].label + '\0';

				if (globaldevicedata.hdev != 0)
				{
					fnPtrCommand(globaldevicedata.hdev, CMD.DANTE_SUBSCRIPTION, index, 0, label);
				}
			}
		}

		private void inputchannel_DropDownOpened(object sender, EventArgs e)
		{
		}

		/// <summary>
		/// Parses the number before the first space of the chosen item in the invariant culture and
		/// stores it in microseconds, so "0.25 ms" becomes 250. The whole device-status struct is
		/// then sent.
		/// </summary>
		private void latency_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			if (enable_events == true)
			{
				string s = latency.SelectedValue.ToString();

				string[] temp = s.Split(' ');

				double latencyinms = Convert.ToDouble(temp[0], System.Globalization.CultureInfo.InvariantCulture);


				globaldevicedata.devicestatus.latency = (uint)(latencyinms * 1000);

				if (globaldevicedata.hdev != 0)
				{
					fnPtrCommand(globaldevicedata.hdev, CMD.DEVICESTATUS, 0, 0, ref globaldevicedata.devicestatus);
				}

			}
		}

		/// <summary>
		/// Maps the checkbox to 1 or 0 and sends the whole clock-status struct.
		/// </summary>
		private void set_Click(object sender, RoutedEventArgs e)
		{	
			globaldevicedata.clockstatus.prefmaster = (ushort)(set.IsChecked.HasValue && set.IsChecked.Value ? 1 : 0);

			if (globaldevicedata.hdev != 0)
			{
				fnPtrCommand(globaldevicedata.hdev, CMD.CLOCKSTATUS, 0, 0, ref globaldevicedata.clockstatus);
			}
		}

		public void SetDanteSubscription(int i)
		{
			enable_events = false;

			if (globaldevicedata.dantesubscription[i].label.Contains('@') == true)
			{
				string[] s = globaldevicedata.dantesubscription[i].label.ToString().Split('@');

				if (device[i].SelectedValue != s[1])
				{
					device[i].SelectedValue = s[1];

					if (DCTXChannelLabelStringList(s[1], strTempChannels) == true)
					{
						string[] channels = strTempChannels.ToString().Split(',');

						channel[i].Items.Clear();

						foreach (string j in channels)
						{
							if (channel[i].FindName(j) == null)
							{
								channel[i].Items.Add(j);
							}
						}

						channel[i].SelectedValue = s[0];
					}
				}

				if (device[i].SelectedIndex < 0)
				{
					device[i].Items.Add(s[1]);
					device[i].SelectedValue = s[1];
				}

				channel[i].SelectedValue = s[0];

				if (channel[i].SelectedIndex < 0)
				{
					channel[i].Items.Add(s[0]);
					channel[i].SelectedValue = s[0];
				}

			}
			else
			{
				device[i].SelectedIndex = 0;
				channel[i].SelectedIndex = -1;
			}
			enable_events = true;
		}

		/// <summary>
		/// Copies prefmaster to the set checkbox and ispreferredmaster to the ismaster checkbox.
		/// Each checkbox is assigned only when its state differs.
		/// </summary>
		public void SetClockStatus()
		{
			enable_events = false;

			if ((globaldevicedata.clockstatus.prefmaster != 0) != set.IsChecked.Value)
			{
				set.IsChecked = (globaldevicedata.clockstatus.prefmaster != 0);
			}

			if ((globaldevicedata.clockstatus.ispreferredmaster != 0) != ismaster.IsChecked.Value)
			{
				ismaster.IsChecked = (globaldevicedata.clockstatus.ispreferredmaster != 0);
			}

			enable_events = true;
		}


		string IPtoString(ref byte[] b)
		{
			if (b == null || (b[0] == 0 && b[1] == 0 && b[2] == 0 && b[3] == 0))
				return "-";

			return b[0].ToString() + "." + b[1].ToString() + "." + b[2].ToString() + "." + b[3].ToString();

		}

		/// <summary>
		/// Formats six bytes as two-digit uppercase hex joined by colons, so {0,1,2,10,11,255}
		/// becomes "00:01:02:0A:0B:FF". A null or all-zero address becomes "-".
		/// </summary>
		string MACtoString(ref byte[] b)
		{
			if (b == null || (b[0] == 0 && b[1] == 0 && b[2] == 0 && b[3] == 0 && b[4] == 0 && b[5] == 0))
				return "-";

			return b[0].ToString("X2") + ":" + b[1].ToString("X2") + ":" + b[2].ToString("X2") + ":" + b[3].ToString("X2") + ":" + b[4].ToString("X2") + ":" + b[5].ToString("X2");
		}

		/// <summary>
		/// Known speeds map to labels. A speed of 0 is told apart using interface n: with no MAC it
		/// gives "NOT SUPPORTED", with a MAC but no IP "LINK DOWN", and with both "DOWN". Any other
		/// value gives "-".
		/// </summary>
		string LinkSpeedtoString(uint v, int n)
		{
			switch (v)
			{
				case 1000: return "1 GBit";	
				case 100: return "100 MBit";	
				case 10: return "10 MBit";
				case 0: 
					if (globaldevicedata.devicestatus.interfacedata[n].mac == null || (globaldevicedata.devicestatus.interfacedata[n].mac[0] == 0 && globaldevicedata.devicestatus.interfacedata[n].mac[1] == 0 && globaldevicedata.devicestatus.interfacedata[n].mac[2] == 0 && globaldevicedata.devicestatus.interfacedata[n].mac[3] == 0 && globaldevicedata.devicestatus.interfacedata[n].mac[4] == 0 && globaldevicedata.devicestatus.interfacedata[n].mac[5] == 0))
					{
						return "NOT SUPPORTED";

					}

					if (globaldevicedata.devicestatus.interfacedata[n].ip == null || (globaldevicedata.devicestatus.interfacedata[n].ip[0] == 0 && globaldevicedata.devicestatus.interfacedata[n].ip[1] == 0 && globaldevicedata.devicestatus.interfacedata[n].ip[2] == 0 && globaldevicedata.devicestatus.interfacedata[n].ip[3] == 0))
					{
						return "LINK DOWN";
					}

					return "DOWN";

				default: return "-";
			}
		}

		/// <summary>
		/// Above 1000 the value is rounded to the nearest thousand by adding 500 before integer
		/// division, so 1499 gives "1 MBps" and 1500 gives "2 MBps". Values from 1 to 1000 stay in
		/// KBps, and 0 gives "-".
		/// </summary>
		string UtilSpeedtoString(uint v)
		{
			if (v > 1000)
			{
				return ((v + 500)/ 1000).ToString() + " MBps";
			}

			if (v > 0)
			{
				return v.ToString() + " KBps";
			}

			return "-";
		}

		/// <summary>
		/// Turns microseconds back into item text, the reverse of latency_SelectionChanged. Values
		/// other than the five listed become "&lt;n&gt; us".
		/// </summary>
		string LatencyToString(uint v)
		{
			switch (v)
			{
				case 150: return "0.15 ms";
				case 250: return "0.25 ms";
				case 500: return "0.5 ms";
				case 1000: return "1 ms";
				case 5000: return "5 ms";
				default: return v.ToString() + " us";
			}
		}

		/// <summary>
		/// Selects the latency item matching the stored value with events off, so the device is not
		/// sent the value it just reported.
		/// </summary>
		public void SetDeviceStatus()
		{
			enable_events = false;

			string s = "";

			s = LatencyToString(globaldevicedata.devicestatus.latency);
			if (latency.Text != s)
			{
				latency.SelectedValue = s;
			}

			enable_events = true;
		}

		/// <summary>
		/// Fills the primary labels from interface 0 and the secondary labels from interface 1.
		/// Each label is written only when its text changes. The error fields always show "-".
		/// </summary>
		public void SetDeviceStatusFromNetworkview()
		{
		
			enable_events = false;

			string s = "";

			s = IPtoString(ref globaldevicedata.devicestatus.interfacedata[0].ip);
			if (ipaddressprimary.Content.ToString() != s)
			{
				ipaddressprimary.Content = s;
			}

			s = MACtoString(ref globaldevicedata.devicestatus.interfacedata[0].mac);
			if (macaddressprimary.Content.ToString() != s)
			{
				macaddressprimary.Content = s;
			}

			s = LinkSpeedtoString(globaldevicedata.devicestatus.interfacedata[0].linkspeed, 0);
			if (interfacestatusprimary.Content.ToString() != s)
			{
				interfacestatusprimary.Content = s;
			}

			s = UtilSpeedtoString(globaldevicedata.devicestatus.interfacedata[0].txutil);
			if (txutilprimary.Content.ToString() != s)
			{
				txutilprimary.Content = s;
			}

			s = "-";
			if (txerrorsprimary.Content.ToString() != s)
			{
				txerrorsprimary.Content = s;
			}

			s = UtilSpeedtoString(globaldevicedata.devicestatus.interfacedata[0].rxutil);
			if (rxutilprimary.Content.ToString() != s)
			{
				rxutilprimary.Content = s;
			}

			s = "-";
			if (rxerrorsprimary.Content.ToString() != s)
			{
				rxerrorsprimary.Content = s;
			}

			s = IPtoString(ref globaldevicedata.devicestatus.interfacedata[1].ip);
			if (ipaddresssecondary.Content.ToString() != s)
			{
				ipaddresssecondary.Content = s;
			}

			s = MACtoString(ref globaldevicedata.devicestatus.interfacedata[1].mac);
			if (macaddresssecondary.Content.ToString() != s)
			{
				macaddresssecondary.Content = s;
			}

			s = LinkSpeedtoString(globaldevicedata.devicestatus.interfacedata[1].linkspeed, 1);
			if (interfacestatussecondary.Content.ToString() != s)
			{
				interfacestatussecondary.Content = s;
			}

			s = UtilSpeedtoString(globaldevicedata.devicestatus.interfacedata[1].txutil);
			if (txutilsecondary.Content.ToString() != s)
			{
				txutilsecondary.Content = s;
			}

			s = "-";
			if (txerrorssecondary.Content.ToString() != s)
			{
				txerrorssecondary.Content = s;
			}

			s = UtilSpeedtoString(globaldevicedata.devicestatus.interfacedata[1].rxutil);
			if (rxutilsecondary.Content.ToString() != s)
			{
				rxutilsecondary.Content = s;
			}

			s = "-";
			if (rxerrorssecondary.Content.ToString() != s)
			{
				rxerrorssecondary.Content = s;
			}

			enable_events = true;
		}
	}
}
