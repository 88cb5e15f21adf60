namespace Ixdalin.Omneo.FirmwareUploadTool.UI
{
    partial class Mainwindow
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Mainwindow));
            menuStrip1 = new System.Windows.Forms.MenuStrip();
            fileToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            optionsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            exitToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            viewToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            m_tsmiShowAllcomponents = new System.Windows.Forms.ToolStripMenuItem();
            availableUploadersToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            availableFirmwareToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            failsafedevicesToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            loggingToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            selectColumnsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            helpToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            helpToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            aboutToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            m_btnUpload = new System.Windows.Forms.Button();
            gbDevices = new System.Windows.Forms.GroupBox();
            m_tcDevices = new System.Windows.Forms.TabControl();
            helpProvider1 = new System.Windows.Forms.HelpProvider();
            statusStrip1 = new System.Windows.Forms.StatusStrip();
            m_menuStripLabel = new System.Windows.Forms.ToolStripStatusLabel();
            panelIxdalinBlue = new System.Windows.Forms.Panel();
            panelIxdalinNameAndLogo = new System.Windows.Forms.Panel();
            m_pbIxdalinLogo = new System.Windows.Forms.PictureBox();
            labelIxdalinProductName = new System.Windows.Forms.Label();
            menuStrip1.SuspendLayout();
            gbDevices.SuspendLayout();
            statusStrip1.SuspendLayout();
            panelIxdalinNameAndLogo.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)m_pbIxdalinLogo).BeginInit();
            SuspendLayout();
            // 
            // menuStrip1
            // 
            resources.ApplyResources(menuStrip1, "menuStrip1");
            menuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { fileToolStripMenuItem, viewToolStripMenuItem, helpToolStripMenuItem });
            menuStrip1.Name = "menuStrip1";
            helpProvider1.SetShowHelp(menuStrip1, (bool)resources.GetObject("menuStrip1.ShowHelp"));
            // 
            // fileToolStripMenuItem
            // 
            resources.ApplyResources(fileToolStripMenuItem, "fileToolStripMenuItem");
            fileToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] { optionsToolStripMenuItem, exitToolStripMenuItem });
            fileToolStripMenuItem.Name = "fileToolStripMenuItem";
            // 
            // optionsToolStripMenuItem
            // 
            resources.ApplyResources(optionsToolStripMenuItem, "optionsToolStripMenuItem");
            optionsToolStripMenuItem.Name = "optionsToolStripMenuItem";
            optionsToolStripMenuItem.Click += OnOptionsTSMIClicked;
            // 
            // exitToolStripMenuItem
            // 
            resources.ApplyResources(exitToolStripMenuItem, "exitToolStripMenuItem");
            exitToolStripMenuItem.Name = "exitToolStripMenuItem";
            exitToolStripMenuItem.Click += OnExitTSMIClicked;
            // 
            // viewToolStripMenuItem
            // 
            resources.ApplyResources(viewToolStripMenuItem, "viewToolStripMenuItem");
            viewToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] { m_tsmiShowAllcomponents, availableUploadersToolStripMenuItem, availableFirmwareToolStripMenuItem, failsafedevicesToolStripMenuItem, loggingToolStripMenuItem, selectColumnsToolStripMenuItem });
            viewToolStripMenuItem.Name = "viewToolStripMenuItem";
            // 
            // m_tsmiShowAllcomponents
            // 
            resources.ApplyResources(m_tsmiShowAllcomponents, "m_tsmiShowAllcomponents");
            m_tsmiShowAllcomponents.Name = "m_tsmiShowAllcomponents";
            m_tsmiShowAllcomponents.Click += OnShowAllComponentsTSMIClicked;
            // 
            // availableUploadersToolStripMenuItem
            // 
            resources.ApplyResources(availableUploadersToolStripMenuItem, "availableUploadersToolStripMenuItem");
            availableUploadersToolStripMenuItem.Name = "availableUploadersToolStripMenuItem";
            availableUploadersToolStripMenuItem.Click += OnAvailableUploadersTSMIClicked;
            // 
            // availableFirmwareToolStripMenuItem
            // 
            resources.ApplyResources(availableFirmwareToolStripMenuItem, "availableFirmwareToolStripMenuItem");
            availableFirmwareToolStripMenuItem.Name = "availableFirmwareToolStripMenuItem";
            availableFirmwareToolStripMenuItem.Click += OnAvailableFirmwareTSMIClicked;
            // 
            // failsafedevicesToolStripMenuItem
            // 
            resources.ApplyResources(failsafedevicesToolStripMenuItem, "failsafedevicesToolStripMenuItem");
            failsafedevicesToolStripMenuItem.Name = "failsafedevicesToolStripMenuItem";
            failsafedevicesToolStripMenuItem.Click += OnFailSafeDevicesTSMIClicked;
            // 
            // loggingToolStripMenuItem
            // 
            resources.ApplyResources(loggingToolStripMenuItem, "loggingToolStripMenuItem");
            loggingToolStripMenuItem.Name = "loggingToolStripMenuItem";
            loggingToolStripMenuItem.Click += OnLoggingTSMIClicked;
            // 
            // selectColumnsToolStripMenuItem
            // 
            resources.ApplyResources(selectColumnsToolStripMenuItem, "selectColumnsToolStripMenuItem");
            selectColumnsToolStripMenuItem.Name = "selectColumnsToolStripMenuItem";
            selectColumnsToolStripMenuItem.Click += OnSelectColumnsTSMIClicked;
            // 
            // helpToolStripMenuItem
            // 
            resources.ApplyResources(helpToolStripMenuItem, "helpToolStripMenuItem");
            helpToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] { helpToolStripMenuItem1, aboutToolStripMenuItem });
            helpToolStripMenuItem.Name = "helpToolStripMenuItem";
            // 
            // helpToolStripMenuItem1
            // 
            resources.ApplyResources(helpToolStripMenuItem1, "helpToolStripMenuItem1");
            helpToolStripMenuItem1.Name = "helpToolStripMenuItem1";
            helpToolStripMenuItem1.Click += OnHelpTSMIClicked;
            // 
            // aboutToolStripMenuItem
            // 
            resources.ApplyResources(aboutToolStripMenuItem, "aboutToolStripMenuItem");
            aboutToolStripMenuItem.Name = "aboutToolStripMenuItem";
            aboutToolStripMenuItem.Click += OnAboutTSMIClicked;
            // 
            // m_btnUpload
            // 
            resources.ApplyResources(m_btnUpload, "m_btnUpload");
            m_btnUpload.Name = "m_btnUpload";
            helpProvider1.SetShowHelp(m_btnUpload, (bool)resources.GetObject("m_btnUpload.ShowHelp"));
            m_btnUpload.UseVisualStyleBackColor = true;
            m_btnUpload.Click += OnUploadButtonClicked;
            // 
            // gbDevices
            // 
            resources.ApplyResources(gbDevices, "gbDevices");
            gbDevices.Controls.Add(m_tcDevices);
            gbDevices.Name = "gbDevices";
            helpProvider1.SetShowHelp(gbDevices, (bool)resources.GetObject("gbDevices.ShowHelp"));
            gbDevices.TabStop = false;
            // 
            // m_tcDevices
            // 
            resources.ApplyResources(m_tcDevices, "m_tcDevices");
            m_tcDevices.Name = "m_tcDevices";
            m_tcDevices.SelectedIndex = 0;
            helpProvider1.SetShowHelp(m_tcDevices, (bool)resources.GetObject("m_tcDevices.ShowHelp"));
            // 
            // helpProvider1
            // 
            resources.ApplyResources(helpProvider1, "helpProvider1");
            // 
            // statusStrip1
            // 
            resources.ApplyResources(statusStrip1, "statusStrip1");
            statusStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { m_menuStripLabel });
            statusStrip1.Name = "statusStrip1";
            helpProvider1.SetShowHelp(statusStrip1, (bool)resources.GetObject("statusStrip1.ShowHelp"));
            // 
            // m_menuStripLabel
            // 
            resources.ApplyResources(m_menuStripLabel, "m_menuStripLabel");
            m_menuStripLabel.Name = "m_menuStripLabel";
            // 
            // panelIxdalinBlue
            // 
            resources.ApplyResources(panelIxdalinBlue, "panelIxdalinBlue");
            panelIxdalinBlue.BackColor = System.Drawing.Color.FromArgb(0, 59, 106);
            panelIxdalinBlue.Name = "panelIxdalinBlue";
            helpProvider1.SetShowHelp(panelIxdalinBlue, (bool)resources.GetObject("panelIxdalinBlue.ShowHelp"));
            panelIxdalinBlue.Paint += OnPanelIxdalinBluePaint;
            // 
            // panelIxdalinNameAndLogo
            // 
            resources.ApplyResources(panelIxdalinNameAndLogo, "panelIxdalinNameAndLogo");
            panelIxdalinNameAndLogo.BackColor = System.Drawing.Color.White;
            panelIxdalinNameAndLogo.Controls.Add(m_pbIxdalinLogo);
            panelIxdalinNameAndLogo.Controls.Add(labelIxdalinProductName);
            panelIxdalinNameAndLogo.Name = "panelIxdalinNameAndLogo";
            helpProvider1.SetShowHelp(panelIxdalinNameAndLogo, (bool)resources.GetObject("panelIxdalinNameAndLogo.ShowHelp"));
            // 
            // m_pbIxdalinLogo
            // 
            resources.ApplyResources(m_pbIxdalinLogo, "m_pbIxdalinLogo");
            m_pbIxdalinLogo.Name = "m_pbIxdalinLogo";
            m_pbIxdalinLogo.TabStop = false;
            // 
            // labelIxdalinProductName
            // 
            resources.ApplyResources(labelIxdalinProductName, "labelIxdalinProductName");
            labelIxdalinProductName.Name = "labelIxdalinProductName";
            // 
            // Mainwindow
            // 
            resources.ApplyResources(this, "$this");
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            Controls.Add(panelIxdalinNameAndLogo);
            Controls.Add(panelIxdalinBlue);
            Controls.Add(statusStrip1);
            Controls.Add(gbDevices);
            Controls.Add(m_btnUpload);
            Controls.Add(menuStrip1);
            helpProvider1.SetHelpKeyword(this, resources.GetString("$this.HelpKeyword"));
            helpProvider1.SetHelpNavigator(this, (System.Windows.Forms.HelpNavigator)resources.GetObject("$this.HelpNavigator"));
            KeyPreview = true;
            MainMenuStrip = menuStrip1;
            Name = "Mainwindow";
            helpProvider1.SetShowHelp(this, (bool)resources.GetObject("$this.ShowHelp"));
            FormClosing += OnFormClosing;
            Load += OnFormLoad;
            menuStrip1.ResumeLayout(false);
            menuStrip1.PerformLayout();
            gbDevices.ResumeLayout(false);
            statusStrip1.ResumeLayout(false);
            statusStrip1.PerformLayout();
            panelIxdalinNameAndLogo.ResumeLayout(false);
            panelIxdalinNameAndLogo.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)m_pbIxdalinLogo).EndInit();
            ResumeLayout(false);
            PerformLayout();
        }

        #endregion

        private System.Windows.Forms.MenuStrip menuStrip1;
        private System.Windows.Forms.ToolStripMenuItem fileToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem optionsToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem exitToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem viewToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem m_tsmiShowAllcomponents;
        private System.Windows.Forms.ToolStripMenuItem availableUploadersToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem availableFirmwareToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem loggingToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem helpToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem aboutToolStripMenuItem;
        private System.Windows.Forms.Button m_btnUpload;
        private System.Windows.Forms.GroupBox gbDevices;
        private System.Windows.Forms.TabControl m_tcDevices;
        private System.Windows.Forms.ToolStripMenuItem failsafedevicesToolStripMenuItem;
        private System.Windows.Forms.HelpProvider helpProvider1;
        private System.Windows.Forms.StatusStrip statusStrip1;
        private System.Windows.Forms.ToolStripStatusLabel m_menuStripLabel;
        private System.Windows.Forms.Panel panelIxdalinBlue;
        private System.Windows.Forms.Panel panelIxdalinNameAndLogo;
        private System.Windows.Forms.Label labelIxdalinProductName;
        private System.Windows.Forms.PictureBox m_pbIxdalinLogo;
        private System.Windows.Forms.ToolStripMenuItem selectColumnsToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem helpToolStripMenuItem1;
    }
}
