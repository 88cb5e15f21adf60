' Builds the form through designer setup, keeps a network-interface list whose events it can
' handle and a temp folder path, and releases designer components when disposed.
Option Strict On

Imports DataClasses

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

    Private WithEvents m_NetworkInterfaces As New NetworkInterfaces
    Private m_TempPath As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\PGTemp"

    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Designer components are released only on explicit disposal, not during finalization.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
