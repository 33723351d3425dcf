Imports System.Reflection
Imports atsobservercommon.ats
Imports observer

''' <summary>
''' The start as a user sees it: Main from its first line, with the windows answered.
''' </summary>
Public Class StartTests

    ''' <summary>
    ''' The text a message box shows.
    ''' </summary>
    Private Shared Function prompt(ByVal form As Form) As String
        ' The message text is read by reflection from a non-public field of the window; on a
        ' window without msgbox_text, GetField gives Nothing and the read throws.
        Dim field As FieldInfo = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Return CStr(field.GetValue(form))
    End Function

    ''' <summary>
    ''' Sets up observer.db as a user at 4.2.0 has it after the first launch.
    ''' </summary>
    Private Shared Sub launchedbefore(ByVal language As Integer, ByVal monitors As Integer)
        ' newdatafolder also clears mastercloseflag and the shared settings, so each test starts
        ' from the same state.
        newdatafolder()
        File.Copy(datapath & "iobserver.db", datapath & "observer.db")
        Dim data As atsasqlnet.cASQLData = opendata("observer.db")
        ' Setting FIRSTLAUNCH to 1 makes Main skip the language and monitors dialogs, as the
        ' later-launch test shows.
        data.RunOnce("UPDATE SYSTEM SET value='1' WHERE variable='FIRSTLAUNCH'")
        ' The numbers are joined into the SQL as text and stored as the LOCAL rows that Main reads
        ' back.
        data.RunOnce("UPDATE LOCAL SET value='" & language & "' WHERE variable='LANGUAGE'")
        data.RunOnce("UPDATE LOCAL SET value='" & monitors & "' WHERE variable='MONITORS'")
        data.Close()
    End Sub

    <Fact>
    Public Sub FirstLaunchAsksLanguageAndMonitorsThenOpensTheMainWindow()
        newdatafolder()
        Dim monitorstitle As String = Nothing
        ' Each window is answered once: German and OK, then the default monitors choice, then
        ' closing the main window, which lets Main end.
        Dim shown As List(Of Form) = runmain(Sub(form)
                                                 If TypeOf form Is fLanguage Then
                                                     CType(form, fLanguage).RadioButton3.Checked = True
                                                     CType(form, fLanguage).Button1.PerformClick()
                                                 ElseIf TypeOf form Is fMonitors Then
                                                     monitorstitle = form.Text
                                                     CType(form, fMonitors).Button1.PerformClick()
                                                 Else
                                                     form.Close()
                                                 End If
                                             End Sub)

        Assert.Equal({"fLanguage", "fMonitors", "fObserver"}, shown.Select(Function(form) form.GetType().Name))
        ' The German title shows that the language chosen in the first dialog was already in use
        ' when fMonitors read its texts.
        Assert.Equal("Monitore", monitorstitle)
        ' RadioButton3 saves language 2, the unchanged first monitors option saves 1, and
        ' FIRSTLAUNCH is marked so the next start skips the dialogs.
        Assert.Equal("2", scalar("SELECT value FROM LOCAL WHERE variable='LANGUAGE'"))
        Assert.Equal("1", scalar("SELECT value FROM LOCAL WHERE variable='MONITORS'"))
        Assert.Equal("1", scalar("SELECT value FROM SYSTEM WHERE variable='FIRSTLAUNCH'"))
        ' Closing the main window released observer.db.
        Assert.True(released())
    End Sub

    <Fact>
    Public Sub LaterLaunchReadsTheSavedChoicesWithoutDialogs()
        launchedbefore(3, 1)
        ' No dialog shows, so closing the main window is the only answer needed.
        Dim shown As List(Of Form) = runmain(Sub(form) form.Close())

        Assert.Equal({"fObserver"}, shown.Select(Function(form) form.GetType().Name))
        Assert.Equal(3, atslocal.languageused)
        ' Language 3 gives the code turkish, and one monitor keeps the test screen's full
        ' 1280-pixel width.
        Assert.Equal("turkish", atslocal.languagecodeused)
        Assert.Equal(1, atslocal.monitors)
        Assert.Equal(1280, monitorhresolution)
    End Sub

    <Fact>
    Public Sub TooManyMonitorsOffersTheDialogOnceThenEndsWithTheScreenError()
        ' Two monitors on the 1280-pixel-wide test screen give 640 each.
        launchedbefore(1, 2)
        Dim message As String = Nothing
        ' Whatever the second option picks, the test expects the error next rather than the dialog
        ' again.
        Dim shown As List(Of Form) = runmain(Sub(form)
                                                 If TypeOf form Is fMonitors Then
                                                     CType(form, fMonitors).RadioButton2.Checked = True
                                                     CType(form, fMonitors).Button1.PerformClick()
                                                 Else
                                                     message = prompt(form)
                                                     form.Close()
                                                 End If
                                             End Sub)

        ' Only two windows show: the dialog, then the Czech screen error for language 1; Main ends
        ' without the main window and releases observer.db.
        Assert.Equal(2, shown.Count)
        Assert.IsType(Of fMonitors)(shown(0))
        Assert.StartsWith("Rozlišení obrazovky je příliš nízké", message)
        Assert.True(released())
    End Sub

    <Fact>
    Public Sub AnUnknownDataVersionCannotRun()
        ' Main does not run with a VERSION of 9.9.9, and language 0 makes its message English.
        launchedbefore(0, 1)
        Dim data As atsasqlnet.cASQLData = opendata("observer.db")
        data.RunOnce("UPDATE SYSTEM SET value='9.9.9' WHERE variable='VERSION'")
        data.Close()
        Dim message As String = Nothing
        Dim shown As List(Of Form) = runmain(Sub(form)
                                                 message = prompt(form)
                                                 form.Close()
                                             End Sub)

        ' The message box is the only window, and no main window follows.
        Assert.Single(shown)
        Assert.StartsWith("Could not run the application", message)
    End Sub

    <Fact>
    Public Sub UpdaterMessageClosesTheDialogsAndTheMainWindow()
        ' During the first-launch dialogs, Main's check ends the start.
        newdatafolder()
        ' Each shown window gets the updater's message in place of a user's answer.
        Dim shown As List(Of Form) = runmain(Sub(form) deliver(form, fObserver.WM_MASTERCLOSE))
        ' Both dialogs still show before Main stops, and no main window opens.
        Assert.Equal({"fLanguage", "fMonitors"}, shown.Select(Function(form) form.GetType().Name))
        Assert.True(mastercloseflag)
        Assert.True(released())

        ' During the main window, it closes and releases observer.db.
        launchedbefore(0, 1)
        shown = runmain(Sub(form) deliver(form, fObserver.WM_MASTERCLOSE))
        Assert.IsType(Of fObserver)(Assert.Single(shown))
        Assert.True(mastercloseflag)
        Assert.True(released())
    End Sub

End Class
