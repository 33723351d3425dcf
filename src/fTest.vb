''' <summary>
''' A blank window whose graphics give the screen's DPI at start-up.
''' </summary>
Public Class fTest
    Inherits Form
End Class
