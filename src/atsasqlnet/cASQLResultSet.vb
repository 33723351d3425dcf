Imports System.Globalization

Namespace Global.atsasqlnet

    ''' <summary>
    ''' The rows of one query, held in memory as text and read forward one row at a time.
    ''' </summary>
    Public Class cASQLResultSet

        Private ReadOnly rows As New List(Of String())
        Private position As Integer = -1

        ''' <summary>
        ''' The query's column count, known also when it returned no rows.
        ''' </summary>
        Public ReadOnly ColumnCount As Integer

        Friend Sub New(ByVal reader As IDataReader)
            ColumnCount = reader.FieldCount
            Do While reader.Read
                Dim row(ColumnCount - 1) As String
                For i As Integer = 0 To ColumnCount - 1
                    If Not reader.IsDBNull(i) Then
                        row(i) = Convert.ToString(reader.GetValue(i), CultureInfo.InvariantCulture)
                    End If
                Next
                rows.Add(row)
            Loop
        End Sub

        ''' <summary>
        ''' Moves to the next row; False after the last one.
        ''' </summary>
        Public Function Read() As Boolean
            position += 1
            Return position < rows.Count
        End Function

        ''' <summary>
        ''' The current row's value at index. A NULL gives "", or Nothing when nulltoempty is False.
        ''' </summary>
        Public ReadOnly Property Item(ByVal index As Integer, Optional ByVal nulltoempty As Boolean = True) As String
            Get
                Dim value As String = rows(position)(index)
                If IsNothing(value) And nulltoempty Then
                    Return ""
                End If
                Return value
            End Get
        End Property

    End Class

End Namespace
