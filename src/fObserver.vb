Imports System.Runtime.InteropServices
Imports atscommon.cLanguage
Imports atsobservercommon.ats

''' <summary>
''' The main window. It closes on the updater's message and plays a clip that another start of
''' the program hands on.
''' </summary>
Public Class fObserver
    Inherits Form

    ''' <summary>
    ''' WM_APP + 1, posted by mMain's master close timer when the updater starts.
    ''' </summary>
    Public Const WM_MASTERCLOSE As Integer = &H8001

    Private Const WM_COPYDATA As Integer = &H4A

    <StructLayout(LayoutKind.Sequential)>
    Private Structure COPYDATASTRUCT
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure

    Public Declare Function PostMessageA Lib "user32" (ByVal hWnd As IntPtr, ByVal Msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
    Private Declare Function SendMessageA Lib "user32" (ByVal hWnd As IntPtr, ByVal Msg As UInteger, ByVal wParam As IntPtr, ByRef lParam As COPYDATASTRUCT) As IntPtr

    ''' <summary>
    ''' Hands filename to the main window of the copy of the program that already runs.
    ''' </summary>
    Public Shared Sub sendplaymessage(ByVal filename As String)
        Dim current As Process = Process.GetCurrentProcess
        For Each other As Process In Process.GetProcessesByName(current.ProcessName)
            If other.Id <> current.Id AndAlso other.MainWindowHandle <> IntPtr.Zero Then
                ' The text is UTF-16 with its terminating zero; it is valid only during the send.
                Dim data As New COPYDATASTRUCT
                data.cbData = (filename.Length + 1) * 2
                data.lpData = Marshal.StringToHGlobalUni(filename)
                SendMessageA(other.MainWindowHandle, WM_COPYDATA, IntPtr.Zero, data)
                Marshal.FreeHGlobal(data.lpData)
            End If
        Next
    End Sub

    Public Sub New()
        Size = New Size(1024, 720)
        StartPosition = FormStartPosition.CenterScreen
    End Sub

    Private Sub fObserver_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Text = GetText("fObserver", 1)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case m.Msg
            Case WM_MASTERCLOSE
                mastercloseflag = True
                Close()
            Case WM_COPYDATA
                ' A clip from sendplaymessage opens in the player the machine has for it.
                Dim data As COPYDATASTRUCT = CType(Marshal.PtrToStructure(m.LParam, GetType(COPYDATASTRUCT)), COPYDATASTRUCT)
                Process.Start(Marshal.PtrToStringUni(data.lpData))
                m.Result = New IntPtr(1)
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

End Class
