''' <summary>
''' A class for configuring the CAN network interface(s).
''' </summary>
''' <remarks></remarks>
Public Class ConfigureInterfacesDialog

    Private WithEvents m_NetworkInterfaces As New NetworkInterfaces
    Private m_OriginalCollection As New NetworkInterfaceCollection
    Private m_OriginalBaudRates As New System.Collections.Generic.List(Of String)
    Private m_DeletedNetworkInterfaces As New NetworkInterfaceCollection
    Private m_DirtyFlag As Boolean = False

    Private m_InitialDirectory As String

#Region "Public Properties"

    ''' <summary>
    ''' Returns a collection of all the NetworkInterface objects
    ''' that were removed from the original configuration.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DeletedNetworkInterfaces() As NetworkInterfaceCollection
        Get
            Return m_DeletedNetworkInterfaces
        End Get
    End Property

    ''' <summary>
    ''' A flag that indicates whether or not data
    ''' has changed.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DataChanged() As Boolean
        Get
            Return m_DirtyFlag
        End Get
    End Property

    ''' <summary>
    ''' The initial directory to show in the
    ''' "Open" or "Save" dialog
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property InitialDirectory() As String
        Get
            Return m_InitialDirectory
        End Get
        Set(ByVal value As String)
            m_InitialDirectory = value
        End Set
    End Property

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Processes click event for the OK button
    ''' </summary>
    ''' <param name="sender">NA</param>
    ''' <param name="e">NA</param>
    ''' <remarks></remarks>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' FormClosing reads DialogResult to decide between commit and restore, so it has to be set
        ' before Close.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Processes click event for the cancel button
    ''' </summary>
    ''' <param name="sender">NA</param>
    ''' <param name="e">NA</param>
    ''' <remarks></remarks>
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Processes event that occurs when the choice between
    ''' an existing and a new interface changes
    ''' </summary>
    ''' <param name="sender">NA</param>
    ''' <param name="e">NA</param>
    ''' <remarks></remarks>
    Private Sub rdoExisting_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoExisting.CheckedChanged, _
        rdoNew.CheckedChanged
        SetInterfaceControlsState()
    End Sub

    ''' <summary>
    ''' Processes event that occurs when the selected
    ''' interface is changed.  Takes action to prevent user
    ''' from editing baud rates for existing interfaces.
    ''' </summary>
    ''' <param name="sender">NA</param>
    ''' <param name="e">NA</param>
    ''' <remarks></remarks>
    Private Sub cboInterface_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboInterface.SelectedIndexChanged
        SetBaudRateControlState()
        SetN8000ConfigControlsState()
    End Sub

    ''' <summary>
    ''' Processes event that occurs after the baud rate combo box
    ''' value is changed by the user.  If an existing interface is
    ''' selected then the baud rate of the selected interface is
    ''' updated to match the new selection in the baud rate combo
    ''' box.
    ''' </summary>
    ''' <param name="sender">N/A</param>
    ''' <param name="e">N/A</param>
    ''' <remarks></remarks>
    Private Sub cboBaudRate_SelectionChangeCommitted(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboBaudRate.SelectionChangeCommitted
        'If the interface is an existing network interface then change the baud rate of an element in the network interfaces collection
        If rdoExisting.Checked Then
            NetworkInterfaces.NetworkInterfaceList.GetNetworkInterface(cboInterface.SelectedItem.ToString).BaudRate = cboBaudRate.SelectedItem.ToString
            m_DirtyFlag = True
        End If
    End Sub

    ''' <summary>
    ''' Processes event that occurs when "Add" button
    ''' is clicked.  Causes new interface to be added
    ''' to collection.
    ''' </summary>
    ''' <param name="sender">N/A</param>
    ''' <param name="e">N/A</param>
    ''' <remarks></remarks>
    Private Sub btnAddInterface_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        AddInterface()
    End Sub

    ''' <summary>
    ''' Processes event that occurs when "Delete" button
    ''' is clicked.  Causes interface to be removed
    ''' from interface collection.
    ''' </summary>
    ''' <param name="sender">N/A</param>
    ''' <param name="e">N/A</param>
    ''' <remarks></remarks>
    Private Sub btnRemoveInterface_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        RemoveInterface()
    End Sub

    ''' <summary>
    ''' Processes event that occurs when user
    ''' clicks on "Setup...".
    ''' </summary>
    ''' <param name="sender">N/A</param>
    ''' <param name="e">N/A</param>
    ''' <remarks></remarks>
    Private Sub btnFilePath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFilePath.Click
        OpenMergeFile()
    End Sub

    ''' <summary>
    ''' Processes event that occurs when dialog load.
    ''' </summary>
    ''' <param name="sender">N/A</param>
    ''' <param name="e">N/A</param>
    ''' <remarks></remarks>
    Private Sub ConfigureInterfacesDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Cleared first so that loading the dialog again does not append a second copy of the
        ' snapshot used by Cancel.
        m_OriginalCollection.Clear()
        m_OriginalBaudRates.Clear()
        For Each nwkIntface As NetworkInterface In NetworkInterfaces.NetworkInterfaceList
            m_OriginalCollection.Add(nwkIntface)
            m_OriginalBaudRates.Add(nwkIntface.BaudRate)
        Next
        ' Bound only after the snapshot is taken, so grid edits never reach m_OriginalCollection's
        ' membership.
        NetworkInterfaceBindingSource.DataSource = NetworkInterfaces.NetworkInterfaceList
        cboBaudRate.DataSource = NetworkInterfaces.GetBaudRateList()
        cboBaudRate.SelectedItem = NetworkInterfaces.DefaultBaudRate
        ' Setting Checked here raises CheckedChanged, which already calls
        ' SetInterfaceControlsState; the calls below still run.
        If NetworkInterfaces.NetworkInterfaceList.Count = 0 Then
            rdoExisting.Checked = False
        Else
            rdoExisting.Checked = True
        End If
        ' Must come before SetInterfaceControlsState, because an empty list forces rdoNew and that
        ' decides which list fills cboInterface.
        SetRadioButtonsState()
        SetInterfaceControlsState()
        ' Runs after cboInterface has a data source, since it reads cboInterface.SelectedItem.
        SetBaudRateControlState()
        SetN8000ConfigControlsState()
    End Sub

    ''' <summary>
    ''' Processes event that occurs when dialog is closing.
    ''' </summary>
    ''' <param name="sender">N/A</param>
    ''' <param name="e">N/A</param>
    ''' <remarks></remarks>
    Private Sub ConfigureInterfacesDialog_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Any close other than OK, including the title bar close button, restores the original
        ' membership and baud rates and empties the deleted list.
        If Me.DialogResult = DialogResult.OK Then
            ' Listeners hear of a change only on OK, and only when an interface was added or
            ' removed or the baud rate of an existing one was changed.
            If m_DirtyFlag Then
                NetworkInterfaces.OnNetworkInterfaceListChanged()
            End If
        Else
            NetworkInterfaces.NetworkInterfaceList.Clear()
            Dim index As Integer = 0
            For Each nwkIntface As NetworkInterface In m_OriginalCollection
                NetworkInterfaces.NetworkInterfaceList.Add(nwkIntface)
                nwkIntface.BaudRate = m_OriginalBaudRates(index)
                index += 1
            Next
            m_DeletedNetworkInterfaces.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Processes event that occurs when the network interfaces collection
    ''' has changed.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub m_NetworkInterfaces_BaseCollectionChanged() Handles m_NetworkInterfaces.BaseCollectionChanged
        ' Rebinds the grid whenever the collection changes, then rechecks whether "Existing" can
        ' stay selected.
        NetworkInterfaceBindingSource.DataSource = NetworkInterfaces.NetworkInterfaceList
        SetRadioButtonsState()
    End Sub

    ''' <summary>
    ''' Processes event that occurs when the selected
    ''' file configuration type button state changes.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub rdoFileConfig_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoFileConfig.CheckedChanged
        If rdoFileConfig.Checked Then
            btnFilePath.Enabled = True
        Else
            btnFilePath.Enabled = False
        End If
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Enables the N8000/P64 configuration controls for
    ''' N8000 and P64 interfaces.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetN8000ConfigControlsState()
        ' Requires a selected item, because SelectedItem.ToString is called on it. Any name
        ' starting with "N8000" or "P64" enables the N8000/P64 group.
        If (cboInterface.SelectedItem.ToString.StartsWith("N8000")) Or (cboInterface.SelectedItem.ToString.StartsWith("P64")) Then
            GroupBox3.Enabled = True
        Else
            GroupBox3.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Open the IRIS-Net file to be merged
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub OpenMergeFile()
        Dim diagOpen As New OpenFileDialog
        With diagOpen
            .RestoreDirectory = True
            .InitialDirectory = m_InitialDirectory
            .Title = "Open"
            .Filter = "IRIS-Net Files (*.ds)|*.ds"
            .AddExtension = True
            .FilterIndex = 1
            .FileName = ""
        End With

        Dim result As System.Windows.Forms.DialogResult = diagOpen.ShowDialog()
        If result = Windows.Forms.DialogResult.OK Then
            ' Only the file name, not its folder, is shown. A cancelled dialog leaves the previous
            ' text unchanged.
            If diagOpen.FileName <> "" Then
                txtFileLocation.Text = System.IO.Path.GetFileName(diagOpen.FileName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets interface control state.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetInterfaceControlsState()
        If rdoExisting.Checked Then
            ' In "Existing" mode the choices are the configured interfaces. In "New" mode they are
            ' the default list, with the default interface preselected.
            cboInterface.DataSource = NetworkInterfaces.GetNetworkInterfaceList()
        Else
            cboInterface.DataSource = NetworkInterfaces.GetDefaultNetworkInterfaceList
            cboInterface.SelectedItem = NetworkInterfaces.DefaultNetworkInterface
        End If
        ' Delete needs "Existing" to be both enabled and checked, so it stays off when the list is
        ' empty.
        btnDelete.Enabled = rdoExisting.Enabled And rdoExisting.Checked
        btnAdd.Enabled = rdoNew.Checked
    End Sub

    ''' <summary>
    ''' Sets radio button (interface type) state
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetRadioButtonsState()
        ' With no interfaces, "Existing" is disabled and "New" is forced, so later name lookups
        ' never run against an empty list.
        rdoExisting.Enabled = Not (NetworkInterfaces.NetworkInterfaceList.Count = 0)
        If Not rdoExisting.Enabled Then
            rdoNew.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Sets baud rate control state.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetBaudRateControlState()
        'If the interface type is existing then get the baud rate from the collection and set in the combo box
        If rdoExisting.Checked Then
            ' Lookup is by the displayed name, so the selected text must match an interface in the
            ' list.
            cboBaudRate.SelectedItem = NetworkInterfaces.NetworkInterfaceList.GetNetworkInterface(cboInterface.SelectedItem.ToString).BaudRate
        Else
            cboBaudRate.SelectedItem = NetworkInterfaces.DefaultBaudRate
        End If
    End Sub

    ''' <summary>
    ''' Adds a new interface to collection
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AddInterface()
        ' No duplicate check is made here, so adding the same name twice gives two entries.
        NetworkInterfaces.NetworkInterfaceList.Add(New NetworkInterface(cboInterface.SelectedItem.ToString, cboBaudRate.SelectedItem.ToString))
        m_DirtyFlag = True
    End Sub

    ''' <summary>
    ''' Removes an interface from collection
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RemoveInterface()
        ' Recorded in the deleted collection before removal, so callers can read it through
        ' DeletedNetworkInterfaces after OK.
        m_DeletedNetworkInterfaces.Add(NetworkInterfaces.NetworkInterfaceList.GetNetworkInterface(cboInterface.SelectedItem.ToString))
        NetworkInterfaces.NetworkInterfaceList.Remove(NetworkInterfaces.NetworkInterfaceList.GetNetworkInterface(cboInterface.SelectedItem.ToString))
        ' Refreshes cboInterface so the removed name no longer appears as a choice.
        SetInterfaceControlsState()
        m_DirtyFlag = True
    End Sub

#End Region

End Class
