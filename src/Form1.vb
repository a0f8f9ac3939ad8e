''' <summary>
''' Sets a servo angle through a controller on a serial port, driven by a slider, four step buttons
''' and the keyboard, and keeps the window position and last angle through the REG_ helpers. Load
''' runs a fixed sequence: read the settings, check the license key, validate the limits, mirror the
''' limits if rotation is inverted, restore the window position, open the port and move to the start
''' angle; the checks, the license step and the port step can end the application. Every move goes
''' through GoToPositionAndUpdateInfo, which clamps the angle, sends it as digits followed by "s",
''' shows percent and degrees, and enables or disables the step buttons. All handlers share
''' TargetPosition and the module-level limits, and on close the form can store the angle and sends
''' "V" before closing the port.
''' </summary>
Public Class Form1

#Region "Declarations"
    ' Flags to indicate whether the actions are to be carried out
    Public ServoMoveRequested As Boolean
    Public LCDUpdateRequested As Boolean
    Public PreviousQueueSlotContents As String
    Dim SerialPort As New System.IO.Ports.SerialPort
    ''' <summary>
    ''' Adds the assembly's product version, read from Me.ProductVersion when the form instance is
    ''' constructed.
    ''' </summary>
    Dim _AppTitle As String = "BeamDiam: Beam Diameter Control App. v" & Me.ProductVersion  ' For simplified copying of application to other SW objects (i.e. titles)
    ''' <summary>
    ''' Last requested slider position; in inverted mode it holds the mirrored slider value, not the
    ''' servo angle.
    ''' </summary>
    Public TargetPosition As Integer
    Dim CurrentPosition As Integer
#End Region

#Region "Properties"
    Private Property AppTitle As String
        Get
            Return _AppTitle
        End Get
        Set(ByVal value As String)
            _AppTitle = value
        End Set
    End Property
#End Region

#Region "Methods"

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Timer1.Start()
        ' KeyPreview routes key presses to Form1_KeyDown before the focused trackbar sees them.
        Me.KeyPreview = True
        Me.Icon = My.Resources.Apps_preferences_web_browser_cache
        Me.Text = AppTitle
        TrackBar1.Focus()                   '<--- only way to get trackbar to listen to key press events
        ' Runs before any stored setting, such as LargeChange, the license key or the servo
        ' limits, is used below.
        REG_GetAllValues()
        ' Initialize checkbox if last position is to be stored
        Dim StoreLastPosition As String = REG_GetValue(BeamDiamDirName, "StoreLastPosition")
        ' The null-conditional leaves the box unchecked when the value is absent; setting Checked
        ' raises CheckBox1_CheckedChanged, which writes the same value back.
        If StoreLastPosition?.ToUpper = "TRUE" Then
            CheckBox1.Checked = True
        End If
        ' The captions show the step sizes; LargeChange is also the trackbar's own PageUp/PageDown
        ' step.
        ButtonPlus.Text = "+1°"
        ButtonPlusPlus.Text = "+" & LargeChange & "°"
        ButtonMinus.Text = "-1°"
        ButtonMinusMinus.Text = "-" & LargeChange & "°"
        TrackBar1.LargeChange = LargeChange
        CheckRegistration()
        ' A check that ends the program disposes the form; nothing after it may run.
        If IsDisposed Then Exit Sub
        ' Compares the servo angles from the registry, so it runs before InitializeTrackbar
        ' mirrors the limits.
        PlausibilityChecks()
        If IsDisposed Then Exit Sub
        ' Must come before initServo, because initServo sets TrackBar1.Value, which has to fall
        ' inside the Minimum..Maximum set here.
        InitializeTrackbar()
        CheckGUIPosition()
        SerialConnect()
        If IsDisposed Then Exit Sub
        ' initServo writes to the port, so it can only run after SerialConnect has opened it.
        initServo()
    End Sub

    ''' <summary>
    ''' Setting Handled on the HandledMouseEventArgs stops the trackbar from scrolling with the
    ''' wheel; any value other than "FALSE" leaves the wheel active.
    ''' </summary>
    Private Sub trackbar1_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TrackBar1.MouseWheel
        If MouseWheelEnabled.ToUpper = "FALSE" Then
            Dim handled As HandledMouseEventArgs = DirectCast(e, HandledMouseEventArgs)
            handled.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Saves on every location change, including the -32000 coordinates Windows gives a minimized
    ''' window, which CheckGUIPosition repairs on the next start.
    ''' </summary>
    Private Sub Form1_Move(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.LocationChanged
        REG_WriteKey(BeamDiamDirName, "XGuiPos", Me.Location.X)
        REG_WriteKey(BeamDiamDirName, "YGuiPos", Me.Location.Y)
    End Sub

    Private Sub CheckGUIPosition()
        ' Make sure that the app GUI stays visible on the screen
        If REG_GetValue(BeamDiamDirName, "XGuiPos") = "-32000" Then
            REG_WriteKey(BeamDiamDirName, "XGuiPos", "0")
            REG_WriteKey(BeamDiamDirName, "YGuiPos", "0")
            MsgBox("BeamDiam position was not stored properly. It was reset to default", MsgBoxStyle.Information, AppTitle)
        End If
        ' The stored strings are converted to Integer implicitly to build the Point.
        Me.Location = New System.Drawing.Point(REG_GetValue(BeamDiamDirName, "XGuiPos"), REG_GetValue(BeamDiamDirName, "YGuiPos"))
    End Sub

    Private Sub SerialConnect()
        Try
            With SerialPort
                ' Fixed port with 9600 baud, 8 data bits, no parity and one stop bit; the
                ' controller has to use the same settings.
                .PortName = "COM12"
                .BaudRate = 9600
                .Parity = IO.Ports.Parity.None
                .DataBits = 8
                .StopBits = IO.Ports.StopBits.One
            End With
            SerialPort.Open()
        Catch ex As Exception
            MsgBox("No controller found")
            MsgBox(ex.ToString)
            ' Application.Exit disposes the form, which Form1_Load tests with IsDisposed before
            ' anything is sent.
            Application.Exit()
        End Try
    End Sub

    Private Sub PlausibilityChecks()
        Try
            ' Because of the ElseIf chain, only the first broken rule is reported before the
            ' application ends; the True/False settings are compared upper-cased, so "true" also
            ' passes.
            If MinServoValue > MaxServoValue Then
                MsgBox("MinServoValue has to be smaller than MaxServoValue" & vbNewLine & "Program will close", MsgBoxStyle.Information, AppTitle)
                Application.Exit()
            ElseIf StartServoValue > MaxServoValue Then
                MsgBox("StartServoValue has to be smaller than MaxServoValue" & vbNewLine & "Program will close", MsgBoxStyle.Information, AppTitle)
                StartServoValue = (MaxServoValue + MinServoValue) / 2
                Application.Exit()
            ElseIf StartServoValue < MinServoValue Then
                MsgBox("StartServoValue has to be greater than MinServoValue" & vbNewLine & "Program will close", MsgBoxStyle.Information, AppTitle)
                StartServoValue = (MaxServoValue + MinServoValue) / 2
                Application.Exit()
            ElseIf Not InvertRotationDirection.ToUpper = "TRUE" And Not InvertRotationDirection.ToUpper = "FALSE" Then
                MsgBox("InvertRotationDirection has to be either 'True' or 'False'" & vbNewLine & "Program will close", MsgBoxStyle.Information, AppTitle)
                Application.Exit()
            ElseIf Not MouseWheelEnabled.ToUpper = "TRUE" And Not MouseWheelEnabled.ToUpper = "FALSE" Then
                MsgBox("MouseWheelEnabled has to be either 'True' or 'False'" & vbNewLine & "Program will close", MsgBoxStyle.Information, AppTitle)
                Application.Exit()
            ElseIf Not UpDownArrowKeysEnabled.ToUpper = "TRUE" And Not UpDownArrowKeysEnabled.ToUpper = "FALSE" Then
                MsgBox("UpDownArrowKeysEnabled has to be either 'True' or 'False'" & vbNewLine & "Program will close", MsgBoxStyle.Information, AppTitle)
                Application.Exit()
            End If
        Catch ex As Exception
            ' A setting that is Nothing makes ToUpper throw, and the exception is shown here
            ' without ending the application.
            MsgBox(ex.ToString)
        End Try
    End Sub

    Private Sub CheckRegistration()
        If LicenseKey = "" Then
            Dim MBResult As DialogResult = MessageBox.Show("No license key found" & vbNewLine & "Would you like to enter a registration key now?", AppTitle, MessageBoxButtons.YesNo)
            If MBResult = Windows.Forms.DialogResult.No Then
                MsgBox("This application will terminate" & vbNewLine & "Please contact Ixteren Pelrazo Lasers to obtain a valid licence key", MsgBoxStyle.Information, AppTitle)
                Application.Exit()
            ElseIf MBResult = Windows.Forms.DialogResult.Yes Then
                LicenseKey = InputBox("Please enter a license key", AppTitle)
                ' The entered key is stored before it is checked, so an invalid entry stays stored
                ' and fails the Else branch check on the next start.
                REG_WriteKey(BeamDiamDirName, "LicenseKey", LicenseKey)
                Dim CurrentKey As String = LicenseKey
                ' A key is valid when its decrypted text equals MachineType, MachineSerialNumber
                ' and MachineNumber joined by underscores plus a fixed suffix, which binds it to
                ' one machine.
                Dim DecryptedKey As String = Crypto.Decrypt(CurrentKey, "<LICENSE_PASSPHRASE>") ' Decrypt license key with first constant
                If DecryptedKey = MachineType & "_" & MachineSerialNumber & "_" & MachineNumber & "_" & "IxterenGsL2011" Then
                    MsgBox("License key is valid. The application will now start", MsgBoxStyle.Information, AppTitle)
                Else
                    Dim DecryptedKey1 As String = Crypto.Decrypt(LicenseKey, "<LICENSE_PASSPHRASE>") ' Decrypt license key with first constant
                    If DecryptedKey1 <> MachineType & "_" & MachineSerialNumber & "_" & MachineNumber & "_" & "IxterenGsL2011" Then
                        MsgBox("License key is not valid; this application will terminate" & vbNewLine & "Please contact Ixteren Pelrazo Lasers to obtain a valid licence key", MsgBoxStyle.Critical, AppTitle)
                        Application.Exit()
                    End If
                End If
            End If
        Else
            ' A key that is already stored is checked the same way; a mismatch ends the
            ' application.
            Dim CurrentKey As String = LicenseKey
            Dim DecryptedKey As String = Crypto.Decrypt(CurrentKey, "<LICENSE_PASSPHRASE>") ' Decrypt license key with first constant
            If DecryptedKey <> MachineType & "_" & MachineSerialNumber & "_" & MachineNumber & "_" & "IxterenGsL2011" Then
                MsgBox("License key is not valid; this application will terminate" & vbNewLine & "Please contact Ixteren Pelrazo Lasers to obtain a valid licence key", MsgBoxStyle.Critical, AppTitle)
                Application.Exit()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs before KeyDown and the trackbar's own key handling; returning True swallows a key pair
    ''' whose setting is "FALSE", so neither the form nor the slider moves on it.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        If RightLeftArrowKeysEnabled.ToUpper = "FALSE" AndAlso (keyData = (Keys.Right) Or (keyData = (Keys.Left))) Then
            Return True ' do nothing
        ElseIf UpDownArrowKeysEnabled.ToUpper = "FALSE" AndAlso (keyData = (Keys.Up) Or (keyData = (Keys.Down))) Then
            Return True ' do nothing
        ElseIf HomeEndKeysEnabled.ToUpper = "FALSE" AndAlso (keyData = (Keys.Home) Or (keyData = (Keys.End))) Then
            Return True ' do nothing
        ElseIf PgUpPgDownKeysEnabled.ToUpper = "FALSE" AndAlso (keyData = (Keys.PageUp) Or (keyData = (Keys.PageDown))) Then
            Return True ' do nothing
        Else
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
    End Function


#Region "Button and Trackbar functions"

    ''' <summary>
    ''' Steps one degree toward MaxServoValue and clamps at the limit before sending.
    ''' </summary>
    Private Sub ButtonPlus_Click() Handles ButtonPlus.Click
        If TargetPosition < MaxServoValue Then
            TargetPosition += 1
        Else
            TargetPosition = MaxServoValue
        End If
        GoToPositionAndUpdateInfo(TargetPosition)
    End Sub

    Private Sub ButtonPlusPlus_Click() Handles ButtonPlusPlus.Click
        ' Near the top, the step is cut short so that it lands exactly on the limit: with Max 180
        ' and LargeChange 10, target 175 fails 175 < 170 and goes to 180, while target 165 goes to
        ' 175.
        If TargetPosition < MaxServoValue - LargeChange Then
            TargetPosition += LargeChange
        Else
            TargetPosition = MaxServoValue
        End If
        GoToPositionAndUpdateInfo(TargetPosition)
    End Sub

    Private Sub ButtonMinus_Click() Handles ButtonMinus.Click
        If TargetPosition > MinServoValue Then
            TargetPosition -= 1
        Else
            TargetPosition = MinServoValue
        End If
        GoToPositionAndUpdateInfo(TargetPosition)
    End Sub

    Private Sub ButtonMinusMinus_Click() Handles ButtonMinusMinus.Click
        ' Mirror of the large up-step: with Min 0 and LargeChange 10, target 8 goes to 0 and
        ' target 25 goes to 15.
        If TargetPosition > MinServoValue + LargeChange Then
            TargetPosition -= LargeChange
        Else
            TargetPosition = MinServoValue
        End If
        GoToPositionAndUpdateInfo(TargetPosition)
    End Sub

    Private Sub TrackBar1_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackBar1.Scroll
        Try
            ' The slider value already lies within Minimum..Maximum; an IOException from
            ' SerialPort.Write ends the application here.
            TargetPosition = TrackBar1.Value
            GoToPositionAndUpdateInfo(TargetPosition)
        Catch ex As System.IO.IOException
            MsgBox("Lost connection to controller")
            MsgBox(ex.ToString)
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' For inverted rotation, the limits are mirrored around 180 so that the slider runs opposite
    ''' to the servo: Min 20 and Max 120 become 60 and 160. The temporary keeps the old minimum
    ''' because MinServoValue is overwritten first, and a second call would flip the limits back.
    ''' </summary>
    Public Sub InitializeTrackbar(Optional ByVal InvertedRotation As Boolean = False)
        If InvertRotationDirection.ToUpper = "TRUE" Then
            Dim ServoMinimum As Integer = MinServoValue
            MinServoValue = 180 - MaxServoValue
            MaxServoValue = 180 - ServoMinimum
        End If

        TrackBar1.Minimum = MinServoValue
        TrackBar1.Maximum = MaxServoValue
    End Sub

    Public Sub initServo()
        If InvertRotationDirection.ToUpper = "TRUE" Then
            ' The start angle is mirrored the same way: Start 50 becomes slider 130, and
            ' GoToPositionAndUpdateInfo then sends 180 - 130, so "50s".
            TargetPosition = 180 - StartServoValue
        Else
            TargetPosition = StartServoValue
        End If
        ' Setting Value throws if it lies outside Minimum..Maximum, so InitializeTrackbar must
        ' have run first.
        TrackBar1.Value = TargetPosition
        GoToPositionAndUpdateInfo(TargetPosition)
    End Sub

    Private Sub Form1_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        CurrentPosition = TrackBar1.Value
        ' Marking every key as handled keeps the trackbar from also acting on it, so each press
        ' moves the slider only through the handlers below.
        e.Handled = True
        If e.KeyCode = Keys.Up Or e.KeyCode = Keys.Right Then
            ButtonPlus_Click()
        End If
        If e.KeyCode = Keys.Down Or e.KeyCode = Keys.Left Then
            ButtonMinus_Click()
        End If
        If e.KeyCode = Keys.PageUp Then
            ButtonPlusPlus_Click()
        End If
        If e.KeyCode = Keys.PageDown Then
            ButtonMinusMinus_Click()
        End If
        If e.KeyCode = Keys.Home Then
            ' Home and End jump straight to the limits, which in inverted mode are the mirrored
            ' ones.
            TargetPosition = MinServoValue
            GoToPositionAndUpdateInfo(TargetPosition)
        End If
        If e.KeyCode = Keys.End Then
            TargetPosition = MaxServoValue
            GoToPositionAndUpdateInfo(TargetPosition)
        End If
    End Sub

    ''' <summary>
    ''' The parameter shadows the form's TargetPosition field, so the clamping below changes only
    ''' the local copy.
    ''' </summary>
    Public Sub GoToPositionAndUpdateInfo(ByVal TargetPosition As Integer)
        If TargetPosition > MaxServoValue Then
            TargetPosition = MaxServoValue
        End If
        If TargetPosition < MinServoValue Then
            TargetPosition = MinServoValue
        End If
        ' The clamp comes first because TrackBar.Value throws ArgumentOutOfRangeException for a
        ' value out of range.
        TrackBar1.Value = TargetPosition
        If InvertRotationDirection.ToUpper = "TRUE" Then
            ' The controller receives the real servo angle as decimal digits followed by "s"; with
            ' inversion, slider 130 sends "50s" while TextBox2 shows 130°.
            SerialPort.Write(180 - TrackBar1.Value & "s")
            ' Shows the position as a percent of the slider range: with Min 0 and Max 180, target
            ' 90 gives 100 + Round(100 * -90 / 180) = 50%.
            TextBox1.Text = 100 + Math.Round(100 * (TargetPosition - MaxServoValue) / (MaxServoValue - MinServoValue)) & "%"
            TextBox2.Text = TargetPosition & "°"
        Else
            SerialPort.Write(TargetPosition.ToString & "s")
            TextBox1.Text = 100 + Math.Round(100 * (TargetPosition - MaxServoValue) / (MaxServoValue - MinServoValue)) & "%"
            TextBox2.Text = TargetPosition & "°"
        End If
        ' Gives focus back to the trackbar after a button click has taken it.
        TrackBar1.Focus()
        'Enable and disable buttons according to target position
        If TargetPosition = MaxServoValue Then
            DisablePlusButton()
            DisablePlusPlusButton()
        End If
        If TargetPosition = MinServoValue Then
            DisableMinusButton()
            DisableMinusMinusButton()
        End If
        If TargetPosition < MaxServoValue Then
            EnablePlusButton()
        End If
        If TargetPosition > MinServoValue Then
            EnableMinusButton()
        End If
        If TargetPosition = MaxServoValue - LargeChange Then
            DisablePlusPlusButton()
        End If
        If TargetPosition > MinServoValue + LargeChange - 1 Then
            DisableMinusMinusButton()
        End If
        If TargetPosition > MaxServoValue - LargeChange Then
            DisablePlusPlusButton()
        Else
            EnablePlusPlusButton()
        End If
        If TargetPosition > MinServoValue + LargeChange - 1 Then
            EnableMinusMinusButton()
        Else
            DisableMinusMinusButton()
        End If
    End Sub

    Public Sub DisablePlusButton()
        ButtonPlus.Enabled = False
    End Sub

    Public Sub EnablePlusButton()
        ButtonPlus.Enabled = True
    End Sub
    Public Sub DisablePlusPlusButton()
        ButtonPlusPlus.Enabled = False
    End Sub

    Public Sub EnablePlusPlusButton()
        ButtonPlusPlus.Enabled = True
    End Sub

    Public Sub DisableMinusButton()
        ButtonMinus.Enabled = False
    End Sub

    Public Sub EnableMinusButton()
        ButtonMinus.Enabled = True
    End Sub
    Public Sub DisableMinusMinusButton()
        ButtonMinusMinus.Enabled = False
    End Sub

    Public Sub EnableMinusMinusButton()
        ButtonMinusMinus.Enabled = True
    End Sub

    Private Sub Form1_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' A start that ended before the port opened has moved nothing: no position to store and no
        ' port to close.
        If Not SerialPort.IsOpen Then Exit Sub
        If REG_GetValue(BeamDiamDirName, "StoreLastPosition").ToUpper = "TRUE" Then
            ' The servo angle becomes StartServoValue on the next start, where initServo mirrors
            ' it again for the slider.
            REG_WriteKey(BeamDiamDirName, "StartServoValue", If(InvertRotationDirection.ToUpper = "TRUE", 180 - TargetPosition, TargetPosition))
        End If
        Try
            SerialPort.Write("V")
        Catch ex As Exception
            ' The link to the controller is lost; the port is closed all the same.
        End Try
        SerialPort.Close()
    End Sub
    ''' <summary>
    ''' Closing the form runs Form1_FormClosed, which stores the position and releases the port.
    ''' </summary>
    Private Sub Button1_Click_2(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Saves the choice at once; Form1_FormClosed reads the stored value, not the checkbox, when it
    ''' decides whether to keep the angle.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        If CheckBox1.Checked = True Then
            REG_WriteKey(BeamDiamDirName, "StoreLastPosition", "TRUE")
        ElseIf CheckBox1.Checked = False Then
            REG_WriteKey(BeamDiamDirName, "StoreLastPosition", "FALSE")
        End If

    End Sub
#End Region

#End Region

End Class
