' Sends the rows of a DataTable to a late-bound COM object created by ProgID and reports the
' outcome as a string. PrintDG stores the object in the _comApplication field, assigns Id, invokes
' a method and reads back a status, and a matching status ends the call early. Otherwise each row
' has its empty cells filled with defaults and picks a method from its column values. A fixed
' closing sequence then runs, a result code and description are read, and the object is released.
Imports System.Math
Imports System.Data.SqlClient
Imports System.ServiceProcess

Partial Public Class NetworkFR
    Inherits System.ServiceProcess.ServiceBase

    Partial Public Class Client

        Public Function PrintDG(ByVal tabznach As DataTable) As String
            Dim valz As String
            Try
                Dim resultCode As Integer = 0
                Dim resultDescription As String = ""
                _comApplication = CreateObject(StringTable.StringLookup.GetString(92), "")
                'Соединение

                CallByName(_comApplication, StringTable.StringLookup.GetString(650), CallType.Let, Id)
                CallByName(_comApplication, StringTable.StringLookup.GetString(670), CallType.Method)
                valz = CallByName(_comApplication, StringTable.StringLookup.GetString(698), CallType.Get).ToString()
                ' If the status read back equals lookup 390, the object is closed with method 750
                ' and lookup 602 is returned without reading the table.
                If (valz = StringTable.StringLookup.GetString(390)) Then
                    CallByName(_comApplication, StringTable.StringLookup.GetString(750), CallType.Method)
                    _comApplication = Nothing
                    Return StringTable.StringLookup.GetString(602)
                Else
                    CallByName(_comApplication, StringTable.StringLookup.GetString(650), CallType.Let, Id)
                    For Each elemz As Object In tabznach.Rows
                        ' DBNull cells are overwritten in the DataRow itself, so the caller's
                        ' table is changed. Four columns default to lookup 390 and column 3646 to
                        ' an empty string, which keeps the later comparisons and CInt calls away
                        ' from DBNull.
                        If (elemz(StringTable.StringLookup.GetString(3670)) Is DBNull.Value) Then elemz(StringTable.StringLookup.GetString(3670)) = StringTable.StringLookup.GetString(390)
                        If (elemz(StringTable.StringLookup.GetString(4460)) Is DBNull.Value) Then elemz(StringTable.StringLookup.GetString(4460)) = StringTable.StringLookup.GetString(390)
                        If (elemz(StringTable.StringLookup.GetString(3658)) Is DBNull.Value) Then elemz(StringTable.StringLookup.GetString(3658)) = StringTable.StringLookup.GetString(390)
                        If (elemz(StringTable.StringLookup.GetString(1610)) Is DBNull.Value) Then elemz(StringTable.StringLookup.GetString(1610)) = StringTable.StringLookup.GetString(390)
                        If (elemz(StringTable.StringLookup.GetString(3646)) Is DBNull.Value) Then elemz(StringTable.StringLookup.GetString(3646)) = ""

                        ' Column 4460 is only sent when it differs from the default. It must then
                        ' convert to Integer, or CInt throws into the Catch and the remaining rows
                        ' are skipped.
                        If Not (elemz(StringTable.StringLookup.GetString(4460)) = StringTable.StringLookup.GetString(390)) Then
                            CallByName(_comApplication, StringTable.StringLookup.GetString(4476), CallType.Let, CInt(elemz(StringTable.StringLookup.GetString(4460))))
                            CallByName(_comApplication, StringTable.StringLookup.GetString(4508), CallType.Method)
                        End If

                        CallByName(_comApplication, StringTable.StringLookup.GetString(3746), CallType.Let, elemz(StringTable.StringLookup.GetString(3646)))
                        ' Precedence: column 3670 equal to lookup 476 wins, then column 3658 equal
                        ' to 476, then column 1610 still at the default. Only otherwise is 1610
                        ' converted and passed as an integer.
                        If elemz(StringTable.StringLookup.GetString(3670)) = StringTable.StringLookup.GetString(476) Then
                            ' Mid with start 1 and length 12 keeps the first 12 characters, so a
                            ' 20-character value is cut to 12 and a 5-character one passes whole.
                            CallByName(_comApplication, StringTable.StringLookup.GetString(3968), CallType.Let, Mid(CStr(elemz(StringTable.StringLookup.GetString(3646))), 1, 12))
                            CallByName(_comApplication, StringTable.StringLookup.GetString(3986), CallType.Method)
                        Else
                            If elemz(StringTable.StringLookup.GetString(3658)) = StringTable.StringLookup.GetString(476) Then
                                CallByName(_comApplication, StringTable.StringLookup.GetString(4014), CallType.Method)
                            ElseIf elemz(StringTable.StringLookup.GetString(1610)) = StringTable.StringLookup.GetString(390) Then
                                CallByName(_comApplication, StringTable.StringLookup.GetString(4048), CallType.Method)
                            Else
                                CallByName(_comApplication, StringTable.StringLookup.GetString(1490), CallType.Let, CInt(elemz(StringTable.StringLookup.GetString(1610))))
                                CallByName(_comApplication, StringTable.StringLookup.GetString(4074), CallType.Method)
                            End If
                        End If
                    Next

                    ' This tail runs whatever the row count, so an empty table still triggers it:
                    ' text lookup 4214 with method 4048, the text is cleared, then property 4476
                    ' is set to 5 and method 4508 is called.
                    CallByName(_comApplication, StringTable.StringLookup.GetString(3746), CallType.Let, StringTable.StringLookup.GetString(4214))
                    CallByName(_comApplication, StringTable.StringLookup.GetString(4048), CallType.Method)
                    CallByName(_comApplication, StringTable.StringLookup.GetString(3746), CallType.Let, "")
                    CallByName(_comApplication, StringTable.StringLookup.GetString(4476), CallType.Let, 5)
                    CallByName(_comApplication, StringTable.StringLookup.GetString(4508), CallType.Method)
                    ' When Name equals lookup 482, no further call is made here. Lookup 476 sets
                    ' property 4372 to True and any other name sets it to False, before method
                    ' 4390.
                    If (Name = StringTable.StringLookup.GetString(482)) Then
                    ElseIf (Name = StringTable.StringLookup.GetString(476)) Then
                        CallByName(_comApplication, StringTable.StringLookup.GetString(4372), CallType.Let, True)
                        CallByName(_comApplication, StringTable.StringLookup.GetString(4390), CallType.Method)
                    Else
                        CallByName(_comApplication, StringTable.StringLookup.GetString(4372), CallType.Let, False)
                        CallByName(_comApplication, StringTable.StringLookup.GetString(4390), CallType.Method)
                    End If
                    ' Both results are read before method 750 and Nothing release the object. A
                    ' non-numeric code makes CInt throw into the Catch.
                    resultCode = CInt(CallByName(_comApplication, StringTable.StringLookup.GetString(1256), CallType.Get))
                    resultDescription = CallByName(_comApplication, StringTable.StringLookup.GetString(1280), CallType.Get).ToString()
                    CallByName(_comApplication, StringTable.StringLookup.GetString(750), CallType.Method)
                    _comApplication = Nothing

                    ' For example, code 0 and description D give "0", then lookup 1326, then
                    ' Translit(D).
                    valz = resultCode.ToString() & StringTable.StringLookup.GetString(1326) & Translit(resultDescription)
                End If
            Catch ex As Exception
                ' _comApplication is Nothing if CreateObject failed, hence the check before method
                ' 750. The full exception text, stack trace included, follows lookup 916.
                If _comApplication IsNot Nothing Then CallByName(_comApplication, StringTable.StringLookup.GetString(750), CallType.Method)
                _comApplication = Nothing
                valz = StringTable.StringLookup.GetString(916) & Translit(ex.ToString())
            End Try
            Return valz
        End Function
    End Class
End Class
