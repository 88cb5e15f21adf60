namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Controls
{
    partial class DeviceUploadControl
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

        #region Component Designer generated code

        /// <summary>
        /// Required method for Designer support.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DeviceUploadControl));
            this.imageList1 = new System.Windows.Forms.ImageList(this.components);
            this.m_lvCollapsed = new EXListView();
            this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader3 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader4 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader5 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader10 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader6 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader11 = new System.Windows.Forms.ColumnHeader();
            this.chComponentColl = new System.Windows.Forms.ColumnHeader();
            this.columnHeader7 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader8 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader9 = new System.Windows.Forms.ColumnHeader();
            this.m_lvAllComponents = new EXListView();
            this.chDevicename = new System.Windows.Forms.ColumnHeader();
            this.chHostname = new System.Windows.Forms.ColumnHeader();
            this.chSerialnumber = new System.Windows.Forms.ColumnHeader();
            this.chInventorycode = new System.Windows.Forms.ColumnHeader();
            this.chRole = new System.Windows.Forms.ColumnHeader();
            this.chIPAddress = new System.Windows.Forms.ColumnHeader();
            this.chPort = new System.Windows.Forms.ColumnHeader();
            this.chMACaddress = new System.Windows.Forms.ColumnHeader();
            this.chComponent = new System.Windows.Forms.ColumnHeader();
            this.chVersion = new System.Windows.Forms.ColumnHeader();
            this.chUploadstate = new System.Windows.Forms.ColumnHeader();
            this.chProgress = new System.Windows.Forms.ColumnHeader();
            this.SuspendLayout();
            // 
            // imageList1
            // 
            this.imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
            this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList1.Images.SetKeyName(0, "up");
            this.imageList1.Images.SetKeyName(1, "down");
            // 
            // m_lvCollapsed
            // 
            this.m_lvCollapsed.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1,
            this.columnHeader2,
            this.columnHeader3,
            this.columnHeader4,
            this.columnHeader5,
            this.columnHeader10,
            this.columnHeader6,
            this.columnHeader11,
            this.chComponentColl,
            this.columnHeader7,
            this.columnHeader8,
            this.columnHeader9});
            resources.ApplyResources(this.m_lvCollapsed, "m_lvCollapsed");
            this.m_lvCollapsed.FullRowSelect = true;
            this.m_lvCollapsed.GridLines = true;
            this.m_lvCollapsed.Name = "m_lvCollapsed";
            this.m_lvCollapsed.Order = System.Windows.Forms.SortOrder.Ascending;
            this.m_lvCollapsed.OwnerDraw = true;
            this.m_lvCollapsed.SmallImageList = this.imageList1;
            this.m_lvCollapsed.SortColumn = 0;
            this.m_lvCollapsed.UseCompatibleStateImageBehavior = false;
            this.m_lvCollapsed.View = System.Windows.Forms.View.Details;
            this.m_lvCollapsed.VirtualMode = true;
            this.m_lvCollapsed.ColumnClick += new System.Windows.Forms.ColumnClickEventHandler(this.OnLvColumnHeaderClick);
            // 
            // columnHeader1
            // 
            resources.ApplyResources(this.columnHeader1, "columnHeader1");
            // 
            // columnHeader2
            // 
            resources.ApplyResources(this.columnHeader2, "columnHeader2");
            // 
            // columnHeader3
            // 
            resources.ApplyResources(this.columnHeader3, "columnHeader3");
            // 
            // columnHeader4
            // 
            resources.ApplyResources(this.columnHeader4, "columnHeader4");
            // 
            // columnHeader5
            // 
            resources.ApplyResources(this.columnHeader5, "columnHeader5");
            // 
            // columnHeader10
            // 
            resources.ApplyResources(this.columnHeader10, "columnHeader10");
            // 
            // columnHeader6
            // 
            resources.ApplyResources(this.columnHeader6, "columnHeader6");
            // 
            // columnHeader11
            // 
            resources.ApplyResources(this.columnHeader11, "columnHeader11");
            // 
            // chComponentColl
            // 
            resources.ApplyResources(this.chComponentColl, "chComponentColl");
            // 
            // columnHeader7
            // 
            resources.ApplyResources(this.columnHeader7, "columnHeader7");
            // 
            // columnHeader8
            // 
            resources.ApplyResources(this.columnHeader8, "columnHeader8");
            // 
            // columnHeader9
            // 
            resources.ApplyResources(this.columnHeader9, "columnHeader9");
            // 
            // m_lvAllComponents
            // 
            this.m_lvAllComponents.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.chDevicename,
            this.chHostname,
            this.chSerialnumber,
            this.chInventorycode,
            this.chRole,
            this.chIPAddress,
            this.chPort,
            this.chMACaddress,
            this.chComponent,
            this.chVersion,
            this.chUploadstate,
            this.chProgress});
            resources.ApplyResources(this.m_lvAllComponents, "m_lvAllComponents");
            this.m_lvAllComponents.FullRowSelect = true;
            this.m_lvAllComponents.GridLines = true;
            this.m_lvAllComponents.Name = "m_lvAllComponents";
            this.m_lvAllComponents.Order = System.Windows.Forms.SortOrder.Ascending;
            this.m_lvAllComponents.OwnerDraw = true;
            this.m_lvAllComponents.SmallImageList = this.imageList1;
            this.m_lvAllComponents.SortColumn = 0;
            this.m_lvAllComponents.UseCompatibleStateImageBehavior = false;
            this.m_lvAllComponents.View = System.Windows.Forms.View.Details;
            this.m_lvAllComponents.VirtualMode = true;
            this.m_lvAllComponents.ColumnClick += new System.Windows.Forms.ColumnClickEventHandler(this.OnLvColumnHeaderClick);
            // 
            // chDevicename
            // 
            resources.ApplyResources(this.chDevicename, "chDevicename");
            // 
            // chHostname
            // 
            resources.ApplyResources(this.chHostname, "chHostname");
            // 
            // chSerialnumber
            // 
            resources.ApplyResources(this.chSerialnumber, "chSerialnumber");
            // 
            // chInventorycode
            // 
            resources.ApplyResources(this.chInventorycode, "chInventorycode");
            // 
            // chRole
            // 
            resources.ApplyResources(this.chRole, "chRole");
            // 
            // chIPAddress
            // 
            resources.ApplyResources(this.chIPAddress, "chIPAddress");
            // 
            // chPort
            // 
            resources.ApplyResources(this.chPort, "chPort");
            // 
            // chMACaddress
            // 
            resources.ApplyResources(this.chMACaddress, "chMACaddress");
            // 
            // chComponent
            // 
            resources.ApplyResources(this.chComponent, "chComponent");
            // 
            // chVersion
            // 
            resources.ApplyResources(this.chVersion, "chVersion");
            // 
            // chUploadstate
            // 
            resources.ApplyResources(this.chUploadstate, "chUploadstate");
            // 
            // chProgress
            // 
            resources.ApplyResources(this.chProgress, "chProgress");
            // 
            // DeviceUploadControl
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.m_lvCollapsed);
            this.Controls.Add(this.m_lvAllComponents);
            this.DoubleBuffered = true;
            this.Name = "DeviceUploadControl";
            this.ResumeLayout(false);

        }

        #endregion

        private EXListView m_lvAllComponents;
        private System.Windows.Forms.ColumnHeader chDevicename;
        private System.Windows.Forms.ColumnHeader chHostname;
        private System.Windows.Forms.ColumnHeader chSerialnumber;
        private System.Windows.Forms.ColumnHeader chInventorycode;
        private System.Windows.Forms.ColumnHeader chRole;
        private System.Windows.Forms.ColumnHeader chPort;
        private System.Windows.Forms.ColumnHeader chComponent;
        private System.Windows.Forms.ColumnHeader chVersion;
        private System.Windows.Forms.ColumnHeader chProgress;
        private System.Windows.Forms.ImageList imageList1;
        private System.Windows.Forms.ColumnHeader chUploadstate;
        private EXListView m_lvCollapsed;
        private System.Windows.Forms.ColumnHeader columnHeader1;
        private System.Windows.Forms.ColumnHeader columnHeader2;
        private System.Windows.Forms.ColumnHeader columnHeader3;
        private System.Windows.Forms.ColumnHeader columnHeader4;
        private System.Windows.Forms.ColumnHeader columnHeader5;
        private System.Windows.Forms.ColumnHeader columnHeader8;
        private System.Windows.Forms.ColumnHeader columnHeader9;
        private System.Windows.Forms.ColumnHeader columnHeader6;
        private System.Windows.Forms.ColumnHeader chComponentColl;
        private System.Windows.Forms.ColumnHeader columnHeader7;
        private System.Windows.Forms.ColumnHeader columnHeader10;
        private System.Windows.Forms.ColumnHeader columnHeader11;
        private System.Windows.Forms.ColumnHeader chIPAddress;
        private System.Windows.Forms.ColumnHeader chMACaddress;
    }
}
