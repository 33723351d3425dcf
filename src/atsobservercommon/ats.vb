Imports System.Reflection
Imports atsasqlnet

Namespace Global.atsobservercommon

    ''' <summary>
    ''' The observer's state shared by its modules and windows.
    ''' </summary>
    Public Module ats

        ''' <summary>
        ''' The SYSTEM table's settings, as readsystem reads them.
        ''' </summary>
        Public Class cSystem
            Public administratorport As Integer
            Public serverport As Integer
            Public administrator As String
            Public multicastmediaportex As Integer
            Public firstlaunch As Integer
            Public version As String
            Public virtualport As Integer
            Public sessionid As Long
            Public build As Integer
        End Class

        ''' <summary>
        ''' The LOCAL table's settings, as readlocal reads them, with the values that Main and
        ''' readregistry add.
        ''' </summary>
        Public Class cLocal
            Public languagecount As Integer
            Public languagelocal As Integer
            Public languagecodelocal As String
            Public languageused As Integer
            Public languagecodeused As String
            Public monitors As Integer
            Public eventform As Integer
            Public eventshowall As Integer
            Public eventcount As Integer
            Public eventsound As String
            Public alarmsound As String
            Public ptzsensitivity As Integer
            Public pilotmode As Integer
            Public mapsymbolsize As Integer
            Public maptarget As Integer
            Public mapzoom As Integer
            Public mapsynchronization As Integer
            Public maptop As Integer
            Public upsampling As Integer
            Public mapeventtime1 As Integer
            Public mapeventtime2 As Integer
            Public mapeventtime3 As Integer
            Public workspaceshow As Integer
            Public autologinuser As String
            Public hotspot As Integer
            Public aspectratio As Integer
            Public versioncheck As Integer
            Public updateuser As String
            Public updatepassword As String
            Public updatedomain As String
            Public videonomessage As Integer
            Public maxdigitalzoom As Integer
            Public usercode As String
            Public eventreset As Integer
            Public eventchange As Integer
            Public autostart As Integer
        End Class

        Public monitordpixfactor As Single = 1
        Public monitordpiyfactor As Single = 1

        Public atssystem As New cSystem
        Public atslocal As New cLocal

        ''' <summary>
        ''' observer.db, attached while the program runs, and the last result read from it.
        ''' </summary>
        Public observerdata As cASQLData
        Public observerset As cASQLResultSet

        ''' <summary>
        ''' observer.exe's full path, as a Run entry holds it, and its folder, where the data
        ''' files live, ending with a separator.
        ''' </summary>
        Public exepath As String = Assembly.GetExecutingAssembly().Location
        Public datapath As String = Path.GetDirectoryName(exepath) & Path.DirectorySeparatorChar

        ''' <summary>
        ''' True with more than one physical screen; the width and height one monitor has.
        ''' </summary>
        Public monitorindependence As Boolean
        Public monitorhresolution As Integer
        Public monitorvresolution As Integer

        ''' <summary>
        ''' Set when a window is closed because the updater starts.
        ''' </summary>
        Public mastercloseflag As Boolean

    End Module

End Namespace
