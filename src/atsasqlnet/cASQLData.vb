Imports Mono.Data.Sqlite

Namespace Global.atsasqlnet

    ''' <summary>
    ''' One SQLite database file opened through Mono.Data.Sqlite.
    ''' </summary>
    Public Class cASQLData

        Private connection As SqliteConnection
        Private transaction As SqliteTransaction

        ''' <summary>
        ''' Opens the file, making it when it does not exist. False when it cannot be opened.
        ''' </summary>
        Public Function Open(ByVal path As String) As Boolean
            Try
                connection = New SqliteConnection("Data Source=" & path)
                connection.Open()
                Return True
            Catch ex As Exception
                connection = Nothing
                Return False
            End Try
        End Function

        Public Sub Close()
            If Not IsNothing(connection) Then
                EnsureAtomicStop()
                connection.Dispose()
                connection = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Runs one statement. A failed statement returns False and leaves an open transaction
        ''' going, so the statements after it still run.
        ''' </summary>
        Public Function RunOnce(ByVal sql As String) As Boolean
            Try
                Using command As SqliteCommand = newcommand(sql)
                    command.ExecuteNonQuery()
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Runs a query and reads all its rows into memory, so no statement stays open on the file.
        ''' </summary>
        Public Function RunResult(ByVal sql As String) As cASQLResultSet
            Using command As SqliteCommand = newcommand(sql)
                Using reader As SqliteDataReader = command.ExecuteReader
                    Return New cASQLResultSet(reader)
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Starts one transaction around the statements up to EnsureAtomicStop, unless one is open.
        ''' </summary>
        Public Sub EnsureAtomicStart()
            If IsNothing(transaction) Then
                transaction = connection.BeginTransaction
            End If
        End Sub

        ''' <summary>
        ''' Commits the transaction that EnsureAtomicStart opened, if any.
        ''' </summary>
        Public Sub EnsureAtomicStop()
            If Not IsNothing(transaction) Then
                transaction.Commit()
                transaction.Dispose()
                transaction = Nothing
            End If
        End Sub

        Private Function newcommand(ByVal sql As String) As SqliteCommand
            Dim command As SqliteCommand = connection.CreateCommand
            command.CommandText = sql
            command.Transaction = transaction
            Return command
        End Function

    End Class

End Namespace
