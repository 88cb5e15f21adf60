Imports System.Reflection
Imports System.Threading
Imports IRIS_Net_Project_Generator

' The program keeps its project in shared state, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs test steps on one UI thread that keeps a message loop, answers the dialogs the program
''' opens, and reaches Form1's own methods.
''' </summary>
Module Ui
    Private m_Invoker As Control
    Private m_StepFailure As Exception

    Public Sub Run(ByVal action As Action)
        If m_Invoker Is Nothing Then
            Dim ready As New ManualResetEvent(False)
            Dim thread As New Thread(Sub()
                                         m_Invoker = New Control
                                         m_Invoker.CreateControl()
                                         ready.Set()
                                         Application.Run()
                                     End Sub)
            thread.SetApartmentState(ApartmentState.STA)
            thread.IsBackground = True
            thread.Start()
            ready.WaitOne()
        End If
        Dim failure As Exception = Nothing
        m_Invoker.Invoke(Sub()
                             Try
                                 action()
                             Catch ex As Exception
                                 failure = ex
                             End Try
                         End Sub)
        If failure Is Nothing Then failure = m_StepFailure
        m_StepFailure = Nothing
        If failure IsNot Nothing Then Throw New Exception(failure.ToString, failure)
    End Sub

    ''' <summary>
    ''' The program's main form, shown once (its Load reads the settings and makes the temp folder).
    ''' </summary>
    Public Function Main() As Form1
        Dim form As Form1 = IRIS_Net_Project_Generator.My.MyProject.Forms.Form1
        If Not form.Visible Then
            ' The test host's own first argument reaches the program as a project path it cannot open.
            Answer(Click("OK"))
            form.Show()
        End If
        Return form
    End Function

    ''' <summary>
    ''' A second main window, started as the program starts with a project path as its argument.
    ''' </summary>
    Public Function StartWith(ByVal project As String) As Form1
        Dim app = IRIS_Net_Project_Generator.My.MyProject.Application
        Dim line = GetType(ApplicationServices.ConsoleApplicationBase).GetProperty("InternalCommandLine", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim before = app.CommandLineArgs
        line.SetValue(app, Array.AsReadOnly({project}))
        Dim form As New Form1
        Try
            form.Show()
        Finally
            line.SetValue(app, before)
        End Try
        Return form
    End Function

    Public Function Invoke(ByVal name As String, ParamArray args As Object()) As Object
        Dim types As Type() = Array.ConvertAll(args, Function(a) a.GetType)
        Return GetType(Form1).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, types, Nothing).Invoke(Main(), args)
    End Function

    ''' <summary>
    ''' Answers the next dialogs that open, one step each, in order.
    ''' </summary>
    Public Sub Answer(ParamArray steps As Action(Of Form)())
        Dim queue As New Queue(Of Action(Of Form))(steps)
        Dim last As Form = Nothing
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim top As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Visible AndAlso f.Modal)
                                   If top Is Nothing OrElse top Is last Then Return
                                   last = top
                                   Dim [step] = queue.Dequeue()
                                   If queue.Count = 0 Then timer.Stop()
                                   ' Run outside the tick, so that a dialog the step opens is answered too.
                                   top.BeginInvoke(Sub()
                                                       Try
                                                           [step](top)
                                                       Catch ex As Exception
                                                           m_StepFailure = ex
                                                           top.Close()
                                                       End Try
                                                   End Sub)
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>
    ''' A step that clicks the dialog's button with this text (OK, Yes, No ...).
    ''' </summary>
    Public Function Click(ByVal text As String) As Action(Of Form)
        Return Sub(f) FindButton(f, text).PerformClick()
    End Function

    Private Function FindButton(ByVal parent As Control, ByVal text As String) As Button
        For Each c As Control In parent.Controls
            If TypeOf c Is Button AndAlso c.Text.Replace("&", "") = text Then Return CType(c, Button)
            Dim inner As Button = FindButton(c, text)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A step that types a full path into a file dialog and confirms it.
    ''' </summary>
    Public Function ChooseFile(ByVal path As String, ByVal button As String) As Action(Of Form)
        Return Sub(f)
                   FindCombo(f).Text = path
                   FindButton(f, button).PerformClick()
               End Sub
    End Function

    Private Function FindCombo(ByVal parent As Control) As ComboBox
        For Each c As Control In parent.Controls
            If TypeOf c Is ComboBox AndAlso CType(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDown Then Return CType(c, ComboBox)
            Dim inner As ComboBox = FindCombo(c)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function
End Module
