Imports atsobservercommon.ats

''' <summary>
''' The first-launch choice of language, each named in its own language.
''' </summary>
Public Class fLanguage
    Inherits Form

    Friend RadioButton1 As New RadioButton With {.Text = "Čeština", .AutoSize = True}
    Friend RadioButton2 As New RadioButton With {.Text = "English", .AutoSize = True, .Checked = True}
    Friend RadioButton3 As New RadioButton With {.Text = "Deutsch", .AutoSize = True}
    Friend RadioButton4 As New RadioButton With {.Text = "Türkçe", .AutoSize = True}
    Friend RadioButton5 As New RadioButton With {.Text = "Slovenčina", .AutoSize = True}
    Friend WithEvents Button1 As New Button With {.Text = "OK"}

    Public Sub New()
        Text = "Language"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        MinimizeBox = False
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        AcceptButton = Button1
        Dim panel As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Padding = New Padding(12)}
        panel.Controls.AddRange(New Control() {RadioButton1, RadioButton2, RadioButton3, RadioButton4, RadioButton5, Button1})
        Controls.Add(panel)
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
