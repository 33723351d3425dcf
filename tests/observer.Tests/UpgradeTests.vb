Imports atsasqlnet
Imports atsobservercommon.ats

''' <summary>
''' checkdbdata's upgrade of an older observer.db to 4.2.0.
''' </summary>
Public Class UpgradeTests

    ''' <summary>
    ''' An observer.db with createtables' 4.0.2 tables, VERSION set to version.
    ''' </summary>
    Private Shared Function olddata(ByVal version As String) As cASQLData
        newdatafolder()
        Dim data As cASQLData = opendata("observer.db")
        callmain("createtables", data)
        ' The version is spliced into the SQL text, so callers pass plain version strings with no
        ' quotes.
        data.RunOnce("INSERT INTO SYSTEM(variable,value) VALUES('VERSION','" & version & "'),('FIRSTLAUNCH','1'),('ADMINISTRATOR','localhost')")
        ' The doubled quote stores the password as it's secret, the plain value that the upgrade
        ' test later checks.
        data.RunOnce("INSERT INTO LOCAL(variable,value) VALUES('LANGUAGE','0'),('MONITORS','1'),('UPDATEPASSWORD','it''s secret')")
        data.RunOnce("INSERT INTO TEXTS(class,id,english) VALUES('old',1,'old text')")
        ' The LIVEVIEWS row is seeded without a dynamic value, so the 0 read back after the
        ' upgrade must come from the upgrade.
        data.RunOnce("INSERT INTO LIVEVIEWS(id,name) VALUES(1,'hall')")
        Return data
    End Function

    <Fact>
    Public Sub AUserAt402StartsTo420()
        ' The connection is closed first so that the program opens observer.db on its own.
        olddata("4.0.2").Close()
        ' Each form the program shows is closed by the callback, and runmain returns the forms it
        ' showed.
        Dim shown As List(Of Form) = runmain(Sub(form) form.Close())

        Assert.IsType(Of observer.fObserver)(Assert.Single(shown))
        Assert.Equal("4.2.0", scalar("SELECT value FROM SYSTEM WHERE variable='VERSION'"))
        Assert.Equal("4", scalar("SELECT COUNT(*) FROM LOCAL WHERE variable IN ('MAXDIGITALZOOM','USERCODE','EVENTRESET','EVENTCHANGE')"))
        Assert.Null(scalar("SELECT value FROM LOCAL WHERE variable='MAXSYSTEMFPS'"))
        Assert.Equal("9", scalar("SELECT COUNT(*) FROM TEXTS"))
        Assert.Equal("Monitörler|Monitory", scalar("SELECT turkish || '|' || slovak FROM TEXTS WHERE class='fMonitors' AND id=7"))
        Assert.Equal("Všeobecný", scalar("SELECT slovak FROM LPSYSTEMS WHERE id=1"))
        Assert.Equal("0", scalar("SELECT dynamic FROM LIVEVIEWS WHERE id=1"))
        ' The stored password must differ from the plain text while atslocal.updatepassword still
        ' returns the plain text.
        Assert.NotEqual("it's secret", scalar("SELECT value FROM LOCAL WHERE variable='UPDATEPASSWORD'"))
        Assert.Equal("it's secret", atslocal.updatepassword)
    End Sub

    <Fact>
    Public Sub A416FileWithoutSlovakGainsIt()
        Dim data As cASQLData = olddata("4.1.6")
        ' These columns give the 4.1.6 file turkish but not slovak, so checkdbdata has to add the
        ' slovak columns itself.
        data.RunOnce("ALTER TABLE TEXTS ADD COLUMN turkish TEXT")
        data.RunOnce("ALTER TABLE LPSYSTEMS ADD COLUMN turkish TEXT")
        data.Close()

        ' The result of checkdbdata is converted with CBool and must be True.
        Assert.True(CBool(callmain("checkdbdata")))
        Assert.Equal("4.2.0", scalar("SELECT value FROM SYSTEM WHERE variable='VERSION'"))
        Assert.Equal("Monitory", scalar("SELECT slovak FROM TEXTS WHERE class='fMonitors' AND id=7"))
        Assert.Equal("Všeobecný", scalar("SELECT slovak FROM LPSYSTEMS WHERE id=1"))
    End Sub

End Class
