namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Dialogs
{
    partial class AvailableFirmwareWindow
    {
        private System.ComponentModel.IContainer components;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(AvailableFirmwareWindow));
            this.m_closeBtn = new System.Windows.Forms.Button();
            this.gbFirmware = new System.Windows.Forms.GroupBox();
            this.m_lvFirmware = new System.Windows.Forms.ListView();
            this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader6 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader3 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader4 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader5 = new System.Windows.Forms.ColumnHeader();
            this.imageList1 = new System.Windows.Forms.ImageList(this.components);
            this.helpProvider1 = new System.Windows.Forms.HelpProvider();
            this.gbFirmware.SuspendLayout();
            this.SuspendLayout();
            // 
            // m_closeBtn
            // 
            resources.ApplyResources(this.m_closeBtn, "m_closeBtn");
            this.m_closeBtn.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.m_closeBtn.Name = "m_closeBtn";
            this.m_closeBtn.UseVisualStyleBackColor = true;
            // 
            // gbFirmware
            // 
            resources.ApplyResources(this.gbFirmware, "gbFirmware");
            this.gbFirmware.Controls.Add(this.m_lvFirmware);
            this.gbFirmware.Name = "gbFirmware";
            this.gbFirmware.TabStop = false;
            // 
            // m_lvFirmware
            // 
            this.m_lvFirmware.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader2,
            this.columnHeader1,
            this.columnHeader6,
            this.columnHeader3,
            this.columnHeader4,
            this.columnHeader5});
            resources.ApplyResources(this.m_lvFirmware, "m_lvFirmware");
            this.m_lvFirmware.GridLines = true;
            this.m_lvFirmware.Name = "m_lvFirmware";
            this.m_lvFirmware.SmallImageList = this.imageList1;
            this.m_lvFirmware.UseCompatibleStateImageBehavior = false;
            this.m_lvFirmware.View = System.Windows.Forms.View.Details;
            this.m_lvFirmware.ColumnWidthChanging += new System.Windows.Forms.ColumnWidthChangingEventHandler(this.OnColumnWidthChanging);
            this.m_lvFirmware.SelectedIndexChanged += new System.EventHandler(this.OnLvSelectedIndexChanged);
            // 
            // columnHeader2
            // 
            resources.ApplyResources(this.columnHeader2, "columnHeader2");
            // 
            // columnHeader6
            // 
            resources.ApplyResources(this.columnHeader6, "columnHeader6");
            // 
            // columnHeader3
            // 
            resources.ApplyResources(this.columnHeader3, "columnHeader3");
            // 
            // columnHeader1
            // 
            resources.ApplyResources(this.columnHeader1, "columnHeader1");
            // 
            // columnHeader4
            // 
            resources.ApplyResources(this.columnHeader4, "columnHeader4");
            // 
            // columnHeader5
            // 
            resources.ApplyResources(this.columnHeader5, "columnHeader5");
            // 
            // imageList1
            // 
            this.imageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit;
            resources.ApplyResources(this.imageList1, "imageList1");
            this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
            // 
            // helpProvider1
            // 
            resources.ApplyResources(this.helpProvider1, "helpProvider1");
            // 
            // AvailableFirmwareWindow
            // 
            this.AcceptButton = this.m_closeBtn;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.m_closeBtn;
            this.Controls.Add(this.gbFirmware);
            this.Controls.Add(this.m_closeBtn);
            this.helpProvider1.SetHelpKeyword(this, resources.GetString("$this.HelpKeyword"));
            this.helpProvider1.SetHelpNavigator(this, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("$this.HelpNavigator"))));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "AvailableFirmwareWindow";
            this.helpProvider1.SetShowHelp(this, ((bool)(resources.GetObject("$this.ShowHelp"))));
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.gbFirmware.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        private System.Windows.Forms.Button m_closeBtn;
        private System.Windows.Forms.GroupBox gbFirmware;
        private System.Windows.Forms.ListView m_lvFirmware;
        private System.Windows.Forms.ColumnHeader columnHeader2;
        private System.Windows.Forms.ColumnHeader columnHeader3;
        private System.Windows.Forms.ColumnHeader columnHeader4;
        private System.Windows.Forms.ColumnHeader columnHeader5;
        private System.Windows.Forms.ImageList imageList1;
        private System.Windows.Forms.HelpProvider helpProvider1;
        private System.Windows.Forms.ColumnHeader columnHeader6;
        private System.Windows.Forms.ColumnHeader columnHeader1;
    }
}
