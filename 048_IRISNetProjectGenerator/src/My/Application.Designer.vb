Option Strict On
Option Explicit On

Namespace My

    ' The application framework: Form1 is the main form, run through its default instance
    ' (the dialogs read Form1.cboAmpID, Form1.DataGridView1 and Form1.m_MruList).
    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = True
            Me.ShutdownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.IRIS_Net_Project_Generator.Form1
        End Sub
    End Class
End Namespace
