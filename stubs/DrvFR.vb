' Stand-in for the fiscal register's driver "AddIn.DrvFR" (a device, not rebuilt here): a plain
' model of the register. Its state lives as long as the process; what it prints goes, in order,
' to a tape file (DRVFR_TAPE, or DrvFR.tape.txt in the temp folder). Only the members that the
' programs call.
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.Win32

<ProgId("AddIn.DrvFR")>
Public Class DrvFR

    Const SettingsKey As String = "Software\ShtrihM\DrvFR"

    ' Режим ФР: 4 - смена закрыта, 2 - смена открыта; число закрытых смен; число документов.
    Shared Mode As Integer = 4
    Shared ClosedSessions As Integer = 0
    Shared Documents As Integer = 0

    ''' <summary>
    ''' Password is stored but never checked in this stub. The real driver sends it to the register
    ''' with each command, and the register refuses a wrong one.
    ''' </summary>
    Public Password As Object
    Public NumDevice As Object
    Public SessionNumber As Integer
    Public ResultCode As Integer
    Public ResultCodeDescription As String = ""
    Public ECRAdvancedMode As Integer
    Public ShortStatusProperty3 As String = ""
    Public StatusProperty2 As String = ""
    Public ShortStatusProperty1, ShortStatusProperty2, ShortStatusProperty4,
           ShortStatusProperty5, ShortStatusProperty6, ShortStatusProperty7 As Integer
    Public StatusProperty1, StatusProperty3, StatusProperty4, StatusProperty5, StatusProperty6,
           StatusProperty7, StatusProperty8, StatusProperty9, StatusProperty10, StatusProperty11, StatusProperty12,
           StatusProperty13, StatusProperty14, StatusProperty15, StatusProperty16, StatusProperty17, StatusProperty18,
           StatusProperty19, StatusProperty20, StatusProperty21, StatusProperty22, StatusProperty23, StatusProperty25,
           StatusProperty26, StatusProperty27, StatusProperty29, StatusProperty30, StatusProperty31, StatusProperty32,
           StatusProperty33, StatusProperty34, StatusProperty35, StatusProperty36, StatusProperty37, StatusProperty38,
           StatusProperty39, StatusProperty40, StatusProperty41, StatusProperty42, StatusProperty43, StatusProperty44,
           StatusProperty45, StatusProperty46, StatusProperty47, StatusProperty48, StatusProperty49 As Integer

    ''' <summary>Настройка драйвера из HKCU\Software\ShtrihM\DrvFR или значение по умолчанию.</summary>
    Friend Shared Function Setting(ByVal name As String, ByVal defaultValue As Integer) As Integer
        ' The key is closed after each read: Mono reads a key anew only once no handle holds it.
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(SettingsKey)
            If key Is Nothing Then Return defaultValue
            Return CInt(key.GetValue(name, defaultValue))
        End Using
    End Function

    Private Function Done() As Integer
        Return Refuse(0, "Ошибок нет")
    End Function

    Private Function Refuse(ByVal code As Integer, ByVal description As String) As Integer
        ResultCode = code
        ResultCodeDescription = description
        Return ResultCode
    End Function

    Private Function Print(ByVal text As String) As Integer
        Dim tape As String = Environment.GetEnvironmentVariable("DRVFR_TAPE")
        If String.IsNullOrEmpty(tape) Then tape = Path.Combine(Path.GetTempPath(), "DrvFR.tape.txt")
        File.AppendAllText(tape, text & vbLf)
        Documents += 1
        Return Done()
    End Function

    Private Shared Function ModeText() As String
        If Mode = 2 Then Return "Открытая смена"
        Return "Закрытая смена"
    End Function

    Public Function GetECRStatus() As Integer
        SessionNumber = ClosedSessions
        StatusProperty1 = Mode
        StatusProperty2 = ModeText()
        StatusProperty3 = ClosedSessions
        StatusProperty4 = Documents
        Return Done()
    End Function

    Public Function GetShortECRStatus() As Integer
        ShortStatusProperty1 = Mode
        ShortStatusProperty2 = ECRAdvancedMode
        ShortStatusProperty3 = ModeText()
        Return Done()
    End Function

    Public Function OpenSession() As Integer
        If Mode = 2 Then Return Refuse(1, "Смена открыта, операция невозможна")
        Mode = 2
        Return Print("ОТКРЫТИЕ СМЕНЫ " & (ClosedSessions + 1).ToString)
    End Function

    Public Function PrintReportWithoutCleaning() As Integer
        Return Print("СУТОЧНЫЙ ОТЧЕТ БЕЗ ГАШЕНИЯ")
    End Function

    Public Function PrintReportWithCleaning() As Integer
        If Mode <> 2 Then Return Refuse(2, "Смена не открыта, операция невозможна")
        Mode = 4
        ClosedSessions += 1
        Return Print("СУТОЧНЫЙ ОТЧЕТ С ГАШЕНИЕМ, СМЕНА " & ClosedSessions.ToString)
    End Function

    Public Function EKLZJournalOnSessionNumber() As Integer
        Return Print("КОНТРОЛЬНАЯ ЛЕНТА СМЕНЫ " & SessionNumber.ToString)
    End Function

    Public Function PrintDepartmentReport() As Integer
        Return Print("ОТЧЕТ ПО ОТДЕЛАМ")
    End Function

    Public Function PrintTaxReport() As Integer
        Return Print("ОТЧЕТ ПО НАЛОГАМ")
    End Function

    ''' <summary>
    ''' Disconnect here only resets ResultCode to 0. The real driver closes its connection to the
    ''' register.
    ''' </summary>
    Public Function Disconnect() As Integer
        Return Done()
    End Function

    Public Function ReleaseDevice() As Integer
        Return Done()
    End Function

    ''' <summary>Окно настроек связи с ФР; по OK они сохраняются в HKCU\Software\ShtrihM\DrvFR.</summary>
    Public Function ShowProperties() As Integer
        Using form As New Form, comNumber As New NumericUpDown, connectionType As New NumericUpDown, ok As New Button
            form.Text = "Свойства драйвера ФР"
            form.ClientSize = New Size(260, 110)
            comNumber.Value = Setting("ComNumber", 1)
            connectionType.Value = Setting("ConnectionType", 0)
            ok.Text = "OK"
            ok.DialogResult = DialogResult.OK
            form.AcceptButton = ok
            form.Controls.Add(New Label With {.Text = "ComNumber", .Location = New Point(10, 13)})
            form.Controls.Add(New Label With {.Text = "ConnectionType", .Location = New Point(10, 43)})
            comNumber.Location = New Point(130, 10)
            connectionType.Location = New Point(130, 40)
            ok.Location = New Point(130, 70)
            form.Controls.AddRange({comNumber, connectionType, ok})
            If form.ShowDialog() = DialogResult.OK Then
                Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(SettingsKey)
                    key.SetValue("ComNumber", CInt(comNumber.Value), RegistryValueKind.DWord)
                    key.SetValue("ConnectionType", CInt(connectionType.Value), RegistryValueKind.DWord)
                End Using
            End If
        End Using
        Return Done()
    End Function

End Class
