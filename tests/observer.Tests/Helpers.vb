Imports System.Reflection
Imports System.Threading
Imports atsasqlnet
Imports atsobservercommon.ats

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs mMain's code as the program does, in a data folder of the test's own.
''' </summary>
Friend Module Helpers

    ''' <summary>
    ''' A new data folder holding the built iobserver.db; datapath points at it.
    ''' </summary>
    Sub newdatafolder()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        File.Copy(Path.Combine(Path.GetDirectoryName(exepath), "iobserver.db"), folder & "iobserver.db")
        datapath = folder
        mastercloseflag = False
        atssystem = New cSystem
        atslocal = New cLocal
    End Sub

    ''' <summary>
    ''' Opens a database file of the folder on its own connection.
    ''' </summary>
    Function opendata(ByVal file As String) As cASQLData
        Dim data As New cASQLData
        Assert.True(data.Open(datapath & file))
        Return data
    End Function

    ''' <summary>
    ''' The first value of a query on observer.db.
    ''' </summary>
    Function scalar(ByVal sql As String) As String
        Dim data As cASQLData = opendata("observer.db")
        Dim result As cASQLResultSet = data.RunResult(sql)
        data.Close()
        Return If(result.Read, result.Item(0, False), Nothing)
    End Function

    ''' <summary>
    ''' True when observer.db is closed.
    ''' </summary>
    Function released() As Boolean
        Dim connection As FieldInfo = GetType(cASQLData).GetField("connection", BindingFlags.NonPublic Or BindingFlags.Instance)
        Return IsNothing(connection.GetValue(observerdata))
    End Function

    ''' <summary>
    ''' Calls a Private member of mMain.
    ''' </summary>
    Function callmain(ByVal name As String, ParamArray args As Object()) As Object
        Dim method As MethodInfo = GetType(observer.mMain).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static)
        Return method.Invoke(Nothing, args)
    End Function

    ''' <summary>
    ''' Delivers a window message to the form in-process, as its message loop would.
    ''' </summary>
    Sub deliver(ByVal form As Form, ByVal msg As Integer, Optional ByVal lparam As IntPtr = Nothing)
        Dim wndproc As MethodInfo = form.GetType().GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)
        wndproc.Invoke(form, New Object() {Message.Create(form.Handle, msg, IntPtr.Zero, lparam)})
    End Sub

    ''' <summary>
    ''' Runs mMain.Main on a UI thread; answer is given each window that shows, once, as a user
    ''' would answer it. Returns the windows in the order they showed.
    ''' </summary>
    Function runmain(ByVal answer As Action(Of Form)) As List(Of Form)
        Dim shown As New List(Of Form)
        Dim failure As Exception = Nothing
        Dim ui As New Thread(Sub()
                                 Dim timer As New Windows.Forms.Timer With {.Interval = 200}
                                 AddHandler timer.Tick, Sub()
                                                            For Each form As Form In Application.OpenForms.Cast(Of Form).ToList
                                                                If form.Visible AndAlso Not shown.Contains(form) Then
                                                                    shown.Add(form)
                                                                    answer(form)
                                                                End If
                                                            Next
                                                        End Sub
                                 timer.Start()
                                 Try
                                     observer.mMain.Main()
                                 Catch ex As Exception
                                     failure = ex
                                 End Try
                                 timer.Dispose()
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Assert.True(ui.Join(60000), "Main did not end")
        If Not IsNothing(failure) Then
            Throw New Exception("Main failed", failure)
        End If
        Return shown
    End Function

End Module
