''' <summary>
''' The first-launch choice of language, each named in its own language.
''' </summary>
Public Class fLanguage
    Inherits fDialog

    ''' <summary>
    ''' The buttons' order is not that of the language numbers: the start tests tie RadioButton3 to
    ''' language 2, and find English texts at language 0 and Czech at 1.
    ''' </summary>
    Friend RadioButton1 As New RadioButton With {.Text = "Čeština", .AutoSize = True}
    Friend RadioButton2 As New RadioButton With {.Text = "English", .AutoSize = True, .Checked = True}
    Friend RadioButton3 As New RadioButton With {.Text = "Deutsch", .AutoSize = True}
    Friend RadioButton4 As New RadioButton With {.Text = "Türkçe", .AutoSize = True}
    Friend RadioButton5 As New RadioButton With {.Text = "Slovenčina", .AutoSize = True}

    Public Sub New()
        Text = "Language"
        Button1.Text = "OK"
        arrange(New Control() {RadioButton1, RadioButton2, RadioButton3, RadioButton4, RadioButton5})
    End Sub

End Class
