' Declares the controls and private state for the main window of a generator for IRIS-Net
' projects. A designer-generated partial class holds one WithEvents field for each menu item,
' toolbar button, grid column, check box, radio button and other control, so event handlers in the
' other parts of Form1 can attach to them through Handles clauses. A set of private String fields
' gives those parts shared scratch state, and a kernel32 import makes a Win32 path routine
' callable from .NET code.
Imports System.Text
Imports System.Security.Permissions
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports DataClasses

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Because each control field is declared WithEvents, assigning a new instance to it moves
    ''' every Handles-bound handler to that instance. Setting a field to Nothing detaches those
    ''' handlers.
    ''' </summary>
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripContainer1 As System.Windows.Forms.ToolStripContainer
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NewToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolStripSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SaveToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveAsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents PrintToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PrintPreviewToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EditToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UndoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RedoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents CutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PasteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SelectAllToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OptionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ContentsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents NewToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents OpenToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents SaveToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents PrintToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents CutToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents CopyToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents PasteToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents AboutToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents chkU02 As System.Windows.Forms.CheckBox
    Friend WithEvents chkAll As System.Windows.Forms.CheckBox
    Friend WithEvents chkU08 As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' Radio buttons exclude each other only among siblings in the same parent container. Whether
    ''' these three act as one group therefore depends on which control each one is placed in.
    ''' </summary>
    Friend WithEvents rdoBasicSupervisionPanel As System.Windows.Forms.RadioButton
    Friend WithEvents chkEnableMouse As System.Windows.Forms.CheckBox
    Friend WithEvents chkFullScreenMode As System.Windows.Forms.CheckBox
    Friend WithEvents MergeProjectToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' The Duplicate Amplifiers command exists as two menu items and one toolbar button. They are
    ''' three separate objects, so a handler responds to all three only if its Handles clause names
    ''' each of them.
    ''' </summary>
    Friend WithEvents DuplicateAmplifiersToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DuplicateAmplifiersToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents DuplicateAmplifiersToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cboScreenResolution As System.Windows.Forms.ComboBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents chkIncludeLevelMute As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' Unlike its neighbours, this field names CheckBox without a namespace. That works only
    ''' through a project-level import of System.Windows.Forms, because this file does not import
    ''' that namespace.
    ''' </summary>
    Friend WithEvents chkAmpEQPanels As CheckBox
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents rdoSystemMutePanel As System.Windows.Forms.RadioButton
    Friend WithEvents rdoCANPanel As System.Windows.Forms.RadioButton
    ''' <summary>
    ''' The order in which these columns are declared has no effect on their order in the grid. Grid
    ''' order comes from the order in which they are added to DataGridView1.Columns, or from their
    ''' DisplayIndex values.
    ''' </summary>
    Friend WithEvents Column12 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column7 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column6 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column8 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column5 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column10 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column9 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column11 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column17 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents btnConfigureInterfaces As System.Windows.Forms.Button
    Friend WithEvents UserGuideToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' These fields are instance state shared by every method of Form1 across its partial parts.
    ''' Each one holds a String, including the baud rate, ID and address, and stays Nothing until
    ''' some method assigns it. Code that reads them must therefore handle Nothing, and must convert
    ''' the text itself wherever it needs a number.
    ''' </summary>
    Private tmpPresetTitle As String
    Private tmpInterface As String
    Private tmpBaudRate As String
    Private tmpAmpID As String
    Private tmpAddress As String
    Private tmpAmpname As String
    Private tmpInputaname As String
    Private tmpInputbname As String
    Private tmpOutputaname As String
    Private tmpOutputbname As String

    ''' <summary>
    ''' Calls the Win32 GetLongPathName function, which expands a short 8.3 path into its long form
    ''' and writes the result into the StringBuilder, up to cchBuffer characters. The return value
    ''' is the number of characters copied, not counting the terminating null. If the buffer is too
    ''' small, it is instead the buffer size that would be needed, and it is 0 on failure. Callers
    ''' must therefore compare the result with the capacity they passed before reading the builder.
    ''' Because the Declare has no Ansi, Unicode or Auto modifier, strings are marshalled as ANSI.
    ''' </summary>
    Private Declare Function GetLongPathName _
        Lib "kernel32.dll" Alias "GetLongPathName" _
        (ByVal lpszShortPath As String, ByVal lpszLongPath As _
        System.Text.StringBuilder, ByVal cchBuffer As UInteger) As UInteger

End Class
