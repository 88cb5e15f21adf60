' Collects a start address, quantity, amplifier model and network interface for a batch of
' amplifiers to be added to the grid on Form1. Load seeds the controls from the shared globals and
' Form1's current model, and the up/down handlers keep m_address and m_qty in step with the
' controls. When the dialog closes with any result other than Cancel, FormClosing checks the
' address range, checks for clashes with existing grid rows and checks the total amplifier limit.
' Only if every check passes does it write the globals and resolve the interface; any failure
' cancels the close so the user can correct the values.
Option Explicit On
Option Strict On

Imports System.Drawing.Image
Imports System.ComponentModel

Imports DataClasses

Public Class dlgAddAmplifiers

  ''' <summary>
  ''' Mirrors udAddress; FormClosing reads this field rather than the control.
  ''' </summary>
  Private m_address As Int32 = 1
  Private m_qty As Int32 = 1
  ''' <summary>
  ''' Assigned only when every FormClosing check passes; it stays Nothing after Cancel or a failed
  ''' check.
  ''' </summary>
  Private m_NetworkInterface As NetworkInterface

  ' -----------------------------------------------------------------------------
  Public ReadOnly Property NetworkInterface() As NetworkInterface
    Get
      Return (m_NetworkInterface)
    End Get
  End Property
    
  Private Sub dlgAddAmplifiers_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    ' Existing is preselected only when interfaces already exist, and SetInterfaceControlsState
    ' then fills the interface list to match.
    rdoExisting.Checked = NetworkInterfaces.NetworkInterfaceList.Count <> 0
    SetInterfaceControlsState()

    ' set the amp model to that of the model of the last amplifier added
    cboAmpID.SelectedItem = Form1.cboAmpID.SelectedItem

    ' Starts from the address accepted by the previous successful close, which FormClosing stores
    ' in g_address.
    m_address = g_address
    udAddress.Value = m_address
    m_qty = 1
    udQty.Value = m_qty
    udQty.Select()
  End Sub

  ' -----------------------------------------------------------------------------
  Private Sub dlgAddAmplifiers_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    If DialogResult = Windows.Forms.DialogResult.Cancel Then
      ' no validations when the user cancels the dialog
    ElseIf m_address + m_qty - 1 > 250 Then
      MessageBox.Show("The start address and amplifier quantity used have produced an address range which goes above 250.", "Add Amplifiers", MessageBoxButtons.OK, MessageBoxIcon.Error)
      e.Cancel = True
    Else
      ' if there are preexisting amplifiers in the grid on the main form
      ' look for address conflicts with the amplifiers being added.

      If Form1.DataGridView1.Rows.Count > 0 Then
        Dim r As DataGridViewRow
        Dim I As Int32
        ' Each existing row's address in column 1 is compared with every new address; with start
        ' 10 and quantity 3, addresses 10, 11 and 12 are tested. Rows with a blank address are
        ' skipped.
        For Each r In Form1.DataGridView1.Rows
          For I = 0 To m_qty - 1
            If r.Cells(1).Value.ToString <> "" Then
              If m_address + I = CInt(r.Cells(1).Value.ToString) Then
                MessageBox.Show("Conflicting addresses found", "Add Amplifiers", MessageBoxButtons.OK, MessageBoxIcon.Error)
                e.Cancel = True
                Exit Sub
              End If
            End If
          Next
        Next
      End If

      ' The message suggests the remaining room, g_MAXAMPS - g_totalamps, as the largest quantity
      ' allowed.
      If g_totalamps + m_qty > g_MAXAMPS Then
        MessageBox.Show("The project generator can handle a maximum of " & g_MAXAMPS & " amplifiers." & ControlChars.Cr _
          & "Please reduce 'Add how many' to no more than " & (g_MAXAMPS - g_totalamps).ToString & ".", _
          "Add Amplifier", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        e.Cancel = True
      Else
        ' Globals change only here, after all checks pass, so a rejected or cancelled dialog
        ' leaves them as they were.
        g_numampsadded = m_qty
        g_ampid = cboAmpID.Text
        g_address = m_address

        If rdoNew.Checked Then
          ' A new interface uses the default baud rate, and the returned index is used to fetch
          ' the entry just added.
          Dim addedIndex As Integer = NetworkInterfaces.Add( _
            cboInterface.SelectedItem.ToString, NetworkInterfaces.DefaultBaudRate)

          m_NetworkInterface = NetworkInterfaces.NetworkInterfaceList.Item(addedIndex)
        Else
          m_NetworkInterface = NetworkInterfaces.NetworkInterfaceList.GetNetworkInterface(cboInterface.SelectedItem.ToString)
        End If
      End If
    End If
  End Sub

  ' -----------------------------------------------------------------------------
  Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
    Me.DialogResult = Windows.Forms.DialogResult.OK
    Me.Close()
  End Sub

  ' -----------------------------------------------------------------------------
  Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
    Me.DialogResult = Windows.Forms.DialogResult.Cancel
    Me.Close()
  End Sub

  ' -----------------------------------------------------------------------------
  Private Sub udQty_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles udQty.GotFocus
    ' Selecting the text means that typed digits replace the current value instead of being
    ' appended to it.
    udQty.Select(0, 2)
  End Sub

  ' -----------------------------------------------------------------------------
  Private Sub udQty_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles udQty.KeyUp
    ' Keeps m_qty current while the user types, not only when the value is changed with the spin
    ' buttons.
    m_qty = CInt(udQty.Value)
  End Sub

  ' -----------------------------------------------------------------------------
  Private Sub udQty_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles udQty.ValueChanged
    m_qty = CInt(udQty.Value)
  End Sub

  ' -----------------------------------------------------------------------------
  Private Sub udAddress_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles udAddress.GotFocus
    udAddress.Select(0, 3)
  End Sub

  ' -----------------------------------------------------------------------------
  Private Sub udAddress_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles udAddress.KeyUp
    m_address = CInt(udAddress.Value)
  End Sub

  ' -----------------------------------------------------------------------------
  Private Sub udAddress_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles udAddress.ValueChanged
    m_address = CInt(udAddress.Value)
  End Sub

  ' -----------------------------------------------------------------------------
  Private Sub rdoExisting_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoExisting.CheckedChanged
    SetInterfaceControlsState()
  End Sub

  ' -----------------------------------------------------------------------------
  Private Sub rdoNew_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoNew.CheckedChanged
    SetInterfaceControlsState()
  End Sub

  ' -----------------------------------------------------------------------------
  Private Sub SetInterfaceControlsState()
    ' With no interfaces registered, only a new interface can be chosen, so New is forced on.
    rdoExisting.Enabled = NetworkInterfaces.NetworkInterfaceList.Count <> 0
    If Not rdoExisting.Enabled Then
      rdoNew.Checked = True
    End If

    ' Existing lists the registered interfaces; New offers the default list with the default
    ' interface preselected.
    If rdoExisting.Checked Then
      cboInterface.DataSource = NetworkInterfaces.GetNetworkInterfaceList
    Else
      cboInterface.DataSource = NetworkInterfaces.GetDefaultNetworkInterfaceList
      cboInterface.SelectedItem = NetworkInterfaces.DefaultNetworkInterface
    End If
  End Sub

End Class
