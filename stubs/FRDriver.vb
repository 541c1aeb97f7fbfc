' Stand-in for the second register driver "AddIn.FRDriver" (a device, not rebuilt here): connects
' with the settings that the "AddIn.DrvFR" stand-in keeps. Only the members that KKMCommand calls.
Imports System.Runtime.InteropServices

<ProgId("AddIn.FRDriver")>
Public Class FRDriver

    Public Id As Object
    Public ConnectionType As Integer
    Public ComNumber As Integer
    Public ResultCode As Integer
    Public ResultCodeDescription As String = ""

    Public Function Connect() As Integer
        ConnectionType = DrvFR.Setting("ConnectionType", 0)
        ComNumber = DrvFR.Setting("ComNumber", 1)
        ResultCode = 0
        ResultCodeDescription = "Ошибок нет"
        Return ResultCode
    End Function

    Public Function DisConnect() As Integer
        Return ResultCode
    End Function

End Class
