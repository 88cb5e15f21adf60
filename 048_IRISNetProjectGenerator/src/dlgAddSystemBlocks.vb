' Collects a name for a new system block plus two output checkboxes, and validates them when the
' dialog closes. The OK and Cancel buttons set DialogResult before closing, and the closing
' handler reads it so that a cancel skips all checks. On OK, a blank name or one equal to any
' existing g_usergroups name cancels the close and refocuses the text box. Otherwise the name and
' both checkbox states are copied into the shared globals for the caller.
Imports DataClasses

Public Class dlgAddSystemBlocks
    Private m_GroupName As String


    Private Sub dlgAddSystemBlocks_FormClosing(ByVal sender As Object, _
        ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        If Me.DialogResult = Windows.Forms.DialogResult.Cancel Then Return

        ' In VB, comparing a String to Nothing with = is also true for "", so this catches the
        ' empty name set in Load.
        If m_GroupName = Nothing Then
            MessageBox.Show("Invalid system block name, the name cannot be blank." & _
            vbCr & "Please enter a name for this system block.", "Add Groups", _
            MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtGroupName.Select()
            e.Cancel = True
            Return
        End If

        If m_GroupName.Length > 0 Then

            For Each m_groups As Group In g_usergroups

                If m_groups.groupname = Me.m_GroupName Then

                    MessageBox.Show("System block name has already been used." & _
                    vbCr & "Please enter a unique name for this system block.", "Add Groups", _
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
                    txtGroupName.Select()
                    e.Cancel = True
                    Return
                End If
            Next

            g_GroupName = m_GroupName
            g_IncludeOutputA = chkChA.CheckState
            g_IncludeOutputB = chkChB.CheckState
        End If

    End Sub

    Private Sub dlgAddSystemBlocks_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Cleared on each load so a reopened dialog starts blank.
        m_GroupName = ""
        Me.txtGroupName.Text = ""
        txtGroupName.Select()
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub txtGroupName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtGroupName.TextChanged
        m_GroupName = txtGroupName.Text
    End Sub

    Private Sub btnToggle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnToggle.Click
        ' Each box flips on its own: A checked with B unchecked becomes A unchecked with B
        ' checked, not both the same.
        chkChA.Checked = Not chkChA.Checked
        chkChB.Checked = Not chkChB.Checked
    End Sub
End Class
