using System;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI
{
    /// <summary>
    /// Shows the upload manager's info and warning messages. The main window shows and hides it; closing it
    /// by the user only hides it. Messages may come from any thread.
    /// </summary>
    public class LoggingWindow : Form
    {
        private readonly TextBox m_tbLog;
        private bool m_bTornDown;

        public LoggingWindow()
        {
            Text = "Logging";
            ClientSize = new Size(700, 400);
            ShowInTaskbar = false;
            m_tbLog = new TextBox { Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Both, WordWrap = false, Dock = DockStyle.Fill };
            Controls.Add(m_tbLog);
            FormClosing += OnFormClosing;
        }

        /// <summary>
        /// Gets the logged text.
        /// </summary>
        public string LogText
        {
            get { return m_tbLog.Text; }
        }

        /// <summary>
        /// Appends a message with its time.
        /// </summary>
        public void LogMessage(string message)
        {
            if (m_bTornDown)
            {
                return;
            }

            if (InvokeRequired)
            {
                BeginInvoke(new MethodInvoker(() => LogMessage(message)));
                return;
            }

            m_tbLog.AppendText(string.Format(CultureInfo.InvariantCulture, "{0:HH:mm:ss.fff} {1}{2}", DateTime.Now, message, Environment.NewLine));
        }

        /// <summary>
        /// Stops taking messages and closes the window for good.
        /// </summary>
        public void Teardown()
        {
            m_bTornDown = true;
            FormClosing -= OnFormClosing;
            Close();
        }

        private void OnFormClosing(object sender, FormClosingEventArgs e)
        {
            if (e.CloseReason == CloseReason.UserClosing)
            {
                e.Cancel = true;
                Hide();
            }
        }
    }
}
