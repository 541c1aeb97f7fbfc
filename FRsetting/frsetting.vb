' Shows the property dialog of a late-bound COM object when the form loads. Button1 copies every
' value and subkey under one current-user registry key into the matching key of the default user
' profile. It stops a Windows service with net before the copy and starts it again afterwards.
' CopyTo walks the tree depth-first.
Imports Microsoft.Win32

Public Class frsetting
    ''' <summary>
    ''' Holds the COM instance created on load so it lives as long as the form.
    ''' </summary>
    Public fr


    Private Sub frsetting_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        fr = CreateObject("Addin.DRvFR")
        fr.ShowProperties()
        Button1.Enabled = True
    End Sub

    Private Sub frsetting_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim p As Process = New Process
        Try
            p.StartInfo.UseShellExecute = False
            ' Waiting for net to exit makes the registry writes begin only after the stop command
            ' has finished.
            p = Process.Start("Net", "Stop NetworkFR")
            If Not p Is Nothing Then p.WaitForExit()
        Finally
            If Not p Is Nothing Then p.Dispose()
        End Try
        Dim RegCU As Microsoft.Win32.RegistryKey
        Dim RegLocalSystem As Microsoft.Win32.RegistryKey




        ' The service is started again even when the copy fails.
        Try
            RegCU = Registry.CurrentUser.OpenSubKey("Software\ShtrihM\")
            ' CreateSubKey opens the key if it exists and creates it otherwise, so a repeated run
            ' overwrites values in place.
            RegLocalSystem = Registry.Users.CreateSubKey(".DEFAULT\Software\ShtrihM\")
            frsetting.CopyTo(RegCU, RegLocalSystem)
            RegCU.Close()
            RegLocalSystem.Close()
        Finally
            Try
                p.StartInfo.UseShellExecute = False
                p = Process.Start("Net", "Start  NetworkFR")
                If Not p Is Nothing Then p.WaitForExit()
            Finally
                If Not p Is Nothing Then p.Dispose()
            End Try
        End Try
        MsgBox("Настройки скопированы")
        Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Close()
    End Sub
    ''' <summary>
    ''' Values are copied before subkeys. Destination entries with the same names are overwritten,
    ''' and entries missing from the source are kept; e.g. source values A and B plus subkey X
    ''' holding C yield A and B in dst and C under dst\X.
    ''' </summary>
    Public Shared Sub CopyTo(ByVal src As Microsoft.Win32.RegistryKey, ByVal dst As Microsoft.Win32.RegistryKey)

        Dim valueName As String
        ' Копируем значения.
        For Each valueName In src.GetValueNames()
            ' Passing GetValueKind keeps each value's stored registry type instead of letting
            ' SetValue infer one.
            dst.SetValue(valueName, src.GetValue(valueName), src.GetValueKind(valueName))
        Next valueName

        ' Рекурсивно выполняем ту же процедуру с подключами.
        Dim subkeyName As String
        For Each subkeyName In src.GetSubKeyNames()
            Dim srcSubkey As Microsoft.Win32.RegistryKey = src.OpenSubKey(subkeyName, False)
            Try
                Using dstSubkey As Microsoft.Win32.RegistryKey = dst.CreateSubKey(subkeyName)
                    CopyTo(srcSubkey, dstSubkey)
                End Using
                ' Опасно опускать здесь секцию Finally: приведёт к утечки реестровых временных дескрипторов.
            Finally
                If Not srcSubkey Is Nothing Then srcSubkey.Dispose()
            End Try
        Next subkeyName

    End Sub
End Class
