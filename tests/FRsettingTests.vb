Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Xunit

Public Class FRsettingTests
    Implements IDisposable

    ''' <summary>
    ''' Collects every modal form the timer answered, so tests can count the dialogs the window
    ''' raised; the counts hold only if each dialog closes before the next tick, since a modal form
    ''' still open would be added again.
    ''' </summary>
    ReadOnly answered As New List(Of Form)
    ''' <summary>
    ''' A Windows Forms timer ticks through the message loop of the UI thread, so it keeps firing
    ''' while a modal dialog runs its own loop.
    ''' </summary>
    ReadOnly answering As New Timer With {.Interval = 100}
    ''' <summary>
    ''' The result given to each answered dialog: OK unless a test changes it, as the copy test does
    ''' with Cancel.
    ''' </summary>
    Dim answer As DialogResult = DialogResult.OK

    ''' <summary>
    ''' Every modal window over the form (the driver's settings, the message box) is answered with
    ''' OK, or with the answer that a test sets.
    ''' </summary>
    Public Sub New()
        ' The open forms are copied with ToList first, so answering a form does not change the
        ' collection while it is being looped over.
        AddHandler answering.Tick, Sub()
                                       For Each dialog As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList()
                                           answered.Add(dialog)
                                           dialog.DialogResult = answer
                                       Next
                                   End Sub
    End Sub

    ''' <summary>Opens the window as the program does.</summary>
    Function Open() As FRsetting.frsetting
        ' The timer runs before the window is created because opening the window already shows a
        ' modal dialog, and Show would otherwise block on it.
        answering.Start()
        Dim window As New FRsetting.frsetting
        window.Show()
        Return window
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        answering.Dispose()
    End Sub

    <Fact>
    Sub OpenShowsTheDriverSettingsThenEnablesTheCopyButton()
        Using window As FRsetting.frsetting = Open()
            ' Exactly one dialog is expected while opening: the driver's settings.
            Assert.Equal(1, answered.Count)
            Assert.True(window.Controls("Button1").Enabled)
            Assert.NotNull(window.Icon)
        End Using
    End Sub

    <Fact>
    Sub CopyStopsTheServiceCopiesTheSettingsAndStartsItAgain()
        Using service As New RunningService
            Dim before As String = File.ReadAllText(RunningService.Lock)
            ' Written under the current user; the copy is expected to carry it to
            ' HKEY_USERS\.DEFAULT, where the service reads its settings.
            Registry.SetValue("HKEY_CURRENT_USER\Software\ShtrihM\DrvFR\Copied", "Value", "значение")
            Dim window As FRsetting.frsetting = Open()
            ' The click raises a second dialog and leaves the window disposed.
            CType(window.Controls("Button1"), Button).PerformClick()
            Assert.True(window.IsDisposed)
            Assert.Equal(2, answered.Count)
            ' The service is started again in the background, so its port is awaited before
            ' reading settings or posting.
            service.WaitUntilAnswering()
            Assert.Equal("значение", Registry.GetValue("HKEY_USERS\.DEFAULT\Software\ShtrihM\DrvFR\Copied", "Value", Nothing))
            ' A changed lock file shows that the service went through a stop and a start.
            Assert.NotEqual(before, File.ReadAllText(RunningService.Lock))
            Assert.Equal("OK", service.Post("<Request Kind=""X""/>"))

            ' With no settings to copy (the driver's window cancelled), the copy fails and the
            ' service is started again all the same.
            Registry.CurrentUser.DeleteSubKeyTree("Software\ShtrihM")
            ' Cancelling the driver's window leaves no ShtrihM key behind, so the copy has nothing
            ' to open and throws.
            answer = DialogResult.Cancel
            window = Open()
            Assert.Throws(Of NullReferenceException)(Sub() CType(window.Controls("Button1"), Button).PerformClick())
            window.Dispose()
            ' The service must answer again even though the copy failed.
            service.WaitUntilAnswering()
            Assert.Equal("OK", service.Post("<Request Kind=""X""/>"))
        End Using
    End Sub

    <Fact>
    Sub CancelClosesTheWindow()
        Dim window As FRsetting.frsetting = Open()
        CType(window.Controls("Button2"), Button).PerformClick()
        Assert.True(window.IsDisposed)
    End Sub

    <Fact>
    Sub CopyToMergesValuesOfEveryKindAndSubkeysAndKeepsWhatOnlyTheDestinationHolds()
        Using root As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\FRsettingTests"),
              src As RegistryKey = root.CreateSubKey("src"), dst As RegistryKey = root.CreateSubKey("dst")
            src.SetValue("Text", "строка", RegistryValueKind.String)
            src.SetValue("Number", 42, RegistryValueKind.DWord)
            src.SetValue("Big", 1L << 40, RegistryValueKind.QWord)
            src.SetValue("Bytes", New Byte() {1, 2, 3}, RegistryValueKind.Binary)
            src.SetValue("Lines", New String() {"a", "b"}, RegistryValueKind.MultiString)
            src.SetValue("Path", "%HOME%/fr", RegistryValueKind.ExpandString)
            src.CreateSubKey("Sub\Deeper").SetValue("Inner", "x")
            ' "Number" exists here as a string, so the merge must replace the kind as well as the
            ' value.
            dst.SetValue("Number", "old")
            dst.SetValue("OnlyHere", "stays")
            dst.CreateSubKey("OnlyHereKey")

            ' CopyTo is shared, so it is tested on scratch keys without opening the window.
            FRsetting.frsetting.CopyTo(src, dst)

            For Each name As String In src.GetValueNames()
                ' Kinds are compared too, so an ExpandString or QWord value must not arrive as a
                ' plain string or DWord.
                Assert.Equal(src.GetValueKind(name), dst.GetValueKind(name))
                Assert.Equal(src.GetValue(name), dst.GetValue(name))
            Next
            Assert.Equal("x", dst.OpenSubKey("Sub\Deeper").GetValue("Inner"))
            Assert.Equal("stays", dst.GetValue("OnlyHere"))
            Assert.NotNull(dst.OpenSubKey("OnlyHereKey"))
        End Using
        ' The scratch tree is deleted only after the Using block has closed every handle to it.
        Registry.CurrentUser.DeleteSubKeyTree("Software\FRsettingTests")
    End Sub

End Class
