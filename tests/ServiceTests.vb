Imports System.Xml
Imports Microsoft.Win32
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit builds a new instance for every test, so each test gets a freshly started service that
''' Dispose stops; tests run one at a time because they share the lock file, PATH and registry keys.
''' </summary>
Public Class ServiceTests
    Implements IDisposable

    ReadOnly service As New RunningService

    Public Sub Dispose() Implements IDisposable.Dispose
        service.Dispose()
    End Sub

    Function Request(ByVal kind As String) As String
        ' Wraps a kind with an Id and one Row; requests lacking these are answered "OK" without
        ' running anything.
        Return service.Post("<Request Kind=""" & kind & """ Id=""1""><Row/></Request>")
    End Function

    <Fact>
    Sub GetStatusAnswersTheStatusPropertiesAsSettingsXml()
        Dim settings As New XmlDocument
        settings.LoadXml(Request("GETSTATUS"))
        ' 56 status entries are expected.
        Assert.Equal(56, settings.SelectNodes("/Settings/ShortStatus").Count)
        Assert.Equal("Zakrytaya smena", settings.SelectSingleNode("/Settings/ShortStatus[@CodeName='StatusProperty2']/@value1").Value)
    End Sub

    <Fact>
    Sub GetSumInCashAnswersNothingWithoutAConnectionElseTheResult()
        ' ConnectionType 1 gives the result code and text, while 0 gives an empty answer.
        For Each pair In {Tuple.Create(1, "0;Oshibok net"), Tuple.Create(0, "")}
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\ShtrihM\DrvFR")
                key.SetValue("ConnectionType", pair.Item1, RegistryValueKind.DWord)
                ' Flushed so the separate service process sees the new value.
                key.Flush()
            End Using
            Assert.Equal(pair.Item2, Request("GET_SUMINCASH"))
        Next
    End Sub

    <Fact>
    Sub EachReportKindPrintsItsReport()
        ' The shift is opened first, so the reports print within shift 1.
        Request("FRStart")
        For Each pair In {Tuple.Create("X", "СУТОЧНЫЙ ОТЧЕТ БЕЗ ГАШЕНИЯ"), Tuple.Create("ZREPORT", "СУТОЧНЫЙ ОТЧЕТ С ГАШЕНИЕМ, СМЕНА 1"),
                          Tuple.Create("READKL", "КОНТРОЛЬНАЯ ЛЕНТА СМЕНЫ 1"), Tuple.Create("RETURNREPORT", "ОТЧЕТ ПО ОТДЕЛАМ"),
                          Tuple.Create("BALREPORT", "ОТЧЕТ ПО НАЛОГАМ")}
            Assert.Equal("0;Oshibok net", Request(pair.Item1))
            Assert.Equal(pair.Item2, service.LastPrinted())
        Next
    End Sub

    <Fact>
    Sub FRStartOpensTheShiftOnceAndAnswersTheRefusalAfter()
        Assert.Equal("0;Oshibok net", Request("FRStart"))
        Assert.Equal("ОТКРЫТИЕ СМЕНЫ 1", service.LastPrinted())
        ' A second opening is refused; refusals and failures begin with "!".
        Assert.Equal("!1;Smena otkryta, operatsiya nevozmozhna", Request("FRStart"))
    End Sub

    <Fact>
    Sub UnreadableXmlRequestsWithoutRowsUnknownKindsAndFailuresAreAnswered()
        ' The element is never closed, so the XML cannot be read.
        Assert.StartsWith("!", service.Post("<Request Kind=""X"">"))
        Assert.StartsWith("!", Request("ERROR"))
        Assert.Equal("OK", service.Post("<Request Kind=""X"" Id=""1""/>"))
        Assert.Equal("OK", Request("NOSUCHKIND"))
        ' The tape starts empty, and nothing printed keeps it empty.
        Assert.Null(service.LastPrinted())
    End Sub

End Class
