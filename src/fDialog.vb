Imports atsobservercommon.ats

''' <summary>
''' A start-up dialog: its controls in one column above a button that closes it. The updater's
''' message closes it too.
''' </summary>
Public Class fDialog
    Inherits Form

    Friend WithEvents Button1 As New Button

    Protected Sub arrange(ByVal controls As Control())
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        MinimizeBox = False
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        AcceptButton = Button1
        Dim panel As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Padding = New Padding(12)}
        panel.Controls.AddRange(controls)
        panel.Controls.Add(Button1)
        Me.Controls.Add(panel)
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        Close()
    End Sub

    ''' <summary>
    ''' Message &amp;H8001, posted when the updater starts, closes the window.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = fObserver.WM_MASTERCLOSE Then
            mastercloseflag = True
            Close()
        Else
            MyBase.WndProc(m)
        End If
    End Sub

End Class
