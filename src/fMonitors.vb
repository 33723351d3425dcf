Imports atscommon.cLanguage
Imports atsobservercommon.ats

''' <summary>
''' The choice of how many monitors the screen is split over.
''' </summary>
Public Class fMonitors
    Inherits Form

    Friend RadioButton1 As New RadioButton With {.AutoSize = True, .Checked = True}
    Friend RadioButton2 As New RadioButton With {.AutoSize = True}
    Friend RadioButton3 As New RadioButton With {.AutoSize = True}
    Friend RadioButton4 As New RadioButton With {.AutoSize = True}
    Friend RadioButton5 As New RadioButton With {.AutoSize = True}
    Friend NumericUpDown1 As New NumericUpDown With {.Minimum = 1, .Maximum = 16, .Value = 5}
    Friend WithEvents Button1 As New Button

    Public Sub New()
        Dim radiobuttons As RadioButton() = {RadioButton1, RadioButton2, RadioButton3, RadioButton4, RadioButton5}
        For i As Integer = 0 To 4
            radiobuttons(i).Text = GetText("fMonitors", i + 1)
        Next
        Text = GetText("fMonitors", 7)
        Button1.Text = GetText("fMonitors", 8)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        MinimizeBox = False
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        AcceptButton = Button1
        Dim panel As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Padding = New Padding(12)}
        panel.Controls.AddRange(radiobuttons)
        panel.Controls.AddRange(New Control() {NumericUpDown1, Button1})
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
