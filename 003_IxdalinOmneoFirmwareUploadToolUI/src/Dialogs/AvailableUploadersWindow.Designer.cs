#pragma warning disable CA1012 // UsePropertiesWhereAppropriate
#pragma warning disable CA1502 // MethodMaintainabilityIndexAndCyclomaticComplexityAndClassCoupling
#pragma warning disable CA1505 // IgnoreMaintainabilityAndCyclomaticComplexity
#pragma warning disable CA1506 // IgnoreMaintainabilityAndCyclomaticComplexity
#pragma warning disable CA1726 // UsePreferredTerms

#region Using Clauses

using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Windows.Forms;
#endregion

namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Dialogs
{
    /// <summary>
    /// AvailableUploadersWindow Dialog.
    /// </summary>
    public class AvailableUploadersWindow : Form
    {
        #region Fields

        private const int GROUPBOXWIDTHDELTA = 17;
        #endregion

        #region Constructor

        /// <summary>
        /// Default constructor.
        /// </summary>
        public AvailableUploadersWindow()
        {
            InitializeComponent();
        }
        /// <summary>
        /// Constructor with parameterized uploadable items.
        /// </summary>
        /// <param name="items">Items to be uploaded.</param>
        public AvailableUploadersWindow(ReadOnlyCollection<string> items)
        {
            if (items == null)
            {
                throw new ArgumentNullException("items");
            }

            InitializeComponent();

            foreach (var item in items)
            {
                m_lvUploaders.Items.Add(item);
            }
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Handling for ListView selected index changed.
        /// </summary>
        /// <param name="sender">ListView sender.</param>
        /// <param name="e">Event object.</param>
        private void OnLvSelectedIndexChanged(object sender, EventArgs e)
        {
            foreach (ListViewItem lvi in m_lvUploaders.SelectedItems)
            {
                lvi.Selected = false;
            }
        }

        /// <summary>
        /// Handling for GroupBox size changed.
        /// </summary>
        /// <param name="sender">ListView sender.</param>
        /// <param name="e">Event object.</param>
        private void OnGbSizeChanged(object sender, EventArgs e)
        {
            if (gbUploaders.Width > GROUPBOXWIDTHDELTA)
            {
                m_lvUploaders.Columns[0].Width = gbUploaders.Width - GROUPBOXWIDTHDELTA;
            }
        }

        #endregion

        #region Components

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private IContainer components;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
#pragma warning disable CA1801
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
#pragma warning restore CA1801

        #region Windows Form Designer generated code
        [SuppressMessage("Microsoft.Maintainability", "CA1502:IgnoreMaintainabilityAndCyclomaticComplexity", Justification = "By design.")]
        private void InitializeComponent()
        {
        	this.components = new System.ComponentModel.Container();
        	System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(AvailableUploadersWindow));
        	this.gbUploaders = new System.Windows.Forms.GroupBox();
        	this.label1 = new System.Windows.Forms.Label();
        	this.m_lvUploaders = new System.Windows.Forms.ListView();
        	this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
        	this.imageList1 = new System.Windows.Forms.ImageList(this.components);
        	this.m_closeBtn = new System.Windows.Forms.Button();
        	this.helpProvider1 = new System.Windows.Forms.HelpProvider();
        	this.gbUploaders.SuspendLayout();
        	this.SuspendLayout();
        	// 
        	// gbUploaders
        	// 
        	resources.ApplyResources(this.gbUploaders, "gbUploaders");
        	this.gbUploaders.Controls.Add(this.label1);
        	this.gbUploaders.Controls.Add(this.m_lvUploaders);
        	this.gbUploaders.Name = "gbUploaders";
        	this.gbUploaders.TabStop = false;
        	this.gbUploaders.SizeChanged += new System.EventHandler(this.OnGbSizeChanged);
        	// 
        	// label1
        	// 
        	resources.ApplyResources(this.label1, "label1");
        	this.label1.Name = "label1";
        	// 
        	// m_lvUploaders
        	// 
        	resources.ApplyResources(this.m_lvUploaders, "m_lvUploaders");
        	this.m_lvUploaders.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
			this.columnHeader1});
        	this.m_lvUploaders.FullRowSelect = true;
        	this.m_lvUploaders.GridLines = true;
        	this.m_lvUploaders.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None;
        	this.m_lvUploaders.MultiSelect = false;
        	this.m_lvUploaders.Name = "m_lvUploaders";
        	this.m_lvUploaders.SmallImageList = this.imageList1;
        	this.m_lvUploaders.TabStop = false;
        	this.m_lvUploaders.UseCompatibleStateImageBehavior = false;
        	this.m_lvUploaders.View = System.Windows.Forms.View.Details;
        	this.m_lvUploaders.SelectedIndexChanged += new System.EventHandler(this.OnLvSelectedIndexChanged);
        	// 
        	// columnHeader1
        	// 
        	resources.ApplyResources(this.columnHeader1, "columnHeader1");
        	// 
        	// imageList1
        	// 
        	this.imageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit;
        	resources.ApplyResources(this.imageList1, "imageList1");
        	this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
        	// 
        	// m_closeBtn
        	// 
        	resources.ApplyResources(this.m_closeBtn, "m_closeBtn");
        	this.m_closeBtn.DialogResult = System.Windows.Forms.DialogResult.OK;
        	this.m_closeBtn.Name = "m_closeBtn";
        	this.m_closeBtn.UseVisualStyleBackColor = true;
        	// 
        	// helpProvider1
        	// 
        	resources.ApplyResources(this.helpProvider1, "helpProvider1");
        	// 
        	// AvailableUploadersWindow
        	// 
        	this.AcceptButton = this.m_closeBtn;
        	resources.ApplyResources(this, "$this");
        	this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        	this.CancelButton = this.m_closeBtn;
        	this.Controls.Add(this.m_closeBtn);
        	this.Controls.Add(this.gbUploaders);
        	this.helpProvider1.SetHelpKeyword(this, resources.GetString("$this.HelpKeyword"));
        	this.helpProvider1.SetHelpNavigator(this, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("$this.HelpNavigator"))));
        	this.MaximizeBox = false;
        	this.MinimizeBox = false;
        	this.Name = "AvailableUploadersWindow";
        	this.helpProvider1.SetShowHelp(this, ((bool)(resources.GetObject("$this.ShowHelp"))));
        	this.ShowIcon = false;
        	this.ShowInTaskbar = false;
        	this.gbUploaders.ResumeLayout(false);
        	this.gbUploaders.PerformLayout();
        	this.ResumeLayout(false);
        }
        #endregion

        private GroupBox gbUploaders;
        private ListView m_lvUploaders;
        private Button m_closeBtn;
        private Label label1;
        private ColumnHeader columnHeader1;
        private ImageList imageList1;
        private HelpProvider helpProvider1;
        #endregion
    }
}
