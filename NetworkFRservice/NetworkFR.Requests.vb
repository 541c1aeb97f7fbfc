Imports System.Xml

Partial Public Class NetworkFR
    Inherits System.ServiceProcess.ServiceBase

    Partial Public Class Client

        ''' <summary>
        ''' Переводит русские буквы в латинские; остальные символы остаются как есть.
        ''' </summary>
        Function Translit(ByVal text As String) As String
            ' The two tables line up by index: the letter's position in cyrillic picks its Latin
            ' spelling. For example, "щ" sits at index 25 and gives "shch", "ё" gives "e", and "ъ"
            ' gives "", so it is dropped.
            Dim cyrillic As String = "абвгдеёжзийклмнопрстуфхцчшщъыьэюя"
            Dim latin() As String = {"a", "b", "v", "g", "d", "e", "e", "zh", "z", "i", "y", "k", "l", "m", "n", "o", "p",
                                     "r", "s", "t", "u", "f", "kh", "ts", "ch", "sh", "shch", "", "y", "'", "e", "yu", "ya"}
            Dim result As New System.Text.StringBuilder
            For Each letter As Char In text
                ' The letter is lowered before the search, so upper and lower case find the same
                ' entry. Any character not in the table, such as a digit, Latin letter or space,
                ' gives -1 and is copied unchanged.
                Dim index As Integer = cyrillic.IndexOf(Char.ToLower(letter))
                If index < 0 Then
                    result.Append(letter)
                ElseIf Char.IsUpper(letter) And latin(index) <> "" Then
                    result.Append(Char.ToUpper(latin(index)(0)) & latin(index).Substring(1))
                Else
                    result.Append(latin(index))
                End If
            Next
            Return result.ToString
        End Function

        ''' <summary>
        ''' Разбирает запрос вида &lt;Request Kind="GETSTATUS" Id="1"&gt;&lt;Row/&gt;&lt;/Request&gt;:
        ''' атрибуты корня заполняют поля клиента, каждый дочерний элемент даёт строку таблицы,
        ''' каждый атрибут строк - столбец. Если это не такой XML, Status получает текст ошибки.
        ''' </summary>
        Function XMLtoDataTable(ByVal body As String) As DataTable
            ' The table is returned even when parsing fails, and it may then hold some columns or
            ' rows. The caller checks Status before it uses the table.
            Dim table As New DataTable("Row")
            Try
                Dim doc As New XmlDocument
                doc.LoadXml(body)
                ' Only the root's attributes set the client's fields, and names outside this list
                ' are ignored. A number that XmlConvert cannot parse throws, which ends the whole
                ' parse in the Catch. Fields assigned before that attribute keep their new values.
                For Each attr As XmlAttribute In doc.DocumentElement.Attributes
                    Select Case attr.Name
                        Case "Id" : Id = XmlConvert.ToInt32(attr.Value)
                        Case "Amount" : Amount = XmlConvert.ToDouble(attr.Value)
                        Case "Offset" : Offset = XmlConvert.ToDouble(attr.Value)
                        Case "Threshold" : Threshold = XmlConvert.ToDouble(attr.Value)
                        Case "Margin" : Margin = XmlConvert.ToDouble(attr.Value)
                        Case "Tolerance" : Tolerance = XmlConvert.ToDouble(attr.Value)
                        Case "Name" : Name = attr.Value
                        Case "Kind" : Kind = attr.Value
                        Case "Label" : Label = attr.Value
                        Case "Description" : Description = attr.Value
                        Case "Note" : Note = attr.Value
                    End Select
                Next
                ' "*" selects only child elements, so text and comments under the root never
                ' become rows.
                Dim rows As XmlNodeList = doc.DocumentElement.SelectNodes("*")
                For Each rowNode As XmlNode In rows
                    ' The first pass collects the union of attribute names across all rows, so
                    ' rows with different attributes share one table. A cell whose attribute is
                    ' absent on its row stays DBNull.
                    For Each attr As XmlAttribute In rowNode.Attributes
                        If Not table.Columns.Contains(attr.Name) Then table.Columns.Add(attr.Name)
                    Next
                Next
                For Each rowNode As XmlNode In rows
                    Dim row As DataRow = table.NewRow()
                    For Each attr As XmlAttribute In rowNode.Attributes
                        ' Every value is stored as text, because the columns were added without a
                        ' type.
                        row(attr.Name) = attr.Value
                    Next
                    table.Rows.Add(row)
                Next
            Catch ex As Exception
                ' A non-empty Status makes the constructor skip every command and reply with this
                ' text. The leading "!" marks it as an error, as FRResult and FRFailure do.
                Status = "!Запрос не разобран: " & ex.Message
            End Try
            Return table
        End Function

        ''' <summary>
        ''' Печать отчёта, который назван в Kind.
        ''' </summary>
        Public Function KKMReport() As String
            Try
                _comApplication = CreateObject("AddIn.DrvFR")
                _comApplication.Password = Id
                Select Case Kind
                    Case "X"
                        _comApplication.PrintReportWithoutCleaning()
                    Case "ZREPORT"
                        _comApplication.PrintReportWithCleaning()
                    Case "READKL"
                        ' Контрольная лента смены, номер которой даёт GetECRStatus в SessionNumber.
                        _comApplication.GetECRStatus()
                        _comApplication.EKLZJournalOnSessionNumber()
                    Case "RETURNREPORT"
                        _comApplication.PrintDepartmentReport()
                    Case "BALREPORT"
                        _comApplication.PrintTaxReport()
                    ' The constructor calls this method only for the five kinds above. It rewrites
                    ' this reply to "UNKNOWN COMMAND".
                    Case Else
                        _comApplication.Disconnect()
                        _comApplication = Nothing
                        Return "UNKNOWN SEQUENCE"
                End Select
                Return FRResult()
            Catch ex As Exception
                Return FRFailure(ex)
            End Try
        End Function

        ''' <summary>
        ''' Открытие смены.
        ''' </summary>
        Public Function FRCommandStart() As String
            Try
                _comApplication = CreateObject("AddIn.DrvFR")
                _comApplication.Password = Id
                _comApplication.OpenSession()
                Return FRResult()
            Catch ex As Exception
                Return FRFailure(ex)
            End Try
        End Function

        ''' <summary>
        ''' Ответ "код;описание" после команды ФР, с "!" впереди при ошибке; отключает драйвер.
        ''' </summary>
        Private Function FRResult() As String
            ' Both values are read before Disconnect, because the object is dropped right after.
            ' For example, code 2 with the description "Смена не открыта, операция невозможна"
            ' gives "!2;Smena ne otkryta, operatsiya nevozmozhna", and code 0 gives "0;" followed
            ' by the description with no "!".
            Dim Success As Integer = CInt(_comApplication.ResultCode)
            Dim ErrorDescription As String = _comApplication.ResultCodeDescription.ToString
            _comApplication.Disconnect()
            _comApplication = Nothing
            If Success <> 0 Then Return "!" & Success.ToString & ";" & Translit(ErrorDescription)
            Return Success.ToString & ";" & Translit(ErrorDescription)
        End Function

        Private Function FRFailure(ByVal ex As Exception) As String
            If _comApplication IsNot Nothing Then _comApplication.Disconnect()
            _comApplication = Nothing
            ' The reply is the whole exception text, stack trace included, transliterated and
            ' prefixed with "!".
            Return "!" & Translit(ex.ToString)
        End Function

    End Class
End Class
