Namespace Global.atsasqlnet

    Public Module mASQL

        Private ReadOnly epoch As New Date(1970, 1, 1)

        ''' <summary>
        ''' The integer a date is stored as: whole seconds since 1970-01-01 00:00.
        ''' </summary>
        Public Function ASQLSaveDate(ByVal value As Date) As Long
            Return CLng(Math.Floor((value - epoch).TotalSeconds))
        End Function

    End Module

End Namespace
