Imports atscommon.cLanguage

''' <summary>
''' The choice of how many monitors the screen is split over.
''' </summary>
Public Class fMonitors
    Inherits fDialog

    ''' <summary>
    ''' The first button starts checked, and the first-launch test presses OK without changing it
    ''' and finds 1 saved as MONITORS.
    ''' </summary>
    Friend RadioButton1 As New RadioButton With {.AutoSize = True, .Checked = True}
    Friend RadioButton2 As New RadioButton With {.AutoSize = True}
    Friend RadioButton3 As New RadioButton With {.AutoSize = True}
    Friend RadioButton4 As New RadioButton With {.AutoSize = True}
    Friend RadioButton5 As New RadioButton With {.AutoSize = True}
    Friend NumericUpDown1 As New NumericUpDown With {.Minimum = 1, .Maximum = 16, .Value = 5}

    ''' <summary>
    ''' GetText reads TEXTS through observerdata on first use or after a language change, so
    ''' observer.db must be open before this window is built.
    ''' </summary>
    Public Sub New()
        Dim radiobuttons As RadioButton() = {RadioButton1, RadioButton2, RadioButton3, RadioButton4, RadioButton5}
        ' Button texts are ids 1 to 5 of the fMonitors class, the title is 7 and the button 8.
        For i As Integer = 0 To 4
            radiobuttons(i).Text = GetText("fMonitors", i + 1)
        Next
        Text = GetText("fMonitors", 7)
        Button1.Text = GetText("fMonitors", 8)
        arrange(New Control() {RadioButton1, RadioButton2, RadioButton3, RadioButton4, RadioButton5, NumericUpDown1})
    End Sub

End Class
