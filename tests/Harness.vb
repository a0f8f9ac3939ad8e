Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Text.RegularExpressions
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs Form1 as the program does behind its licence check, with the controller stand-in on COM12
''' and every message box answered with its last button (OK, or No).
''' </summary>
Module Harness
    ''' <summary>
    ''' Climbs four directories from the test output folder to the repository root, where
    ''' src/BeamDiam.reg and the stubs folder are found.
    ''' </summary>
    Public ReadOnly Repo As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    ''' <summary>
    ''' Texts of the message boxes answered by AnswerMessageBoxes, in order; cleared at the start of
    ''' each OnOwnThread.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' Filled line by line from the controller's standard output on a reader thread and drained by
    ''' NextCommand, which can block until a line arrives.
    ''' </summary>
    Private ReadOnly Commands As New BlockingCollection(Of String)
    Private Controller As Process

    ''' <summary>The settings of src/BeamDiam.reg, then Changes ("Name=Value") under BeamDiam.</summary>
    Public Sub UseSettings(ParamArray Changes As String())
        ' Deletes the whole tree first so values from an earlier test cannot leak in; False
        ' suppresses the error when the tree is absent.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(RegistryRoot, False)
        Dim DirName As String = ""
        For Each Line In File.ReadAllLines(Path.Combine(Repo, "src", "BeamDiam.reg"))
            ' A section header fills group 1 with the key path; a quoted value line such as
            ' "XGuiPos"="0" fills group 2 with XGuiPos and group 3 with 0. Other lines match
            ' neither group and are skipped, and each value goes under the most recent header.
            Dim Match = Regex.Match(Line, "^\[HKEY_CURRENT_USER\\(.+)\]$|^""(.+)""=""(.*)""$")
            If Match.Groups(1).Success Then DirName = Match.Groups(1).Value
            If Match.Groups(2).Success Then REG_WriteKey(DirName, Match.Groups(2).Value, Match.Groups(3).Value)
        Next
        ' Changes are written after the file, so they override its values.
        For Each Change In Changes
            REG_WriteKey(BeamDiamDirName, Change.Split("="c)(0), Change.Split("="c)(1))
        Next
    End Sub

    ''' <summary>Starts the controller stand-in where the program opens COM12, or leaves none there.</summary>
    Public Sub StartController(Optional Present As Boolean = True)
        StopController()
        ' Deleting COM12 lets its reappearance below signal that the new controller is ready, and
        ' draining the queue drops commands left from an earlier test.
        File.Delete("COM12")
        While Commands.TryTake(Nothing) : End While
        If Not Present Then Return
        Controller = Process.Start(New ProcessStartInfo("python3", Path.Combine(Repo, "stubs", "controller")) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        AddHandler Controller.OutputDataReceived, Sub(sender, e) If e.Data IsNot Nothing Then Commands.Add(e.Data)
        Controller.BeginOutputReadLine()
        ' Polls every 50 ms, with no timeout, until the controller has created COM12, so the form
        ' never connects before the port exists.
        While Not New FileInfo("COM12").Exists : Thread.Sleep(50) : End While
    End Sub

    Sub New()
        ' Kills a still-running controller when the test domain unloads.
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() StopController()
    End Sub

    Private Sub StopController()
        If Controller Is Nothing OrElse Controller.HasExited Then Return
        Controller.Kill()
        Controller.WaitForExit()
    End Sub

    ''' <summary>The next command the controller received, or Nothing when none comes in time.</summary>
    Public Function NextCommand(Optional Milliseconds As Integer = 5000) As String
        Dim Command As String = Nothing
        ' On timeout TryTake leaves Command as Nothing; a value of 0 only checks without waiting.
        Commands.TryTake(Command, Milliseconds)
        Return Command
    End Function

    ''' <summary>
    ''' Runs Body on a thread of its own, as Application.Exit ends its thread's message loops for good.
    ''' </summary>
    Public Sub OnOwnThread(Body As Action)
        Dim Failure As Exception = Nothing
        Messages.Clear()
        Dim Runner As New Thread(Sub()
                                     ' A Windows Forms timer ticks only while its own thread pumps
                                     ' messages, as it does inside a message box's modal loop, so
                                     ' boxes shown by Body are answered every 200 ms.
                                     Using Answerer As New Windows.Forms.Timer With {.Interval = 200, .Enabled = True}
                                         AddHandler Answerer.Tick, AddressOf AnswerMessageBoxes
                                         Try
                                             Body()
                                         Catch ex As Exception
                                             Failure = ex
                                         End Try
                                     End Using
                                 End Sub)
        ' Windows Forms needs a single-threaded apartment.
        Runner.SetApartmentState(ApartmentState.STA)
        Runner.Start()
        Runner.Join()
        ' Rethrows on the calling thread with the original stack trace, so the test fails instead
        ' of the exception being lost on the runner thread.
        If Failure IsNot Nothing Then ExceptionDispatchInfo.Capture(Failure).Throw()
    End Sub

    Private Sub AnswerMessageBoxes(sender As Object, e As EventArgs)
        ' ToList copies the open forms first, because clicking a button closes its box and changes
        ' the collection during enumeration.
        For Each Box In Application.OpenForms.OfType(Of Form).Where(Function(F) F.GetType().Name = "MessageBoxForm").ToList()
            Messages.Add(Field(Box, "msgbox_text"))
            ' The buttons array can hold empty slots, so the last filled one is clicked.
            CType(Field(Box, "buttons"), Button()).Last(Function(B) B IsNot Nothing).PerformClick()
        Next
    End Sub

    ''' <summary>Shows a Form1 whose Load runs the steps of Form1_Load that follow the licence check.</summary>
    Public Function Start() As Form1
        Dim Form As New Form1
        ' Removes the designer-wired Form1_Load before Show, so the licence check never runs;
        ' removal only matches a delegate bound to this same instance and method.
        GetType(Form).GetEvent("Load").RemoveEventHandler(Form, [Delegate].CreateDelegate(GetType(EventHandler), Form, "Form1_Load"))
        AddHandler Form.Load, Sub()
                                  REG_GetAllValues()
                                  Invoke(Form, "PlausibilityChecks")
                                  ' An implausible setting makes PlausibilityChecks dispose the
                                  ' form, and the remaining steps are skipped.
                                  If Form.IsDisposed Then Return
                                  Form.InitializeTrackbar()
                                  Invoke(Form, "CheckGUIPosition")
                                  Invoke(Form, "SerialConnect")
                                  ' SerialConnect disposes the form when no controller answers, in
                                  ' which case initServo is not called and no start command is
                                  ' sent.
                                  If Not Form.IsDisposed Then Form.initServo()
                              End Sub
        Form.Show()
        Return Form
    End Function

    Public Function Invoke(Target As Object, Name As String, ParamArray Arguments As Object()) As Object
        ' Includes non-public methods, so private event handlers can be called as the UI would
        ' call them.
        Return Target.GetType().GetMethod(Name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).Invoke(Target, Arguments)
    End Function

    Public Function Field(Target As Object, Name As String) As Object
        ' Finds only non-public instance fields, such as the form's SerialPort or a message box's
        ' text and buttons.
        Return Target.GetType().GetField(Name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Target)
    End Function
End Module
