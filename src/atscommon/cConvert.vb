Imports System.Globalization

Namespace Global.atscommon

    ''' <summary>
    ''' Culture-neutral conversions for SQL text and settings values.
    ''' </summary>
    Public Class cConvert

        Public Shared Shadows Function ToString(ByVal value As Object) As String
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' A setting's number; text that is no number gives 0.
        ''' </summary>
        Public Shared Function ToInteger(ByVal value As String) As Integer
            Dim result As Integer
            Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, result)
            Return result
        End Function

        Public Shared Function ToLong(ByVal value As String) As Long
            Dim result As Long
            Long.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, result)
            Return result
        End Function

    End Class

End Namespace
