Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle14 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle15 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle13 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle16 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle17 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle18 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle19 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Dim TreeNode3 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("System Blocks")
        Dim TreeNode4 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Groups")
        Me.ToolStripContainer1 = New System.Windows.Forms.ToolStripContainer
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.btnConfigureInterfaces = New System.Windows.Forms.Button
        Me.cboInterface = New System.Windows.Forms.ComboBox
        Me.cboBaudRate = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.GroupBox7 = New System.Windows.Forms.GroupBox
        Me.chkU08 = New System.Windows.Forms.CheckBox
        Me.chkU06 = New System.Windows.Forms.CheckBox
        Me.chkU02 = New System.Windows.Forms.CheckBox
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label20 = New System.Windows.Forms.Label
        Me.txtPresetTitle = New System.Windows.Forms.TextBox
        Me.chkU05 = New System.Windows.Forms.CheckBox
        Me.chkU07 = New System.Windows.Forms.CheckBox
        Me.chkU04 = New System.Windows.Forms.CheckBox
        Me.chkU03 = New System.Windows.Forms.CheckBox
        Me.chkAll = New System.Windows.Forms.CheckBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.rdoBinab = New System.Windows.Forms.RadioButton
        Me.rdoBinb = New System.Windows.Forms.RadioButton
        Me.rdoBina = New System.Windows.Forms.RadioButton
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.rdoAinab = New System.Windows.Forms.RadioButton
        Me.rdoAinb = New System.Windows.Forms.RadioButton
        Me.rdoAina = New System.Windows.Forms.RadioButton
        Me.GroupBox8 = New System.Windows.Forms.GroupBox
        Me.GroupBox5 = New System.Windows.Forms.GroupBox
        Me.GroupBox4 = New System.Windows.Forms.GroupBox
        Me.Label14 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.txtOutputaname = New System.Windows.Forms.TextBox
        Me.Label16 = New System.Windows.Forms.Label
        Me.txtOutputbname = New System.Windows.Forms.TextBox
        Me.Label13 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label15 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.txtInputaname = New System.Windows.Forms.TextBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.txtInputbname = New System.Windows.Forms.TextBox
        Me.txtAddress = New System.Windows.Forms.TextBox
        Me.txtAmpname = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.cboAmpID = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.TabPage4 = New System.Windows.Forms.TabPage
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.TreeView1 = New System.Windows.Forms.TreeView
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.btnToggle = New System.Windows.Forms.Button
        Me.chkChB = New System.Windows.Forms.CheckBox
        Me.chkChA = New System.Windows.Forms.CheckBox
        Me.chkLabeloutputs = New System.Windows.Forms.CheckBox
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.GroupBox9 = New System.Windows.Forms.GroupBox
        Me.TreeView2 = New System.Windows.Forms.TreeView
        Me.DataGridView2 = New System.Windows.Forms.DataGridView
        Me.Column16 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column13 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column14 = New System.Windows.Forms.DataGridViewCheckBoxColumn
        Me.Column15 = New System.Windows.Forms.DataGridViewCheckBoxColumn
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.GroupBox6 = New System.Windows.Forms.GroupBox
        Me.chkIncludeSupervisionLayer = New System.Windows.Forms.CheckBox
        Me.chkCANorMutePanel = New System.Windows.Forms.CheckBox
        Me.Panel4 = New System.Windows.Forms.Panel
        Me.rdoSystemMutePanel = New System.Windows.Forms.RadioButton
        Me.rdoCANPanel = New System.Windows.Forms.RadioButton
        Me.chkAmpTrimPanels = New System.Windows.Forms.CheckBox
        Me.chkAmpDelayPanels = New System.Windows.Forms.CheckBox
        Me.chkAmpEQPanels = New System.Windows.Forms.CheckBox
        Me.chkIncludeLevelMute = New System.Windows.Forms.CheckBox
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.Label17 = New System.Windows.Forms.Label
        Me.cboScreenResolution = New System.Windows.Forms.ComboBox
        Me.chkEnableMouse = New System.Windows.Forms.CheckBox
        Me.chkFullScreenMode = New System.Windows.Forms.CheckBox
        Me.Panel3 = New System.Windows.Forms.Panel
        Me.rdoDetailedSupervisionPanel = New System.Windows.Forms.RadioButton
        Me.rdoBasicSupervisionPanel = New System.Windows.Forms.RadioButton
        Me.chkAmpLevelPanels = New System.Windows.Forms.CheckBox
        Me.chkSupervisionPanel = New System.Windows.Forms.CheckBox
        Me.chkMemoryPanel = New System.Windows.Forms.CheckBox
        Me.chkIncludeControlLayers = New System.Windows.Forms.CheckBox
        Me.chkIncludeSystemBlocks = New System.Windows.Forms.CheckBox
        Me.chkIncludeGroups = New System.Windows.Forms.CheckBox
        Me.DataGridView1 = New System.Windows.Forms.DataGridView
        Me.Column12 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column1 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column2 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column3 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column4 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column7 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column6 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column8 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column5 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column10 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column9 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column11 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column17 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.NewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.OpenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.MergeProjectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.toolStripSeparator = New System.Windows.Forms.ToolStripSeparator
        Me.SaveToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SaveAsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.toolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.PrintToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.PrintPreviewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.toolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.EditToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.UndoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.RedoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.toolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.CutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CopyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.PasteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.toolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator
        Me.SelectAllToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.InvertSelectionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ClearSelectionToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ConfigurationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AddAmplifiersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.InsertAmplifiersToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.DuplicateAmplifiersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DeleteAmplifiersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ResequenceAddressesToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator
        Me.SystemBlockToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.GroupToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator12 = New System.Windows.Forms.ToolStripSeparator
        Me.GenerateProjectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.OptionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ContentsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.UserGuideToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.toolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip
        Me.NewToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.OpenToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.SaveToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.PrintToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.toolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator
        Me.CutToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.CopyToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.PasteToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.toolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator
        Me.UndoToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.RedoToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator17 = New System.Windows.Forms.ToolStripSeparator
        Me.AboutToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.ToolStrip2 = New System.Windows.Forms.ToolStrip
        Me.AddAmplifiersToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.InsertAmplifiersToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.DuplicateAmplifiersToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.DeleteAmplifiersToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.ResequenceAddressesToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator13 = New System.Windows.Forms.ToolStripSeparator
        Me.SelectAllToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.InvertSelectionToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.ClearSelectionToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator19 = New System.Windows.Forms.ToolStripSeparator
        Me.SystemBlockToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.GroupToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.DeleteGroupToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.RenameGroupToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator21 = New System.Windows.Forms.ToolStripSeparator
        Me.AddDeviceToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.DeleteDeviceToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator20 = New System.Windows.Forms.ToolStripSeparator
        Me.GenerateProjectToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel
        Me.ToolStripProgressBar1 = New System.Windows.Forms.ToolStripProgressBar
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CutToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.CopyToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.PasteToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator18 = New System.Windows.Forms.ToolStripSeparator
        Me.SelectAllToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.InvertSelectionToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ClearSelectionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator
        Me.AddToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.InsertAmplifiersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DuplicateAmplifiersToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.DeleteAmplifiersToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ResequenceAddressesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator
        Me.SystemBlockToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.GroupToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator
        Me.GenerateProjectToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ContextMenuStrip2 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.SystemBlockToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem
        Me.GroupToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem
        Me.RenameGroupToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DeleteGroupToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator15 = New System.Windows.Forms.ToolStripSeparator
        Me.AddDeviceToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.DeleteDeviceToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator16 = New System.Windows.Forms.ToolStripSeparator
        Me.ToggleSelectedChAOutputsToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToggleSelectedChBOutputsToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ContextMenuStrip3 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.AddDeviceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DeleteDeviceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator14 = New System.Windows.Forms.ToolStripSeparator
        Me.ToggleSelectedChAOutputsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToggleSelectedChBOutputsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripContainer1.ContentPanel.SuspendLayout()
        Me.ToolStripContainer1.TopToolStripPanel.SuspendLayout()
        Me.ToolStripContainer1.SuspendLayout()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox7.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.GroupBox9.SuspendLayout()
        CType(Me.DataGridView2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage3.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.Panel3.SuspendLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MenuStrip1.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.ToolStrip2.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.ContextMenuStrip2.SuspendLayout()
        Me.ContextMenuStrip3.SuspendLayout()
        Me.SuspendLayout()
        '
        'ToolStripContainer1
        '
        '
        'ToolStripContainer1.ContentPanel
        '
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.SplitContainer1)
        Me.ToolStripContainer1.ContentPanel.Size = New System.Drawing.Size(1016, 663)
        Me.ToolStripContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ToolStripContainer1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStripContainer1.Name = "ToolStripContainer1"
        Me.ToolStripContainer1.Size = New System.Drawing.Size(1016, 712)
        Me.ToolStripContainer1.TabIndex = 1
        Me.ToolStripContainer1.Text = "ToolStripContainer1"
        '
        'ToolStripContainer1.TopToolStripPanel
        '
        Me.ToolStripContainer1.TopToolStripPanel.Controls.Add(Me.MenuStrip1)
        Me.ToolStripContainer1.TopToolStripPanel.Controls.Add(Me.ToolStrip1)
        Me.ToolStripContainer1.TopToolStripPanel.Controls.Add(Me.ToolStrip2)
        '
        'SplitContainer1
        '
        Me.SplitContainer1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.AutoScroll = True
        Me.SplitContainer1.Panel1.Controls.Add(Me.TabControl1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.DataGridView1)
        Me.SplitContainer1.Size = New System.Drawing.Size(1016, 663)
        Me.SplitContainer1.SplitterDistance = 260
        Me.SplitContainer1.SplitterWidth = 3
        Me.SplitContainer1.TabIndex = 0
        Me.SplitContainer1.TabStop = False
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(256, 659)
        Me.TabControl1.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.AutoScroll = True
        Me.TabPage1.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage1.Controls.Add(Me.GroupBox3)
        Me.TabPage1.Controls.Add(Me.GroupBox7)
        Me.TabPage1.Controls.Add(Me.GroupBox1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(248, 633)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Amplifiers"
        Me.TabPage1.ToolTipText = "Configure Amplifiers"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.btnConfigureInterfaces)
        Me.GroupBox3.Controls.Add(Me.cboInterface)
        Me.GroupBox3.Controls.Add(Me.cboBaudRate)
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Controls.Add(Me.Label1)
        Me.GroupBox3.Location = New System.Drawing.Point(5, 522)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(240, 70)
        Me.GroupBox3.TabIndex = 3
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "CAN Interface"
        '
        'btnConfigureInterfaces
        '
        Me.btnConfigureInterfaces.Location = New System.Drawing.Point(155, 40)
        Me.btnConfigureInterfaces.Name = "btnConfigureInterfaces"
        Me.btnConfigureInterfaces.Size = New System.Drawing.Size(75, 23)
        Me.btnConfigureInterfaces.TabIndex = 13
        Me.btnConfigureInterfaces.Text = "Configure..."
        Me.btnConfigureInterfaces.UseVisualStyleBackColor = True
        '
        'cboInterface
        '
        Me.cboInterface.BackColor = System.Drawing.SystemColors.Window
        Me.cboInterface.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboInterface.Enabled = False
        Me.cboInterface.FormattingEnabled = True
        Me.cboInterface.Location = New System.Drawing.Point(80, 15)
        Me.cboInterface.Name = "cboInterface"
        Me.cboInterface.Size = New System.Drawing.Size(150, 21)
        Me.cboInterface.TabIndex = 1
        '
        'cboBaudRate
        '
        Me.cboBaudRate.BackColor = System.Drawing.SystemColors.Window
        Me.cboBaudRate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboBaudRate.FormattingEnabled = True
        Me.cboBaudRate.Items.AddRange(New Object() {"10 kBit/s", "20 kBit/s", "62.5 kBit/s", "125 kBit/s", "250 kBit/s", "500 kBit/s"})
        Me.cboBaudRate.Location = New System.Drawing.Point(80, 42)
        Me.cboBaudRate.Name = "cboBaudRate"
        Me.cboBaudRate.Size = New System.Drawing.Size(69, 21)
        Me.cboBaudRate.TabIndex = 2
        Me.cboBaudRate.Visible = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(8, 45)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(61, 13)
        Me.Label2.TabIndex = 9
        Me.Label2.Text = "Baud Rate:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label2.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(52, 13)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = "Interface:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'GroupBox7
        '
        Me.GroupBox7.Controls.Add(Me.chkU08)
        Me.GroupBox7.Controls.Add(Me.chkU06)
        Me.GroupBox7.Controls.Add(Me.chkU02)
        Me.GroupBox7.Controls.Add(Me.Label11)
        Me.GroupBox7.Controls.Add(Me.Label20)
        Me.GroupBox7.Controls.Add(Me.txtPresetTitle)
        Me.GroupBox7.Controls.Add(Me.chkU05)
        Me.GroupBox7.Controls.Add(Me.chkU07)
        Me.GroupBox7.Controls.Add(Me.chkU04)
        Me.GroupBox7.Controls.Add(Me.chkU03)
        Me.GroupBox7.Controls.Add(Me.chkAll)
        Me.GroupBox7.Location = New System.Drawing.Point(5, 410)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(240, 105)
        Me.GroupBox7.TabIndex = 2
        Me.GroupBox7.TabStop = False
        Me.GroupBox7.Text = "Presets"
        '
        'chkU08
        '
        Me.chkU08.AutoSize = True
        Me.chkU08.Location = New System.Drawing.Point(185, 50)
        Me.chkU08.Name = "chkU08"
        Me.chkU08.Size = New System.Drawing.Size(46, 17)
        Me.chkU08.TabIndex = 8
        Me.chkU08.Text = "U08"
        Me.chkU08.UseVisualStyleBackColor = True
        '
        'chkU06
        '
        Me.chkU06.AutoSize = True
        Me.chkU06.Location = New System.Drawing.Point(130, 50)
        Me.chkU06.Name = "chkU06"
        Me.chkU06.Size = New System.Drawing.Size(46, 17)
        Me.chkU06.TabIndex = 6
        Me.chkU06.Text = "U06"
        Me.chkU06.UseVisualStyleBackColor = True
        '
        'chkU02
        '
        Me.chkU02.AutoSize = True
        Me.chkU02.Location = New System.Drawing.Point(25, 50)
        Me.chkU02.Name = "chkU02"
        Me.chkU02.Size = New System.Drawing.Size(46, 17)
        Me.chkU02.TabIndex = 2
        Me.chkU02.Text = "U02"
        Me.chkU02.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label11.Location = New System.Drawing.Point(5, 80)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(63, 13)
        Me.Label11.TabIndex = 41
        Me.Label11.Text = "Preset Title:"
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label20.Location = New System.Drawing.Point(5, 20)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(79, 13)
        Me.Label20.TabIndex = 39
        Me.Label20.Text = "Save to preset:"
        '
        'txtPresetTitle
        '
        Me.txtPresetTitle.BackColor = System.Drawing.SystemColors.Window
        Me.txtPresetTitle.Location = New System.Drawing.Point(80, 75)
        Me.txtPresetTitle.MaxLength = 20
        Me.txtPresetTitle.Name = "txtPresetTitle"
        Me.txtPresetTitle.Size = New System.Drawing.Size(150, 20)
        Me.txtPresetTitle.TabIndex = 9
        Me.txtPresetTitle.Text = "Untitled Preset"
        '
        'chkU05
        '
        Me.chkU05.AutoSize = True
        Me.chkU05.Location = New System.Drawing.Point(130, 35)
        Me.chkU05.Name = "chkU05"
        Me.chkU05.Size = New System.Drawing.Size(46, 17)
        Me.chkU05.TabIndex = 5
        Me.chkU05.Text = "U05"
        Me.chkU05.UseVisualStyleBackColor = True
        '
        'chkU07
        '
        Me.chkU07.AutoSize = True
        Me.chkU07.Location = New System.Drawing.Point(185, 35)
        Me.chkU07.Name = "chkU07"
        Me.chkU07.Size = New System.Drawing.Size(46, 17)
        Me.chkU07.TabIndex = 7
        Me.chkU07.Text = "U07"
        Me.chkU07.UseVisualStyleBackColor = True
        '
        'chkU04
        '
        Me.chkU04.AutoSize = True
        Me.chkU04.Location = New System.Drawing.Point(75, 50)
        Me.chkU04.Name = "chkU04"
        Me.chkU04.Size = New System.Drawing.Size(46, 17)
        Me.chkU04.TabIndex = 4
        Me.chkU04.Text = "U04"
        Me.chkU04.UseVisualStyleBackColor = True
        '
        'chkU03
        '
        Me.chkU03.AutoSize = True
        Me.chkU03.Location = New System.Drawing.Point(75, 35)
        Me.chkU03.Name = "chkU03"
        Me.chkU03.Size = New System.Drawing.Size(46, 17)
        Me.chkU03.TabIndex = 3
        Me.chkU03.Text = "U03"
        Me.chkU03.UseVisualStyleBackColor = True
        '
        'chkAll
        '
        Me.chkAll.AutoSize = True
        Me.chkAll.Checked = True
        Me.chkAll.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAll.Location = New System.Drawing.Point(25, 35)
        Me.chkAll.Name = "chkAll"
        Me.chkAll.Size = New System.Drawing.Size(37, 17)
        Me.chkAll.TabIndex = 1
        Me.chkAll.Text = "All"
        Me.chkAll.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Panel2)
        Me.GroupBox1.Controls.Add(Me.Panel1)
        Me.GroupBox1.Controls.Add(Me.GroupBox8)
        Me.GroupBox1.Controls.Add(Me.GroupBox5)
        Me.GroupBox1.Controls.Add(Me.GroupBox4)
        Me.GroupBox1.Controls.Add(Me.Label14)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.txtOutputaname)
        Me.GroupBox1.Controls.Add(Me.Label16)
        Me.GroupBox1.Controls.Add(Me.txtOutputbname)
        Me.GroupBox1.Controls.Add(Me.Label13)
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Controls.Add(Me.Label15)
        Me.GroupBox1.Controls.Add(Me.Label9)
        Me.GroupBox1.Controls.Add(Me.txtInputaname)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.Label12)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.txtInputbname)
        Me.GroupBox1.Controls.Add(Me.txtAddress)
        Me.GroupBox1.Controls.Add(Me.txtAmpname)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.cboAmpID)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Location = New System.Drawing.Point(5, 10)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(240, 393)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Amplifier Parameters"
        '
        'Panel2
        '
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel2.Controls.Add(Me.rdoBinab)
        Me.Panel2.Controls.Add(Me.rdoBinb)
        Me.Panel2.Controls.Add(Me.rdoBina)
        Me.Panel2.Enabled = False
        Me.Panel2.Location = New System.Drawing.Point(160, 215)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(70, 70)
        Me.Panel2.TabIndex = 7
        '
        'rdoBinab
        '
        Me.rdoBinab.AutoSize = True
        Me.rdoBinab.Location = New System.Drawing.Point(5, 45)
        Me.rdoBinab.Name = "rdoBinab"
        Me.rdoBinab.Size = New System.Drawing.Size(59, 17)
        Me.rdoBinab.TabIndex = 2
        Me.rdoBinab.Text = "IN A+B"
        Me.rdoBinab.UseVisualStyleBackColor = True
        '
        'rdoBinb
        '
        Me.rdoBinb.AutoSize = True
        Me.rdoBinb.Location = New System.Drawing.Point(5, 25)
        Me.rdoBinb.Name = "rdoBinb"
        Me.rdoBinb.Size = New System.Drawing.Size(46, 17)
        Me.rdoBinb.TabIndex = 1
        Me.rdoBinb.Text = "IN B"
        Me.rdoBinb.UseVisualStyleBackColor = True
        '
        'rdoBina
        '
        Me.rdoBina.AutoSize = True
        Me.rdoBina.Checked = True
        Me.rdoBina.Location = New System.Drawing.Point(5, 5)
        Me.rdoBina.Name = "rdoBina"
        Me.rdoBina.Size = New System.Drawing.Size(46, 17)
        Me.rdoBina.TabIndex = 0
        Me.rdoBina.TabStop = True
        Me.rdoBina.Text = "IN A"
        Me.rdoBina.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel1.Controls.Add(Me.rdoAinab)
        Me.Panel1.Controls.Add(Me.rdoAinb)
        Me.Panel1.Controls.Add(Me.rdoAina)
        Me.Panel1.Enabled = False
        Me.Panel1.Location = New System.Drawing.Point(80, 215)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(70, 70)
        Me.Panel1.TabIndex = 6
        '
        'rdoAinab
        '
        Me.rdoAinab.AutoSize = True
        Me.rdoAinab.Location = New System.Drawing.Point(5, 45)
        Me.rdoAinab.Name = "rdoAinab"
        Me.rdoAinab.Size = New System.Drawing.Size(59, 17)
        Me.rdoAinab.TabIndex = 2
        Me.rdoAinab.Text = "IN A+B"
        Me.rdoAinab.UseVisualStyleBackColor = True
        '
        'rdoAinb
        '
        Me.rdoAinb.AutoSize = True
        Me.rdoAinb.Location = New System.Drawing.Point(5, 25)
        Me.rdoAinb.Name = "rdoAinb"
        Me.rdoAinb.Size = New System.Drawing.Size(46, 17)
        Me.rdoAinb.TabIndex = 1
        Me.rdoAinb.Text = "IN B"
        Me.rdoAinb.UseVisualStyleBackColor = True
        '
        'rdoAina
        '
        Me.rdoAina.AutoSize = True
        Me.rdoAina.Checked = True
        Me.rdoAina.Location = New System.Drawing.Point(5, 5)
        Me.rdoAina.Name = "rdoAina"
        Me.rdoAina.Size = New System.Drawing.Size(46, 17)
        Me.rdoAina.TabIndex = 0
        Me.rdoAina.TabStop = True
        Me.rdoAina.Text = "IN A"
        Me.rdoAina.UseVisualStyleBackColor = True
        '
        'GroupBox8
        '
        Me.GroupBox8.Location = New System.Drawing.Point(5, 300)
        Me.GroupBox8.Name = "GroupBox8"
        Me.GroupBox8.Size = New System.Drawing.Size(225, 2)
        Me.GroupBox8.TabIndex = 43
        Me.GroupBox8.TabStop = False
        '
        'GroupBox5
        '
        Me.GroupBox5.Location = New System.Drawing.Point(5, 190)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(225, 2)
        Me.GroupBox5.TabIndex = 43
        Me.GroupBox5.TabStop = False
        '
        'GroupBox4
        '
        Me.GroupBox4.Location = New System.Drawing.Point(5, 100)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(225, 2)
        Me.GroupBox4.TabIndex = 43
        Me.GroupBox4.TabStop = False
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(5, 360)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(64, 13)
        Me.Label14.TabIndex = 42
        Me.Label14.Text = "ChB. Name:"
        '
        'Label6
        '
        Me.Label6.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(110, 200)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(30, 13)
        Me.Label6.TabIndex = 20
        Me.Label6.Text = "ChA."
        '
        'txtOutputaname
        '
        Me.txtOutputaname.BackColor = System.Drawing.SystemColors.Window
        Me.txtOutputaname.Enabled = False
        Me.txtOutputaname.Location = New System.Drawing.Point(80, 330)
        Me.txtOutputaname.Name = "txtOutputaname"
        Me.txtOutputaname.Size = New System.Drawing.Size(150, 20)
        Me.txtOutputaname.TabIndex = 8
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(5, 200)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(71, 13)
        Me.Label16.TabIndex = 21
        Me.Label16.Text = "Input Routing"
        '
        'txtOutputbname
        '
        Me.txtOutputbname.BackColor = System.Drawing.SystemColors.Window
        Me.txtOutputbname.Enabled = False
        Me.txtOutputbname.Location = New System.Drawing.Point(80, 355)
        Me.txtOutputbname.Name = "txtOutputbname"
        Me.txtOutputbname.Size = New System.Drawing.Size(150, 20)
        Me.txtOutputbname.TabIndex = 9
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(5, 160)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(75, 13)
        Me.Label13.TabIndex = 40
        Me.Label13.Text = "Input B Name:"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(5, 310)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(117, 13)
        Me.Label10.TabIndex = 41
        Me.Label10.Text = "Channel Output Names"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(5, 335)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(64, 13)
        Me.Label15.TabIndex = 41
        Me.Label15.Text = "ChA. Name:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(5, 245)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(44, 13)
        Me.Label9.TabIndex = 21
        Me.Label9.Text = "Source:"
        '
        'txtInputaname
        '
        Me.txtInputaname.BackColor = System.Drawing.SystemColors.Window
        Me.txtInputaname.Enabled = False
        Me.txtInputaname.Location = New System.Drawing.Point(80, 130)
        Me.txtInputaname.Name = "txtInputaname"
        Me.txtInputaname.Size = New System.Drawing.Size(150, 20)
        Me.txtInputaname.TabIndex = 4
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(5, 110)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(109, 13)
        Me.Label8.TabIndex = 39
        Me.Label8.Text = "Channel Input Names"
        '
        'Label7
        '
        Me.Label7.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(180, 200)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(30, 13)
        Me.Label7.TabIndex = 19
        Me.Label7.Text = "ChB."
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(5, 135)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(75, 13)
        Me.Label12.TabIndex = 39
        Me.Label12.Text = "Input A Name:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(5, 50)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(34, 13)
        Me.Label4.TabIndex = 32
        Me.Label4.Text = "Type:"
        '
        'txtInputbname
        '
        Me.txtInputbname.BackColor = System.Drawing.SystemColors.Window
        Me.txtInputbname.Enabled = False
        Me.txtInputbname.Location = New System.Drawing.Point(80, 155)
        Me.txtInputbname.Name = "txtInputbname"
        Me.txtInputbname.Size = New System.Drawing.Size(150, 20)
        Me.txtInputbname.TabIndex = 5
        '
        'txtAddress
        '
        Me.txtAddress.BackColor = System.Drawing.SystemColors.Window
        Me.txtAddress.Enabled = False
        Me.txtAddress.Location = New System.Drawing.Point(80, 20)
        Me.txtAddress.Name = "txtAddress"
        Me.txtAddress.Size = New System.Drawing.Size(50, 20)
        Me.txtAddress.TabIndex = 1
        Me.txtAddress.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtAmpname
        '
        Me.txtAmpname.BackColor = System.Drawing.SystemColors.Window
        Me.txtAmpname.Enabled = False
        Me.txtAmpname.Location = New System.Drawing.Point(80, 70)
        Me.txtAmpname.Name = "txtAmpname"
        Me.txtAmpname.Size = New System.Drawing.Size(150, 20)
        Me.txtAmpname.TabIndex = 3
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(5, 75)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(38, 13)
        Me.Label5.TabIndex = 23
        Me.Label5.Text = "Name:"
        '
        'cboAmpID
        '
        Me.cboAmpID.BackColor = System.Drawing.SystemColors.Window
        Me.cboAmpID.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAmpID.Enabled = False
        Me.cboAmpID.FormattingEnabled = True
        Me.cboAmpID.Items.AddRange(New Object() {"P900RL", "P1200RL", "P3000RL", "P900RT", "P1200RT", "Electro Voice TG-5", "Electro Voice TG-7", "Dynacord H 2500", "Dynacord H 5000"})
        Me.cboAmpID.Location = New System.Drawing.Point(80, 45)
        Me.cboAmpID.MaxDropDownItems = 12
        Me.cboAmpID.Name = "cboAmpID"
        Me.cboAmpID.Size = New System.Drawing.Size(150, 21)
        Me.cboAmpID.TabIndex = 2
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(5, 25)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(74, 13)
        Me.Label3.TabIndex = 24
        Me.Label3.Text = "Amplifier Addr:"
        '
        'TabPage4
        '
        Me.TabPage4.AutoScroll = True
        Me.TabPage4.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage4.Controls.Add(Me.GroupBox2)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Size = New System.Drawing.Size(248, 633)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "Spk Settings"
        Me.TabPage4.ToolTipText = "Configure Speaker Parameters"
        '
        'GroupBox2
        '
        Me.GroupBox2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox2.Controls.Add(Me.TreeView1)
        Me.GroupBox2.Controls.Add(Me.btnToggle)
        Me.GroupBox2.Controls.Add(Me.chkChB)
        Me.GroupBox2.Controls.Add(Me.chkChA)
        Me.GroupBox2.Controls.Add(Me.chkLabeloutputs)
        Me.GroupBox2.Location = New System.Drawing.Point(5, 10)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(240, 622)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Speaker Settings"
        '
        'TreeView1
        '
        Me.TreeView1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TreeView1.BackColor = System.Drawing.SystemColors.Window
        Me.TreeView1.ImageIndex = 0
        Me.TreeView1.ImageList = Me.ImageList1
        Me.TreeView1.Indent = 19
        Me.TreeView1.Location = New System.Drawing.Point(0, 80)
        Me.TreeView1.Name = "TreeView1"
        Me.TreeView1.SelectedImageIndex = 0
        Me.TreeView1.ShowLines = False
        Me.TreeView1.Size = New System.Drawing.Size(240, 542)
        Me.TreeView1.TabIndex = 22
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "folder_closed.bmp")
        Me.ImageList1.Images.SetKeyName(1, "folder_open.bmp")
        Me.ImageList1.Images.SetKeyName(2, "IRIS-Net_Icon.bmp")
        Me.ImageList1.Images.SetKeyName(3, "add_16.ico")
        Me.ImageList1.Images.SetKeyName(4, "delete_16.ico")
        '
        'btnToggle
        '
        Me.btnToggle.Location = New System.Drawing.Point(130, 45)
        Me.btnToggle.Name = "btnToggle"
        Me.btnToggle.Size = New System.Drawing.Size(75, 23)
        Me.btnToggle.TabIndex = 21
        Me.btnToggle.Text = "Toggle"
        Me.btnToggle.UseVisualStyleBackColor = True
        '
        'chkChB
        '
        Me.chkChB.AutoSize = True
        Me.chkChB.Checked = True
        Me.chkChB.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkChB.Location = New System.Drawing.Point(10, 60)
        Me.chkChB.Name = "chkChB"
        Me.chkChB.Size = New System.Drawing.Size(98, 17)
        Me.chkChB.TabIndex = 20
        Me.chkChB.Text = "Assign to ChB. "
        Me.chkChB.UseVisualStyleBackColor = True
        '
        'chkChA
        '
        Me.chkChA.AutoSize = True
        Me.chkChA.Checked = True
        Me.chkChA.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkChA.Location = New System.Drawing.Point(10, 40)
        Me.chkChA.Name = "chkChA"
        Me.chkChA.Size = New System.Drawing.Size(95, 17)
        Me.chkChA.TabIndex = 19
        Me.chkChA.Text = "Assign to ChA."
        Me.chkChA.UseVisualStyleBackColor = True
        '
        'chkLabeloutputs
        '
        Me.chkLabeloutputs.AutoSize = True
        Me.chkLabeloutputs.Checked = True
        Me.chkLabeloutputs.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkLabeloutputs.Location = New System.Drawing.Point(10, 20)
        Me.chkLabeloutputs.Name = "chkLabeloutputs"
        Me.chkLabeloutputs.Size = New System.Drawing.Size(207, 17)
        Me.chkLabeloutputs.TabIndex = 17
        Me.chkLabeloutputs.Text = "Use speaker settings for output names"
        Me.chkLabeloutputs.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.AutoScroll = True
        Me.TabPage2.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage2.Controls.Add(Me.GroupBox9)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(248, 633)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Groups"
        Me.TabPage2.ToolTipText = "Configure Amplifier Groups"
        '
        'GroupBox9
        '
        Me.GroupBox9.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox9.Controls.Add(Me.TreeView2)
        Me.GroupBox9.Controls.Add(Me.DataGridView2)
        Me.GroupBox9.Location = New System.Drawing.Point(5, 10)
        Me.GroupBox9.Name = "GroupBox9"
        Me.GroupBox9.Size = New System.Drawing.Size(240, 622)
        Me.GroupBox9.TabIndex = 3
        Me.GroupBox9.TabStop = False
        Me.GroupBox9.Text = "Groups"
        '
        'TreeView2
        '
        Me.TreeView2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TreeView2.BackColor = System.Drawing.SystemColors.Window
        Me.TreeView2.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TreeView2.FullRowSelect = True
        Me.TreeView2.HideSelection = False
        Me.TreeView2.Indent = 19
        Me.TreeView2.LabelEdit = True
        Me.TreeView2.Location = New System.Drawing.Point(1, 45)
        Me.TreeView2.Name = "TreeView2"
        TreeNode3.Name = "systemblocks"
        TreeNode3.Text = "System Blocks"
        TreeNode4.Name = "usergroups"
        TreeNode4.Text = "Groups"
        Me.TreeView2.Nodes.AddRange(New System.Windows.Forms.TreeNode() {TreeNode3, TreeNode4})
        Me.TreeView2.Size = New System.Drawing.Size(151, 576)
        Me.TreeView2.TabIndex = 1
        '
        'DataGridView2
        '
        Me.DataGridView2.AllowUserToAddRows = False
        Me.DataGridView2.AllowUserToDeleteRows = False
        Me.DataGridView2.AllowUserToResizeRows = False
        Me.DataGridView2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DataGridView2.BackgroundColor = System.Drawing.SystemColors.Window
        Me.DataGridView2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.DataGridView2.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView2.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.DataGridView2.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView2.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column16, Me.Column13, Me.Column14, Me.Column15})
        DataGridViewCellStyle14.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle14.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle14.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle14.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle14.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle14.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle14.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridView2.DefaultCellStyle = DataGridViewCellStyle14
        Me.DataGridView2.Location = New System.Drawing.Point(0, 23)
        Me.DataGridView2.Name = "DataGridView2"
        DataGridViewCellStyle15.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle15.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle15.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle15.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle15.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle15.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle15.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView2.RowHeadersDefaultCellStyle = DataGridViewCellStyle15
        Me.DataGridView2.RowHeadersVisible = False
        Me.DataGridView2.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.AutoSizeToFirstHeader
        Me.DataGridView2.RowTemplate.Height = 20
        Me.DataGridView2.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.DataGridView2.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridView2.Size = New System.Drawing.Size(240, 599)
        Me.DataGridView2.StandardTab = True
        Me.DataGridView2.TabIndex = 2
        '
        'Column16
        '
        Me.Column16.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.Column16.FillWeight = 210.5263!
        Me.Column16.HeaderText = "GroupName"
        Me.Column16.MinimumWidth = 154
        Me.Column16.Name = "Column16"
        Me.Column16.ReadOnly = True
        Me.Column16.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Column16.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Column13
        '
        Me.Column13.FillWeight = 20.0!
        Me.Column13.HeaderText = "#"
        Me.Column13.MinimumWidth = 20
        Me.Column13.Name = "Column13"
        Me.Column13.ReadOnly = True
        Me.Column13.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Column13.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column13.Width = 20
        '
        'Column14
        '
        DataGridViewCellStyle16.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle16.NullValue = CType(False, Object)
        DataGridViewCellStyle16.SelectionBackColor = System.Drawing.SystemColors.Window
        Me.Column14.DefaultCellStyle = DataGridViewCellStyle16
        Me.Column14.FillWeight = 30.0!
        Me.Column14.HeaderText = "ChA."
        Me.Column14.MinimumWidth = 32
        Me.Column14.Name = "Column14"
        Me.Column14.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Column14.Width = 32
        '
        'Column15
        '
        DataGridViewCellStyle17.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle17.NullValue = CType(False, Object)
        DataGridViewCellStyle17.SelectionBackColor = System.Drawing.SystemColors.Window
        Me.Column15.DefaultCellStyle = DataGridViewCellStyle17
        Me.Column15.FillWeight = 30.0!
        Me.Column15.HeaderText = "ChB."
        Me.Column15.MinimumWidth = 32
        Me.Column15.Name = "Column15"
        Me.Column15.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Column15.Width = 32
        '
        'TabPage3
        '
        Me.TabPage3.AutoScroll = True
        Me.TabPage3.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage3.Controls.Add(Me.GroupBox6)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(248, 633)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Build Options"
        '
        'GroupBox6
        '
        Me.GroupBox6.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox6.Controls.Add(Me.chkIncludeSupervisionLayer)
        Me.GroupBox6.Controls.Add(Me.chkCANorMutePanel)
        Me.GroupBox6.Controls.Add(Me.Panel4)
        Me.GroupBox6.Controls.Add(Me.chkAmpTrimPanels)
        Me.GroupBox6.Controls.Add(Me.chkAmpDelayPanels)
        Me.GroupBox6.Controls.Add(Me.chkAmpEQPanels)
        Me.GroupBox6.Controls.Add(Me.chkIncludeLevelMute)
        Me.GroupBox6.Controls.Add(Me.TextBox1)
        Me.GroupBox6.Controls.Add(Me.Label17)
        Me.GroupBox6.Controls.Add(Me.cboScreenResolution)
        Me.GroupBox6.Controls.Add(Me.chkEnableMouse)
        Me.GroupBox6.Controls.Add(Me.chkFullScreenMode)
        Me.GroupBox6.Controls.Add(Me.Panel3)
        Me.GroupBox6.Controls.Add(Me.chkAmpLevelPanels)
        Me.GroupBox6.Controls.Add(Me.chkSupervisionPanel)
        Me.GroupBox6.Controls.Add(Me.chkMemoryPanel)
        Me.GroupBox6.Controls.Add(Me.chkIncludeControlLayers)
        Me.GroupBox6.Controls.Add(Me.chkIncludeSystemBlocks)
        Me.GroupBox6.Controls.Add(Me.chkIncludeGroups)
        Me.GroupBox6.Location = New System.Drawing.Point(5, 10)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(240, 515)
        Me.GroupBox6.TabIndex = 1
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Build Options"
        '
        'chkIncludeSupervisionLayer
        '
        Me.chkIncludeSupervisionLayer.AutoSize = True
        Me.chkIncludeSupervisionLayer.Checked = True
        Me.chkIncludeSupervisionLayer.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkIncludeSupervisionLayer.Location = New System.Drawing.Point(10, 245)
        Me.chkIncludeSupervisionLayer.Name = "chkIncludeSupervisionLayer"
        Me.chkIncludeSupervisionLayer.Size = New System.Drawing.Size(153, 17)
        Me.chkIncludeSupervisionLayer.TabIndex = 9
        Me.chkIncludeSupervisionLayer.Text = "Include Supervision Layers"
        Me.chkIncludeSupervisionLayer.UseVisualStyleBackColor = True
        '
        'chkCANorMutePanel
        '
        Me.chkCANorMutePanel.AutoSize = True
        Me.chkCANorMutePanel.Checked = True
        Me.chkCANorMutePanel.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCANorMutePanel.Location = New System.Drawing.Point(25, 95)
        Me.chkCANorMutePanel.Name = "chkCANorMutePanel"
        Me.chkCANorMutePanel.Size = New System.Drawing.Size(185, 17)
        Me.chkCANorMutePanel.TabIndex = 3
        Me.chkCANorMutePanel.Text = "Power Mute/CAN Interface Panel"
        Me.chkCANorMutePanel.UseVisualStyleBackColor = True
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.rdoSystemMutePanel)
        Me.Panel4.Controls.Add(Me.rdoCANPanel)
        Me.Panel4.Location = New System.Drawing.Point(30, 105)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(195, 40)
        Me.Panel4.TabIndex = 19
        '
        'rdoSystemMutePanel
        '
        Me.rdoSystemMutePanel.AutoSize = True
        Me.rdoSystemMutePanel.Checked = True
        Me.rdoSystemMutePanel.Location = New System.Drawing.Point(5, 5)
        Me.rdoSystemMutePanel.Name = "rdoSystemMutePanel"
        Me.rdoSystemMutePanel.Size = New System.Drawing.Size(155, 17)
        Me.rdoSystemMutePanel.TabIndex = 1
        Me.rdoSystemMutePanel.TabStop = True
        Me.rdoSystemMutePanel.Text = "System Power - Mute Panel"
        Me.rdoSystemMutePanel.UseVisualStyleBackColor = True
        '
        'rdoCANPanel
        '
        Me.rdoCANPanel.AutoSize = True
        Me.rdoCANPanel.Location = New System.Drawing.Point(5, 20)
        Me.rdoCANPanel.Name = "rdoCANPanel"
        Me.rdoCANPanel.Size = New System.Drawing.Size(122, 17)
        Me.rdoCANPanel.TabIndex = 0
        Me.rdoCANPanel.Text = "CAN Interface Panel"
        Me.rdoCANPanel.UseVisualStyleBackColor = True
        '
        'chkAmpTrimPanels
        '
        Me.chkAmpTrimPanels.AutoSize = True
        Me.chkAmpTrimPanels.Checked = True
        Me.chkAmpTrimPanels.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAmpTrimPanels.Location = New System.Drawing.Point(25, 225)
        Me.chkAmpTrimPanels.Name = "chkAmpTrimPanels"
        Me.chkAmpTrimPanels.Size = New System.Drawing.Size(148, 17)
        Me.chkAmpTrimPanels.TabIndex = 7
        Me.chkAmpTrimPanels.Text = "Amplifier Gain Trim Panels"
        Me.chkAmpTrimPanels.UseVisualStyleBackColor = True
        '
        'chkAmpDelayPanels
        '
        Me.chkAmpDelayPanels.AutoSize = True
        Me.chkAmpDelayPanels.Checked = True
        Me.chkAmpDelayPanels.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAmpDelayPanels.Location = New System.Drawing.Point(25, 210)
        Me.chkAmpDelayPanels.Name = "chkAmpDelayPanels"
        Me.chkAmpDelayPanels.Size = New System.Drawing.Size(165, 17)
        Me.chkAmpDelayPanels.TabIndex = 8
        Me.chkAmpDelayPanels.Text = "Amplifier Master Delay Panels"
        Me.chkAmpDelayPanels.UseVisualStyleBackColor = True
        '
        'chkAmpEQPanels
        '
        Me.chkAmpEQPanels.AutoSize = True
        Me.chkAmpEQPanels.Checked = True
        Me.chkAmpEQPanels.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAmpEQPanels.Location = New System.Drawing.Point(25, 195)
        Me.chkAmpEQPanels.Name = "chkAmpEQPanels"
        Me.chkAmpEQPanels.Size = New System.Drawing.Size(153, 17)
        Me.chkAmpEQPanels.TabIndex = 18
        Me.chkAmpEQPanels.Text = "Amplifier Master EQ Panels"
        Me.chkAmpEQPanels.UseVisualStyleBackColor = True
        '
        'chkIncludeLevelMute
        '
        Me.chkIncludeLevelMute.AutoSize = True
        Me.chkIncludeLevelMute.Checked = True
        Me.chkIncludeLevelMute.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkIncludeLevelMute.Location = New System.Drawing.Point(10, 40)
        Me.chkIncludeLevelMute.Name = "chkIncludeLevelMute"
        Me.chkIncludeLevelMute.Size = New System.Drawing.Size(189, 17)
        Me.chkIncludeLevelMute.TabIndex = 17
        Me.chkIncludeLevelMute.Text = "Include Level/Mute Control Layers"
        Me.chkIncludeLevelMute.UseVisualStyleBackColor = True
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(10, 415)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.Size = New System.Drawing.Size(220, 90)
        Me.TextBox1.TabIndex = 16
        Me.TextBox1.Text = resources.GetString("TextBox1.Text")
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(10, 375)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(124, 13)
        Me.Label17.TabIndex = 14
        Me.Label17.Text = "Target screen resolution:"
        '
        'cboScreenResolution
        '
        Me.cboScreenResolution.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboScreenResolution.FormattingEnabled = True
        Me.cboScreenResolution.Items.AddRange(New Object() {"Use current display settings", "800 x 600", "1024 x 768", "1280 x 1024", "1400 x 1050"})
        Me.cboScreenResolution.Location = New System.Drawing.Point(10, 390)
        Me.cboScreenResolution.Name = "cboScreenResolution"
        Me.cboScreenResolution.Size = New System.Drawing.Size(220, 21)
        Me.cboScreenResolution.TabIndex = 13
        '
        'chkEnableMouse
        '
        Me.chkEnableMouse.AutoSize = True
        Me.chkEnableMouse.Checked = True
        Me.chkEnableMouse.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEnableMouse.Enabled = False
        Me.chkEnableMouse.Location = New System.Drawing.Point(25, 330)
        Me.chkEnableMouse.Name = "chkEnableMouse"
        Me.chkEnableMouse.Size = New System.Drawing.Size(130, 17)
        Me.chkEnableMouse.TabIndex = 12
        Me.chkEnableMouse.Text = "Enable Mouse Pointer"
        Me.chkEnableMouse.UseVisualStyleBackColor = True
        '
        'chkFullScreenMode
        '
        Me.chkFullScreenMode.AutoSize = True
        Me.chkFullScreenMode.Location = New System.Drawing.Point(10, 315)
        Me.chkFullScreenMode.Name = "chkFullScreenMode"
        Me.chkFullScreenMode.Size = New System.Drawing.Size(183, 17)
        Me.chkFullScreenMode.TabIndex = 11
        Me.chkFullScreenMode.Text = "Start IRIS-Net in full screen mode"
        Me.chkFullScreenMode.UseVisualStyleBackColor = True
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.rdoDetailedSupervisionPanel)
        Me.Panel3.Controls.Add(Me.rdoBasicSupervisionPanel)
        Me.Panel3.Location = New System.Drawing.Point(25, 255)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(195, 45)
        Me.Panel3.TabIndex = 10
        '
        'rdoDetailedSupervisionPanel
        '
        Me.rdoDetailedSupervisionPanel.AutoSize = True
        Me.rdoDetailedSupervisionPanel.Location = New System.Drawing.Point(5, 20)
        Me.rdoDetailedSupervisionPanel.Name = "rdoDetailedSupervisionPanel"
        Me.rdoDetailedSupervisionPanel.Size = New System.Drawing.Size(152, 17)
        Me.rdoDetailedSupervisionPanel.TabIndex = 1
        Me.rdoDetailedSupervisionPanel.Text = "Detailed Supervision Panel"
        Me.rdoDetailedSupervisionPanel.UseVisualStyleBackColor = True
        '
        'rdoBasicSupervisionPanel
        '
        Me.rdoBasicSupervisionPanel.AutoSize = True
        Me.rdoBasicSupervisionPanel.Checked = True
        Me.rdoBasicSupervisionPanel.Location = New System.Drawing.Point(5, 5)
        Me.rdoBasicSupervisionPanel.Name = "rdoBasicSupervisionPanel"
        Me.rdoBasicSupervisionPanel.Size = New System.Drawing.Size(139, 17)
        Me.rdoBasicSupervisionPanel.TabIndex = 0
        Me.rdoBasicSupervisionPanel.TabStop = True
        Me.rdoBasicSupervisionPanel.Text = "Basic Supervision Panel"
        Me.rdoBasicSupervisionPanel.UseVisualStyleBackColor = True
        '
        'chkAmpLevelPanels
        '
        Me.chkAmpLevelPanels.AutoSize = True
        Me.chkAmpLevelPanels.Checked = True
        Me.chkAmpLevelPanels.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAmpLevelPanels.Location = New System.Drawing.Point(25, 180)
        Me.chkAmpLevelPanels.Name = "chkAmpLevelPanels"
        Me.chkAmpLevelPanels.Size = New System.Drawing.Size(164, 17)
        Me.chkAmpLevelPanels.TabIndex = 6
        Me.chkAmpLevelPanels.Text = "Amplifier Master Level Panels"
        Me.chkAmpLevelPanels.UseVisualStyleBackColor = True
        '
        'chkSupervisionPanel
        '
        Me.chkSupervisionPanel.AutoSize = True
        Me.chkSupervisionPanel.Checked = True
        Me.chkSupervisionPanel.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSupervisionPanel.Location = New System.Drawing.Point(25, 165)
        Me.chkSupervisionPanel.Name = "chkSupervisionPanel"
        Me.chkSupervisionPanel.Size = New System.Drawing.Size(111, 17)
        Me.chkSupervisionPanel.TabIndex = 5
        Me.chkSupervisionPanel.Text = "Supervision Panel"
        Me.chkSupervisionPanel.UseVisualStyleBackColor = True
        '
        'chkMemoryPanel
        '
        Me.chkMemoryPanel.AutoSize = True
        Me.chkMemoryPanel.Checked = True
        Me.chkMemoryPanel.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkMemoryPanel.Location = New System.Drawing.Point(25, 150)
        Me.chkMemoryPanel.Name = "chkMemoryPanel"
        Me.chkMemoryPanel.Size = New System.Drawing.Size(93, 17)
        Me.chkMemoryPanel.TabIndex = 4
        Me.chkMemoryPanel.Text = "Memory Panel"
        Me.chkMemoryPanel.UseVisualStyleBackColor = True
        '
        'chkIncludeControlLayers
        '
        Me.chkIncludeControlLayers.AutoSize = True
        Me.chkIncludeControlLayers.Checked = True
        Me.chkIncludeControlLayers.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkIncludeControlLayers.Location = New System.Drawing.Point(10, 80)
        Me.chkIncludeControlLayers.Name = "chkIncludeControlLayers"
        Me.chkIncludeControlLayers.Size = New System.Drawing.Size(131, 17)
        Me.chkIncludeControlLayers.TabIndex = 2
        Me.chkIncludeControlLayers.Text = "Include Control Layers"
        Me.chkIncludeControlLayers.UseVisualStyleBackColor = True
        '
        'chkIncludeSystemBlocks
        '
        Me.chkIncludeSystemBlocks.AutoSize = True
        Me.chkIncludeSystemBlocks.Checked = True
        Me.chkIncludeSystemBlocks.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkIncludeSystemBlocks.Location = New System.Drawing.Point(10, 60)
        Me.chkIncludeSystemBlocks.Name = "chkIncludeSystemBlocks"
        Me.chkIncludeSystemBlocks.Size = New System.Drawing.Size(133, 17)
        Me.chkIncludeSystemBlocks.TabIndex = 1
        Me.chkIncludeSystemBlocks.Text = "Include System Blocks"
        Me.chkIncludeSystemBlocks.UseVisualStyleBackColor = True
        '
        'chkIncludeGroups
        '
        Me.chkIncludeGroups.AutoSize = True
        Me.chkIncludeGroups.Checked = True
        Me.chkIncludeGroups.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkIncludeGroups.Location = New System.Drawing.Point(10, 20)
        Me.chkIncludeGroups.Name = "chkIncludeGroups"
        Me.chkIncludeGroups.Size = New System.Drawing.Size(98, 17)
        Me.chkIncludeGroups.TabIndex = 0
        Me.chkIncludeGroups.Text = "Include Groups"
        Me.chkIncludeGroups.UseVisualStyleBackColor = True
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.AllowUserToOrderColumns = True
        Me.DataGridView1.AllowUserToResizeRows = False
        DataGridViewCellStyle9.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.DataGridView1.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle9
        Me.DataGridView1.BackgroundColor = System.Drawing.SystemColors.Window
        Me.DataGridView1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.DataGridView1.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle10.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle10.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle10.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle10.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle10.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle10.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridView1.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle10
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.DataGridView1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column12, Me.Column1, Me.Column2, Me.Column3, Me.Column4, Me.Column7, Me.Column6, Me.Column8, Me.Column5, Me.Column10, Me.Column9, Me.Column11, Me.Column17})
        DataGridViewCellStyle18.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle18.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle18.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle18.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle18.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle18.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle18.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridView1.DefaultCellStyle = DataGridViewCellStyle18
        Me.DataGridView1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridView1.GridColor = System.Drawing.SystemColors.Control
        Me.DataGridView1.Location = New System.Drawing.Point(0, 0)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.ReadOnly = True
        DataGridViewCellStyle19.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle19.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle19.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle19.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle19.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle19.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle19.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView1.RowHeadersDefaultCellStyle = DataGridViewCellStyle19
        Me.DataGridView1.RowHeadersVisible = False
        Me.DataGridView1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridView1.Size = New System.Drawing.Size(749, 659)
        Me.DataGridView1.StandardTab = True
        Me.DataGridView1.TabIndex = 0
        '
        'Column12
        '
        Me.Column12.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.Column12.HeaderText = "#"
        Me.Column12.Name = "Column12"
        Me.Column12.ReadOnly = True
        Me.Column12.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column12.Width = 20
        '
        'Column1
        '
        Me.Column1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        DataGridViewCellStyle11.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle11.BackColor = System.Drawing.Color.White
        Me.Column1.DefaultCellStyle = DataGridViewCellStyle11
        Me.Column1.FillWeight = 31.87299!
        Me.Column1.HeaderText = "Address"
        Me.Column1.MinimumWidth = 30
        Me.Column1.Name = "Column1"
        Me.Column1.ReadOnly = True
        Me.Column1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column1.Width = 45
        '
        'Column2
        '
        Me.Column2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.Column2.FillWeight = 61.6991!
        Me.Column2.HeaderText = "Type"
        Me.Column2.MinimumWidth = 30
        Me.Column2.Name = "Column2"
        Me.Column2.ReadOnly = True
        Me.Column2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Column3
        '
        Me.Column3.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.Column3.FillWeight = 61.6991!
        Me.Column3.HeaderText = "Amplifier Name"
        Me.Column3.MinimumWidth = 30
        Me.Column3.Name = "Column3"
        Me.Column3.ReadOnly = True
        Me.Column3.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Column4
        '
        Me.Column4.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.Column4.FillWeight = 61.6991!
        Me.Column4.HeaderText = "Input A Name"
        Me.Column4.MinimumWidth = 30
        Me.Column4.Name = "Column4"
        Me.Column4.ReadOnly = True
        Me.Column4.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Column7
        '
        Me.Column7.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        DataGridViewCellStyle12.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Column7.DefaultCellStyle = DataGridViewCellStyle12
        Me.Column7.FillWeight = 61.6991!
        Me.Column7.HeaderText = "Route A"
        Me.Column7.MinimumWidth = 30
        Me.Column7.Name = "Column7"
        Me.Column7.ReadOnly = True
        Me.Column7.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column7.Width = 60
        '
        'Column6
        '
        Me.Column6.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.Column6.FillWeight = 61.6991!
        Me.Column6.HeaderText = "ChA. Name"
        Me.Column6.MinimumWidth = 30
        Me.Column6.Name = "Column6"
        Me.Column6.ReadOnly = True
        Me.Column6.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Column8
        '
        Me.Column8.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.Column8.FillWeight = 61.6991!
        Me.Column8.HeaderText = "ChA. Speaker Settings"
        Me.Column8.MinimumWidth = 30
        Me.Column8.Name = "Column8"
        Me.Column8.ReadOnly = True
        Me.Column8.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column8.Width = 150
        '
        'Column5
        '
        Me.Column5.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.Column5.FillWeight = 61.6991!
        Me.Column5.HeaderText = "Input B Name"
        Me.Column5.MinimumWidth = 30
        Me.Column5.Name = "Column5"
        Me.Column5.ReadOnly = True
        Me.Column5.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Column10
        '
        Me.Column10.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        DataGridViewCellStyle13.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Column10.DefaultCellStyle = DataGridViewCellStyle13
        Me.Column10.FillWeight = 50.0!
        Me.Column10.HeaderText = "Route B"
        Me.Column10.MinimumWidth = 30
        Me.Column10.Name = "Column10"
        Me.Column10.ReadOnly = True
        Me.Column10.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column10.Width = 60
        '
        'Column9
        '
        Me.Column9.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.Column9.FillWeight = 61.6991!
        Me.Column9.HeaderText = "ChB. Name"
        Me.Column9.MinimumWidth = 30
        Me.Column9.Name = "Column9"
        Me.Column9.ReadOnly = True
        Me.Column9.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Column11
        '
        Me.Column11.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.Column11.FillWeight = 61.6991!
        Me.Column11.HeaderText = "ChB. Speaker Settings"
        Me.Column11.MinimumWidth = 30
        Me.Column11.Name = "Column11"
        Me.Column11.ReadOnly = True
        Me.Column11.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column11.Width = 150
        '
        'Column17
        '
        Me.Column17.HeaderText = "Interface"
        Me.Column17.Name = "Column17"
        Me.Column17.ReadOnly = True
        Me.Column17.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Dock = System.Windows.Forms.DockStyle.None
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.EditToolStripMenuItem, Me.ConfigurationToolStripMenuItem, Me.ToolsToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(1016, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NewToolStripMenuItem, Me.OpenToolStripMenuItem, Me.MergeProjectToolStripMenuItem, Me.toolStripSeparator, Me.SaveToolStripMenuItem, Me.SaveAsToolStripMenuItem, Me.toolStripSeparator1, Me.PrintToolStripMenuItem, Me.PrintPreviewToolStripMenuItem, Me.toolStripSeparator2, Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(35, 20)
        Me.FileToolStripMenuItem.Text = "&File"
        '
        'NewToolStripMenuItem
        '
        Me.NewToolStripMenuItem.Image = CType(resources.GetObject("NewToolStripMenuItem.Image"), System.Drawing.Image)
        Me.NewToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.NewToolStripMenuItem.Name = "NewToolStripMenuItem"
        Me.NewToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.N), System.Windows.Forms.Keys)
        Me.NewToolStripMenuItem.Size = New System.Drawing.Size(193, 22)
        Me.NewToolStripMenuItem.Text = "&New"
        '
        'OpenToolStripMenuItem
        '
        Me.OpenToolStripMenuItem.Image = CType(resources.GetObject("OpenToolStripMenuItem.Image"), System.Drawing.Image)
        Me.OpenToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.OpenToolStripMenuItem.Name = "OpenToolStripMenuItem"
        Me.OpenToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
        Me.OpenToolStripMenuItem.Size = New System.Drawing.Size(193, 22)
        Me.OpenToolStripMenuItem.Text = "&Open..."
        '
        'MergeProjectToolStripMenuItem
        '
        Me.MergeProjectToolStripMenuItem.Name = "MergeProjectToolStripMenuItem"
        Me.MergeProjectToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.M), System.Windows.Forms.Keys)
        Me.MergeProjectToolStripMenuItem.Size = New System.Drawing.Size(193, 22)
        Me.MergeProjectToolStripMenuItem.Text = "&Merge Project..."
        '
        'toolStripSeparator
        '
        Me.toolStripSeparator.Name = "toolStripSeparator"
        Me.toolStripSeparator.Size = New System.Drawing.Size(190, 6)
        '
        'SaveToolStripMenuItem
        '
        Me.SaveToolStripMenuItem.Image = CType(resources.GetObject("SaveToolStripMenuItem.Image"), System.Drawing.Image)
        Me.SaveToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SaveToolStripMenuItem.Name = "SaveToolStripMenuItem"
        Me.SaveToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.S), System.Windows.Forms.Keys)
        Me.SaveToolStripMenuItem.Size = New System.Drawing.Size(193, 22)
        Me.SaveToolStripMenuItem.Text = "&Save"
        '
        'SaveAsToolStripMenuItem
        '
        Me.SaveAsToolStripMenuItem.Name = "SaveAsToolStripMenuItem"
        Me.SaveAsToolStripMenuItem.Size = New System.Drawing.Size(193, 22)
        Me.SaveAsToolStripMenuItem.Text = "Save &As..."
        '
        'toolStripSeparator1
        '
        Me.toolStripSeparator1.Name = "toolStripSeparator1"
        Me.toolStripSeparator1.Size = New System.Drawing.Size(190, 6)
        '
        'PrintToolStripMenuItem
        '
        Me.PrintToolStripMenuItem.Enabled = False
        Me.PrintToolStripMenuItem.Image = CType(resources.GetObject("PrintToolStripMenuItem.Image"), System.Drawing.Image)
        Me.PrintToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PrintToolStripMenuItem.Name = "PrintToolStripMenuItem"
        Me.PrintToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.P), System.Windows.Forms.Keys)
        Me.PrintToolStripMenuItem.Size = New System.Drawing.Size(193, 22)
        Me.PrintToolStripMenuItem.Text = "&Print"
        '
        'PrintPreviewToolStripMenuItem
        '
        Me.PrintPreviewToolStripMenuItem.Enabled = False
        Me.PrintPreviewToolStripMenuItem.Image = CType(resources.GetObject("PrintPreviewToolStripMenuItem.Image"), System.Drawing.Image)
        Me.PrintPreviewToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PrintPreviewToolStripMenuItem.Name = "PrintPreviewToolStripMenuItem"
        Me.PrintPreviewToolStripMenuItem.Size = New System.Drawing.Size(193, 22)
        Me.PrintPreviewToolStripMenuItem.Text = "Print Pre&view"
        '
        'toolStripSeparator2
        '
        Me.toolStripSeparator2.Name = "toolStripSeparator2"
        Me.toolStripSeparator2.Size = New System.Drawing.Size(190, 6)
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(193, 22)
        Me.ExitToolStripMenuItem.Text = "E&xit"
        '
        'EditToolStripMenuItem
        '
        Me.EditToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.UndoToolStripMenuItem, Me.RedoToolStripMenuItem, Me.toolStripSeparator3, Me.CutToolStripMenuItem, Me.CopyToolStripMenuItem, Me.PasteToolStripMenuItem, Me.toolStripSeparator4, Me.SelectAllToolStripMenuItem, Me.InvertSelectionToolStripMenuItem, Me.ClearSelectionToolStripMenuItem1})
        Me.EditToolStripMenuItem.Name = "EditToolStripMenuItem"
        Me.EditToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.EditToolStripMenuItem.Text = "&Edit"
        '
        'UndoToolStripMenuItem
        '
        Me.UndoToolStripMenuItem.Enabled = False
        Me.UndoToolStripMenuItem.Image = CType(resources.GetObject("UndoToolStripMenuItem.Image"), System.Drawing.Image)
        Me.UndoToolStripMenuItem.Name = "UndoToolStripMenuItem"
        Me.UndoToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Z), System.Windows.Forms.Keys)
        Me.UndoToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.UndoToolStripMenuItem.Text = "&Undo"
        '
        'RedoToolStripMenuItem
        '
        Me.RedoToolStripMenuItem.Enabled = False
        Me.RedoToolStripMenuItem.Image = CType(resources.GetObject("RedoToolStripMenuItem.Image"), System.Drawing.Image)
        Me.RedoToolStripMenuItem.Name = "RedoToolStripMenuItem"
        Me.RedoToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Y), System.Windows.Forms.Keys)
        Me.RedoToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.RedoToolStripMenuItem.Text = "&Redo"
        '
        'toolStripSeparator3
        '
        Me.toolStripSeparator3.Name = "toolStripSeparator3"
        Me.toolStripSeparator3.Size = New System.Drawing.Size(153, 6)
        '
        'CutToolStripMenuItem
        '
        Me.CutToolStripMenuItem.Enabled = False
        Me.CutToolStripMenuItem.Image = CType(resources.GetObject("CutToolStripMenuItem.Image"), System.Drawing.Image)
        Me.CutToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CutToolStripMenuItem.Name = "CutToolStripMenuItem"
        Me.CutToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.X), System.Windows.Forms.Keys)
        Me.CutToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.CutToolStripMenuItem.Text = "Cu&t"
        '
        'CopyToolStripMenuItem
        '
        Me.CopyToolStripMenuItem.Enabled = False
        Me.CopyToolStripMenuItem.Image = CType(resources.GetObject("CopyToolStripMenuItem.Image"), System.Drawing.Image)
        Me.CopyToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CopyToolStripMenuItem.Name = "CopyToolStripMenuItem"
        Me.CopyToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.C), System.Windows.Forms.Keys)
        Me.CopyToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.CopyToolStripMenuItem.Text = "&Copy"
        '
        'PasteToolStripMenuItem
        '
        Me.PasteToolStripMenuItem.Enabled = False
        Me.PasteToolStripMenuItem.Image = CType(resources.GetObject("PasteToolStripMenuItem.Image"), System.Drawing.Image)
        Me.PasteToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PasteToolStripMenuItem.Name = "PasteToolStripMenuItem"
        Me.PasteToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.V), System.Windows.Forms.Keys)
        Me.PasteToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.PasteToolStripMenuItem.Text = "&Paste"
        '
        'toolStripSeparator4
        '
        Me.toolStripSeparator4.Name = "toolStripSeparator4"
        Me.toolStripSeparator4.Size = New System.Drawing.Size(153, 6)
        '
        'SelectAllToolStripMenuItem
        '
        Me.SelectAllToolStripMenuItem.Enabled = False
        Me.SelectAllToolStripMenuItem.Image = CType(resources.GetObject("SelectAllToolStripMenuItem.Image"), System.Drawing.Image)
        Me.SelectAllToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SelectAllToolStripMenuItem.Name = "SelectAllToolStripMenuItem"
        Me.SelectAllToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.A), System.Windows.Forms.Keys)
        Me.SelectAllToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.SelectAllToolStripMenuItem.Text = "Select &All"
        '
        'InvertSelectionToolStripMenuItem
        '
        Me.InvertSelectionToolStripMenuItem.Enabled = False
        Me.InvertSelectionToolStripMenuItem.Image = CType(resources.GetObject("InvertSelectionToolStripMenuItem.Image"), System.Drawing.Image)
        Me.InvertSelectionToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.InvertSelectionToolStripMenuItem.Name = "InvertSelectionToolStripMenuItem"
        Me.InvertSelectionToolStripMenuItem.Size = New System.Drawing.Size(156, 22)
        Me.InvertSelectionToolStripMenuItem.Text = "&Invert Selection"
        '
        'ClearSelectionToolStripMenuItem1
        '
        Me.ClearSelectionToolStripMenuItem1.Enabled = False
        Me.ClearSelectionToolStripMenuItem1.Image = CType(resources.GetObject("ClearSelectionToolStripMenuItem1.Image"), System.Drawing.Image)
        Me.ClearSelectionToolStripMenuItem1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ClearSelectionToolStripMenuItem1.Name = "ClearSelectionToolStripMenuItem1"
        Me.ClearSelectionToolStripMenuItem1.Size = New System.Drawing.Size(156, 22)
        Me.ClearSelectionToolStripMenuItem1.Text = "C&lear Selection"
        '
        'ConfigurationToolStripMenuItem
        '
        Me.ConfigurationToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AddAmplifiersToolStripMenuItem, Me.InsertAmplifiersToolStripMenuItem1, Me.DuplicateAmplifiersToolStripMenuItem, Me.DeleteAmplifiersToolStripMenuItem, Me.ResequenceAddressesToolStripMenuItem1, Me.ToolStripSeparator11, Me.SystemBlockToolStripMenuItem1, Me.GroupToolStripMenuItem1, Me.ToolStripSeparator12, Me.GenerateProjectToolStripMenuItem})
        Me.ConfigurationToolStripMenuItem.Name = "ConfigurationToolStripMenuItem"
        Me.ConfigurationToolStripMenuItem.Size = New System.Drawing.Size(84, 20)
        Me.ConfigurationToolStripMenuItem.Text = "&Configuration"
        '
        'AddAmplifiersToolStripMenuItem
        '
        Me.AddAmplifiersToolStripMenuItem.Image = CType(resources.GetObject("AddAmplifiersToolStripMenuItem.Image"), System.Drawing.Image)
        Me.AddAmplifiersToolStripMenuItem.Name = "AddAmplifiersToolStripMenuItem"
        Me.AddAmplifiersToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.Insert
        Me.AddAmplifiersToolStripMenuItem.Size = New System.Drawing.Size(216, 22)
        Me.AddAmplifiersToolStripMenuItem.Text = "&Add Amplifiers..."
        '
        'InsertAmplifiersToolStripMenuItem1
        '
        Me.InsertAmplifiersToolStripMenuItem1.Enabled = False
        Me.InsertAmplifiersToolStripMenuItem1.Image = CType(resources.GetObject("InsertAmplifiersToolStripMenuItem1.Image"), System.Drawing.Image)
        Me.InsertAmplifiersToolStripMenuItem1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.InsertAmplifiersToolStripMenuItem1.Name = "InsertAmplifiersToolStripMenuItem1"
        Me.InsertAmplifiersToolStripMenuItem1.Size = New System.Drawing.Size(216, 22)
        Me.InsertAmplifiersToolStripMenuItem1.Text = "&Insert Amplifiers..."
        '
        'DuplicateAmplifiersToolStripMenuItem
        '
        Me.DuplicateAmplifiersToolStripMenuItem.Enabled = False
        Me.DuplicateAmplifiersToolStripMenuItem.Image = CType(resources.GetObject("DuplicateAmplifiersToolStripMenuItem.Image"), System.Drawing.Image)
        Me.DuplicateAmplifiersToolStripMenuItem.Name = "DuplicateAmplifiersToolStripMenuItem"
        Me.DuplicateAmplifiersToolStripMenuItem.Size = New System.Drawing.Size(216, 22)
        Me.DuplicateAmplifiersToolStripMenuItem.Text = "Duplicate Amplifiers"
        '
        'DeleteAmplifiersToolStripMenuItem
        '
        Me.DeleteAmplifiersToolStripMenuItem.Enabled = False
        Me.DeleteAmplifiersToolStripMenuItem.Image = CType(resources.GetObject("DeleteAmplifiersToolStripMenuItem.Image"), System.Drawing.Image)
        Me.DeleteAmplifiersToolStripMenuItem.Name = "DeleteAmplifiersToolStripMenuItem"
        Me.DeleteAmplifiersToolStripMenuItem.Size = New System.Drawing.Size(216, 22)
        Me.DeleteAmplifiersToolStripMenuItem.Text = "&Delete Amplifiers"
        '
        'ResequenceAddressesToolStripMenuItem1
        '
        Me.ResequenceAddressesToolStripMenuItem1.Enabled = False
        Me.ResequenceAddressesToolStripMenuItem1.Image = CType(resources.GetObject("ResequenceAddressesToolStripMenuItem1.Image"), System.Drawing.Image)
        Me.ResequenceAddressesToolStripMenuItem1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ResequenceAddressesToolStripMenuItem1.Name = "ResequenceAddressesToolStripMenuItem1"
        Me.ResequenceAddressesToolStripMenuItem1.Size = New System.Drawing.Size(216, 22)
        Me.ResequenceAddressesToolStripMenuItem1.Text = "&Resequence Addresses"
        '
        'ToolStripSeparator11
        '
        Me.ToolStripSeparator11.Name = "ToolStripSeparator11"
        Me.ToolStripSeparator11.Size = New System.Drawing.Size(213, 6)
        '
        'SystemBlockToolStripMenuItem1
        '
        Me.SystemBlockToolStripMenuItem1.Enabled = False
        Me.SystemBlockToolStripMenuItem1.Image = CType(resources.GetObject("SystemBlockToolStripMenuItem1.Image"), System.Drawing.Image)
        Me.SystemBlockToolStripMenuItem1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SystemBlockToolStripMenuItem1.Name = "SystemBlockToolStripMenuItem1"
        Me.SystemBlockToolStripMenuItem1.Size = New System.Drawing.Size(216, 22)
        Me.SystemBlockToolStripMenuItem1.Text = "Create &System Block Group..."
        '
        'GroupToolStripMenuItem1
        '
        Me.GroupToolStripMenuItem1.Enabled = False
        Me.GroupToolStripMenuItem1.Image = CType(resources.GetObject("GroupToolStripMenuItem1.Image"), System.Drawing.Image)
        Me.GroupToolStripMenuItem1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.GroupToolStripMenuItem1.Name = "GroupToolStripMenuItem1"
        Me.GroupToolStripMenuItem1.Size = New System.Drawing.Size(216, 22)
        Me.GroupToolStripMenuItem1.Text = "Create &Group..."
        '
        'ToolStripSeparator12
        '
        Me.ToolStripSeparator12.Name = "ToolStripSeparator12"
        Me.ToolStripSeparator12.Size = New System.Drawing.Size(213, 6)
        '
        'GenerateProjectToolStripMenuItem
        '
        Me.GenerateProjectToolStripMenuItem.Enabled = False
        Me.GenerateProjectToolStripMenuItem.Image = CType(resources.GetObject("GenerateProjectToolStripMenuItem.Image"), System.Drawing.Image)
        Me.GenerateProjectToolStripMenuItem.Name = "GenerateProjectToolStripMenuItem"
        Me.GenerateProjectToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.G), System.Windows.Forms.Keys)
        Me.GenerateProjectToolStripMenuItem.Size = New System.Drawing.Size(216, 22)
        Me.GenerateProjectToolStripMenuItem.Text = "Generate &Project..."
        '
        'ToolsToolStripMenuItem
        '
        Me.ToolsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OptionsToolStripMenuItem})
        Me.ToolsToolStripMenuItem.Name = "ToolsToolStripMenuItem"
        Me.ToolsToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.ToolsToolStripMenuItem.Text = "&Tools"
        '
        'OptionsToolStripMenuItem
        '
        Me.OptionsToolStripMenuItem.Name = "OptionsToolStripMenuItem"
        Me.OptionsToolStripMenuItem.Size = New System.Drawing.Size(123, 22)
        Me.OptionsToolStripMenuItem.Text = "&Options..."
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ContentsToolStripMenuItem, Me.UserGuideToolStripMenuItem, Me.toolStripSeparator5, Me.AboutToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(40, 20)
        Me.HelpToolStripMenuItem.Text = "&Help"
        '
        'ContentsToolStripMenuItem
        '
        Me.ContentsToolStripMenuItem.Enabled = False
        Me.ContentsToolStripMenuItem.Name = "ContentsToolStripMenuItem"
        Me.ContentsToolStripMenuItem.Size = New System.Drawing.Size(138, 22)
        Me.ContentsToolStripMenuItem.Text = "&Contents"
        '
        'UserGuideToolStripMenuItem
        '
        Me.UserGuideToolStripMenuItem.Name = "UserGuideToolStripMenuItem"
        Me.UserGuideToolStripMenuItem.Size = New System.Drawing.Size(138, 22)
        Me.UserGuideToolStripMenuItem.Text = "&User Guide..."
        '
        'toolStripSeparator5
        '
        Me.toolStripSeparator5.Name = "toolStripSeparator5"
        Me.toolStripSeparator5.Size = New System.Drawing.Size(135, 6)
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(138, 22)
        Me.AboutToolStripMenuItem.Text = "&About..."
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NewToolStripButton, Me.OpenToolStripButton, Me.SaveToolStripButton, Me.PrintToolStripButton, Me.toolStripSeparator6, Me.CutToolStripButton, Me.CopyToolStripButton, Me.PasteToolStripButton, Me.toolStripSeparator7, Me.UndoToolStripButton, Me.RedoToolStripButton, Me.ToolStripSeparator17, Me.AboutToolStripButton})
        Me.ToolStrip1.Location = New System.Drawing.Point(3, 24)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(260, 25)
        Me.ToolStrip1.TabIndex = 1
        '
        'NewToolStripButton
        '
        Me.NewToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.NewToolStripButton.Image = CType(resources.GetObject("NewToolStripButton.Image"), System.Drawing.Image)
        Me.NewToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.NewToolStripButton.Name = "NewToolStripButton"
        Me.NewToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.NewToolStripButton.Text = "&New"
        '
        'OpenToolStripButton
        '
        Me.OpenToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.OpenToolStripButton.Image = CType(resources.GetObject("OpenToolStripButton.Image"), System.Drawing.Image)
        Me.OpenToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.OpenToolStripButton.Name = "OpenToolStripButton"
        Me.OpenToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.OpenToolStripButton.Text = "&Open"
        '
        'SaveToolStripButton
        '
        Me.SaveToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.SaveToolStripButton.Image = CType(resources.GetObject("SaveToolStripButton.Image"), System.Drawing.Image)
        Me.SaveToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SaveToolStripButton.Name = "SaveToolStripButton"
        Me.SaveToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.SaveToolStripButton.Text = "&Save"
        '
        'PrintToolStripButton
        '
        Me.PrintToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.PrintToolStripButton.Enabled = False
        Me.PrintToolStripButton.Image = CType(resources.GetObject("PrintToolStripButton.Image"), System.Drawing.Image)
        Me.PrintToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PrintToolStripButton.Name = "PrintToolStripButton"
        Me.PrintToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.PrintToolStripButton.Text = "&Print"
        '
        'toolStripSeparator6
        '
        Me.toolStripSeparator6.Name = "toolStripSeparator6"
        Me.toolStripSeparator6.Size = New System.Drawing.Size(6, 25)
        '
        'CutToolStripButton
        '
        Me.CutToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.CutToolStripButton.Enabled = False
        Me.CutToolStripButton.Image = CType(resources.GetObject("CutToolStripButton.Image"), System.Drawing.Image)
        Me.CutToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CutToolStripButton.Name = "CutToolStripButton"
        Me.CutToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.CutToolStripButton.Text = "C&ut"
        '
        'CopyToolStripButton
        '
        Me.CopyToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.CopyToolStripButton.Enabled = False
        Me.CopyToolStripButton.Image = CType(resources.GetObject("CopyToolStripButton.Image"), System.Drawing.Image)
        Me.CopyToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CopyToolStripButton.Name = "CopyToolStripButton"
        Me.CopyToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.CopyToolStripButton.Text = "&Copy"
        '
        'PasteToolStripButton
        '
        Me.PasteToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.PasteToolStripButton.Enabled = False
        Me.PasteToolStripButton.Image = CType(resources.GetObject("PasteToolStripButton.Image"), System.Drawing.Image)
        Me.PasteToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PasteToolStripButton.Name = "PasteToolStripButton"
        Me.PasteToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.PasteToolStripButton.Text = "&Paste"
        '
        'toolStripSeparator7
        '
        Me.toolStripSeparator7.Name = "toolStripSeparator7"
        Me.toolStripSeparator7.Size = New System.Drawing.Size(6, 25)
        '
        'UndoToolStripButton
        '
        Me.UndoToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.UndoToolStripButton.Enabled = False
        Me.UndoToolStripButton.Image = CType(resources.GetObject("UndoToolStripButton.Image"), System.Drawing.Image)
        Me.UndoToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.UndoToolStripButton.Name = "UndoToolStripButton"
        Me.UndoToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.UndoToolStripButton.Text = "Undo"
        '
        'RedoToolStripButton
        '
        Me.RedoToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.RedoToolStripButton.Enabled = False
        Me.RedoToolStripButton.Image = CType(resources.GetObject("RedoToolStripButton.Image"), System.Drawing.Image)
        Me.RedoToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.RedoToolStripButton.Name = "RedoToolStripButton"
        Me.RedoToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.RedoToolStripButton.Text = "Redo"
        '
        'ToolStripSeparator17
        '
        Me.ToolStripSeparator17.Name = "ToolStripSeparator17"
        Me.ToolStripSeparator17.Size = New System.Drawing.Size(6, 25)
        '
        'AboutToolStripButton
        '
        Me.AboutToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.AboutToolStripButton.Image = CType(resources.GetObject("AboutToolStripButton.Image"), System.Drawing.Image)
        Me.AboutToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AboutToolStripButton.Name = "AboutToolStripButton"
        Me.AboutToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.AboutToolStripButton.Text = "About"
        '
        'ToolStrip2
        '
        Me.ToolStrip2.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AddAmplifiersToolStripButton, Me.InsertAmplifiersToolStripButton, Me.DuplicateAmplifiersToolStripButton, Me.DeleteAmplifiersToolStripButton, Me.ResequenceAddressesToolStripButton, Me.ToolStripSeparator13, Me.SelectAllToolStripButton, Me.InvertSelectionToolStripButton, Me.ClearSelectionToolStripButton, Me.ToolStripSeparator19, Me.SystemBlockToolStripButton, Me.GroupToolStripButton, Me.DeleteGroupToolStripButton, Me.RenameGroupToolStripButton, Me.ToolStripSeparator21, Me.AddDeviceToolStripButton, Me.DeleteDeviceToolStripButton, Me.ToolStripSeparator20, Me.GenerateProjectToolStripButton})
        Me.ToolStrip2.Location = New System.Drawing.Point(264, 24)
        Me.ToolStrip2.Name = "ToolStrip2"
        Me.ToolStrip2.Size = New System.Drawing.Size(381, 25)
        Me.ToolStrip2.TabIndex = 0
        '
        'AddAmplifiersToolStripButton
        '
        Me.AddAmplifiersToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.AddAmplifiersToolStripButton.Image = CType(resources.GetObject("AddAmplifiersToolStripButton.Image"), System.Drawing.Image)
        Me.AddAmplifiersToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AddAmplifiersToolStripButton.Name = "AddAmplifiersToolStripButton"
        Me.AddAmplifiersToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.AddAmplifiersToolStripButton.Text = "Add Amplifiers"
        '
        'InsertAmplifiersToolStripButton
        '
        Me.InsertAmplifiersToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.InsertAmplifiersToolStripButton.Enabled = False
        Me.InsertAmplifiersToolStripButton.Image = CType(resources.GetObject("InsertAmplifiersToolStripButton.Image"), System.Drawing.Image)
        Me.InsertAmplifiersToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.InsertAmplifiersToolStripButton.Name = "InsertAmplifiersToolStripButton"
        Me.InsertAmplifiersToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.InsertAmplifiersToolStripButton.Text = "Insert Amplifiers"
        '
        'DuplicateAmplifiersToolStripButton
        '
        Me.DuplicateAmplifiersToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.DuplicateAmplifiersToolStripButton.Enabled = False
        Me.DuplicateAmplifiersToolStripButton.Image = CType(resources.GetObject("DuplicateAmplifiersToolStripButton.Image"), System.Drawing.Image)
        Me.DuplicateAmplifiersToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.DuplicateAmplifiersToolStripButton.Name = "DuplicateAmplifiersToolStripButton"
        Me.DuplicateAmplifiersToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.DuplicateAmplifiersToolStripButton.Text = "Duplicate Amplifiers"
        '
        'DeleteAmplifiersToolStripButton
        '
        Me.DeleteAmplifiersToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.DeleteAmplifiersToolStripButton.Enabled = False
        Me.DeleteAmplifiersToolStripButton.Image = CType(resources.GetObject("DeleteAmplifiersToolStripButton.Image"), System.Drawing.Image)
        Me.DeleteAmplifiersToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.DeleteAmplifiersToolStripButton.Name = "DeleteAmplifiersToolStripButton"
        Me.DeleteAmplifiersToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.DeleteAmplifiersToolStripButton.Text = "Delete Amplifiers"
        '
        'ResequenceAddressesToolStripButton
        '
        Me.ResequenceAddressesToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ResequenceAddressesToolStripButton.Enabled = False
        Me.ResequenceAddressesToolStripButton.Image = CType(resources.GetObject("ResequenceAddressesToolStripButton.Image"), System.Drawing.Image)
        Me.ResequenceAddressesToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ResequenceAddressesToolStripButton.Name = "ResequenceAddressesToolStripButton"
        Me.ResequenceAddressesToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.ResequenceAddressesToolStripButton.Text = "Resequence Addresses"
        '
        'ToolStripSeparator13
        '
        Me.ToolStripSeparator13.Name = "ToolStripSeparator13"
        Me.ToolStripSeparator13.Size = New System.Drawing.Size(6, 25)
        '
        'SelectAllToolStripButton
        '
        Me.SelectAllToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.SelectAllToolStripButton.Enabled = False
        Me.SelectAllToolStripButton.Image = CType(resources.GetObject("SelectAllToolStripButton.Image"), System.Drawing.Image)
        Me.SelectAllToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SelectAllToolStripButton.Name = "SelectAllToolStripButton"
        Me.SelectAllToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.SelectAllToolStripButton.Text = "Select All"
        '
        'InvertSelectionToolStripButton
        '
        Me.InvertSelectionToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.InvertSelectionToolStripButton.Enabled = False
        Me.InvertSelectionToolStripButton.Image = CType(resources.GetObject("InvertSelectionToolStripButton.Image"), System.Drawing.Image)
        Me.InvertSelectionToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.InvertSelectionToolStripButton.Name = "InvertSelectionToolStripButton"
        Me.InvertSelectionToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.InvertSelectionToolStripButton.Text = "Invert Selection"
        '
        'ClearSelectionToolStripButton
        '
        Me.ClearSelectionToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ClearSelectionToolStripButton.Enabled = False
        Me.ClearSelectionToolStripButton.Image = CType(resources.GetObject("ClearSelectionToolStripButton.Image"), System.Drawing.Image)
        Me.ClearSelectionToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ClearSelectionToolStripButton.Name = "ClearSelectionToolStripButton"
        Me.ClearSelectionToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.ClearSelectionToolStripButton.Text = "Clear Selection"
        '
        'ToolStripSeparator19
        '
        Me.ToolStripSeparator19.Name = "ToolStripSeparator19"
        Me.ToolStripSeparator19.Size = New System.Drawing.Size(6, 25)
        '
        'SystemBlockToolStripButton
        '
        Me.SystemBlockToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.SystemBlockToolStripButton.Enabled = False
        Me.SystemBlockToolStripButton.Image = CType(resources.GetObject("SystemBlockToolStripButton.Image"), System.Drawing.Image)
        Me.SystemBlockToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SystemBlockToolStripButton.Name = "SystemBlockToolStripButton"
        Me.SystemBlockToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.SystemBlockToolStripButton.Text = "Create System Block Group"
        '
        'GroupToolStripButton
        '
        Me.GroupToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.GroupToolStripButton.Enabled = False
        Me.GroupToolStripButton.Image = CType(resources.GetObject("GroupToolStripButton.Image"), System.Drawing.Image)
        Me.GroupToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.GroupToolStripButton.Name = "GroupToolStripButton"
        Me.GroupToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.GroupToolStripButton.Text = "Create Group"
        '
        'DeleteGroupToolStripButton
        '
        Me.DeleteGroupToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.DeleteGroupToolStripButton.Enabled = False
        Me.DeleteGroupToolStripButton.Image = CType(resources.GetObject("DeleteGroupToolStripButton.Image"), System.Drawing.Image)
        Me.DeleteGroupToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.DeleteGroupToolStripButton.Name = "DeleteGroupToolStripButton"
        Me.DeleteGroupToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.DeleteGroupToolStripButton.Text = "Delete Group"
        '
        'RenameGroupToolStripButton
        '
        Me.RenameGroupToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.RenameGroupToolStripButton.Enabled = False
        Me.RenameGroupToolStripButton.Image = CType(resources.GetObject("RenameGroupToolStripButton.Image"), System.Drawing.Image)
        Me.RenameGroupToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.RenameGroupToolStripButton.Name = "RenameGroupToolStripButton"
        Me.RenameGroupToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.RenameGroupToolStripButton.Text = "Rename Group"
        '
        'ToolStripSeparator21
        '
        Me.ToolStripSeparator21.Name = "ToolStripSeparator21"
        Me.ToolStripSeparator21.Size = New System.Drawing.Size(6, 25)
        '
        'AddDeviceToolStripButton
        '
        Me.AddDeviceToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.AddDeviceToolStripButton.Enabled = False
        Me.AddDeviceToolStripButton.Image = CType(resources.GetObject("AddDeviceToolStripButton.Image"), System.Drawing.Image)
        Me.AddDeviceToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AddDeviceToolStripButton.Name = "AddDeviceToolStripButton"
        Me.AddDeviceToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.AddDeviceToolStripButton.Text = "Add Selected Devices to Group"
        '
        'DeleteDeviceToolStripButton
        '
        Me.DeleteDeviceToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.DeleteDeviceToolStripButton.Enabled = False
        Me.DeleteDeviceToolStripButton.Image = CType(resources.GetObject("DeleteDeviceToolStripButton.Image"), System.Drawing.Image)
        Me.DeleteDeviceToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.DeleteDeviceToolStripButton.Name = "DeleteDeviceToolStripButton"
        Me.DeleteDeviceToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.DeleteDeviceToolStripButton.Text = "Remove Selected Devices from Group"
        '
        'ToolStripSeparator20
        '
        Me.ToolStripSeparator20.Name = "ToolStripSeparator20"
        Me.ToolStripSeparator20.Size = New System.Drawing.Size(6, 25)
        '
        'GenerateProjectToolStripButton
        '
        Me.GenerateProjectToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.GenerateProjectToolStripButton.Image = CType(resources.GetObject("GenerateProjectToolStripButton.Image"), System.Drawing.Image)
        Me.GenerateProjectToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.GenerateProjectToolStripButton.Name = "GenerateProjectToolStripButton"
        Me.GenerateProjectToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.GenerateProjectToolStripButton.Text = "Generate Project"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1, Me.ToolStripProgressBar1})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 712)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(1016, 22)
        Me.StatusStrip1.TabIndex = 0
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.AutoSize = False
        Me.ToolStripStatusLabel1.Margin = New System.Windows.Forms.Padding(5, 3, 5, 2)
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(300, 17)
        Me.ToolStripStatusLabel1.Text = "Ready"
        Me.ToolStripStatusLabel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ToolStripProgressBar1
        '
        Me.ToolStripProgressBar1.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ToolStripProgressBar1.Name = "ToolStripProgressBar1"
        Me.ToolStripProgressBar1.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.ToolStripProgressBar1.Size = New System.Drawing.Size(180, 16)
        Me.ToolStripProgressBar1.Visible = False
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CutToolStripMenuItem1, Me.CopyToolStripMenuItem1, Me.PasteToolStripMenuItem1, Me.ToolStripSeparator18, Me.SelectAllToolStripMenuItem1, Me.InvertSelectionToolStripMenuItem1, Me.ClearSelectionToolStripMenuItem, Me.ToolStripSeparator8, Me.AddToolStripMenuItem, Me.InsertAmplifiersToolStripMenuItem, Me.DuplicateAmplifiersToolStripMenuItem1, Me.DeleteAmplifiersToolStripMenuItem1, Me.ResequenceAddressesToolStripMenuItem, Me.ToolStripSeparator9, Me.SystemBlockToolStripMenuItem, Me.GroupToolStripMenuItem, Me.ToolStripSeparator10, Me.GenerateProjectToolStripMenuItem1})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(196, 336)
        '
        'CutToolStripMenuItem1
        '
        Me.CutToolStripMenuItem1.Enabled = False
        Me.CutToolStripMenuItem1.Image = CType(resources.GetObject("CutToolStripMenuItem1.Image"), System.Drawing.Image)
        Me.CutToolStripMenuItem1.Name = "CutToolStripMenuItem1"
        Me.CutToolStripMenuItem1.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.X), System.Windows.Forms.Keys)
        Me.CutToolStripMenuItem1.Size = New System.Drawing.Size(195, 22)
        Me.CutToolStripMenuItem1.Text = "Cut"
        '
        'CopyToolStripMenuItem1
        '
        Me.CopyToolStripMenuItem1.Enabled = False
        Me.CopyToolStripMenuItem1.Image = CType(resources.GetObject("CopyToolStripMenuItem1.Image"), System.Drawing.Image)
        Me.CopyToolStripMenuItem1.Name = "CopyToolStripMenuItem1"
        Me.CopyToolStripMenuItem1.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.C), System.Windows.Forms.Keys)
        Me.CopyToolStripMenuItem1.Size = New System.Drawing.Size(195, 22)
        Me.CopyToolStripMenuItem1.Text = "Copy"
        '
        'PasteToolStripMenuItem1
        '
        Me.PasteToolStripMenuItem1.Enabled = False
        Me.PasteToolStripMenuItem1.Image = CType(resources.GetObject("PasteToolStripMenuItem1.Image"), System.Drawing.Image)
        Me.PasteToolStripMenuItem1.Name = "PasteToolStripMenuItem1"
        Me.PasteToolStripMenuItem1.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.V), System.Windows.Forms.Keys)
        Me.PasteToolStripMenuItem1.Size = New System.Drawing.Size(195, 22)
        Me.PasteToolStripMenuItem1.Text = "Paste"
        '
        'ToolStripSeparator18
        '
        Me.ToolStripSeparator18.Name = "ToolStripSeparator18"
        Me.ToolStripSeparator18.Size = New System.Drawing.Size(192, 6)
        '
        'SelectAllToolStripMenuItem1
        '
        Me.SelectAllToolStripMenuItem1.Enabled = False
        Me.SelectAllToolStripMenuItem1.Image = CType(resources.GetObject("SelectAllToolStripMenuItem1.Image"), System.Drawing.Image)
        Me.SelectAllToolStripMenuItem1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SelectAllToolStripMenuItem1.Name = "SelectAllToolStripMenuItem1"
        Me.SelectAllToolStripMenuItem1.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.A), System.Windows.Forms.Keys)
        Me.SelectAllToolStripMenuItem1.Size = New System.Drawing.Size(195, 22)
        Me.SelectAllToolStripMenuItem1.Text = "Select All"
        '
        'InvertSelectionToolStripMenuItem1
        '
        Me.InvertSelectionToolStripMenuItem1.Enabled = False
        Me.InvertSelectionToolStripMenuItem1.Image = CType(resources.GetObject("InvertSelectionToolStripMenuItem1.Image"), System.Drawing.Image)
        Me.InvertSelectionToolStripMenuItem1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.InvertSelectionToolStripMenuItem1.Name = "InvertSelectionToolStripMenuItem1"
        Me.InvertSelectionToolStripMenuItem1.Size = New System.Drawing.Size(195, 22)
        Me.InvertSelectionToolStripMenuItem1.Text = "Invert Selection"
        '
        'ClearSelectionToolStripMenuItem
        '
        Me.ClearSelectionToolStripMenuItem.Enabled = False
        Me.ClearSelectionToolStripMenuItem.Image = CType(resources.GetObject("ClearSelectionToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ClearSelectionToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ClearSelectionToolStripMenuItem.Name = "ClearSelectionToolStripMenuItem"
        Me.ClearSelectionToolStripMenuItem.Size = New System.Drawing.Size(195, 22)
        Me.ClearSelectionToolStripMenuItem.Text = "Clear Selection"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(192, 6)
        '
        'AddToolStripMenuItem
        '
        Me.AddToolStripMenuItem.Image = My.Resources.Resources.add_16
        Me.AddToolStripMenuItem.Name = "AddToolStripMenuItem"
        Me.AddToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.Insert
        Me.AddToolStripMenuItem.Size = New System.Drawing.Size(195, 22)
        Me.AddToolStripMenuItem.Text = "Add Amplifiers..."
        '
        'InsertAmplifiersToolStripMenuItem
        '
        Me.InsertAmplifiersToolStripMenuItem.Enabled = False
        Me.InsertAmplifiersToolStripMenuItem.Image = CType(resources.GetObject("InsertAmplifiersToolStripMenuItem.Image"), System.Drawing.Image)
        Me.InsertAmplifiersToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.InsertAmplifiersToolStripMenuItem.Name = "InsertAmplifiersToolStripMenuItem"
        Me.InsertAmplifiersToolStripMenuItem.Size = New System.Drawing.Size(195, 22)
        Me.InsertAmplifiersToolStripMenuItem.Text = "Insert Amplifiers..."
        '
        'DuplicateAmplifiersToolStripMenuItem1
        '
        Me.DuplicateAmplifiersToolStripMenuItem1.Enabled = False
        Me.DuplicateAmplifiersToolStripMenuItem1.Image = CType(resources.GetObject("DuplicateAmplifiersToolStripMenuItem1.Image"), System.Drawing.Image)
        Me.DuplicateAmplifiersToolStripMenuItem1.Name = "DuplicateAmplifiersToolStripMenuItem1"
        Me.DuplicateAmplifiersToolStripMenuItem1.Size = New System.Drawing.Size(195, 22)
        Me.DuplicateAmplifiersToolStripMenuItem1.Text = "Duplicate Amplifiers"
        '
        'DeleteAmplifiersToolStripMenuItem1
        '
        Me.DeleteAmplifiersToolStripMenuItem1.Enabled = False
        Me.DeleteAmplifiersToolStripMenuItem1.Image = My.Resources.Resources.delete_16
        Me.DeleteAmplifiersToolStripMenuItem1.Name = "DeleteAmplifiersToolStripMenuItem1"
        Me.DeleteAmplifiersToolStripMenuItem1.ShortcutKeys = System.Windows.Forms.Keys.Delete
        Me.DeleteAmplifiersToolStripMenuItem1.Size = New System.Drawing.Size(195, 22)
        Me.DeleteAmplifiersToolStripMenuItem1.Text = "Delete Amplifiers"
        '
        'ResequenceAddressesToolStripMenuItem
        '
        Me.ResequenceAddressesToolStripMenuItem.Enabled = False
        Me.ResequenceAddressesToolStripMenuItem.Image = CType(resources.GetObject("ResequenceAddressesToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ResequenceAddressesToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ResequenceAddressesToolStripMenuItem.Name = "ResequenceAddressesToolStripMenuItem"
        Me.ResequenceAddressesToolStripMenuItem.Size = New System.Drawing.Size(195, 22)
        Me.ResequenceAddressesToolStripMenuItem.Text = "Resequence Addresses"
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.ToolStripSeparator9.Size = New System.Drawing.Size(192, 6)
        '
        'SystemBlockToolStripMenuItem
        '
        Me.SystemBlockToolStripMenuItem.Enabled = False
        Me.SystemBlockToolStripMenuItem.Image = CType(resources.GetObject("SystemBlockToolStripMenuItem.Image"), System.Drawing.Image)
        Me.SystemBlockToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SystemBlockToolStripMenuItem.Name = "SystemBlockToolStripMenuItem"
        Me.SystemBlockToolStripMenuItem.Size = New System.Drawing.Size(195, 22)
        Me.SystemBlockToolStripMenuItem.Text = "Create System Block..."
        '
        'GroupToolStripMenuItem
        '
        Me.GroupToolStripMenuItem.Enabled = False
        Me.GroupToolStripMenuItem.Image = CType(resources.GetObject("GroupToolStripMenuItem.Image"), System.Drawing.Image)
        Me.GroupToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.GroupToolStripMenuItem.Name = "GroupToolStripMenuItem"
        Me.GroupToolStripMenuItem.Size = New System.Drawing.Size(195, 22)
        Me.GroupToolStripMenuItem.Text = "Create Group..."
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        Me.ToolStripSeparator10.Size = New System.Drawing.Size(192, 6)
        '
        'GenerateProjectToolStripMenuItem1
        '
        Me.GenerateProjectToolStripMenuItem1.Enabled = False
        Me.GenerateProjectToolStripMenuItem1.Image = My.Resources.Resources.applications_16
        Me.GenerateProjectToolStripMenuItem1.Name = "GenerateProjectToolStripMenuItem1"
        Me.GenerateProjectToolStripMenuItem1.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.G), System.Windows.Forms.Keys)
        Me.GenerateProjectToolStripMenuItem1.Size = New System.Drawing.Size(195, 22)
        Me.GenerateProjectToolStripMenuItem1.Text = "Generate Project"
        '
        'ContextMenuStrip2
        '
        Me.ContextMenuStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SystemBlockToolStripMenuItem2, Me.GroupToolStripMenuItem2, Me.RenameGroupToolStripMenuItem, Me.DeleteGroupToolStripMenuItem, Me.ToolStripSeparator15, Me.AddDeviceToolStripMenuItem1, Me.DeleteDeviceToolStripMenuItem1, Me.ToolStripSeparator16, Me.ToggleSelectedChAOutputsToolStripMenuItem1, Me.ToggleSelectedChBOutputsToolStripMenuItem1})
        Me.ContextMenuStrip2.Name = "ContextMenuStrip2"
        Me.ContextMenuStrip2.Size = New System.Drawing.Size(255, 192)
        '
        'SystemBlockToolStripMenuItem2
        '
        Me.SystemBlockToolStripMenuItem2.Enabled = False
        Me.SystemBlockToolStripMenuItem2.Image = CType(resources.GetObject("SystemBlockToolStripMenuItem2.Image"), System.Drawing.Image)
        Me.SystemBlockToolStripMenuItem2.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SystemBlockToolStripMenuItem2.Name = "SystemBlockToolStripMenuItem2"
        Me.SystemBlockToolStripMenuItem2.Size = New System.Drawing.Size(254, 22)
        Me.SystemBlockToolStripMenuItem2.Text = "Create System Block Group..."
        '
        'GroupToolStripMenuItem2
        '
        Me.GroupToolStripMenuItem2.Enabled = False
        Me.GroupToolStripMenuItem2.Image = CType(resources.GetObject("GroupToolStripMenuItem2.Image"), System.Drawing.Image)
        Me.GroupToolStripMenuItem2.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.GroupToolStripMenuItem2.Name = "GroupToolStripMenuItem2"
        Me.GroupToolStripMenuItem2.Size = New System.Drawing.Size(254, 22)
        Me.GroupToolStripMenuItem2.Text = "Create Group..."
        '
        'RenameGroupToolStripMenuItem
        '
        Me.RenameGroupToolStripMenuItem.Enabled = False
        Me.RenameGroupToolStripMenuItem.Image = CType(resources.GetObject("RenameGroupToolStripMenuItem.Image"), System.Drawing.Image)
        Me.RenameGroupToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.RenameGroupToolStripMenuItem.Name = "RenameGroupToolStripMenuItem"
        Me.RenameGroupToolStripMenuItem.Size = New System.Drawing.Size(254, 22)
        Me.RenameGroupToolStripMenuItem.Text = "Rename Group"
        '
        'DeleteGroupToolStripMenuItem
        '
        Me.DeleteGroupToolStripMenuItem.Enabled = False
        Me.DeleteGroupToolStripMenuItem.Image = CType(resources.GetObject("DeleteGroupToolStripMenuItem.Image"), System.Drawing.Image)
        Me.DeleteGroupToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.DeleteGroupToolStripMenuItem.Name = "DeleteGroupToolStripMenuItem"
        Me.DeleteGroupToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.Delete
        Me.DeleteGroupToolStripMenuItem.Size = New System.Drawing.Size(254, 22)
        Me.DeleteGroupToolStripMenuItem.Text = "Delete Group"
        '
        'ToolStripSeparator15
        '
        Me.ToolStripSeparator15.Name = "ToolStripSeparator15"
        Me.ToolStripSeparator15.Size = New System.Drawing.Size(251, 6)
        '
        'AddDeviceToolStripMenuItem1
        '
        Me.AddDeviceToolStripMenuItem1.Enabled = False
        Me.AddDeviceToolStripMenuItem1.Image = CType(resources.GetObject("AddDeviceToolStripMenuItem1.Image"), System.Drawing.Image)
        Me.AddDeviceToolStripMenuItem1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AddDeviceToolStripMenuItem1.Name = "AddDeviceToolStripMenuItem1"
        Me.AddDeviceToolStripMenuItem1.Size = New System.Drawing.Size(254, 22)
        Me.AddDeviceToolStripMenuItem1.Text = "Add Selected Devices to Group"
        '
        'DeleteDeviceToolStripMenuItem1
        '
        Me.DeleteDeviceToolStripMenuItem1.Enabled = False
        Me.DeleteDeviceToolStripMenuItem1.Image = CType(resources.GetObject("DeleteDeviceToolStripMenuItem1.Image"), System.Drawing.Image)
        Me.DeleteDeviceToolStripMenuItem1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.DeleteDeviceToolStripMenuItem1.Name = "DeleteDeviceToolStripMenuItem1"
        Me.DeleteDeviceToolStripMenuItem1.Size = New System.Drawing.Size(254, 22)
        Me.DeleteDeviceToolStripMenuItem1.Text = "Remove Selected Devices from Group"
        '
        'ToolStripSeparator16
        '
        Me.ToolStripSeparator16.Name = "ToolStripSeparator16"
        Me.ToolStripSeparator16.Size = New System.Drawing.Size(251, 6)
        '
        'ToggleSelectedChAOutputsToolStripMenuItem1
        '
        Me.ToggleSelectedChAOutputsToolStripMenuItem1.Enabled = False
        Me.ToggleSelectedChAOutputsToolStripMenuItem1.Name = "ToggleSelectedChAOutputsToolStripMenuItem1"
        Me.ToggleSelectedChAOutputsToolStripMenuItem1.Size = New System.Drawing.Size(254, 22)
        Me.ToggleSelectedChAOutputsToolStripMenuItem1.Text = "Toggle Selected ChA. Outputs"
        '
        'ToggleSelectedChBOutputsToolStripMenuItem1
        '
        Me.ToggleSelectedChBOutputsToolStripMenuItem1.Enabled = False
        Me.ToggleSelectedChBOutputsToolStripMenuItem1.Name = "ToggleSelectedChBOutputsToolStripMenuItem1"
        Me.ToggleSelectedChBOutputsToolStripMenuItem1.Size = New System.Drawing.Size(254, 22)
        Me.ToggleSelectedChBOutputsToolStripMenuItem1.Text = "Toggle Selected ChB. Outputs"
        '
        'ContextMenuStrip3
        '
        Me.ContextMenuStrip3.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AddDeviceToolStripMenuItem, Me.DeleteDeviceToolStripMenuItem, Me.ToolStripSeparator14, Me.ToggleSelectedChAOutputsToolStripMenuItem, Me.ToggleSelectedChBOutputsToolStripMenuItem})
        Me.ContextMenuStrip3.Name = "ContextMenuStrip3"
        Me.ContextMenuStrip3.Size = New System.Drawing.Size(255, 98)
        '
        'AddDeviceToolStripMenuItem
        '
        Me.AddDeviceToolStripMenuItem.Enabled = False
        Me.AddDeviceToolStripMenuItem.Image = CType(resources.GetObject("AddDeviceToolStripMenuItem.Image"), System.Drawing.Image)
        Me.AddDeviceToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AddDeviceToolStripMenuItem.Name = "AddDeviceToolStripMenuItem"
        Me.AddDeviceToolStripMenuItem.Size = New System.Drawing.Size(254, 22)
        Me.AddDeviceToolStripMenuItem.Text = "Add Selected Devices to Group"
        '
        'DeleteDeviceToolStripMenuItem
        '
        Me.DeleteDeviceToolStripMenuItem.Enabled = False
        Me.DeleteDeviceToolStripMenuItem.Image = CType(resources.GetObject("DeleteDeviceToolStripMenuItem.Image"), System.Drawing.Image)
        Me.DeleteDeviceToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.DeleteDeviceToolStripMenuItem.Name = "DeleteDeviceToolStripMenuItem"
        Me.DeleteDeviceToolStripMenuItem.Size = New System.Drawing.Size(254, 22)
        Me.DeleteDeviceToolStripMenuItem.Text = "Remove Selected Devices from Group"
        '
        'ToolStripSeparator14
        '
        Me.ToolStripSeparator14.Name = "ToolStripSeparator14"
        Me.ToolStripSeparator14.Size = New System.Drawing.Size(251, 6)
        '
        'ToggleSelectedChAOutputsToolStripMenuItem
        '
        Me.ToggleSelectedChAOutputsToolStripMenuItem.Enabled = False
        Me.ToggleSelectedChAOutputsToolStripMenuItem.Name = "ToggleSelectedChAOutputsToolStripMenuItem"
        Me.ToggleSelectedChAOutputsToolStripMenuItem.Size = New System.Drawing.Size(254, 22)
        Me.ToggleSelectedChAOutputsToolStripMenuItem.Text = "Toggle Selected ChA Outputs"
        '
        'ToggleSelectedChBOutputsToolStripMenuItem
        '
        Me.ToggleSelectedChBOutputsToolStripMenuItem.Enabled = False
        Me.ToggleSelectedChBOutputsToolStripMenuItem.Name = "ToggleSelectedChBOutputsToolStripMenuItem"
        Me.ToggleSelectedChBOutputsToolStripMenuItem.Size = New System.Drawing.Size(254, 22)
        Me.ToggleSelectedChBOutputsToolStripMenuItem.Text = "Toggle Selected ChB Outputs"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(1016, 734)
        Me.Controls.Add(Me.ToolStripContainer1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.DoubleBuffered = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MinimumSize = New System.Drawing.Size(800, 600)
        Me.Name = "Form1"
        Me.Text = "Untitled - IRIS-Net Project Generator"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ToolStripContainer1.ContentPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.PerformLayout()
        Me.ToolStripContainer1.ResumeLayout(False)
        Me.ToolStripContainer1.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox7.ResumeLayout(False)
        Me.GroupBox7.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.TabPage4.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.GroupBox9.ResumeLayout(False)
        CType(Me.DataGridView2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage3.ResumeLayout(False)
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ToolStrip2.ResumeLayout(False)
        Me.ToolStrip2.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ContextMenuStrip2.ResumeLayout(False)
        Me.ContextMenuStrip3.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#End Region

End Class
