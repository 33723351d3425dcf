Imports System.Runtime.InteropServices
Imports atsasqlnet
Imports atscommon
Imports atsobservercommon.ats

''' <summary>
''' The rules the start rests on.
''' </summary>
Public Class PartsTests

    <Fact>
    Public Sub AFailedStatementReturnsFalseAndTheBlockGoesOn()
        newdatafolder()
        Dim data As cASQLData = opendata("rules.db")
        data.RunOnce("CREATE TABLE T(id INTEGER PRIMARY KEY, name TEXT)")
        data.EnsureAtomicStart()
        Assert.True(data.RunOnce("INSERT INTO T VALUES(1,'a')"))
        ' A duplicate key fails without ending the transaction that EnsureAtomicStart opened, so
        ' the later insert still lands and is committed.
        Assert.False(data.RunOnce("INSERT INTO T VALUES(1,'b')"))
        Assert.False(data.RunOnce("INSERT INTO MISSING VALUES(1)"))
        Assert.True(data.RunOnce("INSERT INTO T VALUES(2,NULL)"))
        data.EnsureAtomicStop()
        data.Close()

        ' Reopening reads what EnsureAtomicStop committed, and rows 1 and 2 are the two inserts
        ' that succeeded.
        data = opendata("rules.db")
        Dim result As cASQLResultSet = data.RunResult("SELECT * FROM T ORDER BY id")
        Assert.True(result.Read)
        Assert.Equal("a", result.Item(1))
        Assert.True(result.Read)
        ' Row 2's NULL name reads as an empty text by default and as Nothing when nulltoempty is
        ' False.
        Assert.Equal("", result.Item(1))
        Assert.Null(result.Item(1, False))
        Assert.False(result.Read)
        ' A query with no rows still reports its two columns.
        Assert.Equal(2, data.RunResult("SELECT * FROM T WHERE id=9").ColumnCount)
        data.Close()
    End Sub

    <Fact>
    Public Sub TextsFollowTheLanguageInUse()
        newdatafolder()
        observerdata = opendata("iobserver.db")
        ' Changing languageused alone is enough, because GetText sees that it differs from the
        ' loaded language and reloads TEXTS.
        atslocal.languageused = 2
        Assert.Equal("Monitore", cLanguage.GetText("fMonitors", 7))
        atslocal.languageused = 3
        Assert.Equal("Monitörler", cLanguage.GetText("fMonitors", 7))
        cLanguage.LoadCommonTexts()
        atslocal.languageused = 0
        Assert.Equal("Monitors", cLanguage.GetText("fMonitors", 7))
        Assert.Equal("", cLanguage.GetText("fMonitors", 99))
        observerdata.Close()
    End Sub

    <Fact>
    Public Sub VersionsOrderPartByPart()
        Assert.Equal(0, cVersion.FromString("4.0.2").CompareTo(New cVersion(4, 0, 2)))
        ' Parts compare as numbers, so 4.0.10 is newer than 4.0.2, though it sorts before it as
        ' text.
        Assert.True(cVersion.FromString("4.0.10").CompareTo(New cVersion(4, 0, 2)) > 0)
        Assert.True(cVersion.FromString("3.9.6").CompareTo(New cVersion(4, 0, 2)) < 0)
    End Sub

    <Fact>
    Public Sub EncryptionRoundTrips()
        Dim secret As String = cCrypt.EncryptString("pässword")
        Assert.NotEqual("pässword", secret)
        ' The round trip keeps the non-ASCII letter, as both sides use UTF-8 under the same user's
        ' key.
        Assert.Equal("pässword", cCrypt.DecryptString(secret))
        Assert.Equal("", cCrypt.DecryptString(""))
    End Sub

    <Fact>
    Public Sub ALegacyConversionBuildsThe402TablesAndSwapsTheCompactedFile()
        newdatafolder()
        Dim data As cASQLData = opendata("observer.db")
        callmain("createtables", data)
        data.Close()
        Assert.Equal("23", scalar("SELECT COUNT(*) FROM sqlite_master WHERE type='table'"))

        File.WriteAllText(datapath & "observer.mdb", "jet data")
        ' The JetEngine here only copies, so after the swap observer.mdb keeps its text, the
        ' compacted file is gone, and the call returns 0.
        Assert.Equal(0, callmain("compactaccessdatabase", datapath & "observer.mdb", "password"))
        Assert.Equal("jet data", File.ReadAllText(datapath & "observer.mdb"))
        Assert.False(File.Exists(datapath & "observer_compacted.mdb"))
    End Sub

    <Fact>
    Public Sub TheMainWindowPlaysAClipHandedOnByAnotherStart()
        newdatafolder()
        Dim clip As String = datapath & "clip.sh"
        ' The clip is a shell script that creates the played file, so the test can see that it was
        ' opened.
        File.WriteAllText(clip, "#!/bin/sh" & vbLf & "touch '" & datapath & "played'" & vbLf)
        Process.Start("chmod", "+x " & clip).WaitForExit()

        ' A COPYDATASTRUCT as sendplaymessage sends it: dwData, cbData, lpData.
        Dim text As IntPtr = Marshal.StringToHGlobalUni(clip)
        ' Three pointer-sized slots cover the 32-bit and 64-bit layouts, and on 64-bit the padding
        ' after cbData puts lpData at twice IntPtr.Size.
        Dim data As IntPtr = Marshal.AllocHGlobal(IntPtr.Size * 3)
        Marshal.WriteIntPtr(data, 0, IntPtr.Zero)
        Marshal.WriteInt32(data, IntPtr.Size, (clip.Length + 1) * 2)
        Marshal.WriteIntPtr(data, IntPtr.Size * 2, text)
        Using form As New observer.fObserver
            deliver(form, &H4A, data)
        End Using
        ' WndProc copies the text out before it returns, so both buffers can be freed here.
        Marshal.FreeHGlobal(data)
        Marshal.FreeHGlobal(text)

        ' Process.Start does not wait for the script, so the test polls for up to ten seconds.
        Dim waited As Integer
        Do Until File.Exists(datapath & "played") OrElse waited > 10000
            Threading.Thread.Sleep(100)
            waited += 100
        Loop
        Assert.True(File.Exists(datapath & "played"))
    End Sub

End Class
