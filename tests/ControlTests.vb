''' <summary>
''' Drives Form1 through its step buttons, slider, arrow and paging keys and mouse wheel, and checks
''' each serial command the controller process receives along with the enabled state of the four
''' step buttons. Each test writes the registry settings and starts the controller, then works on
''' its own STA thread, where Start shows the form and NextCommand reads the received commands in
''' order. The first command after Start is the start position, which most tests read and discard so
''' that the next read sees the command of the action under test.
''' </summary>
Public Class ControlTests

    <Fact>
    Sub ButtonsStepAndStopAtTheLimits()
        ' A start value of 170 lies 10 below the default maximum of 180, so a single +10 step
        ' lands exactly on the limit.
        UseSettings("StartServoValue=170")
        StartController()
        OnOwnThread(Sub()
                        Dim Form = Start()
                        Assert.Equal("170s", NextCommand())
                        Form.ButtonPlusPlus.PerformClick()
                        Assert.Equal("180s", NextCommand())
                        ' At 180 both plus buttons are disabled and both minus buttons stay
                        ' enabled.
                        Assert.Equal({False, False, True, True}, Enabled(Form))
                        Form.ButtonMinus.PerformClick()
                        Assert.Equal("179s", NextCommand())
                        ' At 179 only +10 is disabled, as its full step would pass 180 while +1
                        ' still fits.
                        Assert.Equal({True, False, True, True}, Enabled(Form))
                        ' Setting TargetPosition directly sends nothing and leaves the buttons as
                        ' they were, so -10 can be tried from 5; the expected "0s" shows the step
                        ' is clamped to the minimum instead of going to -5.
                        Form.TargetPosition = 5
                        Form.ButtonMinusMinus.PerformClick()
                        Assert.Equal("0s", NextCommand())
                        Assert.Equal({True, True, False, False}, Enabled(Form))
                        Form.ButtonPlus.PerformClick()
                        Assert.Equal("1s", NextCommand())
                        ' At 1 only -10 stays disabled, mirroring 179 at the upper end.
                        Assert.Equal({True, True, True, False}, Enabled(Form))
                        Form.Close()
                    End Sub)
    End Sub

    ''' <summary>ButtonPlus, ButtonPlusPlus, ButtonMinus, ButtonMinusMinus.</summary>
    Private Function Enabled(Form As Form1) As Boolean()
        ' The order here is the order of every expected array in the tests.
        Return {Form.ButtonPlus.Enabled, Form.ButtonPlusPlus.Enabled, Form.ButtonMinus.Enabled, Form.ButtonMinusMinus.Enabled}
    End Function

    <Fact>
    Sub SliderScrollSendsItsValue()
        UseSettings()
        StartController()
        OnOwnThread(Sub()
                        Dim Form = Start()
                        NextCommand()
                        ' Assigning Value from code raises no Scroll event, so the handler is
                        ' called by reflection as a user drag would call it.
                        Form.TrackBar1.Value = 42
                        Invoke(Form, "TrackBar1_Scroll", Form.TrackBar1, EventArgs.Empty)
                        Assert.Equal("42s", NextCommand())
                        Assert.Equal("42°", Form.TextBox2.Text)
                        Form.Close()
                    End Sub)
    End Sub

    <Fact>
    Sub KeysMoveTheServo()
        UseSettings()
        StartController()
        OnOwnThread(Sub()
                        Dim Form = Start()
                        NextCommand()
                        ' Traced from the start value 90: Up gives 91, Down 90, Right 91, Left 90,
                        ' PageUp 100, PageDown 90, Home 0 and End 180.
                        For Each Expected In {(Keys.Up, "91s"), (Keys.Down, "90s"), (Keys.Right, "91s"), (Keys.Left, "90s"),
                                              (Keys.PageUp, "100s"), (Keys.PageDown, "90s"), (Keys.Home, "0s"), (Keys.End, "180s")}
                            Press(Form, Expected.Item1)
                            Assert.Equal(Expected.Item2, NextCommand())
                        Next
                        ' Up at the maximum still sends a command, clamped to 180.
                        Press(Form, Keys.Up)
                        Assert.Equal("180s", NextCommand())
                        Form.Close()
                    End Sub)
    End Sub

    <Fact>
    Sub DisabledKeysAndWheelAreSwallowed()
        UseSettings("UpDownArrowKeysEnabled=False", "RightLeftArrowKeysEnabled=False", "HomeEndKeysEnabled=False", "PgUpPgDownKeysEnabled=False", "MouseWheelEnabled=False")
        StartController()
        OnOwnThread(Sub()
                        Dim Form = Start()
                        NextCommand()
                        For Each Key In {Keys.Up, Keys.Down, Keys.Right, Keys.Left, Keys.PageUp, Keys.PageDown, Keys.Home, Keys.End}
                            Press(Form, Key)
                        Next
                        ' Half a second with no command shows that none of the eight keys reached
                        ' the servo.
                        Assert.Null(NextCommand(500))
                        ' A delta of 120 is one wheel notch.
                        Dim Wheel As New HandledMouseEventArgs(MouseButtons.None, 0, 0, 0, 120)
                        ' The lower-case name must match the handler as declared, since GetMethod
                        ' compares names case-sensitively.
                        Invoke(Form, "trackbar1_MouseWheel", Form.TrackBar1, Wheel)
                        ' Handled set to True shows the handler consumed the notch instead of
                        ' letting it move the slider.
                        Assert.True(Wheel.Handled)
                        Form.Close()
                    End Sub)
    End Sub

    ''' <summary>A key as the form takes it: ProcessCmdKey first, then Form1_KeyDown through KeyPreview.</summary>
    Private Sub Press(Form As Form1, Key As Keys)
        ' ProcessCmdKey returns True when it has consumed the key; only otherwise does the key
        ' reach Form1_KeyDown, as it would in the running form.
        If Not Invoke(Form, "ProcessCmdKey", New Message(), Key) Then Invoke(Form, "Form1_KeyDown", Form, New KeyEventArgs(Key))
    End Sub
End Class
