' Runs one fiscal-register command through a late-bound COM driver object and turns the outcome
' into a reply string. KKMCommand creates the driver, connects it with the client's Id, chooses
' the action from Kind, and disconnects and clears _comApplication on each return path. Replies
' come in four shapes. A driver error gives "!" plus the code, ";" and the Translit of its
' description. Success gives the code and description joined by ";". GoodsReceipt returns an XML
' document, and a connection type of "0" gives an empty string.
Imports System.IO
Imports System.Text
Imports System.Xml

Partial Public Class NetworkFR
    Inherits System.ServiceProcess.ServiceBase

    Partial Public Class Client

        Public Function KKMCommand() As String
            Try
                Dim Success As Integer = 0
                Dim ErrorDescription As String = ""

                ' _comApplication is a class field, so each call builds and releases its own
                ' driver object rather than reusing one from an earlier call.
                _comApplication = CreateObject("AddIn.FRDriver") 'Создаем обьект
                _comApplication.Id = Id
                _comApplication.Connect()
                Dim ConnectionType As String = _comApplication.ConnectionType.ToString()
                Dim ComNumber As String = _comApplication.ComNumber.ToString()

                ' Stops before any command runs and returns an empty string, which callers get
                ' instead of a result code.
                If ConnectionType = "0" Then
                    _comApplication.DisConnect()
                    _comApplication = Nothing
                    Return ""
                End If
                ' A Kind that matches no case runs nothing and falls through to the generic result
                ' check below.
                Select Case Kind
                    'Выполняется команда X
                    Case "XReport"
                        _comApplication.PrintReportWithoutCleaning()
                    'Выполняется команда Z
                    Case "ZReport"
                        _comApplication.PrintReportWithCleaning()
                    ' The date is set and confirmed before the time is set.
                    Case "TEST"
                        ' Now is read once, so that the date and the time come from the same
                        ' moment even near midnight.
                        Dim moment As Date = Now
                        _comApplication.Date = moment
                        _comApplication.SetDate()
                        _comApplication.ConfirmDate()
                        _comApplication.Time = moment
                        _comApplication.SetTime()
                    Case "GoodsReceipt"
                        Dim Amount As Integer = 0
                        Dim Count As Integer = 0
                        Dim CashierCount As Integer = 1
                        Dim CashierNumber As Integer
                        Dim xmlString As String = ""

                        ' This first query, made with password 1, only reads how many cashiers to
                        ' walk through.
                        _comApplication.Password = 1
                        _comApplication.SinglePayment()
                        CashierCount = CInt(_comApplication.CashierPassword)

                        Dim xmlDoc As New XmlDocument
                        xmlDoc.CreateXmlDeclaration("1.0", Nothing, Nothing)
                        Dim xRoot As XmlNode = xmlDoc.CreateElement("GoodsReceiptResponse")
                        xmlDoc.AppendChild(xRoot)

                        ' If CashierCount is 0 or negative the loop is skipped, and the result
                        ' code checked afterwards is the one from the query above.
                        For CashierNumber = 1 To CashierCount
                            _comApplication.Password = CashierNumber
                            _comApplication.SinglePayment()
                            ' A failed query adds no element for that cashier and ends the walk,
                            ' so the XML holds only the cashiers read before it.
                            If CInt(_comApplication.ResultCode) <> 0 Then Exit For
                            Amount = CInt(_comApplication.Summ1)
                            Count = CInt(_comApplication.Summ4)

                            Dim root As XmlNode = xmlDoc.CreateElement("GoodsReceipt")
                            xmlDoc.DocumentElement.AppendChild(root)

                            Dim attr As XmlAttribute = xmlDoc.CreateAttribute("CashierPassword")
                            attr.Value = CashierNumber.ToString
                            root.Attributes.Append(attr)

                            attr = xmlDoc.CreateAttribute("CheckCount")
                            If Not (Count = 0) Then
                                ' "/" yields a Double, so Amount 1000 and Count 4 give "250",
                                ' while 1000 and 3 give "333.333333333333". A zero Count would
                                ' otherwise divide by zero.
                                attr.Value = (Amount / Count).ToString
                            Else
                                attr.Value = "0"
                            End If
                            root.Attributes.Append(attr)
                        Next

                        ' The loop stops at the first failed cashier query, so this result code is
                        ' that query's, or else the last one's.
                        Success = CInt(_comApplication.ResultCode)
                        ErrorDescription = _comApplication.ResultCodeDescription.ToString
                        If Success <> 0 Then 'Есть ошибка
                            _comApplication.DisConnect()
                            _comApplication = Nothing
                            ' On failure the partly built XML is dropped and only the error reply
                            ' is returned.
                            Return "!" & Success.ToString & ";" & Translit(ErrorDescription)
                        End If
                        _comApplication.DisConnect()
                        _comApplication = Nothing
                        Dim settings As New XmlWriterSettings
                        settings.Indent = True
                        settings.IndentChars = (" ")
                        settings.Encoding = Encoding.UTF8
                        Dim memoryStream As New MemoryStream()

                        Dim writer As XmlWriter = XmlWriter.Create(memoryStream, settings)
                        xmlDoc.WriteTo(writer)
                        writer.Flush()
                        xmlString = Encoding.UTF8.GetString(memoryStream.ToArray())

                        ' Encoding.UTF8 writes a byte-order mark, which GetString keeps as a
                        ' leading character, so that character is cut off to make the reply start
                        ' with "<".
                        If Not (Mid(xmlString, 1, 1) = "<") Then xmlString = Mid(xmlString, 2)
                        Return xmlString
                End Select
                Success = CInt(_comApplication.ResultCode)
                ErrorDescription = _comApplication.ResultCodeDescription.ToString
                If Success <> 0 Then 'Есть ошибка
                    _comApplication.DisConnect()
                    _comApplication = Nothing
                    Return "!" & Success.ToString & ";" & Translit(ErrorDescription)
                End If
                _comApplication.DisConnect()
                _comApplication = Nothing
                ' Success is 0 here, so a successful reply begins with "0;".
                Return Success.ToString & ";" & Translit(ErrorDescription)

            Catch ex As Exception
                If _comApplication IsNot Nothing Then _comApplication.DisConnect()
                _comApplication = Nothing
                ' Any exception, including one from creating or connecting the driver, becomes a
                ' reply starting with "!" that carries no numeric code.
                Return "!" & Translit(ex.ToString)
            End Try
        End Function

    End Class
End Class
