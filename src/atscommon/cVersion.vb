Namespace Global.atscommon

    ''' <summary>
    ''' A three-part version such as 4.0.2, ordered part by part.
    ''' </summary>
    Public Class cVersion
        Implements IComparable(Of cVersion)

        Private ReadOnly parts As Integer()

        Public Sub New(ByVal major As Integer, ByVal minor As Integer, ByVal build As Integer)
            parts = New Integer() {major, minor, build}
        End Sub

        ''' <summary>
        ''' Reads "major.minor.build"; a missing part counts as 0.
        ''' </summary>
        Public Shared Function FromString(ByVal text As String) As cVersion
            Dim items As String() = text.Split("."c)
            Dim values(2) As Integer
            For i As Integer = 0 To Math.Min(2, items.Length - 1)
                values(i) = cConvert.ToInteger(items(i))
            Next
            Return New cVersion(values(0), values(1), values(2))
        End Function

        ''' <summary>
        ''' Below 0 when this version is older than other, 0 when equal, above 0 when newer.
        ''' </summary>
        Public Function CompareTo(ByVal other As cVersion) As Integer Implements IComparable(Of cVersion).CompareTo
            For i As Integer = 0 To 2
                If parts(i) <> other.parts(i) Then
                    Return parts(i).CompareTo(other.parts(i))
                End If
            Next
            Return 0
        End Function

    End Class

End Namespace
