/*
 * Shows firmware image files in a single-selection details list and reports which file the user
 * picked. The constructor that takes a collection builds one row per file: model, version,
 * description, total header size and file name. Each row keeps its file name in its Tag. The start
 * button stays disabled until a row is selected. It closes the dialog with OK, after which
 * SelectedFirmware reads the Tag of the selected row.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.FirmwareImageHandling;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Dialogs
{
	/// <summary>
	/// Allows the user to select a firmware image to upload
	/// </summary>
    public class SelectFirmwareWindow : Form
	{
        private ICollection<FirmwareImageFileInfo> m_firmwareImages;

        private System.ComponentModel.IContainer components;
        private Button m_startBtn;
        private Button m_cancelBtn;
        private GroupBox gbAvailableFirmware;
        private ListView m_lvFirmware;
        private ColumnHeader columnHeader1;
        private ColumnHeader columnHeader2;
        private ColumnHeader columnHeader3;
        private ImageList imageList1;
        private HelpProvider helpProvider1;
        private ColumnHeader columnHeader4;
        private ColumnHeader columnHeader5;

		/// <summary>
		/// The filename of the selected firmware
		/// </summary>
		public string SelectedFirmware
		{
			get
			{
				// Indexing [0] throws when no row is selected; MultiSelect is false, so at most
				// one item is ever selected.
				ListViewItem item = this.m_lvFirmware.SelectedItems [ 0 ];
				return item.Tag as string;
			}
		}
		
		/// <summary>
		/// Constructor
		/// </summary>
		public SelectFirmwareWindow( )
		{
			InitializeComponent( );			
		}

        public SelectFirmwareWindow(ICollection<FirmwareImageFileInfo> firmwareImages)
        {
            InitializeComponent();
            // Disabled here so the dialog cannot be accepted until OnSelectedIndexChanged sees a
            // selection.
            m_startBtn.Enabled = false;
            m_firmwareImages = firmwareImages;

            string model, version, desc;
            int size;

            foreach (FirmwareImageFileInfo firmwareImageFileInfo in m_firmwareImages)
            {
                model = firmwareImageFileInfo.ModelName;
                version = firmwareImageFileInfo.ModelVersion;
                desc = firmwareImageFileInfo.ModelDescription;
                // Size is the sum over all headers, so headers of 100 and 200 give 300, which
                // GetSizeString formats for the size column.
                size = 0;

                foreach (FirmwareImageHeader header in firmwareImageFileInfo.Headers)
                {
                    size += header.Size;

                    // When the file has no model version, the first Deu or DCP header with a
                    // non-empty version supplies both version and description; later headers leave
                    // them unchanged.
                    if (string.IsNullOrEmpty(version))
                    {
                        if (header.Component == OmneoComponent.Deu || header.Component == OmneoComponent.DCP)
                        {
                            version = header.Version;
                            desc = header.Description;
                        }
                    }
                }

                ListViewItem item = new ListViewItem(new string[] {model, version, desc, UploadHelpers.GetSizeString(size), firmwareImageFileInfo.FileName});
                // SelectedFirmware returns this Tag, not the displayed text.
                item.Tag = firmwareImageFileInfo.FileName;

                m_lvFirmware.Items.Add(item);
            }
        }
		
        /// <summary>
        /// Handles the SelectedIndexChanged event of the m_lvFirmware control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void OnSelectedIndexChanged( object sender, System.EventArgs e )
		{
			// Also fires when the selection is cleared, which turns the start button off again.
			this.m_startBtn.Enabled = 0 < this.m_lvFirmware.SelectedIndices.Count;
		}

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose( bool disposing )
        {
            // components owns imageList1, so it is released only on explicit disposal.
            if ( disposing && ( components != null ) )
            {
                components.Dispose( );
            }
            base.Dispose( disposing );
        }

        /// <summary>
        /// Required method for Designer support.
        /// </summary>
        private void InitializeComponent( )
        {
            this.components = new System.ComponentModel.Container( );
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager( typeof( SelectFirmwareWindow ) );
            this.m_startBtn = new Button( );
            this.m_cancelBtn = new Button( );
            this.gbAvailableFirmware = new GroupBox( );
            this.m_lvFirmware = new ListView( );
            this.columnHeader1 = new ColumnHeader( );
            this.columnHeader2 = new ColumnHeader( );
            this.columnHeader3 = new ColumnHeader( );
            this.columnHeader4 = new ColumnHeader( );
            this.imageList1 = new ImageList( this.components );
            this.helpProvider1 = new HelpProvider( );
            this.columnHeader5 = new ColumnHeader( );
            this.gbAvailableFirmware.SuspendLayout( );
            this.SuspendLayout( );
            // 
            // m_startBtn
            // 
            resources.ApplyResources( this.m_startBtn, "m_startBtn" );
            this.m_startBtn.DialogResult = DialogResult.OK;
            this.m_startBtn.Name = "m_startBtn";
            this.m_startBtn.UseVisualStyleBackColor = true;
            // 
            // m_cancelBtn
            // 
            resources.ApplyResources( this.m_cancelBtn, "m_cancelBtn" );
            this.m_cancelBtn.DialogResult = DialogResult.Cancel;
            this.m_cancelBtn.Name = "m_cancelBtn";
            this.m_cancelBtn.UseVisualStyleBackColor = true;
            // 
            // gbAvailableFirmware
            // 
            resources.ApplyResources( this.gbAvailableFirmware, "gbAvailableFirmware" );
            this.gbAvailableFirmware.Controls.Add( this.m_lvFirmware );
            this.gbAvailableFirmware.Name = "gbAvailableFirmware";
            this.gbAvailableFirmware.TabStop = false;
            // 
            // m_lvFirmware
            // 
            this.m_lvFirmware.Columns.AddRange( new ColumnHeader[] {
                this.columnHeader1,
                this.columnHeader2,
                this.columnHeader3,
                this.columnHeader4,
                this.columnHeader5 } );
            resources.ApplyResources( this.m_lvFirmware, "m_lvFirmware" );
            this.m_lvFirmware.FullRowSelect = true;
            this.m_lvFirmware.GridLines = true;
            this.m_lvFirmware.MultiSelect = false;
            this.m_lvFirmware.Name = "m_lvFirmware";
            this.m_lvFirmware.SmallImageList = this.imageList1;
            this.m_lvFirmware.UseCompatibleStateImageBehavior = false;
            this.m_lvFirmware.View = View.Details;
            this.m_lvFirmware.SelectedIndexChanged += new System.EventHandler( this.OnSelectedIndexChanged );
            // 
            // column headers
            // 
            resources.ApplyResources( this.columnHeader1, "columnHeader1" );
            resources.ApplyResources( this.columnHeader2, "columnHeader2" );
            resources.ApplyResources( this.columnHeader3, "columnHeader3" );
            resources.ApplyResources( this.columnHeader4, "columnHeader4" );
            // 
            // imageList1
            // 
            this.imageList1.ColorDepth = ColorDepth.Depth8Bit;
            resources.ApplyResources( this.imageList1, "imageList1" );
            this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
            // 
            // helpProvider1
            // 
            resources.ApplyResources( this.helpProvider1, "helpProvider1" );
            // 
            // columnHeader5
            // 
            resources.ApplyResources( this.columnHeader5, "columnHeader5" );
            // 
            // SelectFirmwareWindow
            // 
            this.AcceptButton = this.m_startBtn;
            resources.ApplyResources( this, "$this" );
            this.AutoScaleMode = AutoScaleMode.Font;
            this.CancelButton = this.m_cancelBtn;
            this.Controls.Add( this.gbAvailableFirmware );
            this.Controls.Add( this.m_cancelBtn );
            this.Controls.Add( this.m_startBtn );
            this.helpProvider1.SetHelpKeyword( this, resources.GetString( "$this.HelpKeyword" ) );
            this.helpProvider1.SetHelpNavigator( this, ( HelpNavigator )resources.GetObject( "$this.HelpNavigator" ) );
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SelectFirmwareWindow";
            this.helpProvider1.SetShowHelp( this, ( bool )resources.GetObject( "$this.ShowHelp" ) );
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.gbAvailableFirmware.ResumeLayout( false );
            this.ResumeLayout( false );
        }
	}
}
