' Polls a fiscal register through the DrvFR COM driver and reports its status as text. KKMState
' creates the driver in the shared _comApplication field, selects the device by Id and runs a full
' status query. One specific result description short-circuits to a fixed status message.
' Otherwise it runs the short status query and reads seven properties, then reruns the full query
' and reads forty-nine more, writing each as a ShortStatus element under a Settings root. The
' device is released before the XML becomes a string; on any exception it is released and an error
' string is returned.
Imports System.Net.Sockets
Imports System.Net.Mail
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Xml

Partial Public Class NetworkFR
    Inherits System.ServiceProcess.ServiceBase

    Partial Public Class Client

        ''' <summary>
        ''' Запрос состояния ФР
        ''' </summary>
        Function KKMState() As String

            Try
                ' The driver object lives in a class field, not a local, so every exit path below
                ' calls ReleaseDevice and clears the field.
                _comApplication = CreateObject("AddIn.DrvFR")
                _comApplication.NumDevice = Id
                _comApplication.GetECRStatus()
                ' ResultCodeDescription describes the outcome of the GetECRStatus call just made,
                ' and is compared as text below.
                Dim strStateName As String = _comApplication.ResultCodeDescription.ToString()
                Dim strState As String = _comApplication.ECRAdvancedMode().ToString()
                ' On an exact match with this description no XML is built; the device is released
                ' and the fixed message returned.
                If strStateName = "Входные параметры установлены верно" Then
                    _comApplication.ReleaseDevice()
                    _comApplication = Nothing
                    Return "Состояние: Предварительная проверка Ожидание открытиясмены"
                End If

                ' Names are read by late binding through CallByName, so each must match a readable
                ' driver property exactly or the call throws and the Catch branch returns error
                ' text.
                Dim PropertiesStatusCodes As Array = New String() {"ShortStatusProperty1", "ShortStatusProperty2", "ShortStatusProperty3",
                                                  "ShortStatusProperty4", "ShortStatusProperty5", "ShortStatusProperty6", "ShortStatusProperty7"}
                ' ResultCodeDescription and ECRAdvancedMode are in this list, so they appear in
                ' the output among the numbered properties.
                Dim PropertiesStatusName As Array = New String() {"StatusProperty1", "StatusProperty2", "StatusProperty3", "StatusProperty4", "StatusProperty5",
                                                    "StatusProperty6", "StatusProperty7", "StatusProperty8", "StatusProperty9", "StatusProperty10",
                                                    "StatusProperty11", "StatusProperty12", "StatusProperty13", "StatusProperty14", "StatusProperty15",
                                                    "StatusProperty16", "StatusProperty17", "StatusProperty18", "StatusProperty19", "StatusProperty20",
                                                    "StatusProperty21", "StatusProperty22", "StatusProperty23", "ResultCodeDescription", "StatusProperty25",
                                                    "StatusProperty26", "StatusProperty27", "ECRAdvancedMode", "StatusProperty29", "StatusProperty30",
                                                    "StatusProperty31", "StatusProperty32", "StatusProperty33", "StatusProperty34", "StatusProperty35",
                                                    "StatusProperty36", "StatusProperty37", "StatusProperty38", "StatusProperty39", "StatusProperty40",
                                                    "StatusProperty41", "StatusProperty42", "StatusProperty43", "StatusProperty44", "StatusProperty45",
                                                    "StatusProperty46", "StatusProperty47", "StatusProperty48", "StatusProperty49"}
                'Создаем экземпляр класса XmlDocument.
                Dim XMLDocSettings As XmlDocument
                XMLDocSettings = New XmlDocument

                'Добавляем пустое описание XML-документа.
                XMLDocSettings.CreateXmlDeclaration("1.0", Nothing, Nothing)
                'Добавляем корневой элемент.
                Dim RootNodeXML As XmlNode
                RootNodeXML = XMLDocSettings.CreateElement("Settings")
                'Присоединяем корневой элемент к XML-документу.
                XMLDocSettings.AppendChild(RootNodeXML)
                'Создаем вспомогательные переменные.
                Dim NodeXML As XmlNode
                Dim AttributeXML As XmlAttribute

                ' Driver properties reflect the last status command, so the short status query
                ' must be the last one before the short properties are read.
                _comApplication.GetShortECRStatus()
                ' Each short property becomes one ShortStatus child of Settings, e.g.
                ' ShortStatusProperty1 gives CodeName="ShortStatusProperty1" with its value in
                ' value1.
                For Each ab As String In PropertiesStatusCodes
                    Dim val As String = CStr(CallByName(_comApplication, ab, CallType.Get))
                    'Создаем элемент.
                    NodeXML = XMLDocSettings.CreateElement("ShortStatus")
                    XMLDocSettings.DocumentElement.AppendChild(NodeXML)
                    'Создаем атрибут с именем свойства.
                    AttributeXML = XMLDocSettings.CreateAttribute("CodeName")
                    AttributeXML.Value = ab
                    NodeXML.Attributes.Append(AttributeXML)
                    'Создаем атрибут со значением свойства.
                    AttributeXML = XMLDocSettings.CreateAttribute("value1")
                    ' Values pass through Translit before being stored, as the error text does in
                    ' the Catch branch.
                    AttributeXML.Value = Translit(val)
                    NodeXML.Attributes.Append(AttributeXML)
                Next
                ' Reruns the full status query so the following properties reflect it rather than
                ' the short query above.
                _comApplication.GetECRStatus()
                ' Full-status entries use the same ShortStatus element name as the short ones;
                ' only CodeName tells them apart.
                For Each ab As String In PropertiesStatusName
                    Dim val As String = CStr(CallByName(_comApplication, ab, CallType.Get))
                    'Создаем элемент.
                    NodeXML = XMLDocSettings.CreateElement("ShortStatus")
                    'Присоединяем к корневому элементу Settings.
                    XMLDocSettings.DocumentElement.AppendChild(NodeXML)
                    'Создаем атрибут с именем свойства.
                    AttributeXML = XMLDocSettings.CreateAttribute("CodeName")
                    AttributeXML.Value = ab
                    NodeXML.Attributes.Append(AttributeXML)
                    'Создаем атрибут со значением свойства.
                    AttributeXML = XMLDocSettings.CreateAttribute("value1")
                    AttributeXML.Value = Translit(val)
                    NodeXML.Attributes.Append(AttributeXML)
                Next

                'Освобождаем устройство.
                _comApplication.ReleaseDevice()
                ' Released before serialization, so a failure while writing reaches the Catch
                ' branch with the field already Nothing.
                _comApplication = Nothing

                Dim XMLDocSet As String = ""
                Dim SWS As New IO.MemoryStream
                Dim Writer As XmlWriter
                Dim Settings As New XmlWriterSettings
                Settings.Indent = True
                Settings.IndentChars = " "
                Settings.Encoding = System.Text.Encoding.UTF8
                Writer = XmlWriter.Create(SWS, Settings)
                XMLDocSettings.WriteTo(Writer)
                Writer.Flush()
                ' Encoding.UTF8 makes the writer emit a byte order mark, and GetString keeps it as
                ' the first character of the string.
                XMLDocSet = System.Text.Encoding.UTF8.GetString(SWS.ToArray)
                ' Drops the first character unless it is a carriage return, which strips that
                ' leading byte order mark.
                If Mid(XMLDocSet, 1, 1) <> vbCr Then XMLDocSet = Mid(XMLDocSet, 2)

                Return XMLDocSet
            Catch ex As Exception
                ' The guard is needed because the exception may come from CreateObject, or after
                ' the device was already released and the field cleared.
                If _comApplication IsNot Nothing Then _comApplication.ReleaseDevice()
                _comApplication = Nothing
                ' The full exception text, stack trace included, is appended to the failure
                ' message.
                Return "Не удалось запросить состояние" & Translit(ex.ToString)
            End Try
        End Function
    End Class
End Class
