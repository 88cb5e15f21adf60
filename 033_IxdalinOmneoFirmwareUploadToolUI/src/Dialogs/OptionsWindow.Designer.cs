namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Dialogs
{
    partial class OptionsWindow
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(OptionsWindow));
            this.gbFirmwareimages = new System.Windows.Forms.GroupBox();
            this.m_cbImageSubFolders = new System.Windows.Forms.CheckBox();
            this.m_btnImageFolder = new System.Windows.Forms.Button();
            this.label2 = new System.Windows.Forms.Label();
            this.m_tbImageFolder = new Ixdalin.Omneo.FirmwareUploadTool.UI.Controls.EXTextBox();
            this.gbUploading = new System.Windows.Forms.GroupBox();
            this.m_btnManageKeys = new System.Windows.Forms.Button();
            this.m_cbSelectedIdentity = new System.Windows.Forms.ComboBox();
            this.label4 = new System.Windows.Forms.Label();
            this.m_cbUseSecureConnection = new System.Windows.Forms.CheckBox();
            this.m_numMaxUploads = new System.Windows.Forms.NumericUpDown();
            this.label3 = new System.Windows.Forms.Label();
            this.btnOk = new System.Windows.Forms.Button();
            this.btnDummy = new System.Windows.Forms.Button();
            this.helpProvider1 = new System.Windows.Forms.HelpProvider();
            this.gbFirmwareimages.SuspendLayout();
            this.gbUploading.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.m_numMaxUploads)).BeginInit();
            this.SuspendLayout();
            // 
            // gbFirmwareimages
            // 
            resources.ApplyResources(this.gbFirmwareimages, "gbFirmwareimages");
            this.gbFirmwareimages.Controls.Add(this.m_cbImageSubFolders);
            this.gbFirmwareimages.Controls.Add(this.m_btnImageFolder);
            this.gbFirmwareimages.Controls.Add(this.label2);
            this.gbFirmwareimages.Controls.Add(this.m_tbImageFolder);
            this.gbFirmwareimages.Name = "gbFirmwareimages";
            this.helpProvider1.SetShowHelp(this.gbFirmwareimages, ((bool)(resources.GetObject("gbFirmwareimages.ShowHelp"))));
            this.gbFirmwareimages.TabStop = false;
            // 
            // m_cbImageSubFolders
            // 
            resources.ApplyResources(this.m_cbImageSubFolders, "m_cbImageSubFolders");
            this.m_cbImageSubFolders.Name = "m_cbImageSubFolders";
            this.helpProvider1.SetShowHelp(this.m_cbImageSubFolders, ((bool)(resources.GetObject("m_cbImageSubFolders.ShowHelp"))));
            this.m_cbImageSubFolders.UseVisualStyleBackColor = true;
            // 
            // m_btnImageFolder
            // 
            resources.ApplyResources(this.m_btnImageFolder, "m_btnImageFolder");
            this.m_btnImageFolder.Name = "m_btnImageFolder";
            this.helpProvider1.SetShowHelp(this.m_btnImageFolder, ((bool)(resources.GetObject("m_btnImageFolder.ShowHelp"))));
            this.m_btnImageFolder.UseVisualStyleBackColor = true;
            this.m_btnImageFolder.Click += new System.EventHandler(this.OnChangeImageFolderClicked);
            // 
            // label2
            // 
            resources.ApplyResources(this.label2, "label2");
            this.label2.Name = "label2";
            this.helpProvider1.SetShowHelp(this.label2, ((bool)(resources.GetObject("label2.ShowHelp"))));
            // 
            // m_tbImageFolder
            // 
            resources.ApplyResources(this.m_tbImageFolder, "m_tbImageFolder");
            this.m_tbImageFolder.Name = "m_tbImageFolder";
            this.m_tbImageFolder.NumericalOnly = false;
            this.helpProvider1.SetShowHelp(this.m_tbImageFolder, ((bool)(resources.GetObject("m_tbImageFolder.ShowHelp"))));
            // 
            // gbUploading
            // 
            resources.ApplyResources(this.gbUploading, "gbUploading");
            this.gbUploading.Controls.Add(this.m_btnManageKeys);
            this.gbUploading.Controls.Add(this.m_cbSelectedIdentity);
            this.gbUploading.Controls.Add(this.label4);
            this.gbUploading.Controls.Add(this.m_cbUseSecureConnection);
            this.gbUploading.Controls.Add(this.m_numMaxUploads);
            this.gbUploading.Controls.Add(this.label3);
            this.gbUploading.Name = "gbUploading";
            this.helpProvider1.SetShowHelp(this.gbUploading, ((bool)(resources.GetObject("gbUploading.ShowHelp"))));
            this.gbUploading.TabStop = false;
            // 
            // m_btnManageKeys
            // 
            resources.ApplyResources(this.m_btnManageKeys, "m_btnManageKeys");
            this.m_btnManageKeys.Name = "m_btnManageKeys";
            this.helpProvider1.SetShowHelp(this.m_btnManageKeys, ((bool)(resources.GetObject("m_btnManageKeys.ShowHelp"))));
            this.m_btnManageKeys.TabStop = false;
            this.m_btnManageKeys.UseVisualStyleBackColor = true;
            this.m_btnManageKeys.Click += new System.EventHandler(this.OnButtonManageKeysClick);
            // 
            // m_cbSelectedIdentity
            // 
            this.m_cbSelectedIdentity.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            resources.ApplyResources(this.m_cbSelectedIdentity, "m_cbSelectedIdentity");
            this.m_cbSelectedIdentity.FormattingEnabled = true;
            this.m_cbSelectedIdentity.Name = "m_cbSelectedIdentity";
            this.helpProvider1.SetShowHelp(this.m_cbSelectedIdentity, ((bool)(resources.GetObject("m_cbSelectedIdentity.ShowHelp"))));
            this.m_cbSelectedIdentity.TabStop = false;
            // 
            // label4
            // 
            resources.ApplyResources(this.label4, "label4");
            this.label4.Name = "label4";
            this.helpProvider1.SetShowHelp(this.label4, ((bool)(resources.GetObject("label4.ShowHelp"))));
            // 
            // m_cbUseSecureConnection
            // 
            resources.ApplyResources(this.m_cbUseSecureConnection, "m_cbUseSecureConnection");
            this.m_cbUseSecureConnection.Name = "m_cbUseSecureConnection";
            this.helpProvider1.SetShowHelp(this.m_cbUseSecureConnection, ((bool)(resources.GetObject("m_cbUseSecureConnection.ShowHelp"))));
            this.m_cbUseSecureConnection.UseVisualStyleBackColor = true;
            this.m_cbUseSecureConnection.CheckedChanged += new System.EventHandler(this.OnSecureConnectionCheckedChanged);
            // 
            // m_numMaxUploads
            // 
            resources.ApplyResources(this.m_numMaxUploads, "m_numMaxUploads");
            this.m_numMaxUploads.Maximum = new decimal(new int[] {
            65536,
            0,
            0,
            0});
            this.m_numMaxUploads.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
            this.m_numMaxUploads.Name = "m_numMaxUploads";
            this.helpProvider1.SetShowHelp(this.m_numMaxUploads, ((bool)(resources.GetObject("m_numMaxUploads.ShowHelp"))));
            this.m_numMaxUploads.Value = new decimal(new int[] {
            20,
            0,
            0,
            0});
            // 
            // label3
            // 
            resources.ApplyResources(this.label3, "label3");
            this.label3.Name = "label3";
            this.helpProvider1.SetShowHelp(this.label3, ((bool)(resources.GetObject("label3.ShowHelp"))));
            // 
            // btnOk
            // 
            resources.ApplyResources(this.btnOk, "btnOk");
            this.btnOk.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnOk.Name = "btnOk";
            this.helpProvider1.SetShowHelp(this.btnOk, ((bool)(resources.GetObject("btnOk.ShowHelp"))));
            this.btnOk.UseVisualStyleBackColor = true;
            // 
            // btnDummy
            // 
            resources.ApplyResources(this.btnDummy, "btnDummy");
            this.btnDummy.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnDummy.Name = "btnDummy";
            this.helpProvider1.SetShowHelp(this.btnDummy, ((bool)(resources.GetObject("btnDummy.ShowHelp"))));
            this.btnDummy.TabStop = false;
            this.btnDummy.UseVisualStyleBackColor = true;
            // 
            // helpProvider1
            // 
            resources.ApplyResources(this.helpProvider1, "helpProvider1");
            // 
            // OptionsWindow
            // 
            this.AcceptButton = this.btnOk;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnDummy;
            this.Controls.Add(this.btnDummy);
            this.Controls.Add(this.btnOk);
            this.Controls.Add(this.gbUploading);
            this.Controls.Add(this.gbFirmwareimages);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.helpProvider1.SetHelpKeyword(this, resources.GetString("$this.HelpKeyword"));
            this.helpProvider1.SetHelpNavigator(this, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("$this.HelpNavigator"))));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "OptionsWindow";
            this.helpProvider1.SetShowHelp(this, ((bool)(resources.GetObject("$this.ShowHelp"))));
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.OptionsWindow_FormClosing);
            this.gbFirmwareimages.ResumeLayout(false);
            this.gbFirmwareimages.PerformLayout();
            this.gbUploading.ResumeLayout(false);
            this.gbUploading.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.m_numMaxUploads)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.GroupBox gbFirmwareimages;
        private System.Windows.Forms.GroupBox gbUploading;
        private System.Windows.Forms.Button btnOk;
        private System.Windows.Forms.Button btnDummy;
        private System.Windows.Forms.CheckBox m_cbImageSubFolders;
        private System.Windows.Forms.Button m_btnImageFolder;
        private System.Windows.Forms.Label label2;
        private UI.Controls.EXTextBox m_tbImageFolder;
        private System.Windows.Forms.CheckBox m_cbUseSecureConnection;
        private System.Windows.Forms.NumericUpDown m_numMaxUploads;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.HelpProvider helpProvider1;
        private System.Windows.Forms.ComboBox m_cbSelectedIdentity;
        private System.Windows.Forms.Button m_btnManageKeys;
    }
}
