<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class dlgAddAmplifiers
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
      Me.GroupBox1 = New System.Windows.Forms.GroupBox
      Me.udAddress = New System.Windows.Forms.NumericUpDown
      Me.cboAmpID = New System.Windows.Forms.ComboBox
      Me.udQty = New System.Windows.Forms.NumericUpDown
      Me.Label2 = New System.Windows.Forms.Label
      Me.Label3 = New System.Windows.Forms.Label
      Me.Label1 = New System.Windows.Forms.Label
      Me.GroupBox2 = New System.Windows.Forms.GroupBox
      Me.cboInterface = New System.Windows.Forms.ComboBox
      Me.Panel1 = New System.Windows.Forms.Panel
      Me.rdoNew = New System.Windows.Forms.RadioButton
      Me.rdoExisting = New System.Windows.Forms.RadioButton
      Me.TableLayoutPanel1.SuspendLayout()
      Me.GroupBox1.SuspendLayout()
      CType(Me.udAddress, System.ComponentModel.ISupportInitialize).BeginInit()
      CType(Me.udQty, System.ComponentModel.ISupportInitialize).BeginInit()
      Me.GroupBox2.SuspendLayout()
      Me.Panel1.SuspendLayout()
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
      Me.TableLayoutPanel1.Location = New System.Drawing.Point(131, 207)
      Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
      Me.TableLayoutPanel1.RowCount = 1
      Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
      Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
      Me.TableLayoutPanel1.TabIndex = 0
      '
      'OK_Button
      '
      Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
      Me.OK_Button.Location = New System.Drawing.Point(3, 3)
      Me.OK_Button.Name = "OK_Button"
      Me.OK_Button.Size = New System.Drawing.Size(67, 23)
      Me.OK_Button.TabIndex = 0
      Me.OK_Button.Text = "OK"
      '
      'Cancel_Button
      '
      Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
      Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
      Me.Cancel_Button.Location = New System.Drawing.Point(76, 3)
      Me.Cancel_Button.Name = "Cancel_Button"
      Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
      Me.Cancel_Button.TabIndex = 1
      Me.Cancel_Button.Text = "Cancel"
      '
      'GroupBox1
      '
      Me.GroupBox1.Controls.Add(Me.udAddress)
      Me.GroupBox1.Controls.Add(Me.cboAmpID)
      Me.GroupBox1.Controls.Add(Me.udQty)
      Me.GroupBox1.Controls.Add(Me.Label2)
      Me.GroupBox1.Controls.Add(Me.Label3)
      Me.GroupBox1.Controls.Add(Me.Label1)
      Me.GroupBox1.Location = New System.Drawing.Point(9, 86)
      Me.GroupBox1.Name = "GroupBox1"
      Me.GroupBox1.Size = New System.Drawing.Size(265, 105)
      Me.GroupBox1.TabIndex = 2
      Me.GroupBox1.TabStop = False
      Me.GroupBox1.Text = "Amplifiers"
      '
      'udAddress
      '
      Me.udAddress.BackColor = System.Drawing.SystemColors.Window
      Me.udAddress.Location = New System.Drawing.Point(100, 45)
      Me.udAddress.Maximum = New Decimal(New Integer() {250, 0, 0, 0})
      Me.udAddress.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
      Me.udAddress.Name = "udAddress"
      Me.udAddress.Size = New System.Drawing.Size(90, 20)
      Me.udAddress.TabIndex = 2
      Me.udAddress.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
      Me.udAddress.Value = New Decimal(New Integer() {1, 0, 0, 0})
      '
      'cboAmpID
      '
      Me.cboAmpID.BackColor = System.Drawing.SystemColors.Window
      Me.cboAmpID.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
      Me.cboAmpID.FormattingEnabled = True
      Me.cboAmpID.Items.AddRange(New Object() {"P900RL", "P1200RL", "P3000RL", "P900RT", "P1200RT", "Electro Voice TG-5", "Electro Voice TG-7", "Dynacord H 2500", "Dynacord H 5000"})
      Me.cboAmpID.Location = New System.Drawing.Point(100, 70)
      Me.cboAmpID.MaxDropDownItems = 12
      Me.cboAmpID.Name = "cboAmpID"
      Me.cboAmpID.Size = New System.Drawing.Size(150, 21)
      Me.cboAmpID.TabIndex = 3
      '
      'udQty
      '
      Me.udQty.BackColor = System.Drawing.SystemColors.Window
      Me.udQty.Location = New System.Drawing.Point(100, 20)
      Me.udQty.Maximum = New Decimal(New Integer() {250, 0, 0, 0})
      Me.udQty.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
      Me.udQty.Name = "udQty"
      Me.udQty.Size = New System.Drawing.Size(90, 20)
      Me.udQty.TabIndex = 1
      Me.udQty.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
      Me.udQty.Value = New Decimal(New Integer() {1, 0, 0, 0})
      '
      'Label2
      '
      Me.Label2.AutoSize = True
      Me.Label2.Location = New System.Drawing.Point(10, 75)
      Me.Label2.Name = "Label2"
      Me.Label2.Size = New System.Drawing.Size(72, 13)
      Me.Label2.TabIndex = 4
      Me.Label2.Text = "Amplifier type:"
      Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
      '
      'Label3
      '
      Me.Label3.AutoSize = True
      Me.Label3.Location = New System.Drawing.Point(10, 50)
      Me.Label3.Name = "Label3"
      Me.Label3.Size = New System.Drawing.Size(72, 13)
      Me.Label3.TabIndex = 6
      Me.Label3.Text = "Start address:"
      Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
      '
      'Label1
      '
      Me.Label1.AutoSize = True
      Me.Label1.Location = New System.Drawing.Point(10, 25)
      Me.Label1.Name = "Label1"
      Me.Label1.Size = New System.Drawing.Size(80, 13)
      Me.Label1.TabIndex = 5
      Me.Label1.Text = "Add how many:"
      Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
      '
      'GroupBox2
      '
      Me.GroupBox2.Controls.Add(Me.cboInterface)
      Me.GroupBox2.Controls.Add(Me.Panel1)
      Me.GroupBox2.Location = New System.Drawing.Point(10, 5)
      Me.GroupBox2.Name = "GroupBox2"
      Me.GroupBox2.Size = New System.Drawing.Size(265, 75)
      Me.GroupBox2.TabIndex = 3
      Me.GroupBox2.TabStop = False
      Me.GroupBox2.Text = "CAN Interface"
      '
      'cboInterface
      '
      Me.cboInterface.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
      Me.cboInterface.FormattingEnabled = True
      Me.cboInterface.Location = New System.Drawing.Point(100, 35)
      Me.cboInterface.Name = "cboInterface"
      Me.cboInterface.Size = New System.Drawing.Size(150, 21)
      Me.cboInterface.TabIndex = 1
      '
      'Panel1
      '
      Me.Panel1.Controls.Add(Me.rdoNew)
      Me.Panel1.Controls.Add(Me.rdoExisting)
      Me.Panel1.Location = New System.Drawing.Point(5, 20)
      Me.Panel1.Name = "Panel1"
      Me.Panel1.Size = New System.Drawing.Size(85, 45)
      Me.Panel1.TabIndex = 0
      '
      'rdoNew
      '
      Me.rdoNew.AutoSize = True
      Me.rdoNew.Checked = True
      Me.rdoNew.Location = New System.Drawing.Point(10, 25)
      Me.rdoNew.Name = "rdoNew"
      Me.rdoNew.Size = New System.Drawing.Size(47, 17)
      Me.rdoNew.TabIndex = 1
      Me.rdoNew.TabStop = True
      Me.rdoNew.Text = "New"
      Me.rdoNew.UseVisualStyleBackColor = True
      '
      'rdoExisting
      '
      Me.rdoExisting.AutoSize = True
      Me.rdoExisting.Location = New System.Drawing.Point(10, 5)
      Me.rdoExisting.Name = "rdoExisting"
      Me.rdoExisting.Size = New System.Drawing.Size(61, 17)
      Me.rdoExisting.TabIndex = 0
      Me.rdoExisting.Text = "Existing"
      Me.rdoExisting.UseVisualStyleBackColor = True
      '
      'dlgAddAmplifiers
      '
      Me.AcceptButton = Me.OK_Button
      Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.CancelButton = Me.Cancel_Button
      Me.ClientSize = New System.Drawing.Size(284, 248)
      Me.Controls.Add(Me.GroupBox2)
      Me.Controls.Add(Me.GroupBox1)
      Me.Controls.Add(Me.TableLayoutPanel1)
      Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
      Me.KeyPreview = True
      Me.MaximizeBox = False
      Me.MinimizeBox = False
      Me.Name = "dlgAddAmplifiers"
      Me.ShowInTaskbar = False
      Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
      Me.Text = "Add Amplifiers"
      Me.TableLayoutPanel1.ResumeLayout(False)
      Me.GroupBox1.ResumeLayout(False)
      Me.GroupBox1.PerformLayout()
      CType(Me.udAddress, System.ComponentModel.ISupportInitialize).EndInit()
      CType(Me.udQty, System.ComponentModel.ISupportInitialize).EndInit()
      Me.GroupBox2.ResumeLayout(False)
      Me.Panel1.ResumeLayout(False)
      Me.Panel1.PerformLayout()
      Me.ResumeLayout(False)

  End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents udQty As System.Windows.Forms.NumericUpDown
    Friend WithEvents udAddress As System.Windows.Forms.NumericUpDown
    Friend WithEvents cboAmpID As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents cboInterface As System.Windows.Forms.ComboBox
    Friend WithEvents rdoNew As System.Windows.Forms.RadioButton
    Friend WithEvents rdoExisting As System.Windows.Forms.RadioButton

End Class
