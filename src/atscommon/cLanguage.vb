Imports atsobservercommon.ats

Namespace Global.atscommon

    ''' <summary>
    ''' The windows' texts from the TEXTS table of observer.db, in the language in use.
    ''' </summary>
    Public Class cLanguage

        Private Shared texts As Dictionary(Of String, String)
        Private Shared textslanguage As Integer

        ''' <summary>
        ''' Reads every text of the language in use (atslocal.languageused) into memory.
        ''' </summary>
        Public Shared Sub LoadCommonTexts()
            ' TEXTS holds class, id, then the languages in readlocal's order, so the language
            ' number picks its column.
            Dim resultset As atsasqlnet.cASQLResultSet = observerdata.RunResult("SELECT * FROM TEXTS")
            Dim loaded As New Dictionary(Of String, String)
            Do While resultset.Read
                loaded(resultset.Item(0) & "." & resultset.Item(1)) = resultset.Item(atslocal.languageused + 2)
            Loop
            texts = loaded
            textslanguage = atslocal.languageused
        End Sub

        ''' <summary>
        ''' The text id of class in the language in use; "" when TEXTS has no such row.
        ''' </summary>
        Public Shared Function GetText(ByVal [class] As String, ByVal id As Integer) As String
            If IsNothing(texts) OrElse textslanguage <> atslocal.languageused Then
                LoadCommonTexts()
            End If
            Dim text As String = Nothing
            texts.TryGetValue([class] & "." & cConvert.ToString(id), text)
            Return If(text, "")
        End Function

    End Class

End Namespace
