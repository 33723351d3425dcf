' Stand-in for JRO.JetEngine, the Jet Replication Objects COM engine that Windows with Jet has.
' It does not compact: it writes the target file as a copy of the source file, so that
' compactaccessdatabase's swap finds the target where Jet would have written it.

Namespace Global.JRO

    Public Class JetEngine

        Public Sub CompactDatabase(ByVal SourceConnection As String, ByVal DestConnection As String)
            File.Copy(datasource(SourceConnection), datasource(DestConnection))
        End Sub

        ''' <summary>
        ''' The file that a Jet connection string names in its Data Source.
        ''' </summary>
        Private Shared Function datasource(ByVal connection As String) As String
            Dim builder As New Common.DbConnectionStringBuilder With {.ConnectionString = connection}
            Return CStr(builder("Data Source"))
        End Function

    End Class

End Namespace
