' Creates or edits one network interface in a modal dialog. Load fills the type and baud lists
' and, when Editing is set with an interface given, shows that interface's values.
' SetControlsState then enables the baud rate only for types other than N8000/P64, and the file
' controls only when merging from a file. Browsing fills the device list through FillDevices. On
' OK, FormClosing validates the choices, builds or changes the interface, reads the device data
' and sets IsDirty, which callers read together with NetworkInterface afterwards.
Imports System.Drawing
Imports System.IO

''' <summary>
''' Adds or edits one network interface: its type and baud rate and, for N8000/P64 interfaces,
''' either an empty configuration or one merged from a device of an existing IRIS-Net file.
''' </summary>
Public Class EditInterfacesDialog
    Inherits Form

    ''' <summary>
    ''' Input when Editing is set, and the result after OK: FormClosing either changes this object
    ''' or replaces it with a new one.
    ''' </summary>
    Private m_NetworkInterface As NetworkInterface
    Private m_InitialDirectory As String
    ''' <summary>
    ''' Chooses between the edit path and the create path in both Dialog_Load and
    ''' Dialog_FormClosing.
    ''' </summary>
    Private m_Editing As Boolean
    ''' <summary>
    ''' Becomes True only when OK creates an interface or changes the edited one; it stays False on
    ''' Cancel or when nothing differs.
    ''' </summary>
    Private m_IsDirty As Boolean

    Friend WithEvents cboInterfaceType As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(120, 12), .Width = 200}
    Friend WithEvents cboBaudRate As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(120, 42), .Width = 200}
    Friend WithEvents rdoEmpty As New RadioButton With {.Text = "Empty configuration", .Location = New Point(12, 76), .Width = 300, .Checked = True}
    Friend WithEvents rdoFile As New RadioButton With {.Text = "Merge from existing IRIS-Net file", .Location = New Point(12, 100), .Width = 300}
    Friend WithEvents txtFile As New TextBox With {.Location = New Point(30, 126), .Width = 210, .ReadOnly = True}
    Friend WithEvents btnBrowse As New Button With {.Text = "Setup...", .Location = New Point(245, 124), .Width = 75}
    Friend WithEvents cboDevice As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(30, 156), .Width = 210}
    Friend WithEvents chkIncludePWS As New CheckBox With {.Text = "Include PWS devices", .Location = New Point(30, 184), .Width = 200, .Checked = True}
    Friend WithEvents btnOK As New Button With {.Text = "OK", .Location = New Point(164, 220), .DialogResult = DialogResult.OK}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Location = New Point(245, 220), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Me.Text = "Network Interface"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(332, 256)
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
        Me.Controls.Add(New Label With {.Text = "Interface Type", .Location = New Point(12, 15), .Width = 105})
        Me.Controls.Add(New Label With {.Text = "Baud Rate", .Location = New Point(12, 45), .Width = 105})
        Me.Controls.AddRange(New Control() {cboInterfaceType, cboBaudRate, rdoEmpty, rdoFile, txtFile, btnBrowse, cboDevice, chkIncludePWS, btnOK, btnCancel})
    End Sub

    Public Property NetworkInterface() As NetworkInterface
        Get
            Return m_NetworkInterface
        End Get
        Set(ByVal value As NetworkInterface)
            m_NetworkInterface = value
        End Set
    End Property

    Public Property InitialDirectory() As String
        Get
            Return m_InitialDirectory
        End Get
        Set(ByVal value As String)
            m_InitialDirectory = value
        End Set
    End Property

    Public Property Editing() As Boolean
        Get
            Return m_Editing
        End Get
        Set(ByVal value As Boolean)
            m_Editing = value
        End Set
    End Property

    Public ReadOnly Property IsDirty() As Boolean
        Get
            Return m_IsDirty
        End Get
    End Property

    Private Sub Dialog_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' The type list is filled with its six known types on first use, so the combo always has
        ' items.
        cboInterfaceType.DataSource = NetworkInterfaces.GetDefaultNetworkInterfaceList()
        cboBaudRate.DataSource = NetworkInterfaces.GetBaudRateList()
        ' Both conditions are needed; Editing without an interface falls back to the defaults,
        ' like a new one.
        If m_Editing AndAlso m_NetworkInterface IsNot Nothing Then
            cboInterfaceType.SelectedItem = m_NetworkInterface.InterfaceType
            cboBaudRate.SelectedItem = m_NetworkInterface.BaudRate
            ' An interface with no configuration or an empty one keeps the initial "Empty
            ' configuration" choice.
            If m_NetworkInterface.N8000cfg IsNot Nothing AndAlso Not m_NetworkInterface.N8000cfg.EmptyCfg Then
                rdoFile.Checked = True
                txtFile.Text = m_NetworkInterface.N8000cfg.SourceFile
                ' The device list must be filled before SelectedItem is set, or the stored device
                ' name would match no item.
                FillDevices()
                cboDevice.SelectedItem = m_NetworkInterface.N8000cfg.DeviceName
                chkIncludePWS.Checked = m_NetworkInterface.N8000cfg.IncludePWS
            End If
        Else
            cboInterfaceType.SelectedItem = NetworkInterfaces.DefaultNetworkInterface
            cboBaudRate.SelectedItem = NetworkInterfaces.DefaultBaudRate
        End If
        SetControlsState()
    End Sub

    Private Sub Controls_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles cboInterfaceType.SelectedIndexChanged, rdoFile.CheckedChanged
        SetControlsState()
    End Sub

    ''' <summary>
    ''' N8000 and P64 interfaces have no baud rate but may carry a configuration.
    ''' </summary>
    Private Sub SetControlsState()
        Dim type As String = CStr(cboInterfaceType.SelectedItem)
        ' A type beginning "N8000" or "P64" uses a configuration, e.g. "P64 CAN Interface" gives
        ' True and "USB CAN Interface" False; no selection gives False.
        Dim usesCfg As Boolean = type IsNot Nothing AndAlso (type.StartsWith("N8000") OrElse type.StartsWith("P64"))
        cboBaudRate.Enabled = Not usesCfg
        rdoEmpty.Enabled = usesCfg
        rdoFile.Enabled = usesCfg
        ' rdoFile keeps its checked state when the type changes, so the file controls follow the
        ' type as well as the radio button.
        Dim fromFile As Boolean = usesCfg AndAlso rdoFile.Checked
        btnBrowse.Enabled = fromFile
        cboDevice.Enabled = fromFile
        chkIncludePWS.Enabled = fromFile
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBrowse.Click
        Dim dlg As New OpenFileDialog With {.RestoreDirectory = True, .InitialDirectory = m_InitialDirectory, .Title = "Open", .Filter = "IRIS-Net Files (*.ds)|*.ds"}
        ' The file box is overwritten only on a real choice; cancelling keeps the previous file
        ' and its device list.
        If dlg.ShowDialog(Me) = DialogResult.OK AndAlso dlg.FileName <> "" Then
            txtFile.Text = dlg.FileName
            FillDevices()
        End If
    End Sub

    ''' <summary>
    ''' Lists the N8000 devices of the chosen IRIS-Net file.
    ''' </summary>
    Private Sub FillDevices()
        ' Cleared first so devices of an earlier file never remain; if the file yields no list,
        ' the combo stays empty and OK is refused.
        cboDevice.Items.Clear()
        Dim devices As ArrayList = NetworkInterface.GetDeviceList(txtFile.Text)
        If devices Is Nothing Then Return
        For Each device As N8000cfg In devices
            cboDevice.Items.Add(device.DeviceName)
        Next
        cboDevice.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' On OK a new interface is made, or the edited one changed when its type, rate or
    ''' configuration differ; a configuration from a file reads that device's data.
    ''' </summary>
    Private Sub Dialog_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        If Me.DialogResult <> DialogResult.OK Then Return
        Dim type As String = CStr(cboInterfaceType.SelectedItem)
        Dim baud As String = CStr(cboBaudRate.SelectedItem)
        ' Uses rdoFile.Enabled, set by SetControlsState, so a file choice left checked under a
        ' non-N8000/P64 type is ignored.
        Dim fromFile As Boolean = rdoFile.Enabled AndAlso rdoFile.Checked
        If fromFile AndAlso cboDevice.SelectedItem Is Nothing Then
            MessageBox.Show("Please select an IRIS-Net file and a device.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            e.Cancel = True
            Return
        End If
        If m_Editing AndAlso m_NetworkInterface IsNot Nothing Then
            Dim cfg As N8000cfg = m_NetworkInterface.N8000cfg
            ' With a file, the old configuration must be non-empty and match the file, device and
            ' PWS setting; without one, it must be empty. A missing configuration never matches.
            Dim sameCfg As Boolean = cfg IsNot Nothing AndAlso If(fromFile, Not cfg.EmptyCfg AndAlso cfg.SourceFile = txtFile.Text AndAlso cfg.DeviceName = CStr(cboDevice.SelectedItem) AndAlso cfg.IncludePWS = chkIncludePWS.Checked, cfg.EmptyCfg)
            ' Baud is not compared while its combo is disabled. Example: changing a USB interface
            ' from 125 to 250 kBit/s reaches EditInterface; pressing OK with nothing changed
            ' returns here with IsDirty still False.
            If type = m_NetworkInterface.InterfaceType AndAlso (baud = m_NetworkInterface.BaudRate OrElse Not cboBaudRate.Enabled) AndAlso sameCfg Then Return
            m_NetworkInterface.EditInterface(type, baud)
        Else
            m_NetworkInterface = New NetworkInterface(type, baud)
        End If
        If fromFile Then
            With m_NetworkInterface.N8000cfg
                .EmptyCfg = False
                .SourceFile = txtFile.Text
                .DeviceName = CStr(cboDevice.SelectedItem)
                .IncludePWS = chkIncludePWS.Checked
                .EmbeddedCfgChanged = True
            End With
            ' E.g. file "D:\Shows\hall.ds" and device "Amp1" give "hall.ds (Amp1)".
            m_NetworkInterface.SourceDescription = Path.GetFileName(txtFile.Text) & " (" & CStr(cboDevice.SelectedItem) & ")"
            ' Runs after the configuration fields are filled in, so the interface already names
            ' the chosen file and device.
            m_NetworkInterface.GetDeviceDataFromIRISNetFile("main.ds", txtFile.Text)
        End If
        m_IsDirty = True
    End Sub

End Class
