' Loads the BeamDiam settings and machine administration values from HKEY_CURRENT_USER into public
' module fields, and provides helpers to write or delete subkeys. REG_GetAllValues calls
' REG_GetValue once per setting. Each call opens the subkey into the shared key field, reads one
' value and closes it again.
Option Explicit On

Imports System
Imports System.Security.Permissions
Imports Microsoft.Win32

Module RegistryHandling

    Public BeamDiamRegistryDirectory As String = "BeamDiam"
    Public RegistryRoot As String = "PelraZo"
    ''' <summary>
    ''' Built once when the module initializes, giving "PelraZo\BeamDiam"; changing RegistryRoot
    ''' afterwards does not update this path.
    ''' </summary>
    Public BeamDiamDirName As String = RegistryRoot & "\" & BeamDiamRegistryDirectory
    Public AdministrationDirName As String = "PelraZo\Administration"
    Public StartServoValue As Integer
    Public MinServoValue As Integer
    Public MaxServoValue As Integer
    Public InvertRotationDirection As String
    Public MouseWheelEnabled As String
    Public UpDownArrowKeysEnabled As String
    Public RightLeftArrowKeysEnabled As String
    Public HomeEndKeysEnabled As String
    Public PgUpPgDownKeysEnabled As String
    Public MachineNumber As String
    Public MachineSerialNumber As String
    Public MachineType As String
    Public LicenseKey As String
    Public LargeChange As Integer

    ''' <summary>
    ''' Shared by the read and write helpers, and each method reopens and closes it, so calls must
    ''' not overlap.
    ''' </summary>
    Private key As RegistryKey

    Public Sub REG_GetAllValues()
        '***** get values  ****
        StartServoValue = REG_GetValue(BeamDiamDirName, "StartServoValue")
        ' A missing value returns Nothing, which becomes 0 in the Integer fields and Nothing in
        ' the String fields; non-numeric text fails the Integer conversion.
        MinServoValue = REG_GetValue(BeamDiamDirName, "MinServoValue")
        MaxServoValue = REG_GetValue(BeamDiamDirName, "MaxServoValue")
        InvertRotationDirection = REG_GetValue(BeamDiamDirName, "InvertRotationDirection")
        MouseWheelEnabled = REG_GetValue(BeamDiamDirName, "MouseWheelEnabled")
        UpDownArrowKeysEnabled = REG_GetValue(BeamDiamDirName, "UpDownArrowKeysEnabled")
        RightLeftArrowKeysEnabled = REG_GetValue(BeamDiamDirName, "RightLeftArrowKeysEnabled")
        HomeEndKeysEnabled = REG_GetValue(BeamDiamDirName, "HomeEndKeysEnabled")
        PgUpPgDownKeysEnabled = REG_GetValue(BeamDiamDirName, "PgUpPgDownKeysEnabled")

        ' Machine identity values come from the separate Administration subkey, not from the
        ' BeamDiam subkey.
        MachineNumber = REG_GetValue(AdministrationDirName, "MachineNumber")
        MachineSerialNumber = REG_GetValue(AdministrationDirName, "MachineSerialNumber")
        MachineType = REG_GetValue(AdministrationDirName, "MachineType")

        LicenseKey = REG_GetValue(BeamDiamDirName, "LicenseKey")
        LargeChange = REG_GetValue(BeamDiamDirName, "LargeChange")
    End Sub

    Public Function REG_GetValue(ByVal DirName As String, ByVal name As String) As String
        ' ====================================================
        ' This Function Read a Key from the Registry
        ' ====================================================

        ' Read the Key
        Try
            ' Opens the path read-only, relative to the current user's hive.
            key = Registry.CurrentUser.OpenSubKey(DirName)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        Try
            If key Is Nothing Then
                MsgBox(DirName & " Not Found")
                ' A missing subkey reads as a missing value.
                Return Nothing
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        ' The stored object is converted to the String return type.
        REG_GetValue = key.GetValue(name)
        key.Close()
    End Function

    ''' <summary>
    ''' CreateSubKey creates any missing levels of the path, so the first write on a new profile
    ''' succeeds; the value is stored as a string.
    ''' </summary>
    Public Sub REG_WriteKey(ByVal DirName As String, ByVal KeyName As String, ByVal KeyValue As String)
        ' ====================================================
        ' This Sub Write a Key in the Registry
        ' ====================================================
        key = Registry.CurrentUser.CreateSubKey(DirName)
        ' Write the Key
        key.SetValue(KeyName, KeyValue)
        key.Close()
    End Sub

    Public Sub REG_DelKey(ByVal DirName As String)
        ' Removes the subkey with every value and child beneath it, and throws if the subkey does
        ' not exist.
        Registry.CurrentUser.DeleteSubKeyTree(DirName)
    End Sub

End Module
