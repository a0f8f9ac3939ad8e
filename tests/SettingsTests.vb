Imports System.Drawing

Public Class SettingsTests

    <Fact>
    Sub WindowPositionIsRestoredResetAndStored()
        StartController()
        OnOwnThread(Sub()
                        UseSettings("XGuiPos=120", "YGuiPos=80")
                        Dim Form = Start()
                        Assert.Equal(New Point(120, 80), Form.Location)
                        ' Moving the form writes its position to the registry at once, without
                        ' waiting for Close.
                        Form.Location = New Point(33, 44)
                        Assert.Equal({"33", "44"}, {REG_GetValue(BeamDiamDirName, "XGuiPos"), REG_GetValue(BeamDiamDirName, "YGuiPos")})
                        Form.Close()
                        ' These coordinates are refused: the form reports one message, moves to
                        ' 0,0 and writes 0,0 back.
                        UseSettings("XGuiPos=-32000", "YGuiPos=-32000")
                        Form = Start()
                        Assert.Equal({"BeamDiam position was not stored properly. It was reset to default"}, Messages)
                        Assert.Equal(New Point(0, 0), Form.Location)
                        Assert.Equal({"0", "0"}, {REG_GetValue(BeamDiamDirName, "XGuiPos"), REG_GetValue(BeamDiamDirName, "YGuiPos")})
                        Form.Close()
                    End Sub)
    End Sub

    <Fact>
    Sub ClosingStoresTheLastPositionWhenChecked()
        UseSettings()
        StartController()
        OnOwnThread(Sub()
                        Dim Form = Start()
                        Form.CheckBox1.Checked = True
                        ' Each change of the checkbox writes StoreLastPosition in upper case.
                        Assert.Equal("TRUE", REG_GetValue(BeamDiamDirName, "StoreLastPosition"))
                        Form.CheckBox1.Checked = False
                        Assert.Equal("FALSE", REG_GetValue(BeamDiamDirName, "StoreLastPosition"))
                        Form.CheckBox1.Checked = True
                        Form.ButtonPlusPlus.PerformClick()
                        Form.Close()
                        ' Read in order: the start value 90, then 100 after the +10 step, then
                        ' "V", which closing sends.
                        Assert.Equal({"90s", "100s", "V"}, {NextCommand(), NextCommand(), NextCommand()})
                        Assert.Equal("100", REG_GetValue(BeamDiamDirName, "StartServoValue"))
                        ' Closing also closes the serial port.
                        Assert.False(CType(Field(Form, "SerialPort"), IO.Ports.SerialPort).IsOpen)
                        Form = Start()
                        Form.ButtonPlus.PerformClick()
                        ' Removing the controller before Close shows that the position is still
                        ' stored, 100 plus 1 gives 101, and that Close raises no error and leaves
                        ' the port closed.
                        StartController(Present:=False)     ' the controller is unplugged
                        Form.Close()
                        Assert.Equal("101", REG_GetValue(BeamDiamDirName, "StartServoValue"))
                        Assert.False(CType(Field(Form, "SerialPort"), IO.Ports.SerialPort).IsOpen)
                    End Sub)
    End Sub

    <Fact>
    Sub InvertedRotationMirrorsTheSliderNotTheServo()
        ' With inversion, each slider value is 180 minus the servo value: limits 20 and 150 give a
        ' slider range of 30 to 160, and start 60 gives 120, while the servo still receives 60.
        UseSettings("InvertRotationDirection=True", "MinServoValue=20", "MaxServoValue=150", "StartServoValue=60", "StoreLastPosition=TRUE")
        StartController()
        OnOwnThread(Sub()
                        Dim Form = Start()
                        Assert.Equal({30, 160, 120}, {Form.TrackBar1.Minimum, Form.TrackBar1.Maximum, Form.TrackBar1.Value})
                        Assert.Equal("60s", NextCommand())
                        ' Slider 160 maps back to servo 20, and slider 155 to servo 25.
                        For Each Expected In {(160, "20s"), (155, "25s")}
                            Form.TrackBar1.Value = Expected.Item1
                            Invoke(Form, "TrackBar1_Scroll", Form.TrackBar1, EventArgs.Empty)
                            Assert.Equal(Expected.Item2, NextCommand())
                        Next
                        Form.Close()
                        Assert.Equal("V", NextCommand())
                        Form = Start()
                        Assert.Empty(Messages)
                        ' The stored servo value 25 is shown again as slider 155, and the restart
                        ' raises no message.
                        Assert.Equal(155, Form.TrackBar1.Value)
                        Assert.Equal("25s", NextCommand())
                        Form.Close()
                    End Sub)
    End Sub

    <Fact>
    Sub RegistryModuleWritesReadsAndDeletes()
        REG_WriteKey("PelraZo\Test", "Name", "Value")
        Assert.Equal("Value", REG_GetValue("PelraZo\Test", "Name"))
        REG_DelKey("PelraZo\Test")
        ' Reading the deleted key shows a message box, so the read runs where the answering timer
        ' closes it; Messages keeps the text after the thread ends.
        OnOwnThread(Sub() Assert.Null(REG_GetValue("PelraZo\Test", "Name")))
        Assert.Equal({"PelraZo\Test Not Found"}, Messages)
    End Sub
End Class
