Namespace Global.atsskin

    ''' <summary>
    ''' The skin's shared settings and its message box.
    ''' </summary>
    Public Module mMaster

        Public monitordpixfactor As Single = 1
        Public monitordpiyfactor As Single = 1

        ''' <summary>
        ''' Shows prompt as MsgBox does, over owner when one is given, with a Help button that
        ''' opens helpfile when one is given.
        ''' </summary>
        Public Function MsgBox2(ByVal owner As IWin32Window, ByVal prompt As String, ByVal style As MsgBoxStyle, ByVal title As String, ByVal helpfile As String) As MsgBoxResult
            Dim buttons As MessageBoxButtons = CType(style And &H7, MessageBoxButtons)
            Dim icon As MessageBoxIcon = CType(style And &H70, MessageBoxIcon)
            Dim defaultbutton As MessageBoxDefaultButton = CType(style And &H300, MessageBoxDefaultButton)
            If String.IsNullOrEmpty(helpfile) Then
                Return CType(MessageBox.Show(owner, prompt, title, buttons, icon, defaultbutton), MsgBoxResult)
            End If
            Return CType(MessageBox.Show(owner, prompt, title, buttons, icon, defaultbutton, 0, helpfile), MsgBoxResult)
        End Function

    End Module

End Namespace
