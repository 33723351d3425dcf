' Starts the application and gets its data files ready before the main form runs. A second
' instance that cannot take the global single-instance mutex only forwards a /player request and
' quits. The instance that owns the mutex converts an existing observer.mdb into the cASQLData
' file observer.db, upgrades that file's schema step by step, loads its settings into the shared
' atssystem and atslocal state, and runs the main form. Order matters: checkmdbdata must run
' before checkdbdata, and observerdata must be attached before readsystem and readlocal run. A
' thread-pool timer probes the update mutex and posts WM_MASTERCLOSE to whichever window handle
' the HandleCreated handlers have recorded.
Imports atscommon.cLanguage
Imports atsobservercommon.ats
Imports atsskin.mMaster

Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Imports atsasqlnet.mASQL
Imports atsasqlnet
Imports JRO
Imports System.IO
Imports System.Reflection
Imports System.Collections.Generic
Imports System.Threading
Imports System.Linq
Imports Microsoft.Win32
Imports atscommon.cVersion
Imports System.Configuration.Assemblies
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.GC
Imports System.Math
Imports observer.fObserver
Imports System.Data
Imports atscommon
Imports atscomm

''' <summary>
''' All module state is private; everything except masterclosetimerwork runs on the thread that
''' entered Main.
''' </summary>
Module mMain
    ''' <summary>
    ''' Due time and period of the master-close timer, in milliseconds: the first check fires 10
    ''' seconds after startup and then every 10 seconds.
    ''' </summary>
    Private Const MASTERCLOSEINTERVAL As Integer = 10000

    ''' <summary>
    ''' Instance single instance mutex
    ''' </summary>
    ''' <remarks></remarks>
    Private observermutex As System.Threading.Mutex

    ''' <summary>
    ''' The forms are declared WithEvents so the HandleCreated handlers below can record each window
    ''' handle as soon as the window exists.
    ''' </summary>
    Private WithEvents languageform As fLanguage
    Private WithEvents monitorsform As fMonitors
    Private WithEvents observer As fObserver

    ''' <summary>
    ''' Window handles read by masterclosetimerwork on a thread-pool thread. Each stays IntPtr.Zero
    ''' until its HandleCreated handler runs, and that is how the timer tells which windows have
    ''' been created.
    ''' </summary>
    Private languagehandle As IntPtr
    Private monitorshandle As IntPtr
    Private observerhandle As IntPtr

    ''' <summary>
    ''' Timer in charge of closing atsupdater when master process does not exist anymore
    ''' </summary>
    ''' <remarks></remarks>
    Private masterclosetimer As System.Threading.Timer

    ''' <summary>
    ''' Internal variable indicating that masterclose signal is being handled
    ''' </summary>
    ''' <remarks></remarks>
    Private handling As Integer

    ''' <summary>
    ''' Minimal screen horizontal resolution for Observer operation
    ''' </summary>
    ''' <remarks></remarks>
    Private Const MONITORMINHRESOLUTION As Integer = 1024

    ''' <summary>
    ''' Minimal screen vertical resolution for Observer operation
    ''' </summary>
    ''' <remarks></remarks>
    Private Const MONITORMINVRESOLUTION As Integer = 720

    ''' <summary>
    ''' Entry point. A process that cannot take the instance mutex only serves a /player request.
    ''' The owner checks the updater, measures DPI, migrates and upgrades the data files, shows the
    ''' first-launch dialogs, checks the screen size and then runs the main form's message loop.
    ''' </summary>
    Public Sub Main()
        ' The mutex name is in the Global\ namespace, so it is shared across user sessions and
        ' only one process on the machine can own it at a time.
        observermutex = cCommon.CreateNeutralMutex("Global\NORTEVIO_OBSERVER_MUTEX_FINAL")

        Dim gotone As Boolean = False
        Try
            ' A zero timeout makes this a non-blocking attempt that is True only when this process
            ' now owns the mutex. Any exception is treated as not acquired.
            gotone = observermutex.WaitOne(0, False)
        Catch e As Exception
            gotone = False
        End Try

        If Not gotone Then

            'checking local command line
            Dim parameter As String = Command()
            ' Command() returns the raw argument text after the executable name. A null result is
            ' turned into an empty string so the prefix test below cannot fail.
            If IsNothing(parameter) Then
                parameter = ""
            Else
                parameter = parameter.Trim
            End If

            ' Case-insensitive prefix test. The trailing space is part of the 8-character prefix
            ' that Substring(8) strips, so /player "a.avi" gives a.avi once the double quotes are
            ' trimmed.
            If parameter.StartsWith("/player ", StringComparison.OrdinalIgnoreCase) Then

                'watch a video
                Dim filename As String = parameter.Substring(8).Trim(""""c)

                ' An empty filename sends nothing. Either way this process exits without opening
                ' any data file, and any other command line falls through so Main simply ends.
                If filename <> "" Then
                    sendplaymessage(filename)
                End If

                'end this process of watching the video
                Exit Sub
            End If

        Else

            'ensure that atsupdate is not running
            Dim updatemutex As System.Threading.Mutex
            Try
                ' OpenExisting throws when no process has created the update mutex. Then there is
                ' nothing to wait for and startup jumps straight to the form setup.
                updatemutex = System.Threading.Mutex.OpenExisting("Global\NORTEVIO_UPDATE_MUTEX")
            Catch ex As Exception
                GoTo startup
            End Try

            gotone = False
            Try
                ' Non-blocking probe of the update mutex. If another process holds it, this launch
                ' is abandoned below.
                gotone = updatemutex.WaitOne(0, False)
            Catch ex As Exception
                gotone = False
            End Try

            ' The instance mutex is handed back before quitting so that a later launch can take
            ' it.
            If Not gotone Then
                observermutex.ReleaseMutex()
                Exit Sub
            End If

            ' The update mutex was taken only as a probe, so it is released at once.
            updatemutex.ReleaseMutex()

startup:
            'bring up the form
            Dim testform As New fTest

            ' A throwaway form supplies a Graphics object for reading the screen DPI. Each factor
            ' is relative to 96 DPI: 144 DPI gives 1.5 and 120 DPI gives 1.25.
            Dim g As Graphics = testform.CreateGraphics
            atsobservercommon.ats.monitordpixfactor = g.DpiX / 96.0F
            atsobservercommon.ats.monitordpiyfactor = g.DpiY / 96.0F
            g.Dispose()
            testform.Dispose()

            ' Factors below 1 are clamped to 1 so layouts never shrink below their 96-DPI size.
            If atsobservercommon.ats.monitordpixfactor < 1 Then
                atsobservercommon.ats.monitordpixfactor = 1
            End If

            If atsobservercommon.ats.monitordpiyfactor < 1 Then
                atsobservercommon.ats.monitordpiyfactor = 1
            End If

            ' The skin library keeps its own copy of the factors, so both copies must be set
            ' before any skinned form is built.
            atsskin.mMaster.monitordpixfactor = atsobservercommon.ats.monitordpixfactor
            atsskin.mMaster.monitordpiyfactor = atsobservercommon.ats.monitordpiyfactor

            'initialize the forms
            observer = New fObserver

            ' checkcount limits the resolution re-prompt in the loop below to a single attempt.
            Dim languagecount, checkcount As Integer

            ' checkmdbdata turns an existing observer.mdb into observer.db, which checkdbdata then
            ' upgrades, so they must run in this order. If either returns False, startup ends with
            ' the instance mutex released.
            If Not checkmdbdata() Then
                MsgBox("Could not run the application. If you are downgrading the client, be sure to delete the current installation folder.", MsgBoxStyle.Critical, "NORTEVIO Security")
                observermutex.ReleaseMutex()
                Exit Sub
            End If

            If Not checkdbdata() Then
                MsgBox("Could not run the application. If you are downgrading the client, be sure to delete the current installation folder.", MsgBoxStyle.Critical, "NORTEVIO Security")
                observermutex.ReleaseMutex()
                Exit Sub
            End If

            'attach to local observer data, keep it open for mutex difference
            attachdbdata()

            'User get windows user
            My.User.InitializeWithWindowsUser()

            'start timer for closing atsupdater when master process disappears
            masterclosetimer = New System.Threading.Timer(AddressOf masterclosetimerwork, Nothing, MASTERCLOSEINTERVAL, MASTERCLOSEINTERVAL)

            'read local observer data
            readsystem()

            ' TEXTS holds class and id followed by one column per language, so subtracting 2
            ' counts the languages. With english, czech, german, turkish and slovak columns this
            ' is 7 - 2 = 5. The query needs observerdata attached, which the preceding
            ' attachdbdata call ensures.
            languagecount = observerdata.RunResult("SELECT * FROM TEXTS LIMIT 1").ColumnCount - 2
            atslocal.languagecount = languagecount

            'show language form on first launch
            If atssystem.firstlaunch = Nothing Then

                ' The language dialog appears only while FIRSTLAUNCH, as read by readsystem, is
                ' unset. The block ends by writing FIRSTLAUNCH=1 so later launches skip it.
                languageform = New fLanguage

                'show the form
                languageform.ShowDialog()

                'language has been chosen
                Dim tempv As Integer

                ' The checks run in order and a later checked button overrides an earlier one;
                ' with none checked tempv stays 0. The numbers follow the language columns of
                ' TEXTS (english 0, czech 1, german 2, turkish 3, slovak 4), the same mapping
                ' readlocal uses to pick languagecodelocal.
                If languageform.RadioButton1.Checked = True Then
                    tempv = 1 'czech
                End If
                If languageform.RadioButton2.Checked = True Then
                    tempv = 0 'english
                End If
                If languageform.RadioButton3.Checked = True Then
                    tempv = 2 'german
                End If
                If languageform.RadioButton4.Checked = True Then
                    tempv = 3 'turkish
                End If
                If languageform.RadioButton5.Checked = True Then
                    tempv = 4 'slovak
                End If

                'Dispose of the form
                languageform.Dispose()

                ' The choice is stored in LOCAL so readlocal picks it up on this launch and on
                ' later ones. The value is an integer, so the concatenated SQL contains only
                ' digits.
                observerdata.RunOnce("UPDATE LOCAL SET value='" & cConvert.ToString(tempv) & "' WHERE variable='LANGUAGE'")

                'update memory-only variable
                atslocal.languagelocal = tempv
                ' Set in memory as well, so code running before readlocal already sees the chosen
                ' language.
                atslocal.languageused = tempv

                'show monitors form
                monitorsform = New fMonitors

                'show the form
                monitorsform.ShowDialog()

                'screen resolution has been chosen
                Dim tempo As Integer

                ' Buttons 1 to 4 choose that many monitors and button 5 takes the count from the
                ' numeric box. With none checked tempo stays 0.
                If monitorsform.RadioButton1.Checked = True Then
                    tempo = 1
                End If
                If monitorsform.RadioButton2.Checked = True Then
                    tempo = 2
                End If
                If monitorsform.RadioButton3.Checked = True Then
                    tempo = 3
                End If
                If monitorsform.RadioButton4.Checked = True Then
                    tempo = 4
                End If
                If monitorsform.RadioButton5.Checked = True Then
                    tempo = Convert.ToInt32(monitorsform.NumericUpDown1.Value)
                End If

                'Dispose of the form
                monitorsform.Dispose()

                ' Only the database is updated here; atslocal.monitors receives the value when
                ' readlocal runs after this block.
                observerdata.RunOnce("UPDATE LOCAL SET value='" & cConvert.ToString(tempo) & "' WHERE variable='MONITORS'")

                'Finish the firstlaunch procedure
                observerdata.RunOnce("UPDATE SYSTEM SET value='1' WHERE variable='FIRSTLAUNCH'")

            End If

            'read local observer data
            readlocal()

            'read registry data
            readregistry()

            'verify monitor sizes
            Do

                ' GetUpperBound(0) > 0 means at least two screens. Then the full primary width is
                ' checked; with one screen the width is split among the configured monitors. For
                ' example, 3840 / 2 = 1920 passes, but 3840 / 4 = 960 fails the 1024 minimum.
                If Screen.AllScreens.GetUpperBound(0) > 0 Then
                    monitorindependence = True
                    monitorhresolution = Screen.PrimaryScreen.Bounds.Width
                Else
                    monitorindependence = False
                    monitorhresolution = CInt(Screen.PrimaryScreen.Bounds.Width / atslocal.monitors)
                End If
                ' The height is always the full primary-screen height, checked against 720.
                monitorvresolution = Screen.PrimaryScreen.Bounds.Height

                If monitorhresolution < MONITORMINHRESOLUTION Or monitorvresolution < MONITORMINVRESOLUTION Then

                    ' A second chance is offered only on the first pass and only when FIRSTLAUNCH
                    ' was already 1 when readsystem ran. The first-launch block above does not
                    ' change atssystem.firstlaunch in memory, so on that launch this prompt is
                    ' skipped.
                    If (checkcount = 0) And (atssystem.firstlaunch = 1) Then

                        'show monitors form
                        monitorsform = New fMonitors

                        'show the form
                        monitorsform.ShowDialog()

                        'screen resolution has been chosen
                        Dim tempo As Integer

                        If monitorsform.RadioButton1.Checked = True Then
                            tempo = 1
                        End If
                        If monitorsform.RadioButton2.Checked = True Then
                            tempo = 2
                        End If
                        If monitorsform.RadioButton3.Checked = True Then
                            tempo = 3
                        End If
                        If monitorsform.RadioButton4.Checked = True Then
                            tempo = 4
                        End If
                        If monitorsform.RadioButton5.Checked = True Then
                            tempo = Convert.ToInt32(monitorsform.NumericUpDown1.Value)
                        End If

                        'Dispose of the form
                        monitorsform.Dispose()

                        ' readlocal will not run again, so unlike the first-launch path the new
                        ' count is also stored straight into atslocal.monitors before the check
                        ' repeats.
                        observerdata.RunOnce("UPDATE LOCAL SET value='" & cConvert.ToString(tempo) & "' WHERE variable='MONITORS'")

                        'update memory-only variable
                        atslocal.monitors = tempo

                        ' With checkcount at 1, a second failure falls to the error branch instead
                        ' of prompting again.
                        checkcount = checkcount + 1

                        ' Re-runs the resolution check with the newly chosen monitor count.
                        Continue Do

                    Else
                        ' The message text comes from TEXTS through GetText. The data file is then
                        ' closed and the mutex released before exiting.
                        MsgBox2(Nothing, GetText("fMonitors", 6), MsgBoxStyle.Critical, "NORTEVIO Security", Nothing)
                        'detach the observer data
                        detachdbdata()

                        'release mutex so another instance can run
                        observermutex.ReleaseMutex()
                        Exit Sub
                    End If

                End If

                ' mastercloseflag is tested once, after the screen checks. If it is set, startup
                ' stops before the main form runs and tears down in the same order as
                ' observer_FormClosed.
                If mastercloseflag = True Then

                    'release masterclosetimer
                    releasemasterclosetimer()

                    'detach the observer data
                    detachdbdata()

                    'release mutex so another instance can run
                    observermutex.ReleaseMutex()

                    Exit Sub

                End If

                'read the texts
                LoadCommonTexts()

                ' The loop body runs once, unless Continue Do restarts it after a re-prompt.
                Exit Do
            Loop

            'start the application
            Application.Run(observer)

        End If

    End Sub

    ''' <summary>
    ''' Timer callback on a thread-pool thread. It never touches the forms directly; it only posts
    ''' WM_MASTERCLOSE, which the target window then handles on its own thread.
    ''' </summary>
    Private Sub masterclosetimerwork(ByVal state As Object)
        ' CompareExchange sets handling to 1 only if it was 0. If a previous tick is still
        ' running, the new tick returns at once, so at most one check runs at a time.
        If Interlocked.CompareExchange(handling, 1, 0) = 1 Then Exit Sub

        Dim updatemutex As Mutex
        Try
            ' If the update mutex does not exist, nothing is posted. The jump still reaches the
            ' Decrement, so handling returns to 0.
            updatemutex = Mutex.OpenExisting("Global\NORTEVIO_UPDATE_MUTEX")
        Catch ex As Exception
            GoTo skip

        End Try

        Dim acquired As Boolean = False
        Try
            ' Non-blocking probe; an exception counts as not acquired.
            acquired = updatemutex.WaitOne(0, False)
        Catch ex As Exception
            acquired = False
        End Try

        ' When the probe succeeds, the mutex is handed back and nothing is posted. When it fails,
        ' WM_MASTERCLOSE goes to one window only: the first recorded handle in the order main
        ' form, monitors dialog, language dialog.
        If acquired Then

            ' updater running, release the mutex
            updatemutex.ReleaseMutex()

        ElseIf observerhandle <> IntPtr.Zero Then

            ' updater is closed, emulate well behaved window
            PostMessageA(observerhandle, WM_MASTERCLOSE, IntPtr.Zero, IntPtr.Zero)

        ElseIf monitorshandle <> IntPtr.Zero Then

            ' updater is closed, emulate well behaved window
            PostMessageA(monitorshandle, WM_MASTERCLOSE, IntPtr.Zero, IntPtr.Zero)

        ElseIf languagehandle <> IntPtr.Zero Then

            ' updater is closed, emulate well behaved window
            PostMessageA(languagehandle, WM_MASTERCLOSE, IntPtr.Zero, IntPtr.Zero)

        End If

        ' Frees this process's handle to the update mutex; every tick opens it afresh.
        updatemutex.Close()

skip:
        ' Brings handling from 1 back to 0, re-arming the guard for the next tick.
        Interlocked.Decrement(handling)
    End Sub


    ''' <summary>
    ''' Check mdb data version corresponds to db data version
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function checkmdbdata() As Boolean

        ' Returns True at once when observer.mdb is absent, which is also the state after a
        ' completed conversion because the file is deleted at the end. Otherwise it upgrades the
        ' mdb step by step to 4.0.2, converts it into observer.db and deletes it. It returns False
        ' when 4.0.2 is not reached or a file cannot be deleted.
        Dim dbp As String = datapath & "observer.mdb"
        If Not File.Exists(dbp) Then

            'no mdb data to check, initialization is not required
            Return True

        End If

        ' Destination store, used only for the final conversion.
        Dim sqlitedata As cASQLData
        ' compact stays False unless the 4.0.1 step runs during this call.
        Dim compact As Boolean

        '----OBSERVER CONNECTION STRING----
        Dim observerstring As String = "Provider=Microsoft.Jet.OleDb.4.0;Data Source=" & datapath & "observer.mdb;Jet OLEDB:Database Password=DB_PASSWORD_PLACEHOLDER;"

        '----OBSERVER OLE DB CONNECTION-------
        Dim myConnection2 As New OleDbConnection
        ' Connection 2 is the user's observer.mdb, which every upgrade step modifies.
        myConnection2.ConnectionString = observerstring
        myConnection2.Open()

        '----OBSERVER OLE DB COMMAND-------
        Dim myCommand2 As OleDbCommand = myConnection2.CreateCommand

        '----IOBSERVER CONNECTION STRING----
        Dim iobserverstring As String = "Provider=Microsoft.Jet.OleDb.4.0;Data Source=" & datapath & "iobserver.mdb;Jet OLEDB:Database Password=DB_PASSWORD_PLACEHOLDER;"

        '----IOBSERVER OLE DB CONNECTION-------
        Dim myConnection3 As New OleDbConnection
        ' Connection 3 opens iobserver.mdb, which is only read here, as the source of fresh TEXTS,
        ' LPSYSTEMS and ADMINSYSTEM rows.
        myConnection3.ConnectionString = iobserverstring
        myConnection3.Open()

        '----IOBSERVER OLE DB COMMAND-------
        Dim myCommand3 As OleDbCommand = myConnection3.CreateCommand

        myCommand2.CommandText = "SELECT [value] FROM SYSTEM WHERE variable = 'VERSION'"
        ' The stored version drives the chain below. Each block matches one exact version, commits
        ' its own transaction and sets tempversion to the next version, so the following block
        ' fires too: a file at 3.9.0 passes through every step up to 4.0.2 in one call. If a step
        ' throws, the steps already committed stay.
        Dim tempversion As String = CStr(myCommand2.ExecuteScalar)

        ' These first steps only change the stored version number.
        If tempversion = "3.1.0" Then

            Dim mytransaction = myConnection2.BeginTransaction

            myCommand2.Transaction = mytransaction
            myCommand2.CommandText = "UPDATE SYSTEM SET [value] = '3.1.1' WHERE variable = 'VERSION'"
            myCommand2.ExecuteNonQuery()
            tempversion = "3.1.1"

            mytransaction.Commit()

        End If

        If tempversion = "3.1.1" Then

            Dim mytransaction = myConnection2.BeginTransaction

            myCommand2.Transaction = mytransaction
            myCommand2.CommandText = "UPDATE SYSTEM SET [value] = '3.2.0' WHERE variable = 'VERSION'"
            myCommand2.ExecuteNonQuery()
            tempversion = "3.2.0"

            mytransaction.Commit()

        End If

        If tempversion = "3.2.0" Then

            Dim mytransaction = myConnection2.BeginTransaction

            myCommand2.Transaction = mytransaction
            myCommand2.CommandText = "UPDATE SYSTEM SET [value] = '3.2.1' WHERE variable = 'VERSION'"
            myCommand2.ExecuteNonQuery()
            tempversion = "3.2.1"

            mytransaction.Commit()

        End If

        If tempversion = "3.2.1" Then

            Dim mytransaction = myConnection2.BeginTransaction

            myCommand2.Transaction = mytransaction
            ' The 3.2.1 step removes the two tour tables before moving to 3.3.0.
            myCommand2.CommandText = "DROP TABLE TOURS"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "DROP TABLE TOURACTIONS"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "UPDATE SYSTEM SET [value] = '3.3.0' WHERE variable = 'VERSION'"
            myCommand2.ExecuteNonQuery()
            tempversion = "3.3.0"

            mytransaction.Commit()

        End If

        If tempversion = "3.3.0" Then

            Dim mytransaction = myConnection2.BeginTransaction

            myCommand2.Transaction = mytransaction
            ' The 3.3.0 step sets fixed administrator and server ports, deletes three port
            ' settings, and creates the map tables together with their default LOCAL settings.
            myCommand2.CommandText = "UPDATE SYSTEM SET [value] = '8501' WHERE variable = 'ADMINISTRATORPORT'"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "UPDATE SYSTEM SET [value] = '8502' WHERE variable = 'SERVERPORT'"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "DELETE FROM SYSTEM WHERE variable = 'UPDATEPORT' OR variable = 'MEDIAPORT' OR variable = 'RECORDERPORT'"
            myCommand2.ExecuteNonQuery()
            ' WITH COMPRESSION is the Jet option for compressed Unicode text columns. visible is
            ' bracketed in the DDL, as are value and type elsewhere.
            myCommand2.CommandText = "CREATE TABLE MAPLEVELS(id INTEGER DEFAULT 0 PRIMARY KEY, usertext TEXT(50) WITH COMPRESSION, [visible] INTEGER DEFAULT 0)"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "CREATE TABLE MAPLAYERS(levelid INTEGER DEFAULT 0, layerid INTEGER DEFAULT 0, [type] TEXT(20) WITH COMPRESSION, name TEXT(50) WITH COMPRESSION, defaultcolor INTEGER DEFAULT 0, textcolor INTEGER DEFAULT 0, textsize INTEGER DEFAULT 0, textflags INTEGER DEFAULT 0, textrotationfield TEXT(50) WITH COMPRESSION, outline INTEGER DEFAULT 0, outlinecolor INTEGER DEFAULT 0, rendertype TEXT(50) WITH COMPRESSION, sfield TEXT(50) WITH COMPRESSION, usertext TEXT(50) WITH COMPRESSION, [visible] INTEGER DEFAULT 0, zoomfactor INTEGER DEFAULT 0, locator INTEGER DEFAULT 0)"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "CREATE INDEX i1 ON MAPLAYERS(levelid)"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "CREATE INDEX i2 ON MAPLAYERS(layerid)"
            myCommand2.ExecuteNonQuery()
            ' WITH PRIMARY makes this named index the composite primary key (levelid, layerid).
            ' The same pattern keys the other multi-column tables.
            myCommand2.CommandText = "CREATE INDEX pi ON MAPLAYERS(levelid, layerid) WITH PRIMARY"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "CREATE TABLE MAPRENDERVALUES(levelid INTEGER DEFAULT 0, layerid INTEGER DEFAULT 0, valueid INTEGER DEFAULT 0, [value] TEXT(50) WITH COMPRESSION, color INTEGER DEFAULT 0, outline INTEGER DEFAULT 0, outlinecolor INTEGER DEFAULT 0)"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "CREATE INDEX i1 ON MAPRENDERVALUES(levelid)"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "CREATE INDEX i2 ON MAPRENDERVALUES(layerid)"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "CREATE INDEX i3 ON MAPRENDERVALUES(valueid)"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "CREATE INDEX pi ON MAPRENDERVALUES(levelid, layerid, valueid) WITH PRIMARY"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "INSERT INTO [LOCAL](variable, [value]) VALUES('MAPSYMBOLSIZE', '24')"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "INSERT INTO [LOCAL](variable, [value]) VALUES('MAPTARGET', '0')"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "INSERT INTO [LOCAL](variable, [value]) VALUES('MAPZOOM', '75')"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "INSERT INTO [LOCAL](variable, [value]) VALUES('MAPCOORDSYS', '0')"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "INSERT INTO [LOCAL](variable, [value]) VALUES('MAPSYNCHRONIZATION', '2')"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "INSERT INTO [LOCAL](variable, [value]) VALUES('MAPTOP', '0')"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "INSERT INTO [LOCAL](variable, [value]) VALUES('UPSAMPLING', '0')"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "INSERT INTO [LOCAL](variable, [value]) VALUES('MAPEVENTTIME1', '1')"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "INSERT INTO [LOCAL](variable, [value]) VALUES('MAPEVENTTIME2', '4')"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "INSERT INTO [LOCAL](variable, [value]) VALUES('MAPEVENTTIME3', '4')"
            myCommand2.ExecuteNonQuery()

            myCommand2.CommandText = "UPDATE SYSTEM SET [value] = '3.4.0' WHERE variable = 'VERSION'"
            myCommand2.ExecuteNonQuery()
            tempversion = "3.4.0"

            mytransaction.Commit()

        End If

        If tempversion = "3.4.0" Then

            Dim mytransaction = myConnection2.BeginTransaction

            myCommand2.Transaction = mytransaction
            ' The 3.4.0 step creates the workspace tables, keyed (spaceid, itemid), and a
            ' WORKSPACESHOW setting of 0.
            myCommand2.CommandText = "CREATE TABLE WORKSPACE(id INTEGER DEFAULT 0 PRIMARY KEY, name TEXT(50) WITH COMPRESSION, startup SMALLINT DEFAULT 0)"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "CREATE TABLE WORKSPACEITEM(spaceid INTEGER DEFAULT 0, itemid INTEGER DEFAULT 0, itemname TEXT(50) WITH COMPRESSION, locationx INTEGER DEFAULT 0, locationy INTEGER DEFAULT 0, sizewidth INTEGER DEFAULT 0, sizeheight INTEGER DEFAULT 0, paramlong1 INTEGER DEFAULT 0, paramlong2 INTEGER DEFAULT 0, paramdouble1 FLOAT DEFAULT 0)"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "CREATE INDEX i1 ON WORKSPACEITEM(spaceid)"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "CREATE INDEX i2 ON WORKSPACEITEM(itemid)"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "CREATE INDEX pi ON WORKSPACEITEM(spaceid, itemid) WITH PRIMARY"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "INSERT INTO [LOCAL](variable, [value]) VALUES('WORKSPACESHOW', '0')"
            myCommand2.ExecuteNonQuery()

            myCommand2.CommandText = "UPDATE SYSTEM SET [value] = '3.5.0' WHERE variable = 'VERSION'"
            myCommand2.ExecuteNonQuery()
            tempversion = "3.5.0"

            mytransaction.Commit()

        End If

        If tempversion = "3.5.0" Then

            Dim mytransaction = myConnection2.BeginTransaction

            myCommand2.Transaction = mytransaction

            myCommand2.CommandText = "INSERT INTO [LOCAL](variable,[value]) VALUES('AUTOLOGIN','__EMPTY__')"
            myCommand2.ExecuteNonQuery()

            myCommand2.CommandText = "SELECT [value] FROM [LOCAL] WHERE variable='EVENTSOUND'"
            ' The current EVENTSOUND value seeds ALARMSOUND so both sounds start out the same.
            ' Single quotes are doubled to keep the SQL literal intact.
            Dim temps1 As String = myCommand2.ExecuteScalar()

            myCommand2.CommandText = "INSERT INTO [LOCAL](variable,[value]) VALUES('ALARMSOUND','" + Replace(temps1, "'", "''") + "')"
            myCommand2.ExecuteNonQuery()

            ' The table is created with the template's first four columns and then filled from
            ' iobserver.mdb.
            myCommand2.CommandText = "CREATE TABLE LPSYSTEMS(id INTEGER DEFAULT 0 PRIMARY KEY, configfile TEXT(50) WITH COMPRESSION, english TEXT(50) WITH COMPRESSION, czech TEXT(50) WITH COMPRESSION)"
            myCommand2.ExecuteNonQuery()

            ' The quote flags line up with the column list: id is numeric and the other three
            ' columns are text.
            copytabledata(myCommand3, myCommand2, "LPSYSTEMS", "id,configfile,english,czech", New Boolean() {False, True, True, True})

            myCommand2.CommandText = "UPDATE SYSTEM SET [value] = '3.6.0' WHERE variable = 'VERSION'"
            myCommand2.ExecuteNonQuery()
            tempversion = "3.6.0"

            mytransaction.Commit()

        End If

        If tempversion = "3.6.0" Then

            Dim mytransaction = myConnection2.BeginTransaction

            myCommand2.Transaction = mytransaction

            ' At most steps TEXTS is emptied and refilled from the template, so after such a step
            ' the stored texts are exactly the template's rows.
            myCommand2.CommandText = "DELETE FROM TEXTS"
            myCommand2.ExecuteNonQuery()

            ' Flags {True,False,True,True}: class is text, id is numeric, and the two language
            ' columns are text.
            copytabledata(myCommand3, myCommand2, "TEXTS", "class,id,english,czech", New Boolean() {True, False, True, True})

            myCommand2.CommandText = "INSERT INTO SYSTEM(variable,[value]) VALUES('VIRTUALPORT','8506')"
            myCommand2.ExecuteNonQuery()

            myCommand2.CommandText = "UPDATE SYSTEM SET [value] = '3.6.5' WHERE variable = 'VERSION'"
            myCommand2.ExecuteNonQuery()
            tempversion = "3.6.5"

            mytransaction.Commit()

        End If

        If tempversion = "3.6.5" Then

            Dim mytransaction = myConnection2.BeginTransaction

            myCommand2.Transaction = mytransaction

            myCommand2.CommandText = "DELETE FROM TEXTS"
            myCommand2.ExecuteNonQuery()

            copytabledata(myCommand3, myCommand2, "TEXTS", "class,id,english,czech", New Boolean() {True, False, True, True})

            ' ADD COLUMN gives the new column a default, and the following UPDATE writes 0 into
            ' the existing rows explicitly.
            myCommand2.CommandText = "ALTER TABLE LIVEVIEWS ADD COLUMN presets INTEGER DEFAULT 0"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "UPDATE LIVEVIEWS SET presets=0"
            myCommand2.ExecuteNonQuery()

            myCommand2.CommandText = "ALTER TABLE LIVEVIEWDEVICES ADD COLUMN presetid INTEGER DEFAULT 0"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "UPDATE LIVEVIEWDEVICES SET presetid=0"
            myCommand2.ExecuteNonQuery()

            myCommand2.CommandText = "UPDATE SYSTEM SET [value] = '3.7.0' WHERE variable = 'VERSION'"
            myCommand2.ExecuteNonQuery()
            tempversion = "3.7.0"

            mytransaction.Commit()

        End If

        If tempversion = "3.7.0" Then

            Dim mytransaction = myConnection2.BeginTransaction

            myCommand2.Transaction = mytransaction

            myCommand2.CommandText = "DELETE FROM TEXTS"
            myCommand2.ExecuteNonQuery()

            copytabledata(myCommand3, myCommand2, "TEXTS", "class,id,english,czech", New Boolean() {True, False, True, True})

            myCommand2.CommandText = "INSERT INTO [LOCAL](variable,[value]) VALUES('HOTSPOT','0')"
            myCommand2.ExecuteNonQuery()

            myCommand2.CommandText = "UPDATE SYSTEM SET [value]='3.8.0' WHERE variable='VERSION'"
            myCommand2.ExecuteNonQuery()
            tempversion = "3.8.0"

            mytransaction.Commit()

        End If

        If tempversion = "3.8.0" Then

            Dim mytransaction = myConnection2.BeginTransaction

            myCommand2.Transaction = mytransaction

            myCommand2.CommandText = "DELETE FROM TEXTS"
            myCommand2.ExecuteNonQuery()

            copytabledata(myCommand3, myCommand2, "TEXTS", "class,id,english,czech", New Boolean() {True, False, True, True})

            ' The 3.8.0 step removes MAPCOORDSYS, resets MAPZOOM to 0, adds ASPECTRATIO, and
            ' creates the joystick and video-wall tables.
            myCommand2.CommandText = "DELETE FROM [LOCAL] WHERE variable='MAPCOORDSYS'"
            myCommand2.ExecuteNonQuery()

            myCommand2.CommandText = "UPDATE [LOCAL] SET [value]='0' WHERE variable='MAPZOOM'"
            myCommand2.ExecuteNonQuery()

            myCommand2.CommandText = "INSERT INTO [LOCAL](variable,[value]) VALUES('ASPECTRATIO','1')"
            myCommand2.ExecuteNonQuery()

            myCommand2.CommandText = "CREATE TABLE JOYBUTTONS(id INTEGER DEFAULT 0 PRIMARY KEY, function INTEGER DEFAULT 0, number1 INTEGER DEFAULT 0, number2 INTEGER DEFAULT 0)"
            myCommand2.ExecuteNonQuery()

            myCommand2.CommandText = "CREATE TABLE VIDEOWALLVIEWS(id INTEGER DEFAULT 0 PRIMARY KEY, name TEXT(50) WITH COMPRESSION)"
            myCommand2.ExecuteNonQuery()

            ' First layout of VIDEOWALLVIEWDEVICES, keyed (id, monitor). It is rebuilt at 3.9.2
            ' with a submonitor column.
            myCommand2.CommandText = "CREATE TABLE VIDEOWALLVIEWDEVICES(id INTEGER DEFAULT 0, monitor INTEGER DEFAULT 0, serverid INTEGER DEFAULT 0, deviceid INTEGER DEFAULT 0)"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "CREATE INDEX i1 ON VIDEOWALLVIEWDEVICES(id)"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "CREATE INDEX i2 ON VIDEOWALLVIEWDEVICES(monitor)"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "CREATE INDEX pi ON VIDEOWALLVIEWDEVICES(id,monitor) WITH PRIMARY"
            myCommand2.ExecuteNonQuery()

            myCommand2.CommandText = "UPDATE SYSTEM SET [value]='3.8.5' WHERE variable='VERSION'"
            myCommand2.ExecuteNonQuery()
            tempversion = "3.8.5"

            mytransaction.Commit()

        End If

        If tempversion = "3.8.5" Then

            Dim mytransaction = myConnection2.BeginTransaction

            myCommand2.Transaction = mytransaction

            myCommand2.CommandText = "DELETE FROM TEXTS"
            myCommand2.ExecuteNonQuery()

            copytabledata(myCommand3, myCommand2, "TEXTS", "class,id,english,czech", New Boolean() {True, False, True, True})

            myCommand2.CommandText = "UPDATE SYSTEM SET [value]='3.9.0' WHERE variable='VERSION'"
            myCommand2.ExecuteNonQuery()
            tempversion = "3.9.0"

            mytransaction.Commit()

        End If

        If tempversion = "3.9.0" Then

            Dim mytransaction = myConnection2.BeginTransaction

            myCommand2.Transaction = mytransaction

            ' The 3.9.0 to 3.9.1 step only changes the version number.
            myCommand2.CommandText = "UPDATE SYSTEM SET [value]='3.9.1' WHERE variable='VERSION'"
            myCommand2.ExecuteNonQuery()
            tempversion = "3.9.1"

            mytransaction.Commit()

        End If

        If tempversion = "3.9.1" Then

            Dim mytransaction = myConnection2.BeginTransaction

            myCommand2.Transaction = mytransaction

            myCommand2.CommandText = "DELETE FROM TEXTS"
            myCommand2.ExecuteNonQuery()

            copytabledata(myCommand3, myCommand2, "TEXTS", "class,id,english,czech", New Boolean() {True, False, True, True})

            myCommand2.CommandText = "UPDATE SYSTEM SET [value]='3.9.2' WHERE variable='VERSION'"
            myCommand2.ExecuteNonQuery()
            tempversion = "3.9.2"

            mytransaction.Commit()

        End If

        If tempversion = "3.9.2" Then

            ' Rows of the old VIDEOWALLVIEWDEVICES are buffered here, because the table is dropped
            ' and recreated before they are written back.
            Dim vwdevices As New List(Of Integer())
            Dim vwdevice As Integer()
            Dim reader As OleDbDataReader
            Dim i As Integer

            Dim mytransaction = myConnection2.BeginTransaction

            myCommand2.Transaction = mytransaction

            myCommand2.CommandText = "DELETE FROM TEXTS"
            myCommand2.ExecuteNonQuery()

            copytabledata(myCommand3, myCommand2, "TEXTS", "class,id,english,czech", New Boolean() {True, False, True, True})

            'workspaceitem correction
            myCommand2.CommandText = "ALTER TABLE WORKSPACEITEM DROP COLUMN paramdouble1"
            ' paramdouble1 is dropped and replaced by the integer paramlong3, set to 0 on every
            ' existing row.
            myCommand2.ExecuteNonQuery()

            myCommand2.CommandText = "ALTER TABLE WORKSPACEITEM ADD COLUMN paramlong3 INTEGER DEFAULT 0"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "UPDATE WORKSPACEITEM SET paramlong3=0"
            myCommand2.ExecuteNonQuery()

            'videowall devices update and submonitors
            myCommand2.CommandText = "SELECT * FROM VIDEOWALLVIEWDEVICES ORDER BY id,monitor"
            ' SELECT * returns id, monitor, serverid and deviceid in that order, as created at
            ' 3.8.0, and the positional Item(0..3) reads below rely on that order.
            reader = myCommand2.ExecuteReader

            Do While reader.Read
                vwdevice = New Integer(3) {}
                vwdevice(0) = reader.Item(0)
                vwdevice(1) = reader.Item(1)
                vwdevice(2) = reader.Item(2)
                vwdevice(3) = reader.Item(3)
                vwdevices.Add(vwdevice)
            Loop
            ' The reader is closed before the same command and connection run the DROP and the
            ' statements that follow.
            reader.Close()

            myCommand2.CommandText = "DROP TABLE VIDEOWALLVIEWDEVICES"
            myCommand2.ExecuteNonQuery()

            ' The new layout adds submonitor to the composite primary key (id, monitor,
            ' submonitor).
            myCommand2.CommandText = "CREATE TABLE VIDEOWALLVIEWDEVICES(id INTEGER DEFAULT 0, monitor INTEGER DEFAULT 0, submonitor INTEGER DEFAULT 0, serverid INTEGER DEFAULT 0, deviceid INTEGER DEFAULT 0)"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "CREATE INDEX i1 ON VIDEOWALLVIEWDEVICES(id)"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "CREATE INDEX i2 ON VIDEOWALLVIEWDEVICES(monitor)"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "CREATE INDEX i3 ON VIDEOWALLVIEWDEVICES(submonitor)"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "CREATE INDEX pi ON VIDEOWALLVIEWDEVICES(id,monitor,submonitor) WITH PRIMARY"
            myCommand2.ExecuteNonQuery()

            ' Buffered rows are written back with submonitor 0; for example (5, 2, 1, 7) becomes
            ' (5, 2, 0, 1, 7).
            For i = 0 To vwdevices.Count - 1
                vwdevice = vwdevices(i)
                myCommand2.CommandText = "INSERT INTO VIDEOWALLVIEWDEVICES(id,monitor,submonitor,serverid,deviceid) VALUES(" + cConvert.ToString(vwdevice(0)) + "," + cConvert.ToString(vwdevice(1)) + ",0," + cConvert.ToString(vwdevice(2)) + "," + cConvert.ToString(vwdevice(3)) + ")"
                myCommand2.ExecuteNonQuery()
            Next

            'videowall automode
            myCommand2.CommandText = "CREATE TABLE VIDEOWALLAUTOMODES(id INTEGER DEFAULT 0 PRIMARY KEY, name TEXT(50) WITH COMPRESSION)"
            myCommand2.ExecuteNonQuery()

            myCommand2.CommandText = "CREATE TABLE VIDEOWALLAUTOMODEACTIONS(modeid INTEGER DEFAULT 0, actionid INTEGER DEFAULT 0, viewid INTEGER DEFAULT 0, delay INTEGER DEFAULT 0)"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "CREATE INDEX i1 ON VIDEOWALLAUTOMODEACTIONS(modeid)"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "CREATE INDEX i2 ON VIDEOWALLAUTOMODEACTIONS(actionid)"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "CREATE INDEX pi ON VIDEOWALLAUTOMODEACTIONS(modeid,actionid) WITH PRIMARY"
            myCommand2.ExecuteNonQuery()

            'mapsynchronization correction
            myCommand2.CommandText = "UPDATE [LOCAL] SET [value]='3' WHERE variable='MAPSYNCHRONIZATION' AND [value]='2'"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "UPDATE [LOCAL] SET [value]='2' WHERE variable='MAPSYNCHRONIZATION' AND [value]='1'"
            myCommand2.ExecuteNonQuery()

            myCommand2.CommandText = "UPDATE SYSTEM SET [value]='3.9.3' WHERE variable='VERSION'"
            myCommand2.ExecuteNonQuery()
            tempversion = "3.9.3"

            mytransaction.Commit()

        End If

        If tempversion = "3.9.3" Then

            Dim mytransaction = myConnection2.BeginTransaction

            myCommand2.Transaction = mytransaction

            'texts
            myCommand2.CommandText = "DELETE FROM TEXTS"
            myCommand2.ExecuteNonQuery()

            copytabledata(myCommand3, myCommand2, "TEXTS", "class,id,english,czech", New Boolean() {True, False, True, True})

            'lpsystems
            myCommand2.CommandText = "DELETE FROM LPSYSTEMS"
            myCommand2.ExecuteNonQuery()

            copytabledata(myCommand3, myCommand2, "LPSYSTEMS", "id,configfile,english,czech", New Boolean() {False, True, True, True})

            'finish
            myCommand2.CommandText = "UPDATE SYSTEM SET [value]='3.9.4' WHERE variable='VERSION'"
            myCommand2.ExecuteNonQuery()
            tempversion = "3.9.4"

            mytransaction.Commit()

        End If

        If tempversion = "3.9.4" Then

            Dim mytransaction = myConnection2.BeginTransaction

            myCommand2.Transaction = mytransaction

            'texts
            myCommand2.CommandText = "DELETE FROM TEXTS"
            myCommand2.ExecuteNonQuery()

            copytabledata(myCommand3, myCommand2, "TEXTS", "class,id,english,czech", New Boolean() {True, False, True, True})

            ' The 3.9.4 step adds the version-check setting and three update-credential settings,
            ' the credentials stored empty.
            myCommand2.CommandText = "INSERT INTO [LOCAL](variable,[value]) VALUES('VERSIONCHECK','1')"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "INSERT INTO [LOCAL](variable,[value]) VALUES('UPDATEUSER','')"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "INSERT INTO [LOCAL](variable,[value]) VALUES('UPDATEPASSWORD','')"
            myCommand2.ExecuteNonQuery()
            myCommand2.CommandText = "INSERT INTO [LOCAL](variable,[value]) VALUES('UPDATEDOMAIN','')"
            myCommand2.ExecuteNonQuery()

            'finish
            myCommand2.CommandText = "UPDATE SYSTEM SET [value]='3.9.5' WHERE variable='VERSION'"
            myCommand2.ExecuteNonQuery()
            tempversion = "3.9.5"

            mytransaction.Commit()

        End If

        If tempversion = "3.9.5" Then

            Dim mytransaction = myConnection2.BeginTransaction

            myCommand2.Transaction = mytransaction

            'texts
            myCommand2.CommandText = "DELETE FROM TEXTS"
            myCommand2.ExecuteNonQuery()

            copytabledata(myCommand3, myCommand2, "TEXTS", "class,id,english,czech", New Boolean() {True, False, True, True})

            ' In the 3.9.5 step, ADMINDATA starts empty and ADMINSYSTEM is filled from the
            ' template with both columns quoted.
            myCommand2.CommandText = "CREATE TABLE ADMINDATA(id INTEGER DEFAULT 0 PRIMARY KEY, version TEXT(50) WITH COMPRESSION, used SMALLINT DEFAULT 0, data TEXT WITH COMPRESSION)"
            myCommand2.ExecuteNonQuery()

            myCommand2.CommandText = "CREATE TABLE ADMINSYSTEM(variable TEXT(50) WITH COMPRESSION PRIMARY KEY, [value] TEXT(200) WITH COMPRESSION)"
            myCommand2.ExecuteNonQuery()

            copytabledata(myCommand3, myCommand2, "ADMINSYSTEM", "variable,[value]", New Boolean() {True, True})

            'finish
            myCommand2.CommandText = "UPDATE SYSTEM SET [value]='3.9.6' WHERE variable='VERSION'"
            myCommand2.ExecuteNonQuery()
            tempversion = "3.9.6"

            mytransaction.Commit()

        End If

        If tempversion = "3.9.6" Then

            Dim mytransaction = myConnection2.BeginTransaction

            myCommand2.Transaction = mytransaction

            'texts
            myCommand2.CommandText = "DELETE FROM TEXTS"
            myCommand2.ExecuteNonQuery()

            copytabledata(myCommand3, myCommand2, "TEXTS", "class,id,english,czech", New Boolean() {True, False, True, True})

            myCommand2.CommandText = "UPDATE SYSTEM SET [value]='4.0.0' WHERE variable='VERSION'"
            myCommand2.ExecuteNonQuery()
            tempversion = "4.0.0"

            mytransaction.Commit()

        End If

        If tempversion = "4.0.0" Then

            Dim mytransaction = myConnection2.BeginTransaction

            myCommand2.Transaction = mytransaction

            'texts
            myCommand2.CommandText = "DELETE FROM TEXTS"
            myCommand2.ExecuteNonQuery()

            copytabledata(myCommand3, myCommand2, "TEXTS", "class,id,english,czech", New Boolean() {True, False, True, True})

            ' The 4.0.0 step adds VIDEONOMESSAGE with the value 0.
            myCommand2.CommandText = "INSERT INTO [LOCAL](variable,[value]) VALUES('VIDEONOMESSAGE','0')"
            myCommand2.ExecuteNonQuery()

            'finish
            myCommand2.CommandText = "UPDATE SYSTEM SET [value]='4.0.1' WHERE variable='VERSION'"
            myCommand2.ExecuteNonQuery()
            tempversion = "4.0.1"

            mytransaction.Commit()

        End If

        If tempversion = "4.0.1" Then

            Dim mytransaction = myConnection2.BeginTransaction

            ' The 4.0.1 step is the last mdb step and the only one that requests compaction.
            Dim tempadministrator As String
            Dim myreader2 As OleDbDataReader
            Dim buildfound As Boolean

            myCommand2.Transaction = mytransaction

            myCommand2.CommandText = "CREATE TABLE LOGIN(id INTEGER DEFAULT 0 PRIMARY KEY, administrator TEXT(50) WITH COMPRESSION, used DATETIME)"
            myCommand2.ExecuteNonQuery()

            myCommand2.CommandText = "SELECT [value] FROM SYSTEM WHERE variable='ADMINISTRATOR'"
            ' The ADMINISTRATOR setting seeds LOGIN row 1; when that row is missing, a fixed
            ' default is used instead.
            myreader2 = myCommand2.ExecuteReader
            If myreader2.Read Then
                tempadministrator = myreader2(0)
            Else
                tempadministrator = "127.0.0.1"
            End If
            myreader2.Close()


            ' The used column gets a fixed constant timestamp formatted by JETDateTimeSQL. Quotes
            ' in the administrator value are doubled.
            myCommand2.CommandText = "INSERT INTO LOGIN(id,administrator,used) VALUES(1,'" + tempadministrator.Replace("'", "''") + "'," + cCommon.JETDateTimeSQL(New DateTime(2004, 5, 20, 13, 0, 0)) + ")"
            myCommand2.ExecuteNonQuery()

            myCommand2.CommandText = "SELECT * FROM ADMINSYSTEM WHERE variable='BUILD'"
            myreader2 = myCommand2.ExecuteReader
            ' BUILD is inserted only when the template copy made at 3.9.5 did not already provide
            ' it, so the insert cannot clash with the primary key.
            buildfound = myreader2.Read
            myreader2.Close()
            If Not buildfound Then
                myCommand2.CommandText = "INSERT INTO ADMINSYSTEM(variable,[value]) VALUES('BUILD','EMPTY')"
                myCommand2.ExecuteNonQuery()
            End If

            myCommand2.CommandText = "INSERT INTO SYSTEM(variable,[value]) VALUES('SESSIONID','0')"
            myCommand2.ExecuteNonQuery()

            ' The german column must exist before TEXTS is refilled with five columns.
            myCommand2.CommandText = "ALTER TABLE TEXTS ADD COLUMN german TEXT WITH COMPRESSION"
            myCommand2.ExecuteNonQuery()

            myCommand2.CommandText = "DELETE FROM TEXTS"
            myCommand2.ExecuteNonQuery()

            copytabledata(myCommand3, myCommand2, "TEXTS", "class,id,english,czech,german", New Boolean() {True, False, True, True, True})


            myCommand2.CommandText = "ALTER TABLE LPSYSTEMS ADD COLUMN german TEXT(50) WITH COMPRESSION"
            myCommand2.ExecuteNonQuery()

            myCommand2.CommandText = "DELETE FROM LPSYSTEMS"
            myCommand2.ExecuteNonQuery()

            copytabledata(myCommand3, myCommand2, "LPSYSTEMS", "id,configfile,english,czech,german", New Boolean() {False, True, True, True, True})


            myCommand2.CommandText = "UPDATE SYSTEM SET [value]='4.0.2' WHERE variable='VERSION'"
            myCommand2.ExecuteNonQuery()
            tempversion = "4.0.2"
            ' Only this step sets compact, so compaction happens only when the file reached 4.0.2
            ' during this call.
            compact = True

            mytransaction.Commit()

        End If

        ' Both connections are closed before compaction and conversion, so neither holds the file
        ' open.
        myConnection3.Close()
        myConnection2.Close()

        'Compact only in case of database modification
        If compact Then
            ' The return code is not checked. On any failure code the original file stays in place
            ' uncompacted, and the conversion proceeds with it.
            compactaccessdatabase(dbp, "DB_PASSWORD_PLACEHOLDER")
        End If

        'Change version to the final db data version
        Dim final As New cVersion(4, 0, 2)
        Dim verifier As cVersion
        ' Only a file that ends at exactly 4.0.2 is converted. Any other version, including one
        ' the chain does not know, makes the function return False, and Main stops with its error
        ' message.
        verifier = cVersion.FromString(tempversion)

        'Convert mdb into db
        If verifier.CompareTo(final) = 0 Then

            'delete sqlite data in case they exist
            Dim sqlitepath As String = datapath & "observer.db"
            ' A leftover observer.db is removed first so the new file starts empty. If it cannot
            ' be deleted, startup fails.
            If File.Exists(sqlitepath) Then
                Try
                    File.Delete(sqlitepath)
                Catch ex As Exception
                    Return False
                End Try

            End If

            ' The mdb is reopened because its connection was closed above for compaction.
            myConnection2 = New OleDbConnection
            myConnection2.ConnectionString = observerstring
            myConnection2.Open()

            sqlitedata = New cASQLData
            sqlitedata.Open(sqlitepath)

            ' The tables are created first with the final layout, then copytables copies every
            ' user table of the mdb into the table of the same name.
            createtables(sqlitedata)
            copytables(myConnection2, sqlitedata)

            sqlitedata.Close()
            myConnection2.Close()

            ' Deleting the mdb marks the conversion as done. If the delete fails, the next launch
            ' finds the mdb again, deletes the new observer.db and converts afresh.
            Try
                File.Delete(dbp)
            Catch ex As Exception
                Return False
            End Try

            Return True

        End If

        ' Reached only when the version did not end at 4.0.2.
        Return False

    End Function

    ''' <summary>
    ''' Copies every row of table from the template connection behind idatacommand into the same
    ''' table through datacommand, so the inserts join whatever transaction the caller set on
    ''' datacommand. quotes holds one flag per column: True wraps the value in single quotes with
    ''' inner quotes doubled, False inserts it as is.
    ''' </summary>
    Private Sub copytabledata(ByVal idatacommand As OleDbCommand, ByVal datacommand As OleDbCommand, ByVal table As String, ByVal columns As String, ByVal ParamArray quotes As Boolean())
        ' The Columns schema is restricted to this table name. No rows means the template lacks
        ' the table, and nothing is copied.
        Dim datacolumns As DataTable = idatacommand.Connection.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, table})

        If datacolumns.Rows.Count = 0 Then
            Exit Sub
        End If

        ' The array is sized from quotes, so only the first quotes.Length columns of SELECT * are
        ' read. columns and quotes must list the template's columns in the template's own order.
        Dim data(UBound(quotes)) As String
        Dim i As Integer


        idatacommand.CommandText = "SELECT * FROM " + table
        Dim reader As OleDbDataReader = idatacommand.ExecuteReader
        Do While reader.Read
            For i = 0 To UBound(data)

                ' Example: a TEXTS row whose class is main, id 3 and english It's, with flags
                ' {True,False,True,...}, yields 'main',3,'It''s',...
                data(i) = cConvert.ToString(reader.Item(i))
                If quotes(i) Then
                    data(i) = "'" + data(i).Replace("'", "''") + "'"
                End If

            Next
            ' This overwrites datacommand's CommandText; the caller sets its own text again before
            ' the next statement.
            datacommand.CommandText = "INSERT INTO " + table + "(" + columns + ") VALUES(" + String.Join(",", data) + ")"
            datacommand.ExecuteNonQuery()
        Loop
        reader.Close()

    End Sub

    ''' <summary>
    ''' Compacts the mdb into a sibling file and swaps it into place. No backup is kept, because
    ''' File.Replace is given no backup path.
    ''' </summary>
    Private Function compactaccessdatabase(ByVal databasepath As String, ByVal password As String) As Integer

        Dim engine As New JetEngine
        Dim sourcestring As String
        Dim targetstring As String
        ' Inserts _compacted before the last dot, so observer.mdb becomes observer_compacted.mdb.
        ' The path therefore needs an extension.
        Dim targetpath As String = databasepath.Insert(databasepath.LastIndexOf("."c), "_compacted")

        ' A leftover target from an earlier run is removed, since compaction writes a new file at
        ' that path.
        If File.Exists(targetpath) Then

            Try
                File.Delete(targetpath)
            Catch ex As Exception
                Return -1
            End Try

        End If

        sourcestring = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + databasepath + ";Jet OLEDB:Database Password=" + password + ";"
        ' Engine Type=5 writes the Jet 4.x file format. Return codes: 0 done, -1 leftover target
        ' not deletable, -2 compaction failed with the source untouched, -3 swap failed with the
        ' source kept.
        targetstring = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + targetpath + ";Jet OLEDB:Engine Type=5;Jet OLEDB:Database Password=" + password + ";"

        Try
            engine.CompactDatabase(sourcestring, targetstring)
        Catch ex As Exception
            Return -2
        End Try

        ' Keeps the JetEngine object reachable until after CompactDatabase has returned.
        GC.KeepAlive(engine)

        Try
            ' Replace swaps the files in one step, so on -3 the original is still in place and the
            ' caller goes on with it uncompacted.
            File.Replace(targetpath, databasepath, Nothing)
        Catch ex As Exception
            Return -3
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Builds the complete final schema in the new store inside one atomic block. Table and column
    ''' names mirror the 4.0.2 mdb, so the INSERT lists that copytables takes from the mdb schema
    ''' match. Date columns such as LOGIN.used are INTEGER because copytables converts dates with
    ''' ASQLSaveDate.
    ''' </summary>
    Private Sub createtables(ByVal data As cASQLData)

        data.EnsureAtomicStart()

        data.RunOnce("CREATE TABLE ADMINDATA(id INTEGER PRIMARY KEY, version TEXT, used INTEGER DEFAULT 0, data TEXT)")
        data.RunOnce("CREATE TABLE ADMINSYSTEM(variable TEXT PRIMARY KEY, value TEXT)")
        data.RunOnce("CREATE TABLE AUTOMODEACTIONS(automodeid INTEGER, actionid INTEGER, serverid INTEGER DEFAULT 0, deviceid INTEGER DEFAULT 0, delay INTEGER DEFAULT 0, PRIMARY KEY(automodeid,actionid))")
        data.RunOnce("CREATE TABLE JOYBUTTONS(id INTEGER PRIMARY KEY, function INTEGER DEFAULT 0, number1 INTEGER DEFAULT 0, number2 INTEGER DEFAULT 0)")
        data.RunOnce("CREATE TABLE LIVEGROUPS(id INTEGER PRIMARY KEY, name TEXT)")
        data.RunOnce("CREATE TABLE LIVEVIEWDEVICES(id INTEGER, position INTEGER, serverid INTEGER DEFAULT 0, deviceid INTEGER DEFAULT 0, automodeid INTEGER DEFAULT 0, presetid INTEGER DEFAULT 0, PRIMARY KEY(id,position))")
        data.RunOnce("CREATE TABLE LIVEVIEWS(id INTEGER PRIMARY KEY, name TEXT, mode INTEGER DEFAULT 0, livegroup INTEGER DEFAULT 0, presets INTEGER DEFAULT 0)")
        data.RunOnce("CREATE TABLE LOCAL(variable TEXT PRIMARY KEY, value TEXT)")
        data.RunOnce("CREATE TABLE LOGIN(id INTEGER PRIMARY KEY, administrator TEXT, used INTEGER DEFAULT 0)")
        data.RunOnce("CREATE TABLE LPSYSTEMS(id INTEGER PRIMARY KEY, configfile TEXT, english TEXT, czech TEXT, german TEXT)")
        data.RunOnce("CREATE TABLE MAPLAYERS(levelid INTEGER, layerid INTEGER, type TEXT, name TEXT, defaultcolor INTEGER DEFAULT 0, textcolor INTEGER DEFAULT 0, textsize INTEGER DEFAULT 0, textflags INTEGER DEFAULT 0, textrotationfield TEXT, outline INTEGER DEFAULT 0, outlinecolor INTEGER DEFAULT 0, rendertype TEXT, sfield TEXT, usertext TEXT, visible INTEGER DEFAULT 0, zoomfactor INTEGER DEFAULT 0, locator INTEGER DEFAULT 0, PRIMARY KEY(levelid,layerid))")
        data.RunOnce("CREATE TABLE MAPLEVELS(id INTEGER PRIMARY KEY, usertext TEXT, visible INTEGER DEFAULT 0)")
        data.RunOnce("CREATE TABLE MAPRENDERVALUES(levelid INTEGER, layerid INTEGER, valueid INTEGER, value TEXT, color INTEGER DEFAULT 0, outline INTEGER DEFAULT 0, outlinecolor INTEGER DEFAULT 0, PRIMARY KEY(levelid,layerid,valueid))")
        data.RunOnce("CREATE TABLE MEDIASCENES(id INTEGER PRIMARY KEY, serverid INTEGER DEFAULT 0, servername TEXT, deviceid INTEGER DEFAULT 0, devicename TEXT, firstdate INTEGER DEFAULT 0, lastdate INTEGER DEFAULT 0, filename TEXT, filesize TEXT, audio INTEGER DEFAULT 0, saved INTEGER DEFAULT 0, scenename TEXT, note TEXT)")
        data.RunOnce("CREATE TABLE SNAPSHOTS(id INTEGER PRIMARY KEY, serverid INTEGER DEFAULT 0, servername TEXT, deviceid INTEGER DEFAULT 0, devicename TEXT, shotdate INTEGER DEFAULT 0, filename TEXT, size INTEGER DEFAULT 0, note TEXT)")
        data.RunOnce("CREATE TABLE SYSTEM(variable TEXT PRIMARY KEY, value TEXT)")
        ' Keyed (class, id). The three language columns follow class and id, which is what Main's
        ' ColumnCount - 2 counts; checkdbdata later adds turkish and slovak.
        data.RunOnce("CREATE TABLE TEXTS(class TEXT, id INTEGER, english TEXT, czech TEXT, german TEXT, PRIMARY KEY(class,id))")
        data.RunOnce("CREATE TABLE VIDEOWALLAUTOMODEACTIONS(modeid INTEGER, actionid INTEGER, viewid INTEGER DEFAULT 0, delay INTEGER DEFAULT 0, PRIMARY KEY(modeid,actionid))")
        data.RunOnce("CREATE TABLE VIDEOWALLAUTOMODES(id INTEGER PRIMARY KEY, name TEXT)")
        ' Uses the 3.9.2 layout, keyed (id, monitor, submonitor).
        data.RunOnce("CREATE TABLE VIDEOWALLVIEWDEVICES(id INTEGER, monitor INTEGER, submonitor INTEGER, serverid INTEGER DEFAULT 0, deviceid INTEGER DEFAULT 0, PRIMARY KEY(id,monitor,submonitor))")
        data.RunOnce("CREATE TABLE VIDEOWALLVIEWS(id INTEGER PRIMARY KEY, name TEXT)")
        data.RunOnce("CREATE TABLE WORKSPACE(id INTEGER PRIMARY KEY, name TEXT, startup INTEGER DEFAULT 0)")
        data.RunOnce("CREATE TABLE WORKSPACEITEM(spaceid INTEGER, itemid INTEGER, itemname TEXT, locationx INTEGER DEFAULT 0, locationy INTEGER DEFAULT 0, sizewidth INTEGER DEFAULT 0, sizeheight INTEGER DEFAULT 0, paramlong1 INTEGER DEFAULT 0, paramlong2 INTEGER DEFAULT 0, paramlong3 INTEGER DEFAULT 0, PRIMARY KEY(spaceid,itemid))")

        data.EnsureAtomicStop()

    End Sub

    ''' <summary>
    ''' Copies every user table of the mdb into the table of the same name in the destination. It
    ''' reads column names and types from the OLE DB schema and turns each row into a literal
    ''' INSERT.
    ''' </summary>
    Private Sub copytables(ByVal datasource As OleDbConnection, ByVal datadestination As cASQLData)
        Dim tablelist As New List(Of String)
        Dim columnindex As Integer
        Dim columnname As String
        Dim currentcolumns As New SortedList(Of Integer, cColumnState)
        Dim columns As DataTable
        Dim columnliststring As String
        Dim columntype As OleDbType
        Dim isdatacommand As OleDbCommand

        Dim [boolean] As Boolean
        Dim [date] As Date
        Dim [integer] As Integer

        Dim sql As String
        Dim isdatareader As OleDbDataReader

        'acquire table list
        Dim schemata As DataTable = datasource.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
        Dim i As Integer
        For i = 0 To schemata.Rows.Count - 1
            ' Column 2 of the Tables schema rowset is TABLE_NAME; only entries of type TABLE are
            ' listed.
            tablelist.Add(schemata.Rows(i)(2))
        Next

        'copy tables
        For i = 0 To tablelist.Count - 1

            'acquire table name
            columnname = tablelist(i)

            'determine local presence
            Dim islocaltable As Boolean
            ' LOCAL is bracketed in the source SELECT below, as the mdb upgrade statements also
            ' bracket it.
            Select Case columnname
                Case "LOCAL"
                    islocaltable = True
                Case Else
                    islocaltable = False
            End Select

            'search for column names and types
            columns = datasource.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, tablelist(i)})
            ' Cleared for each table because the list is reused.
            currentcolumns.Clear()

            Dim j As Integer
            For j = 0 To columns.Rows.Count - 1

                'store column information
                columnname = columns.Rows(j)(3)
                ' In the Columns rowset, column 3 is COLUMN_NAME, column 6 is the 1-based
                ' ORDINAL_POSITION (made 0-based here) and column 11 is DATA_TYPE.
                columnindex = columns.Rows(j)(6) - 1
                columntype = columns.Rows(j)(11)

                'index name change
                If tablelist(i) = "MAPLAYERS" Then
                    ' A MAPLAYERS column read as renderype is renamed to rendertype, the
                    ' destination's column name.
                    If columnname = "renderype" Then
                        columnname = "rendertype"
                    End If
                End If

                ' Keyed by ordinal, so the sorted list orders the columns the way SELECT * returns
                ' them.
                currentcolumns.Add(columnindex, New cColumnState(columnindex, columnname, columntype))

            Next

            ' One value slot per column, reused for every row of the table.
            Dim columnlist(currentcolumns.Count - 1) As String

            'create column list string
            columnliststring = ""

            Dim tempsubstituted As Boolean
            For j = 0 To currentcolumns.Count - 1

                ' With keys 0 to n-1, currentcolumns(j) looks up ordinal j, so entry j of the list
                ' lines up with reader column j.
                Select Case currentcolumns(j).name
                    Case "group"
                        tempsubstituted = True
                    Case Else
                        tempsubstituted = False
                End Select

                ' A column named group is bracketed because GROUP is an SQL keyword.
                columnliststring += IIf(tempsubstituted, "[", "") + currentcolumns(j).name + IIf(tempsubstituted, "]", "") + ","

            Next
            columnliststring = columnliststring.TrimEnd(","c)

            'indicate data read access
            isdatacommand = datasource.CreateCommand
            ' The LOCAL bracket applies only to the source query; the INSERT uses the bare name,
            ' matching createtables.
            isdatacommand.CommandText = "SELECT * FROM " + IIf(islocaltable, "[", "") + tablelist(i) + IIf(islocaltable, "]", "")
            isdatareader = isdatacommand.ExecuteReader

            'begin of data insertion transaction
            datadestination.EnsureAtomicStart()

            'copy data
            Do While isdatareader.Read

                'decode data
                For j = 0 To currentcolumns.Count - 1
                    columntype = currentcolumns(j).type

                    ' Each value is rendered by its OLE DB type. Text is quoted with doubled
                    ' single quotes, and null text becomes an empty literal. Dates become
                    ' ASQLSaveDate's number. Integers and booleans go through cConvert.ToString,
                    ' and any other type is converted unquoted.
                    If columntype = OleDbType.WChar Then
                        If Not IsDBNull(isdatareader(j)) Then
                            columnlist(j) = isdatareader(j)
                        Else
                            columnlist(j) = ""
                        End If
                        columnlist(j) = "'" + columnlist(j).Replace("'", "''") + "'"
                    ElseIf columntype = OleDbType.Date Then
                        [date] = isdatareader(j)
                        columnlist(j) = cConvert.ToString(ASQLSaveDate([date]))
                    ElseIf columntype = OleDbType.Integer OrElse columntype = OleDbType.SmallInt Then
                        [integer] = isdatareader(j)
                        columnlist(j) = cConvert.ToString([integer])
                    ElseIf columntype = OleDbType.Boolean Then
                        [boolean] = isdatareader(j)
                        columnlist(j) = cConvert.ToString([boolean])
                    Else
                        columnlist(j) = cConvert.ToString(isdatareader(j))
                    End If
                Next

                'insert decoded data
                sql = "INSERT INTO " + tablelist(i) + "(" + columnliststring + ") VALUES(" + String.Join(",", columnlist) + ")"

                ' All of a table's rows are inserted inside one EnsureAtomicStart/Stop pair.
                datadestination.RunOnce(sql)

            Loop

            'end of data insertion transaction
            datadestination.EnsureAtomicStop()

            isdatareader.Close()

        Next

    End Sub

    ''' <summary>
    ''' Check db data version and upgrade it to the final db data version
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function checkdbdata() As Boolean

        ' Makes sure observer.db exists, copying the iobserver.db template when it is missing,
        ' then upgrades it step by step from 4.0.2 to 4.2.0. Returns True only when the stored
        ' version ends at 4.2.0; a failed copy, a missing VERSION row or an unknown version gives
        ' False.
        Dim dbp As String = datapath & "observer.db"
        If Not File.Exists(dbp) Then
            Try
                File.Copy(datapath & "iobserver.db", dbp)
            Catch ex As Exception
                Return False
            End Try
        End If

        ' Opens observerdata for the upgrade. It is closed again before returning, and Main
        ' attaches it anew afterwards.
        attachdbdata()

        Dim sql As String = "SELECT value FROM SYSTEM WHERE variable='VERSION'"
        Dim resultset As cASQLResultSet = observerdata.RunResult(sql)
        Dim tempversion As String
        ' Without a VERSION row the file cannot be placed in the chain, so the data is closed and
        ' False is returned.
        If resultset.Read Then
            tempversion = resultset.Item(0)
        Else
            detachdbdata()
            Return False
        End If

        Dim idata As cASQLData
        idata = New cASQLData
        ' The template store supplies fresh LPSYSTEMS and TEXTS rows.
        idata.Open(datapath & "iobserver.db")

        Dim temppassword As String
        Dim columncount As Integer

        ' Same chaining as checkmdbdata: each block matches one version, wraps its changes in
        ' EnsureAtomicStart/Stop and sets tempversion to the next version, so the following blocks
        ' run in the same call.
        If tempversion = "4.0.2" Then

            observerdata.EnsureAtomicStart()

            observerdata.RunOnce("INSERT INTO LOCAL(variable,value) VALUES('MAXDIGITALZOOM','1')")

            observerdata.RunOnce("DELETE FROM LPSYSTEMS")
            ' This overload reads from the template store; the column list must follow the
            ' template's column order.
            copytabledata(idata, observerdata, "LPSYSTEMS", "id,configfile,english,czech,german", New Boolean() {False, True, True, True, True})

            observerdata.RunOnce("DELETE FROM TEXTS")
            copytabledata(idata, observerdata, "TEXTS", "class,id,english,czech,german", New Boolean() {True, False, True, True, True})

            observerdata.RunOnce("UPDATE SYSTEM SET value='4.0.3' WHERE variable='VERSION'")
            tempversion = "4.0.3"

            observerdata.EnsureAtomicStop()

        End If

        If tempversion = "4.0.3" Then

            observerdata.EnsureAtomicStart()

            observerdata.RunOnce("INSERT INTO LOCAL(variable,value) VALUES('MAXSYSTEMFPS','50')")

            observerdata.RunOnce("DELETE FROM TEXTS")
            copytabledata(idata, observerdata, "TEXTS", "class,id,english,czech,german", New Boolean() {True, False, True, True, True})

            observerdata.RunOnce("UPDATE SYSTEM SET value='4.0.4' WHERE variable='VERSION'")
            tempversion = "4.0.4"

            observerdata.EnsureAtomicStop()

        End If

        If tempversion = "4.0.4" Then

            observerdata.EnsureAtomicStart()

            ' MAXSYSTEMFPS, added at 4.0.3, is removed again in this step.
            observerdata.RunOnce("DELETE FROM LOCAL WHERE variable='MAXSYSTEMFPS'")
            observerdata.RunOnce("INSERT INTO LOCAL(variable,value) VALUES('USERCODE','__VERSION__')")

            observerdata.RunOnce("DELETE FROM TEXTS")
            copytabledata(idata, observerdata, "TEXTS", "class,id,english,czech,german", New Boolean() {True, False, True, True, True})

            observerdata.RunOnce("UPDATE SYSTEM SET value='4.1.0' WHERE variable='VERSION'")
            tempversion = "4.1.0"

            observerdata.EnsureAtomicStop()

        End If

        If tempversion = "4.1.0" Then

            observerdata.EnsureAtomicStart()

            observerdata.RunOnce("DELETE FROM LPSYSTEMS")
            copytabledata(idata, observerdata, "LPSYSTEMS", "id,configfile,english,czech,german", New Boolean() {False, True, True, True, True})

            observerdata.RunOnce("DELETE FROM TEXTS")
            copytabledata(idata, observerdata, "TEXTS", "class,id,english,czech,german", New Boolean() {True, False, True, True, True})

            observerdata.RunOnce("UPDATE SYSTEM SET value='4.1.5' WHERE variable='VERSION'")
            tempversion = "4.1.5"

            observerdata.EnsureAtomicStop()

        End If

        If tempversion = "4.1.5" Then

            observerdata.EnsureAtomicStart()

            'encrypt the stored update password
            resultset = observerdata.RunResult("SELECT value FROM LOCAL WHERE variable='UPDATEPASSWORD'")
            temppassword = ""
            If resultset.Read Then
                temppassword = resultset.Item(0, False)
            End If
            If temppassword <> "" Then
                temppassword = cCrypt.EncryptString(temppassword)
                observerdata.RunOnce("UPDATE LOCAL SET value='" & temppassword.Replace("'", "''") & "' WHERE variable='UPDATEPASSWORD'")
            End If

            ' Both new language columns are added before the refill, because the template rows are
            ' copied as seven columns.
            observerdata.RunOnce("ALTER TABLE TEXTS ADD COLUMN turkish TEXT")
            observerdata.RunOnce("ALTER TABLE TEXTS ADD COLUMN slovak TEXT")
            observerdata.RunOnce("DELETE FROM TEXTS")
            copytabledata(idata, observerdata, "TEXTS", "class,id,english,czech,german,turkish,slovak", New Boolean() {True, False, True, True, True, True, True})

            observerdata.RunOnce("ALTER TABLE LPSYSTEMS ADD COLUMN turkish TEXT")
            observerdata.RunOnce("ALTER TABLE LPSYSTEMS ADD COLUMN slovak TEXT")
            observerdata.RunOnce("DELETE FROM LPSYSTEMS")
            copytabledata(idata, observerdata, "LPSYSTEMS", "id,configfile,english,czech,german,turkish,slovak", New Boolean() {False, True, True, True, True, True, True})

            observerdata.RunOnce("UPDATE SYSTEM SET value='4.1.6' WHERE variable='VERSION'")
            tempversion = "4.1.6"

            observerdata.EnsureAtomicStop()

        End If

        If tempversion = "4.1.6" Then

            'ensure the slovak columns exist
            columncount = observerdata.RunResult("SELECT * FROM TEXTS LIMIT 1").ColumnCount - 2
            If columncount < 5 Then

                observerdata.RunOnce("ALTER TABLE TEXTS ADD COLUMN slovak TEXT")
                observerdata.RunOnce("DELETE FROM TEXTS")
                copytabledata(idata, observerdata, "TEXTS", "class,id,english,czech,german,turkish,slovak", New Boolean() {True, False, True, True, True, True, True})

                observerdata.RunOnce("ALTER TABLE LPSYSTEMS ADD COLUMN slovak TEXT")
                observerdata.RunOnce("DELETE FROM LPSYSTEMS")
                copytabledata(idata, observerdata, "LPSYSTEMS", "id,configfile,english,czech,german,turkish,slovak", New Boolean() {False, True, True, True, True, True, True})

            End If

        End If

        ' Second 4.1.6 block, reached straight after the repair check above; it moves the file to
        ' 4.2.0.
        If tempversion = "4.1.6" Then

            observerdata.EnsureAtomicStart()

            observerdata.RunOnce("INSERT INTO LOCAL(variable,value) VALUES('EVENTRESET','0')")
            observerdata.RunOnce("INSERT INTO LOCAL(variable,value) VALUES('EVENTCHANGE','15')")

            ' Adds dynamic with default 0 and writes 0 into the existing rows explicitly.
            observerdata.RunOnce("ALTER TABLE LIVEVIEWS ADD COLUMN dynamic INTEGER DEFAULT 0")
            observerdata.RunOnce("UPDATE LIVEVIEWS SET dynamic=0")

            observerdata.RunOnce("DELETE FROM LPSYSTEMS")
            copytabledata(idata, observerdata, "LPSYSTEMS", "id,configfile,english,czech,german,turkish,slovak", New Boolean() {False, True, True, True, True, True, True})

            observerdata.RunOnce("DELETE FROM TEXTS")
            copytabledata(idata, observerdata, "TEXTS", "class,id,english,czech,german,turkish,slovak", New Boolean() {True, False, True, True, True, True, True})

            observerdata.RunOnce("UPDATE SYSTEM SET value='4.2.0' WHERE variable='VERSION'")
            tempversion = "4.2.0"

            observerdata.EnsureAtomicStop()

        End If

        ' Both stores are closed here; Main attaches observerdata again for the rest of the run.
        idata.Close()
        detachdbdata()

        ' Any version other than 4.2.0 at this point makes Main stop with its error message.
        Return tempversion = "4.2.0"

    End Function

    ''' <summary>
    ''' Performs the same row copy as the OLE DB overload, but between two cASQLData stores and
    ''' without the schema check. The caller's atomic block covers the inserts. values has one slot
    ''' per quote flag, filled by position from the first columns of each row.
    ''' </summary>
    Private Sub copytabledata(ByVal idata As cASQLData, ByVal data As cASQLData, ByVal table As String, ByVal columns As String, ByVal ParamArray quotes As Boolean())
        Dim values(UBound(quotes)) As String
        Dim i As Integer

        Dim resultset As cASQLResultSet = idata.RunResult("SELECT * FROM " + table)
        Do While resultset.Read
            For i = 0 To UBound(values)

                values(i) = resultset.Item(i)
                If quotes(i) Then
                    values(i) = "'" + values(i).Replace("'", "''") + "'"
                End If

            Next
            ' Example with the LPSYSTEMS flags {False,True,...}: id 4 is written as 4, while each
            ' text value is wrapped in single quotes with inner quotes doubled.
            data.RunOnce("INSERT INTO " + table + "(" + columns + ") VALUES(" + String.Join(",", values) + ")")
        Loop

    End Sub

    ''' <summary>
    ''' Change(-1, -1) stops further callbacks before Dispose. A callback already running may still
    ''' complete.
    ''' </summary>
    Private Sub releasemasterclosetimer()
        masterclosetimer.Change(-1, -1)
        masterclosetimer.Dispose()
    End Sub

    ''' <summary>
    ''' Runs on the main thread, the same thread that acquired observermutex in Main, and a mutex
    ''' can only be released by its owning thread. The mutex is released last, so a new instance
    ''' cannot start while the data file is still open.
    ''' </summary>
    Private Sub observer_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles observer.FormClosed

        'release masterclosetimer
        releasemasterclosetimer()

        'detach the observer data
        detachdbdata()

        'release mutex so another instance can run
        observermutex.ReleaseMutex()

    End Sub

    ''' <summary>
    ''' Loads the SYSTEM rows into atssystem. Rows with unlisted variable names are ignored, and a
    ''' missing row leaves its field unchanged.
    ''' </summary>
    Private Sub readsystem()

        'read data for all devices
        observerset = observerdata.RunResult("SELECT * FROM SYSTEM")

        Dim temps As String
        Dim temps1() As String

        Do While observerset.Read

            'fetch variable name
            temps = observerset.Item(0)

            'variable assignment
            Select Case temps
                Case "ADMINISTRATORPORT"
                    atssystem.administratorport = cConvert.ToInteger(observerset.Item(1))
                Case "SERVERPORT"
                    atssystem.serverport = cConvert.ToInteger(observerset.Item(1))
                Case "ADMINISTRATOR"
                    atssystem.administrator = observerset.Item(1)
                Case "MULTICASTMEDIAPORT"
                    atssystem.multicastmediaportex = cConvert.ToInteger(observerset.Item(1))
                Case "FIRSTLAUNCH"
                    atssystem.firstlaunch = cConvert.ToInteger(observerset.Item(1))
                Case "VERSION"
                    atssystem.version = observerset.Item(1)
                Case "VIRTUALPORT"
                    atssystem.virtualport = cConvert.ToInteger(observerset.Item(1))
                Case "SESSIONID"
                    atssystem.sessionid = cConvert.ToLong(observerset.Item(1))
            End Select

        Loop

        'read build data
        temps1 = Application.ProductVersion.Split("."c)
        ' The build is the fourth part of the product version, so 4.2.0.1234 gives 1234. The
        ' version string must have four parts.
        atssystem.build = cConvert.ToInteger(temps1(3))

    End Sub

    ''' <summary>
    ''' Turns null LOCAL values into empty strings first, so every assignment below receives a
    ''' string.
    ''' </summary>
    Private Sub readlocal()

        'replace missing values
        observerdata.RunOnce("UPDATE LOCAL SET value='' WHERE value IS NULL")

        'read local data
        observerset = observerdata.RunResult("SELECT * FROM LOCAL")

        ' Each LOCAL row sets one atslocal field, and unlisted names are skipped.
        Do While observerset.Read

            'fetch variable name
            Dim temps As String = observerset.Item(0)

            'variable assignment
            Select Case temps
                Case "LANGUAGE"
                    atslocal.languagelocal = cConvert.ToInteger(observerset.Item(1))
                Case "MONITORS"
                    atslocal.monitors = cConvert.ToInteger(observerset.Item(1))
                Case "EVENTFORM"
                    atslocal.eventform = cConvert.ToInteger(observerset.Item(1))
                Case "EVENTSHOWALL"
                    atslocal.eventshowall = cConvert.ToInteger(observerset.Item(1))
                Case "EVENTCOUNT"
                    atslocal.eventcount = cConvert.ToInteger(observerset.Item(1))
                Case "EVENTSOUND"
                    atslocal.eventsound = observerset.Item(1)
                Case "ALARMSOUND"
                    atslocal.alarmsound = observerset.Item(1)
                Case "PTZSENSITIVITY"
                    atslocal.ptzsensitivity = cConvert.ToInteger(observerset.Item(1))
                Case "PILOTMODE"
                    atslocal.pilotmode = cConvert.ToInteger(observerset.Item(1))
                Case "MAPSYMBOLSIZE"
                    atslocal.mapsymbolsize = cConvert.ToInteger(observerset.Item(1))
                Case "MAPTARGET"
                    atslocal.maptarget = cConvert.ToInteger(observerset.Item(1))
                Case "MAPZOOM"
                    atslocal.mapzoom = cConvert.ToInteger(observerset.Item(1))
                Case "MAPSYNCHRONIZATION"
                    atslocal.mapsynchronization = cConvert.ToInteger(observerset.Item(1))
                Case "MAPTOP"
                    atslocal.maptop = cConvert.ToInteger(observerset.Item(1))
                Case "UPSAMPLING"
                    atslocal.upsampling = cConvert.ToInteger(observerset.Item(1))
                Case "MAPEVENTTIME1"
                    atslocal.mapeventtime1 = cConvert.ToInteger(observerset.Item(1))
                Case "MAPEVENTTIME2"
                    atslocal.mapeventtime2 = cConvert.ToInteger(observerset.Item(1))
                Case "MAPEVENTTIME3"
                    atslocal.mapeventtime3 = cConvert.ToInteger(observerset.Item(1))
                Case "WORKSPACESHOW"
                    atslocal.workspaceshow = cConvert.ToInteger(observerset.Item(1))
                Case "AUTOLOGIN"
                    atslocal.autologinuser = observerset.Item(1)
                Case "HOTSPOT"
                    atslocal.hotspot = cConvert.ToInteger(observerset.Item(1))
                Case "ASPECTRATIO"
                    atslocal.aspectratio = cConvert.ToInteger(observerset.Item(1))
                Case "VERSIONCHECK"
                    atslocal.versioncheck = cConvert.ToInteger(observerset.Item(1))
                Case "UPDATEUSER"
                    atslocal.updateuser = observerset.Item(1)
                Case "UPDATEPASSWORD"
                    ' Stored encrypted since the 4.1.5 upgrade, so it is decrypted on load.
                    atslocal.updatepassword = cCrypt.DecryptString(observerset.Item(1))
                Case "UPDATEDOMAIN"
                    atslocal.updatedomain = observerset.Item(1)
                Case "VIDEONOMESSAGE"
                    atslocal.videonomessage = cConvert.ToInteger(observerset.Item(1))
                Case "MAXDIGITALZOOM"
                    atslocal.maxdigitalzoom = cConvert.ToInteger(observerset.Item(1))
                Case "USERCODE"
                    atslocal.usercode = observerset.Item(1)
                Case "EVENTRESET"
                    atslocal.eventreset = cConvert.ToInteger(observerset.Item(1))
                Case "EVENTCHANGE"
                    atslocal.eventchange = cConvert.ToInteger(observerset.Item(1))
            End Select

        Loop

        'language code
        Select Case atslocal.languagelocal
            ' The codes equal the language column names in TEXTS. An index outside 0 to 4 leaves
            ' languagecodelocal unchanged.
            Case 0
                atslocal.languagecodelocal = "english"
            Case 1
                atslocal.languagecodelocal = "czech"
            Case 2
                atslocal.languagecodelocal = "german"
            Case 3
                atslocal.languagecodelocal = "turkish"
            Case 4
                atslocal.languagecodelocal = "slovak"
        End Select

        ' The language in use starts out equal to the locally configured one.
        atslocal.languageused = atslocal.languagelocal
        atslocal.languagecodeused = atslocal.languagecodelocal

    End Sub

    ''' <summary>
    ''' Sets atslocal.autostart to 1 when the machine-wide Run key has an entry whose name starts
    ''' with the application's prefix and whose value, with quotes trimmed, equals exepath ignoring
    ''' case. Otherwise it stays 0.
    ''' </summary>
    Private Sub readregistry()

        'read auto start setting
        atslocal.autostart = 0
        Dim tempkey As RegistryKey
        Try
            ' Opened read-only; the code only checks whether a matching entry is present.
            tempkey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", False)
        Catch ex As Exception
            Exit Sub
        End Try

        Dim tempnames As String() = Nothing
        Dim failed As Boolean
        Try
            tempnames = tempkey.GetValueNames
        Catch ex As Exception
            failed = True
        End Try
        If failed = False Then
            Dim i As Integer
            For i = 0 To UBound(tempnames)
                If tempnames(i).StartsWith("NORTEVIO Observer") Then
                    Dim tempvalue As String
                    Try
                        tempvalue = tempkey.GetValue(tempnames(i))
                    Catch ex As Exception
                        tempvalue = ""
                    End Try
                    ' Passing True to String.Compare ignores case, so a quoted path that differs
                    ' from exepath only in letter case still counts as a match.
                    If String.Compare(tempvalue.Trim(""""c), exepath, True) = 0 Then
                        atslocal.autostart = 1
                    End If
                End If
            Next
        End If

        tempkey.Close()

    End Sub

    ''' <summary>
    ''' Fires when the dialog's window is created during ShowDialog. The stored handle lets the
    ''' timer thread post to the dialog.
    ''' </summary>
    Private Sub languageform_HandleCreated(ByVal sender As Object, ByVal e As System.EventArgs) Handles languageform.HandleCreated
        languagehandle = languageform.Handle
    End Sub

    Private Sub monitorsform_HandleCreated(ByVal sender As Object, ByVal e As System.EventArgs) Handles monitorsform.HandleCreated
        monitorshandle = monitorsform.Handle
    End Sub

    ''' <summary>
    ''' Set once the main window is created. masterclosetimerwork prefers this handle over the
    ''' dialog handles.
    ''' </summary>
    Private Sub observer_HandleCreated(ByVal sender As Object, ByVal e As System.EventArgs) Handles observer.HandleCreated
        observerhandle = observer.Handle
    End Sub

    ''' <summary>
    ''' Replaces observerdata with a newly opened store on each call. checkdbdata and Main both call
    ''' it, with detachdbdata in between.
    ''' </summary>
    Private Sub attachdbdata()
        observerdata = New cASQLData
        observerdata.Open(datapath & "observer.db")
    End Sub

    Private Sub detachdbdata()

        ' Does nothing when observerdata was never assigned. It closes the store but does not
        ' clear the reference.
        If Not IsNothing(observerdata) Then
            observerdata.Close()
        End If

    End Sub

    ''' <summary>
    ''' Per-column record that copytables builds from the OLE DB schema. index repeats the
    ''' SortedList key, name is the column name after any rename, and type selects how values are
    ''' rendered.
    ''' </summary>
    Private Class cColumnState

        Public index As Integer
        Public name As String
        Public type As OleDbType

        Public Sub New(ByVal index As Integer, ByVal name As String, ByVal type As OleDbType)
            Me.index = index
            Me.name = name
            Me.type = type
        End Sub

    End Class

End Module
