' Drives a late-bound COM object through one complete run that turns the rows of a DataTable into
' calls on that object, and reports the outcome as a string. Every property write, property read
' and method call goes through CallByName, with member names fetched from
' StringTable.StringLookup. The object sits in the shared field _comApplication for the whole
' call, and the calls follow a fixed order: Id and two status reads, optional preparing calls, a
' start call chosen by Kind, one call group per row, a final group using Offset, Threshold,
' Margin, Tolerance, Amount and Label, then a last step chosen by Name. After each stage the
' result property GetString(1256) is read, and a nonzero code ends the run early with an error
' string. Each exit calls GetString(750) on the object and clears the field.
Imports System.Threading
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports System.ComponentModel
Imports System.ServiceProcess
Imports System.IO.Ports
Imports System.Drawing.Imaging
Imports System.Drawing.Bitmap
Imports System.Drawing.Image
Imports System.Net.Sockets

Imports System.Text

Partial Public Class NetworkFR
     Inherits System.ServiceProcess.ServiceBase


    Partial Public Class Client


        ''' <summary>
        ''' Returns either a result string or an error string; failures inside the Try become return
        ''' values through its Catch. Success text holds the final code, the description after
        ''' Translit, and three counters. Error text starts with GetString(916). The rows of
        ''' tabznach are read and also written, because DBNull cells are replaced in the caller's
        ''' table.
        ''' </summary>
        Public Function PrintCheck(ByVal tabznach As DataTable) As String

            Dim resultCode As Integer

            resultCode = 0
            Dim resultDescription As String = ""

            Try


                ' A new object is created on every call and stored in the shared field
                ' _comApplication. Id is written to it before the first method call.
                _comApplication = CreateObject(StringTable.StringLookup.GetString(92), "")
                CallByName(_comApplication, StringTable.StringLookup.GetString(650), CallType.Let, Id)
                CallByName(_comApplication, StringTable.StringLookup.GetString(670), CallType.Method)
                ' Both status values are read once, as strings, and these copies drive all later
                ' branches; they are not read again after the preparing calls.
                Dim statussys As String = CallByName(_comApplication, StringTable.StringLookup.GetString(698), CallType.Get).ToString
                Dim statussys2 As String = CallByName(_comApplication, StringTable.StringLookup.GetString(716), CallType.Get).ToString

                ' When the first status equals GetString(390), the run stops before any Kind or
                ' row handling and returns the fixed text GetString(602). No result code is read
                ' on this path.
                If statussys = StringTable.StringLookup.GetString(390) Then

                    CallByName(_comApplication, StringTable.StringLookup.GetString(750), CallType.Method)
                    _comApplication = Nothing
                    Return StringTable.StringLookup.GetString(602)

                Else
                    ' The preparing calls run only when Description equals GetString(476). In this
                    ' branch the GetString(3488) call and the pause always happen, while
                    ' GetString(1374) also needs the second status to equal GetString(488).
                    If (statussys = StringTable.StringLookup.GetString(558) And Description = StringTable.StringLookup.GetString(476)) Then
                        CallByName(_comApplication, StringTable.StringLookup.GetString(3488), CallType.Method)
                        If (statussys2 = StringTable.StringLookup.GetString(488)) Then

                            CallByName(_comApplication, StringTable.StringLookup.GetString(1374), CallType.Method)
                        End If
                        ' Thread.Sleep blocks the calling thread for 1000 ms, so a call that takes
                        ' either preparing path lasts at least one second longer.
                        Thread.Sleep(1000)
                    Else
                        ' Reached when the first status differs from GetString(558) or Description
                        ' differs. Only the GetString(1374) call and the pause remain, and both
                        ' need Description to equal GetString(476) and the second status to equal
                        ' GetString(488).
                        If statussys2 = StringTable.StringLookup.GetString(488) And Description = StringTable.StringLookup.GetString(476) Then
                            CallByName(_comApplication, StringTable.StringLookup.GetString(1374), CallType.Method)

                            Thread.Sleep(1000)

                        End If

                    End If
                End If
                ' Id is written again here, and the same write precedes each row group and the
                ' final group below.
                CallByName(_comApplication, StringTable.StringLookup.GetString(650), CallType.Let, Id)
                ' Kind values GetString(488) and GetString(494) take a short path: Offset is
                ' written and a single method is called. The rows of tabznach are not touched, and
                ' control drops straight to the common result check after the branches.
                If Kind = StringTable.StringLookup.GetString(488) Then

                    CallByName(_comApplication, StringTable.StringLookup.GetString(3514), CallType.Let, Offset)
                    CallByName(_comApplication, StringTable.StringLookup.GetString(3528), CallType.Method)

                Else
                    If Kind = StringTable.StringLookup.GetString(494) Then
                        CallByName(_comApplication, StringTable.StringLookup.GetString(3514), CallType.Let, Offset)
                        CallByName(_comApplication, StringTable.StringLookup.GetString(3552), CallType.Method)

                    Else
                        ' Every other Kind reaches the row path. The four known values map to 0,
                        ' 1, 2 and 3 in GetString(3578). A Kind outside them leaves that property
                        ' unwritten, yet GetString(3600) is still called and the rows are still
                        ' processed.
                        If Kind = StringTable.StringLookup.GetString(476) Then

                            CallByName(_comApplication, StringTable.StringLookup.GetString(3578), CallType.Let, 0)

                        Else
                            If Kind = StringTable.StringLookup.GetString(482) Then

                                CallByName(_comApplication, StringTable.StringLookup.GetString(3578), CallType.Let, 1)
                            Else

                                If Kind = StringTable.StringLookup.GetString(500) Then
                                    CallByName(_comApplication, StringTable.StringLookup.GetString(3578), CallType.Let, 2)
                                Else
                                    If Kind = StringTable.StringLookup.GetString(506) Then

                                        CallByName(_comApplication, StringTable.StringLookup.GetString(3578), CallType.Let, 3)
                                    End If
                                End If
                            End If
                        End If

                        CallByName(_comApplication, StringTable.StringLookup.GetString(3600), CallType.Method)
                        ' The result is read right after the start call, so a nonzero code stops
                        ' the run before any row is sent. The late-bound value is converted
                        ' implicitly to Integer.
                        resultCode = CallByName(_comApplication, StringTable.StringLookup.GetString(1256), CallType.Get)

                        resultDescription = CallByName(_comApplication, StringTable.StringLookup.GetString(1280), CallType.Get).ToString

                        If resultCode <> 0 Then

                            CallByName(_comApplication, StringTable.StringLookup.GetString(750), CallType.Method)
                            _comApplication = Nothing

                            Return StringTable.StringLookup.GetString(916) & resultCode.ToString & StringTable.StringLookup.GetString(1326) & Translit(resultDescription)
                        End If

                        ' Rows are handled in table order, each as its own group of calls. The
                        ' first failing row ends the run, and the rows before it have already been
                        ' passed to the object.
                        For Each row In tabznach.Rows

                            ' Missing cells are filled in place before any comparison, so later
                            ' tests never meet DBNull in these eight columns. Column
                            ' GetString(3842) is not among them. A column name absent from the
                            ' table makes row() throw, and the outer Catch returns the error.
                            If row(StringTable.StringLookup.GetString(3622)) Is System.DBNull.Value Then row(StringTable.StringLookup.GetString(3622)) = StringTable.StringLookup.GetString(390)
                            If row(StringTable.StringLookup.GetString(3646)) Is System.DBNull.Value Then row(StringTable.StringLookup.GetString(3646)) = ""
                            If row(StringTable.StringLookup.GetString(1610)) Is System.DBNull.Value Then row(StringTable.StringLookup.GetString(1610)) = StringTable.StringLookup.GetString(390)
                            If row(StringTable.StringLookup.GetString(3658)) Is System.DBNull.Value Then row(StringTable.StringLookup.GetString(3658)) = StringTable.StringLookup.GetString(390)
                            If row(StringTable.StringLookup.GetString(3670)) Is System.DBNull.Value Then row(StringTable.StringLookup.GetString(3670)) = StringTable.StringLookup.GetString(390)
                            If row(StringTable.StringLookup.GetString(3688)) Is System.DBNull.Value Then row(StringTable.StringLookup.GetString(3688)) = StringTable.StringLookup.GetString(476)
                            If row(StringTable.StringLookup.GetString(3708)) Is System.DBNull.Value Then row(StringTable.StringLookup.GetString(3708)) = StringTable.StringLookup.GetString(390)
                            If row(StringTable.StringLookup.GetString(3722)) Is System.DBNull.Value Then row(StringTable.StringLookup.GetString(3722)) = StringTable.StringLookup.GetString(476)

                            ' The type column GetString(3622) chooses one of three row paths. A
                            ' value matching none of GetString(476), GetString(482) or
                            ' GetString(488) ends the whole run in the final Else.
                            If row(StringTable.StringLookup.GetString(3622)) = StringTable.StringLookup.GetString(476) Then



                                CallByName(_comApplication, StringTable.StringLookup.GetString(650), CallType.Let, Id)
                                CallByName(_comApplication, StringTable.StringLookup.GetString(3746), CallType.Let, row(StringTable.StringLookup.GetString(3646)))
                                ' The cell text is parsed here with the current culture. A value
                                ' that does not parse as a number throws, and the outer Catch
                                ' returns it as an error string.
                                CallByName(_comApplication, StringTable.StringLookup.GetString(3784), CallType.Let, System.Convert.ToDouble(row(StringTable.StringLookup.GetString(3688))))
                                CallByName(_comApplication, StringTable.StringLookup.GetString(3804), CallType.Let, System.Convert.ToDouble(row(StringTable.StringLookup.GetString(3708))))
                                CallByName(_comApplication, StringTable.StringLookup.GetString(3818), CallType.Let, System.Convert.ToInt32(row(StringTable.StringLookup.GetString(3722))))
                                ' A DBNull cell passes this test because it is not Nothing. CStr
                                ' then throws, and the Catch of the whole call answers the error,
                                ' so no line is registered with another line's tax.
                                If row(StringTable.StringLookup.GetString(3842)) IsNot Nothing Then
                                    Dim strVAT As String = CStr(row(StringTable.StringLookup.GetString(3842)))
                                    ' Characters 1 to 4 are used and character 0 is skipped.
                                    ' With "abcde", the values b, c, d, e are sent. With
                                    ' "abc", the index error ends the call in its Catch.
                                    Dim znacVAT As Char() = strVAT.ToCharArray()
                                    CallByName(_comApplication, StringTable.StringLookup.GetString(3852), CallType.Let, znacVAT(1))
                                    CallByName(_comApplication, StringTable.StringLookup.GetString(3864), CallType.Let, znacVAT(2))
                                    CallByName(_comApplication, StringTable.StringLookup.GetString(3876), CallType.Let, znacVAT(3))
                                    CallByName(_comApplication, StringTable.StringLookup.GetString(3888), CallType.Let, znacVAT(4))
                                End If
                                ' The registration method is chosen by the same four Kind values
                                ' used for GetString(3578). For any other Kind none of them is
                                ' called, but the result properties are still read below.
                                If Kind = StringTable.StringLookup.GetString(476) Then

                                    CallByName(_comApplication, StringTable.StringLookup.GetString(3900), CallType.Method)

                                ElseIf Kind = StringTable.StringLookup.GetString(482) Then
                                    CallByName(_comApplication, StringTable.StringLookup.GetString(3912), CallType.Method)
                                ElseIf Kind = StringTable.StringLookup.GetString(500) Then

                                    CallByName(_comApplication, StringTable.StringLookup.GetString(3922), CallType.Method)
                                ElseIf Kind = StringTable.StringLookup.GetString(506) Then

                                    CallByName(_comApplication, StringTable.StringLookup.GetString(3946), CallType.Method)

                                End If

                                ' A nonzero code after a row returns at once. The following rows
                                ' are not sent, and the closing group is skipped.
                                resultCode = CallByName(_comApplication, StringTable.StringLookup.GetString(1256), CallType.Get)
                                resultDescription = CallByName(_comApplication, StringTable.StringLookup.GetString(1280), CallType.Get).ToString

                                If resultCode <> 0 Then

                                    CallByName(_comApplication, StringTable.StringLookup.GetString(750), CallType.Method)
                                    _comApplication = Nothing
                                    Return StringTable.StringLookup.GetString(916) & resultCode.ToString & StringTable.StringLookup.GetString(1326) & Translit(resultDescription)

                                End If
                            Else
                                ' This row type writes no numbers, only the text. One of four
                                ' methods is then picked by flags checked in a fixed order:
                                ' GetString(3670) first, then GetString(3658), then the
                                ' GetString(1610) value.
                                If row(StringTable.StringLookup.GetString(3622)) = StringTable.StringLookup.GetString(482) Then
                                    CallByName(_comApplication, StringTable.StringLookup.GetString(650), CallType.Let, Id)
                                    CallByName(_comApplication, StringTable.StringLookup.GetString(3746), CallType.Let, row(StringTable.StringLookup.GetString(3646)))

                                    If row(StringTable.StringLookup.GetString(3670)) = StringTable.StringLookup.GetString(476) Then
                                        ' Mid with start 1 and length 12 passes at most the first
                                        ' twelve characters. A 20-character text gives characters
                                        ' 1 to 12, and a shorter text is passed whole.
                                        CallByName(_comApplication, StringTable.StringLookup.GetString(3968), CallType.Let, Mid(CStr(row(StringTable.StringLookup.GetString(3646))), 1, 12))
                                        CallByName(_comApplication, StringTable.StringLookup.GetString(3986), CallType.Method)
                                    ElseIf row(StringTable.StringLookup.GetString(3658)) = StringTable.StringLookup.GetString(476) Then
                                        CallByName(_comApplication, StringTable.StringLookup.GetString(4014), CallType.Method)
                                    ElseIf row(StringTable.StringLookup.GetString(1610)) = StringTable.StringLookup.GetString(390) Then
                                        CallByName(_comApplication, StringTable.StringLookup.GetString(4048), CallType.Method)
                                    Else
                                        ' CInt must convert the cell, and non-numeric text throws
                                        ' into the outer Catch. Halves round to even, so 2.5 gives
                                        ' 2 and 3.5 gives 4.
                                        CallByName(_comApplication, StringTable.StringLookup.GetString(1490), CallType.Let, CInt(row(StringTable.StringLookup.GetString(1610))))
                                        CallByName(_comApplication, StringTable.StringLookup.GetString(4074), CallType.Method)
                                    End If

                                    resultCode = CallByName(_comApplication, StringTable.StringLookup.GetString(1256), CallType.Get)
                                    resultDescription = CallByName(_comApplication, StringTable.StringLookup.GetString(1280), CallType.Get).ToString
                                    If resultCode <> 0 Then

                                        CallByName(_comApplication, StringTable.StringLookup.GetString(750), CallType.Method)
                                        _comApplication = Nothing
                                        Return StringTable.StringLookup.GetString(916) & resultCode.ToString & StringTable.StringLookup.GetString(1326) & Translit(resultDescription)

                                    End If
                                Else

                                    If row(StringTable.StringLookup.GetString(3622)) = StringTable.StringLookup.GetString(488) Then
                                        CallByName(_comApplication, StringTable.StringLookup.GetString(650), CallType.Let, Id)
                                        CallByName(_comApplication, StringTable.StringLookup.GetString(3746), CallType.Let, row(StringTable.StringLookup.GetString(3646)))
                                        CallByName(_comApplication, StringTable.StringLookup.GetString(3514), CallType.Let, System.Convert.ToDouble(row(StringTable.StringLookup.GetString(3708))))

                                        ' The same character selection as in the first row type
                                        ' applies. Unlike the Label block below, no inner Try
                                        ' surrounds it.
                                        If row(StringTable.StringLookup.GetString(3842)) IsNot Nothing Then
                                            Dim strVAT As String = CStr(row(StringTable.StringLookup.GetString(3842)))
                                            Dim znacVAT As Char() = strVAT.ToCharArray()
                                            CallByName(_comApplication, StringTable.StringLookup.GetString(3852), CallType.Let, znacVAT(1))
                                            CallByName(_comApplication, StringTable.StringLookup.GetString(3864), CallType.Let, znacVAT(2))
                                            CallByName(_comApplication, StringTable.StringLookup.GetString(3876), CallType.Let, znacVAT(3))
                                            CallByName(_comApplication, StringTable.StringLookup.GetString(3888), CallType.Let, znacVAT(4))
                                        End If
                                        CallByName(_comApplication, StringTable.StringLookup.GetString(4116), CallType.Method)
                                        resultCode = CallByName(_comApplication, StringTable.StringLookup.GetString(1256), CallType.Get) ' Проверка на ошибки

                                        resultDescription = CallByName(_comApplication, StringTable.StringLookup.GetString(1280), CallType.Get).ToString

                                        If resultCode <> 0 Then

                                            CallByName(_comApplication, StringTable.StringLookup.GetString(750), CallType.Method)
                                            _comApplication = Nothing
                                            Return StringTable.StringLookup.GetString(916) & resultCode.ToString & StringTable.StringLookup.GetString(1326) & Translit(resultDescription)
                                        End If
                                    Else

                                        ' An unrecognised row type calls GetString(750) and
                                        ' returns GetString(4136). No result code is read, and
                                        ' earlier rows of the same table have already been passed
                                        ' on.
                                        CallByName(_comApplication, StringTable.StringLookup.GetString(750), CallType.Method)
                                        _comApplication = Nothing

                                        Return StringTable.StringLookup.GetString(4136)


                                    End If
                                End If
                            End If
                        Next
                        ' After the last row, a text from GetString(4214) is written and
                        ' GetString(4048) is called; this is the same method used for rows without
                        ' a GetString(1610) value. The text is then cleared before the final
                        ' group.
                        CallByName(_comApplication, StringTable.StringLookup.GetString(3746), CallType.Let, StringTable.StringLookup.GetString(4214))
                        CallByName(_comApplication, StringTable.StringLookup.GetString(4048), CallType.Method)
                        CallByName(_comApplication, StringTable.StringLookup.GetString(3746), CallType.Let, "")
                        CallByName(_comApplication, StringTable.StringLookup.GetString(650), CallType.Let, Id)
                        CallByName(_comApplication, StringTable.StringLookup.GetString(3514), CallType.Let, Offset)
                        ' Threshold, Margin, Tolerance and Amount are passed as held, with no
                        ' conversion or check here.
                        CallByName(_comApplication, StringTable.StringLookup.GetString(4272), CallType.Let, Threshold)
                        CallByName(_comApplication, StringTable.StringLookup.GetString(4286), CallType.Let, Margin)
                        CallByName(_comApplication, StringTable.StringLookup.GetString(4300), CallType.Let, Tolerance)
                        CallByName(_comApplication, StringTable.StringLookup.GetString(4314), CallType.Let, Amount)
                        ' An empty Label skips these writes. Unlike the row tax text, failures are
                        ' swallowed by the inner Try. With Label "abc", b and c are written, the
                        ' read at index 3 throws, and the last two properties stay unwritten while
                        ' the run goes on.
                        If Label <> "" Then
                            Try
                                Dim znacLabel As Char() = Label.ToCharArray()
                                CallByName(_comApplication, StringTable.StringLookup.GetString(3852), CallType.Let, znacLabel(1))
                                CallByName(_comApplication, StringTable.StringLookup.GetString(3864), CallType.Let, znacLabel(2))
                                CallByName(_comApplication, StringTable.StringLookup.GetString(3876), CallType.Let, znacLabel(3))
                                CallByName(_comApplication, StringTable.StringLookup.GetString(3888), CallType.Let, znacLabel(4))
                            Catch ex As Exception

                            End Try
                        End If
                        CallByName(_comApplication, StringTable.StringLookup.GetString(3746), CallType.Let, "")
                        CallByName(_comApplication, StringTable.StringLookup.GetString(4348), CallType.Method)
                    End If
                End If
                ' This check is shared. It follows GetString(4348) on the row path and the single
                ' method of the short Kind path, so both report failures the same way.
                resultCode = CallByName(_comApplication, StringTable.StringLookup.GetString(1256), CallType.Get)
                resultDescription = CallByName(_comApplication, StringTable.StringLookup.GetString(1280), CallType.Get).ToString
                If resultCode <> 0 Then

                    CallByName(_comApplication, StringTable.StringLookup.GetString(750), CallType.Method)
                    _comApplication = Nothing
                    Return StringTable.StringLookup.GetString(916) & resultCode.ToString & StringTable.StringLookup.GetString(1326) & Translit(resultDescription)
                End If

                ' When Name equals GetString(482), no further call is made. Otherwise
                ' GetString(4372) is set, True for GetString(476) and False for any other Name,
                ' and then GetString(4390) is called.
                If Name = StringTable.StringLookup.GetString(482) Then
                ElseIf Name = StringTable.StringLookup.GetString(476) Then
                    CallByName(_comApplication, StringTable.StringLookup.GetString(4372), CallType.Let, True)
                    CallByName(_comApplication, StringTable.StringLookup.GetString(4390), CallType.Method)
                Else
                    CallByName(_comApplication, StringTable.StringLookup.GetString(4372), CallType.Let, False)
                    CallByName(_comApplication, StringTable.StringLookup.GetString(4390), CallType.Method)
                End If

                ' The three counters are read in this order and converted with CInt. A value that
                ' cannot be converted throws, and the Catch then reports an error although every
                ' device call before it completed.
                Dim thirdNumber As Integer = CInt(CallByName(_comApplication, StringTable.StringLookup.GetString(1996), CallType.Get))
                Dim firstNumber As Integer = CInt(CallByName(_comApplication, StringTable.StringLookup.GetString(3286), CallType.Get))
                Dim secondNumber As Integer = CInt(CallByName(_comApplication, StringTable.StringLookup.GetString(3314), CallType.Get))

                CallByName(_comApplication, StringTable.StringLookup.GetString(750), CallType.Method)
                _comApplication = Nothing

                ' The counters appear in the order first, second, third, which differs from the
                ' read order above. resultCode is 0 here, since any other value returned earlier.
                Return resultCode.ToString & StringTable.StringLookup.GetString(1326) & Translit(resultDescription) & StringTable.StringLookup.GetString(4410) & firstNumber & StringTable.StringLookup.GetString(4422) & secondNumber & StringTable.StringLookup.GetString(4440) & thirdNumber


            Catch ex As Exception
                ' The field can be Nothing when CreateObject itself failed, so it is tested before
                ' GetString(750) is called.
                If _comApplication IsNot Nothing Then CallByName(_comApplication, StringTable.StringLookup.GetString(750), CallType.Method)
                _comApplication = Nothing
                ' Unlike the device error strings, this text holds no result code, only the prefix
                ' and the exception text after Translit.
                Return StringTable.StringLookup.GetString(916) & Translit(ex.ToString)


            End Try

        End Function 'Функция чтобы напечатать чек

    End Class 'Клиенты
End Class 'Класс сервера
