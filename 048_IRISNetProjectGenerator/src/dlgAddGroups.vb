' Collects a new group's name and its two output flags. Typing keeps m_GroupName in step with the
' text box, and OK or Cancel only set DialogResult and close. The FormClosing handler validates
' the name, cancelling the close on a bad one, and publishes the results to the shared g_ values
' for the caller to read.
Imports DataClasses

Public Class dlgAddGroups
    Dim m_GroupName As String
    Private Sub dlgAddGroups_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim group As Group
        ' Only a non-Cancel close is validated, so Cancel always closes without checks.
        If Not DialogResult = Windows.Forms.DialogResult.Cancel Then
            ' In VB an empty string equals Nothing, so a blank text box is caught here, while a
            ' name of only spaces gets through.
            If m_GroupName = Nothing Then
                MessageBox.Show("Invalid group name, the name cannot be blank." & vbCr & _
                                "Please enter a name for this group.", "Add Groups", MessageBoxButtons.OK, MessageBoxIcon.Information)
                txtGroupName.Select()
                e.Cancel = True
            ElseIf m_GroupName.Length > 0 Then
                ' Check for the same group name before leaving the form
                For Each group In g_usergroups
                    If group.groupname = m_GroupName Then
                        MessageBox.Show("Group name has already been used." & vbCr & _
                                        "Please enter a unique name for this group.", "Add Groups", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        txtGroupName.Select()
                        e.Cancel = True
                        ' Returning here skips the assignments below, leaving the shared values
                        ' unchanged.
                        Return
                    End If
                Next
                g_GroupName = m_GroupName
                g_IncludeOutputA = chkChA.CheckState
                g_IncludeOutputB = chkChB.CheckState
            End If
        End If
    End Sub
    Private Sub dlgAddGroups_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        m_GroupName = ""
        txtGroupName.Text = ""
        txtGroupName.Select()
    End Sub
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    Private Sub txtGroupName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtGroupName.TextChanged
        m_GroupName = txtGroupName.Text
    End Sub
   
    Private Sub btnToggle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnToggle.Click
        ' Each box flips on its own, so if only A is checked the two swap rather than both turning
        ' on.
        chkChA.Checked = Not chkChA.Checked
        chkChB.Checked = Not chkChB.Checked
    End Sub
End Class
