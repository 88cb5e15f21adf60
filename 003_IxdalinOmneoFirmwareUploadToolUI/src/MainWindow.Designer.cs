namespace Ixdalin.Omneo.FirmwareUploadTool.UI
{
    using System;
    using System.Drawing;
    using System.Windows.Forms;
    using Ixdalin.Omneo.FirmwareUploadTool.UI.Controls;
    using Ixdalin.Omneo.FirmwareUploadTool.UI.Dialogs;
    using Ixdalin.Omneo.FirmwareUploadTool.UI.Properties;

    /// <summary>
    /// Class that holds the visual of the window.
    /// </summary>
    public partial class Mainwindow
    {
        /// <summary>
        /// The components container.
        /// </summary>
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// The menu strip
        /// </summary>
        private MenuStrip menuStrip1;
        /// <summary>
        /// The file ts mi, 
        /// </summary>
        private ToolStripMenuItem fileToolStripMenuItem;
        /// <summary>
        /// The options ts mi, 
        /// </summary>
        private ToolStripMenuItem optionsToolStripMenuItem;
        /// <summary>
        /// The exit ts mi, 
        /// </summary>
        private ToolStripMenuItem exitToolStripMenuItem;
        /// <summary>
        /// The view ts mi, 
        /// </summary>
        private ToolStripMenuItem viewToolStripMenuItem;
        /// <summary>
        /// The m_tsmi show allcomponents
        /// </summary>
        private ToolStripMenuItem m_tsmiShowAllcomponents;
        /// <summary>
        /// The available uploaders ts mi, 
        /// </summary>
        private ToolStripMenuItem availableUploadersToolStripMenuItem;
        /// <summary>
        /// The available firmware ts mi, 
        /// </summary>
        private ToolStripMenuItem availableFirmwareToolStripMenuItem;
        /// <summary>
        /// The logging ts mi, 
        /// </summary>
        private ToolStripMenuItem loggingToolStripMenuItem;
        /// <summary>
        /// The help ts mi, 
        /// </summary>
        private ToolStripMenuItem helpToolStripMenuItem;
        /// <summary>
        /// The about ts mi, 
        /// </summary>
        private ToolStripMenuItem aboutToolStripMenuItem;
        /// <summary>
        /// The button upload
        /// </summary>
        private Button m_btnUpload;
        /// <summary>
        /// The GB devices, 
        /// </summary>
        private GroupBox gbDevices;
        /// <summary>
        /// The TC devices, 
        /// </summary>
        private TabControl m_tcDevices;
        /// <summary>
        /// The failsafedevices ts mi, 
        /// </summary>
        private ToolStripMenuItem failsafedevicesToolStripMenuItem;
        /// <summary>
        /// The help provider1, 
        /// </summary>
        private HelpProvider helpProvider1;
        /// <summary>
        /// The status strip1, 
        /// </summary>
        private StatusStrip statusStrip1;
        /// <summary>
        /// The menu strip label, 
        /// </summary>
        private ToolStripStatusLabel m_menuStripLabel;

        /// <summary>
        /// The ixdalin panel
        /// </summary>
        private Panel panelIxdalinBlue;
        /// <summary>
        /// The ixdalin outer panel
        /// </summary>
        private Panel panelIxdalinNameAndLogo;
        /// <summary>
        /// The label ixdalin product name
        /// </summary>
        private Label labelIxdalinProductName;
        /// <summary>
        /// The ixdalin company logo
        /// </summary>
        private PictureBox m_pbIxdalinLogo;

        private ToolStripMenuItem selectColumnsToolStripMenuItem;
        private ToolStripMenuItem helpToolStripMenuItem1;

        /// <summary>
        /// Initializes the form.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Mainwindow));
            this.menuStrip1 = new System.Windows.Forms.MenuStrip();
            this.fileToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.optionsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.exitToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.viewToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.m_tsmiShowAllcomponents = new System.Windows.Forms.ToolStripMenuItem();
            this.availableUploadersToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.availableFirmwareToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.failsafedevicesToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.loggingToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.selectColumnsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.helpToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.helpToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.aboutToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.m_btnUpload = new System.Windows.Forms.Button();
            this.gbDevices = new System.Windows.Forms.GroupBox();
            this.m_tcDevices = new System.Windows.Forms.TabControl();
            this.helpProvider1 = new System.Windows.Forms.HelpProvider();
            this.statusStrip1 = new System.Windows.Forms.StatusStrip();
            this.m_menuStripLabel = new System.Windows.Forms.ToolStripStatusLabel();
            this.panelIxdalinBlue = new System.Windows.Forms.Panel();
            this.panelIxdalinNameAndLogo = new System.Windows.Forms.Panel();
            this.m_pbIxdalinLogo = new System.Windows.Forms.PictureBox();
            this.labelIxdalinProductName = new System.Windows.Forms.Label();
            this.menuStrip1.SuspendLayout();
            this.gbDevices.SuspendLayout();
            this.statusStrip1.SuspendLayout();
            this.panelIxdalinNameAndLogo.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.m_pbIxdalinLogo)).BeginInit();
            this.SuspendLayout();
            // 
            // menuStrip1
            // 
            this.menuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.fileToolStripMenuItem,
            this.viewToolStripMenuItem,
            this.helpToolStripMenuItem});
            resources.ApplyResources(this.menuStrip1, "menuStrip1");
            this.menuStrip1.Name = "menuStrip1";
            this.helpProvider1.SetShowHelp(this.menuStrip1, ((bool)(resources.GetObject("menuStrip1.ShowHelp"))));
            // 
            // fileToolStripMenuItem
            // 
            this.fileToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.optionsToolStripMenuItem,
            this.exitToolStripMenuItem});
            this.fileToolStripMenuItem.Name = "fileToolStripMenuItem";
            resources.ApplyResources(this.fileToolStripMenuItem, "fileToolStripMenuItem");
            // 
            // optionsToolStripMenuItem
            // 
            this.optionsToolStripMenuItem.Name = "optionsToolStripMenuItem";
            resources.ApplyResources(this.optionsToolStripMenuItem, "optionsToolStripMenuItem");
            this.optionsToolStripMenuItem.Click += new System.EventHandler(this.OnOptionsTSMIClicked);
            // 
            // exitToolStripMenuItem
            // 
            this.exitToolStripMenuItem.Name = "exitToolStripMenuItem";
            resources.ApplyResources(this.exitToolStripMenuItem, "exitToolStripMenuItem");
            this.exitToolStripMenuItem.Click += new System.EventHandler(this.OnExitTSMIClicked);
            // 
            // viewToolStripMenuItem
            // 
            this.viewToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.m_tsmiShowAllcomponents,
            this.availableUploadersToolStripMenuItem,
            this.availableFirmwareToolStripMenuItem,
            this.failsafedevicesToolStripMenuItem,
            this.loggingToolStripMenuItem,
            this.selectColumnsToolStripMenuItem});
            this.viewToolStripMenuItem.Name = "viewToolStripMenuItem";
            resources.ApplyResources(this.viewToolStripMenuItem, "viewToolStripMenuItem");
            // 
            // m_tsmiShowAllcomponents
            // 
            this.m_tsmiShowAllcomponents.Name = "m_tsmiShowAllcomponents";
            resources.ApplyResources(this.m_tsmiShowAllcomponents, "m_tsmiShowAllcomponents");
            this.m_tsmiShowAllcomponents.Click += new System.EventHandler(this.OnShowAllComponentsTSMIClicked);
            // 
            // availableUploadersToolStripMenuItem
            // 
            this.availableUploadersToolStripMenuItem.Name = "availableUploadersToolStripMenuItem";
            resources.ApplyResources(this.availableUploadersToolStripMenuItem, "availableUploadersToolStripMenuItem");
            this.availableUploadersToolStripMenuItem.Click += new System.EventHandler(this.OnAvailableUploadersTSMIClicked);
            // 
            // availableFirmwareToolStripMenuItem
            // 
            this.availableFirmwareToolStripMenuItem.Name = "availableFirmwareToolStripMenuItem";
            resources.ApplyResources(this.availableFirmwareToolStripMenuItem, "availableFirmwareToolStripMenuItem");
            this.availableFirmwareToolStripMenuItem.Click += new System.EventHandler(this.OnAvailableFirmwareTSMIClicked);
            // 
            // failsafedevicesToolStripMenuItem
            // 
            this.failsafedevicesToolStripMenuItem.Name = "failsafedevicesToolStripMenuItem";
            resources.ApplyResources(this.failsafedevicesToolStripMenuItem, "failsafedevicesToolStripMenuItem");
            this.failsafedevicesToolStripMenuItem.Click += new System.EventHandler(this.OnFailSafeDevicesTSMIClicked);
            // 
            // loggingToolStripMenuItem
            //
            this.loggingToolStripMenuItem.Name = "loggingToolStripMenuItem";
            resources.ApplyResources(this.loggingToolStripMenuItem, "loggingToolStripMenuItem");
            this.loggingToolStripMenuItem.Click += new System.EventHandler(this.OnLoggingTSMIClicked);
            //
            // selectColumnsToolStripMenuItem
            // 
            this.selectColumnsToolStripMenuItem.Name = "selectColumnsToolStripMenuItem";
            resources.ApplyResources(this.selectColumnsToolStripMenuItem, "selectColumnsToolStripMenuItem");
            this.selectColumnsToolStripMenuItem.Click += new System.EventHandler(this.OnSelectColumnsTSMIClicked);
            // 
            // helpToolStripMenuItem
            // 
            this.helpToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.helpToolStripMenuItem1,
            this.aboutToolStripMenuItem});
            this.helpToolStripMenuItem.Name = "helpToolStripMenuItem";
            resources.ApplyResources(this.helpToolStripMenuItem, "helpToolStripMenuItem");
            // 
            // helpToolStripMenuItem1
            // 
            this.helpToolStripMenuItem1.Name = "helpToolStripMenuItem1";
            resources.ApplyResources(this.helpToolStripMenuItem1, "helpToolStripMenuItem1");
            this.helpToolStripMenuItem1.Click += new System.EventHandler(this.OnHelpTSMIClicked);
            // 
            // aboutToolStripMenuItem
            // 
            this.aboutToolStripMenuItem.Name = "aboutToolStripMenuItem";
            resources.ApplyResources(this.aboutToolStripMenuItem, "aboutToolStripMenuItem");
            this.aboutToolStripMenuItem.Click += new System.EventHandler(this.OnAboutTSMIClicked);
            // 
            // m_btnUpload
            // 
            resources.ApplyResources(this.m_btnUpload, "m_btnUpload");
            this.m_btnUpload.Name = "m_btnUpload";
            this.helpProvider1.SetShowHelp(this.m_btnUpload, ((bool)(resources.GetObject("m_btnUpload.ShowHelp"))));
            this.m_btnUpload.UseVisualStyleBackColor = true;
            this.m_btnUpload.Click += new System.EventHandler(this.OnUploadButtonClicked);
            // 
            // gbDevices
            // 
            resources.ApplyResources(this.gbDevices, "gbDevices");
            this.gbDevices.Controls.Add(this.m_tcDevices);
            this.gbDevices.Name = "gbDevices";
            this.helpProvider1.SetShowHelp(this.gbDevices, ((bool)(resources.GetObject("gbDevices.ShowHelp"))));
            this.gbDevices.TabStop = false;
            // 
            // m_tcDevices
            // 
            resources.ApplyResources(this.m_tcDevices, "m_tcDevices");
            this.m_tcDevices.Name = "m_tcDevices";
            this.m_tcDevices.SelectedIndex = 0;
            this.helpProvider1.SetShowHelp(this.m_tcDevices, ((bool)(resources.GetObject("m_tcDevices.ShowHelp"))));
            // 
            // helpProvider1
            // 
            resources.ApplyResources(this.helpProvider1, "helpProvider1");
            //
            // statusStrip1
            //
            this.statusStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { this.m_menuStripLabel });
            resources.ApplyResources(this.statusStrip1, "statusStrip1");
            this.statusStrip1.Name = "statusStrip1";
            this.helpProvider1.SetShowHelp(this.statusStrip1, ((bool)(resources.GetObject("statusStrip1.ShowHelp"))));
            //
            // m_menuStripLabel
            //
            this.m_menuStripLabel.Name = "m_menuStripLabel";
            resources.ApplyResources(this.m_menuStripLabel, "m_menuStripLabel");
            // 
            // panelIxdalinBlue
            // 
            resources.ApplyResources(this.panelIxdalinBlue, "panelIxdalinBlue");
            this.panelIxdalinBlue.BackColor = System.Drawing.Color.FromArgb(0,59,106);
            this.panelIxdalinBlue.Name = "panelIxdalinBlue";
            this.helpProvider1.SetShowHelp(this.panelIxdalinBlue, ((bool)(resources.GetObject("panelIxdalinBlue.ShowHelp"))));
            this.panelIxdalinBlue.Paint += new System.Windows.Forms.PaintEventHandler(this.OnPanelIxdalinBluePaint);
            // 
            // panelIxdalinNameAndLogo
            // 
            resources.ApplyResources(this.panelIxdalinNameAndLogo, "panelIxdalinNameAndLogo");
            this.panelIxdalinNameAndLogo.BackColor = System.Drawing.Color.White;
            this.panelIxdalinNameAndLogo.Controls.Add(this.m_pbIxdalinLogo);
            this.panelIxdalinNameAndLogo.Controls.Add(this.labelIxdalinProductName);
            this.panelIxdalinNameAndLogo.Name = "panelIxdalinNameAndLogo";
            this.helpProvider1.SetShowHelp(this.panelIxdalinNameAndLogo, ((bool)(resources.GetObject("panelIxdalinNameAndLogo.ShowHelp"))));
            // 
            // m_pbIxdalinLogo
            // 
            resources.ApplyResources(this.m_pbIxdalinLogo, "m_pbIxdalinLogo");
            this.m_pbIxdalinLogo.Name = "m_pbIxdalinLogo";
            this.m_pbIxdalinLogo.TabStop = false;
            // 
            // labelIxdalinProductName
            // 
            resources.ApplyResources(this.labelIxdalinProductName, "labelIxdalinProductName");
            this.labelIxdalinProductName.Name = "labelIxdalinProductName";
            // 
            // Mainwindow
            //
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.panelIxdalinNameAndLogo);
            this.Controls.Add(this.panelIxdalinBlue);
            this.Controls.Add(this.statusStrip1);
            this.Controls.Add(this.gbDevices);
            this.Controls.Add(this.m_btnUpload);
            this.Controls.Add(this.menuStrip1);
            this.helpProvider1.SetHelpKeyword(this, resources.GetString("$this.HelpKeyword"));
            this.helpProvider1.SetHelpNavigator(this, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("$this.HelpNavigator"))));
            this.KeyPreview = true;
            this.MainMenuStrip = this.menuStrip1;
            this.Name = "Mainwindow";
            this.helpProvider1.SetShowHelp(this, ((bool)(resources.GetObject("$this.ShowHelp"))));
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.OnFormClosing);
            this.Load += new System.EventHandler(this.OnFormLoad);
            this.menuStrip1.ResumeLayout(false);
            this.menuStrip1.PerformLayout();
            this.gbDevices.ResumeLayout(false);
            this.statusStrip1.ResumeLayout(false);
            this.statusStrip1.PerformLayout();
            this.panelIxdalinNameAndLogo.ResumeLayout(false);
            this.panelIxdalinNameAndLogo.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.m_pbIxdalinLogo)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
