''' <summary>
''' Help > About: the program's name, version and copyright, closed with OK.
''' </summary>
Public Class dlgAbout
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblInfo As New Label With {.Location = New Point(12, 12), .Size = New Size(300, 70)}
    Friend WithEvents OK_Button As New Button With {.Text = "OK", .Location = New Point(237, 90), .DialogResult = DialogResult.OK}

    Public Sub New()
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(324, 124)
        ' OK is both the accept and the cancel button, so Enter and Esc both close the dialog with
        ' DialogResult.OK.
        Me.AcceptButton = OK_Button
        Me.CancelButton = OK_Button
        Me.Controls.AddRange(New Control() {lblInfo, OK_Button})
    End Sub

    Private Sub dlgAbout_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Me.Text = "About IRIS-Net Project Generator"
        lblInfo.Text = "IRIS-Net Project Generator" & vbCrLf & "Version " & My.Application.Info.Version.ToString & vbCrLf & My.Application.Info.Copyright
    End Sub

    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK_Button.Click
        Me.Close()
    End Sub
End Class
