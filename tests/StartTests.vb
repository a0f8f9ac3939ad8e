''' <summary>
''' Checks how Form1 starts and where each start stops: through Harness.Start, which skips the
''' licence check, through a plain Show, which runs the real Form1_Load with its licence check, and
''' as a separate mono process whose dialogs are answered with xdotool. Each test reads the outcome
''' from the texts of the answered message boxes, whether the form was disposed, the state of its
''' serial port, and whether any command reached the controller. The last test gives the process its
''' own HOME so that mono's file-based registry starts from BeamDiam.reg alone.
''' </summary>
Public Class StartTests

    <Fact>
    Sub StartsBehindTheLicenceCheck()
        UseSettings()
        StartController()
        OnOwnThread(Sub()
                        Dim Form = Start()
                        Assert.Equal({0, 180}, {Form.TrackBar1.Minimum, Form.TrackBar1.Maximum})
                        Assert.Equal("90s", NextCommand())
                        ' Start 90 on a range of 0 to 180 gives 90 / 180 = 50%.
                        Assert.Equal("50%", Form.TextBox1.Text)
                        Assert.Equal("90°", Form.TextBox2.Text)
                        Form.Close()
                    End Sub)
    End Sub

    <Fact>
    Sub RefusedLicenceEndsTheStartBeforeThePortOpens()
        UseSettings("StoreLastPosition=TRUE")
        StartController()
        OnOwnThread(Sub()
                        ' A plain Form1 runs its real Form1_Load; with no licence key stored, the
                        ' first box is answered No and the program reports that it will terminate.
                        Dim Form As New Form1
                        Form.Show()
                        Assert.StartsWith("No license key found", Messages(0))
                        Assert.StartsWith("This application will terminate", Messages(1))
                        Assert.Equal(2, Messages.Count)
                        ' The labels and the checkbox set from StoreLastPosition=TRUE show the
                        ' steps before the licence check still ran.
                        Assert.Equal({"+1°", "+10°", "-1°", "-10°", "True"}, {Form.ButtonPlus.Text, Form.ButtonPlusPlus.Text, Form.ButtonMinus.Text, Form.ButtonMinusMinus.Text, Form.CheckBox1.Checked.ToString})
                        Assert.True(Form.IsDisposed)
                        Assert.False(CType(Field(Form, "SerialPort"), IO.Ports.SerialPort).IsOpen)
                    End Sub)
        ' After the thread has ended, one second without a command shows the port never opened.
        Assert.Null(NextCommand(1000))
    End Sub

    <Fact>
    Sub WithoutSettingsTheStartEndsAtTheLicenceCheck()
        ' With the whole tree gone, reading the settings is the first thing to fail, before any
        ' licence message.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(RegistryRoot, False)
        OnOwnThread(Sub()
                        Dim Form As New Form1
                        Form.Show()
                        Assert.Equal("PelraZo\BeamDiam Not Found", Messages(0))
                        Assert.StartsWith("This application will terminate", Messages.Last())
                        Assert.True(Form.IsDisposed)
                    End Sub)
    End Sub

    <Fact>
    Sub NoControllerEndsTheStartWithThePortClosed()
        UseSettings()
        StartController(Present:=False)
        OnOwnThread(Sub()
                        Dim Form = Start()
                        Assert.Equal("No controller found", Messages(0))
                        Assert.True(Form.IsDisposed)
                        Assert.False(CType(Field(Form, "SerialPort"), IO.Ports.SerialPort).IsOpen)
                    End Sub)
    End Sub

    ''' <summary>
    ''' Each case breaks one rule: 181 is above the default maximum 180, -1 is below the default
    ''' minimum 0, and "Yes" is neither True nor False.
    ''' </summary>
    <Theory>
    <InlineData("MinServoValue=181", "MinServoValue has to be smaller than MaxServoValue")>
    <InlineData("StartServoValue=181", "StartServoValue has to be smaller than MaxServoValue")>
    <InlineData("StartServoValue=-1", "StartServoValue has to be greater than MinServoValue")>
    <InlineData("InvertRotationDirection=Yes", "InvertRotationDirection has to be either 'True' or 'False'")>
    Sub ImplausibleSettingsEndTheStart(Setting As String, Message As String)
        UseSettings(Setting)
        StartController()
        OnOwnThread(Sub()
                        Dim Form = Start()
                        Assert.StartsWith(Message, Messages(0))
                        Assert.True(Form.IsDisposed)
                    End Sub)
        Assert.Null(NextCommand(1000))
    End Sub

    ''' <summary>The program as a process, its dialogs answered through the X server.</summary>
    <Fact>
    Sub ProgramStoresAndRefusesAWrongLicenceKey()
        ' A fresh temporary HOME gives mono a registry of its own under .mono/registry, which the
        ' reg-import script fills from BeamDiam.reg.
        Dim Home = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Run("python3", Home, Path.Combine(Repo, "stubs", "reg-import"), Path.Combine(Repo, "src", "BeamDiam.reg")).WaitForExit()
        StartController()
        Dim Program = Run("mono", Home, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WindowsApplication1.exe"))
        Answer("key Return")                ' No license key found: Yes
        Answer("type wrongkey")             ' Please enter a license key
        Answer("key Return")
        Answer("key Return")                ' License key is not valid
        Assert.True(Program.WaitForExit(20000))
        ' The rejected key has still been written to the registry.
        Assert.Contains(">wrongkey<", File.ReadAllText(Path.Combine(Home, ".mono", "registry", "CurrentUser", "pelrazo", "beamdiam", "values.xml")))
        Program = Run("mono", Home, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WindowsApplication1.exe"))
        ' On the second run the stored key is read and refused without asking for a new one.
        Answer("key Return")                ' License key is not valid
        Assert.True(Program.WaitForExit(20000))
        ' Neither run sent any command to the controller.
        Assert.Null(NextCommand(0))
        Directory.Delete(Home, True)
    End Sub

    Private Function Run(Program As String, Home As String, ParamArray Arguments As String()) As Process
        Dim Info As New ProcessStartInfo(Program, String.Join(" ", Arguments)) With {.UseShellExecute = False}
        Info.EnvironmentVariables("HOME") = Home
        Return Process.Start(Info)
    End Function

    ''' <summary>Focuses the program's dialog shown now, then types Keys into it.</summary>
    Private Sub Answer(Keys As String)
        ' The pause gives the dialog time to appear; search --sync then waits for a visible window
        ' named from BeamDiam, and timeout caps that wait at 20 seconds.
        Threading.Thread.Sleep(1500)
        Run("timeout", Nothing, "20 xdotool search --sync --onlyvisible --name ^BeamDiam windowfocus").WaitForExit()
        Run("xdotool", Nothing, Keys).WaitForExit()
    End Sub
End Class
