using System.Drawing;
using System.Windows.Forms;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI
{
    /// <summary>
    /// Lists the devices found in failsafe (recovery) mode with their recovery status. Closing it by the user
    /// only hides it. Status updates may come from any thread.
    /// </summary>
    public class FailsafeDevicesWindow : Form
    {
        private readonly ListView m_lvDevices;

        public FailsafeDevicesWindow()
        {
            Text = "Failsafe devices";
            ClientSize = new Size(500, 250);
            ShowInTaskbar = false;
            m_lvDevices = new ListView { View = View.Details, FullRowSelect = true, GridLines = true, Dock = DockStyle.Fill };
            m_lvDevices.Columns.Add("Device", 200);
            m_lvDevices.Columns.Add("Host name", 160);
            m_lvDevices.Columns.Add("Status", 120);
            Controls.Add(m_lvDevices);
            FormClosing += (s, e) =>
            {
                if (e.CloseReason == CloseReason.UserClosing)
                {
                    e.Cancel = true;
                    Hide();
                }
            };
        }

        /// <summary>
        /// Gets the listed devices: device, host name and status per row.
        /// </summary>
        public ListView.ListViewItemCollection Devices
        {
            get { return m_lvDevices.Items; }
        }

        /// <summary>
        /// Adds a device, or sets its status when its host is listed already.
        /// </summary>
        public void AddDevice(string deviceSpecific, string hostName, FailsafeDeviceStatus status)
        {
            ListViewItem item = m_lvDevices.Items[hostName];
            if (item == null)
            {
                item = new ListViewItem(new[] { deviceSpecific, hostName, status.ToString() }) { Name = hostName };
                m_lvDevices.Items.Add(item);
            }
            else
            {
                item.SubItems[2].Text = status.ToString();
            }
        }

        /// <summary>
        /// Removes a device.
        /// </summary>
        public void RemoveDevice(string deviceSpecific, string hostName)
        {
            m_lvDevices.Items.RemoveByKey(hostName);
        }

        /// <summary>
        /// Sets the status of the device with the given host name.
        /// </summary>
        public void UpdateDeviceStatus(string hostName, FailsafeDeviceStatus status)
        {
            if (InvokeRequired)
            {
                BeginInvoke(new MethodInvoker(() => UpdateDeviceStatus(hostName, status)));
                return;
            }

            ListViewItem item = m_lvDevices.Items[hostName];
            if (item != null)
            {
                item.SubItems[2].Text = status.ToString();
            }
        }
    }
}
