<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class dlgOptions
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel
        Me.OK_Button = New System.Windows.Forms.Button
        Me.Cancel_Button = New System.Windows.Forms.Button
        Me.btnProjectPath = New System.Windows.Forms.Button
        Me.txtProjectPath = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtSpeakerSettingsPath = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.btnSpeakerSettingsPath = New System.Windows.Forms.Button
        Me.spnSnapshots = New System.Windows.Forms.NumericUpDown
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.cboAmpID = New System.Windows.Forms.ComboBox
        Me.cboInterface = New System.Windows.Forms.ComboBox
        Me.cboBaudRate = New System.Windows.Forms.ComboBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.btnTemplatePath = New System.Windows.Forms.Button
        Me.txtTemplatePath = New System.Windows.Forms.TextBox
        Me.btnProgamPath = New System.Windows.Forms.Button
        Me.txtProgramPath = New System.Windows.Forms.TextBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.chkBuildOptions = New System.Windows.Forms.CheckBox
        Me.spnMruCount = New System.Windows.Forms.NumericUpDown
        Me.Label9 = New System.Windows.Forms.Label
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.spnSnapshots, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        CType(Me.spnMruCount, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(401, 431)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 4
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(3, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 4
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(76, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 5
        Me.Cancel_Button.Text = "Cancel"
        '
        'btnProjectPath
        '
        Me.btnProjectPath.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnProjectPath.Location = New System.Drawing.Point(470, 122)
        Me.btnProjectPath.Name = "btnProjectPath"
        Me.btnProjectPath.Size = New System.Drawing.Size(65, 25)
        Me.btnProjectPath.TabIndex = 6
        Me.btnProjectPath.Text = "Browse..."
        Me.btnProjectPath.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnProjectPath.UseVisualStyleBackColor = True
        '
        'txtProjectPath
        '
        Me.txtProjectPath.BackColor = System.Drawing.SystemColors.Window
        Me.txtProjectPath.Location = New System.Drawing.Point(10, 125)
        Me.txtProjectPath.Name = "txtProjectPath"
        Me.txtProjectPath.Size = New System.Drawing.Size(450, 20)
        Me.txtProjectPath.TabIndex = 5
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 110)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(160, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "IRIS-Net projects folder location:"
        '
        'txtSpeakerSettingsPath
        '
        Me.txtSpeakerSettingsPath.BackColor = System.Drawing.SystemColors.Window
        Me.txtSpeakerSettingsPath.Location = New System.Drawing.Point(10, 170)
        Me.txtSpeakerSettingsPath.Name = "txtSpeakerSettingsPath"
        Me.txtSpeakerSettingsPath.Size = New System.Drawing.Size(450, 20)
        Me.txtSpeakerSettingsPath.TabIndex = 7
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(10, 155)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(200, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "IRIS-Net speaker settings folder location:"
        '
        'btnSpeakerSettingsPath
        '
        Me.btnSpeakerSettingsPath.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSpeakerSettingsPath.Location = New System.Drawing.Point(470, 167)
        Me.btnSpeakerSettingsPath.Name = "btnSpeakerSettingsPath"
        Me.btnSpeakerSettingsPath.Size = New System.Drawing.Size(65, 25)
        Me.btnSpeakerSettingsPath.TabIndex = 8
        Me.btnSpeakerSettingsPath.Text = "Browse..."
        Me.btnSpeakerSettingsPath.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSpeakerSettingsPath.UseVisualStyleBackColor = True
        '
        'spnSnapshots
        '
        Me.spnSnapshots.BackColor = System.Drawing.SystemColors.Window
        Me.spnSnapshots.Location = New System.Drawing.Point(165, 15)
        Me.spnSnapshots.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.spnSnapshots.Name = "spnSnapshots"
        Me.spnSnapshots.Size = New System.Drawing.Size(95, 20)
        Me.spnSnapshots.TabIndex = 1
        Me.spnSnapshots.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.spnSnapshots.Value = New Decimal(New Integer() {20, 0, 0, 0})
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(10, 20)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(147, 13)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Number of Undo/Redo steps:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(10, 25)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(76, 13)
        Me.Label4.TabIndex = 34
        Me.Label4.Text = "Amplifier Type:"
        '
        'cboAmpID
        '
        Me.cboAmpID.BackColor = System.Drawing.SystemColors.Window
        Me.cboAmpID.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAmpID.FormattingEnabled = True
        Me.cboAmpID.Items.AddRange(New Object() {"P900RL", "P1200RL", "P3000RL", "P900RT", "P1200RT", "Electro Voice TG-5", "Electro Voice TG-7", "Dynacord H 2500", "Dynacord H 5000"})
        Me.cboAmpID.Location = New System.Drawing.Point(100, 20)
        Me.cboAmpID.MaxDropDownItems = 12
        Me.cboAmpID.Name = "cboAmpID"
        Me.cboAmpID.Size = New System.Drawing.Size(160, 21)
        Me.cboAmpID.TabIndex = 1
        '
        'cboInterface
        '
        Me.cboInterface.BackColor = System.Drawing.SystemColors.Window
        Me.cboInterface.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboInterface.FormattingEnabled = True
        Me.cboInterface.Location = New System.Drawing.Point(100, 45)
        Me.cboInterface.Name = "cboInterface"
        Me.cboInterface.Size = New System.Drawing.Size(160, 21)
        Me.cboInterface.TabIndex = 2
        '
        'cboBaudRate
        '
        Me.cboBaudRate.BackColor = System.Drawing.SystemColors.Window
        Me.cboBaudRate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboBaudRate.FormattingEnabled = True
        Me.cboBaudRate.Location = New System.Drawing.Point(100, 70)
        Me.cboBaudRate.Name = "cboBaudRate"
        Me.cboBaudRate.Size = New System.Drawing.Size(160, 21)
        Me.cboBaudRate.TabIndex = 3
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(10, 75)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(61, 13)
        Me.Label5.TabIndex = 35
        Me.Label5.Text = "Baud Rate:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(10, 50)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(52, 13)
        Me.Label6.TabIndex = 38
        Me.Label6.Text = "Interface:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnTemplatePath)
        Me.GroupBox1.Controls.Add(Me.txtTemplatePath)
        Me.GroupBox1.Controls.Add(Me.btnProgamPath)
        Me.GroupBox1.Controls.Add(Me.txtProgramPath)
        Me.GroupBox1.Controls.Add(Me.txtProjectPath)
        Me.GroupBox1.Controls.Add(Me.btnProjectPath)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.txtSpeakerSettingsPath)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.btnSpeakerSettingsPath)
        Me.GroupBox1.Location = New System.Drawing.Point(5, 10)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(545, 200)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Folder Locations"
        '
        'btnTemplatePath
        '
        Me.btnTemplatePath.Location = New System.Drawing.Point(470, 38)
        Me.btnTemplatePath.Name = "btnTemplatePath"
        Me.btnTemplatePath.Size = New System.Drawing.Size(65, 25)
        Me.btnTemplatePath.TabIndex = 2
        Me.btnTemplatePath.Text = "Browse..."
        Me.btnTemplatePath.UseVisualStyleBackColor = True
        '
        'txtTemplatePath
        '
        Me.txtTemplatePath.Location = New System.Drawing.Point(10, 40)
        Me.txtTemplatePath.Name = "txtTemplatePath"
        Me.txtTemplatePath.Size = New System.Drawing.Size(450, 20)
        Me.txtTemplatePath.TabIndex = 1
        '
        'btnProgamPath
        '
        Me.btnProgamPath.Location = New System.Drawing.Point(470, 78)
        Me.btnProgamPath.Name = "btnProgamPath"
        Me.btnProgamPath.Size = New System.Drawing.Size(65, 25)
        Me.btnProgamPath.TabIndex = 4
        Me.btnProgamPath.Text = "Browse..."
        Me.btnProgamPath.UseVisualStyleBackColor = True
        '
        'txtProgramPath
        '
        Me.txtProgramPath.BackColor = System.Drawing.SystemColors.Window
        Me.txtProgramPath.Location = New System.Drawing.Point(10, 80)
        Me.txtProgramPath.Name = "txtProgramPath"
        Me.txtProgramPath.Size = New System.Drawing.Size(450, 20)
        Me.txtProgramPath.TabIndex = 3
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(10, 25)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(208, 13)
        Me.Label8.TabIndex = 3
        Me.Label8.Text = "Project generator templates folder location:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(10, 65)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(161, 13)
        Me.Label7.TabIndex = 3
        Me.Label7.Text = "IRIS-Net program folder location:"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cboInterface)
        Me.GroupBox2.Controls.Add(Me.cboAmpID)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.cboBaudRate)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Location = New System.Drawing.Point(5, 220)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(545, 100)
        Me.GroupBox2.TabIndex = 2
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Default Project Settings"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.chkBuildOptions)
        Me.GroupBox3.Controls.Add(Me.spnMruCount)
        Me.GroupBox3.Controls.Add(Me.Label9)
        Me.GroupBox3.Controls.Add(Me.Label3)
        Me.GroupBox3.Controls.Add(Me.spnSnapshots)
        Me.GroupBox3.Location = New System.Drawing.Point(5, 330)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(545, 90)
        Me.GroupBox3.TabIndex = 3
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Environment"
        '
        'chkBuildOptions
        '
        Me.chkBuildOptions.AutoSize = True
        Me.chkBuildOptions.Checked = True
        Me.chkBuildOptions.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkBuildOptions.Location = New System.Drawing.Point(13, 65)
        Me.chkBuildOptions.Name = "chkBuildOptions"
        Me.chkBuildOptions.Size = New System.Drawing.Size(284, 17)
        Me.chkBuildOptions.TabIndex = 3
        Me.chkBuildOptions.Text = "Remember my project 'Build Options' between sessions"
        Me.chkBuildOptions.UseVisualStyleBackColor = True
        '
        'spnMruCount
        '
        Me.spnMruCount.BackColor = System.Drawing.SystemColors.Window
        Me.spnMruCount.Location = New System.Drawing.Point(165, 40)
        Me.spnMruCount.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.spnMruCount.Name = "spnMruCount"
        Me.spnMruCount.Size = New System.Drawing.Size(95, 20)
        Me.spnMruCount.TabIndex = 2
        Me.spnMruCount.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.spnMruCount.Value = New Decimal(New Integer() {4, 0, 0, 0})
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(10, 40)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(143, 13)
        Me.Label9.TabIndex = 9
        Me.Label9.Text = "Recently used file list entries:"
        '
        'dlgOptions
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(559, 472)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "dlgOptions"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Options"
        Me.TableLayoutPanel1.ResumeLayout(False)
        CType(Me.spnSnapshots, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        CType(Me.spnMruCount, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents btnProjectPath As System.Windows.Forms.Button
    Friend WithEvents txtProjectPath As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtSpeakerSettingsPath As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnSpeakerSettingsPath As System.Windows.Forms.Button
    Friend WithEvents spnSnapshots As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cboAmpID As System.Windows.Forms.ComboBox
    Friend WithEvents cboInterface As System.Windows.Forms.ComboBox
    Friend WithEvents cboBaudRate As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents txtProgramPath As System.Windows.Forms.TextBox
    Friend WithEvents btnProgamPath As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtTemplatePath As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents btnTemplatePath As System.Windows.Forms.Button
    Friend WithEvents spnMruCount As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents chkBuildOptions As System.Windows.Forms.CheckBox

End Class
