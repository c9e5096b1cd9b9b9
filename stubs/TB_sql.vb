' Stand-in for TB_sql, a library of the program's maker that is not to be had. The original keeps
' an Access file through Jet; this one hands the same SQL on to SQLite through Mono.Data.Sqlite, so
' the data file keeps its name and holds an SQLite database.
Imports Mono.Data.Sqlite

Namespace Global.TB_sql

    Public Class TB_sql

        Private con As SqliteConnection

        ' The password has no meaning for SQLite.
        Public Sub open(ByVal path As String, ByVal fileName As String, ByVal password As String)
            con = New SqliteConnection("Data Source=" & path & fileName & ";FailIfMissing=True")
            con.Open()
        End Sub

        ' One String() a row, its columns in the SELECT's order.
        Public Function getTable(ByVal sql As String) As ArrayList
            Dim rows As New ArrayList

            Using cmd As New SqliteCommand(sql, con), reader As SqliteDataReader = cmd.ExecuteReader()
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As String
                    For i As Integer = 0 To reader.FieldCount - 1
                        row(i) = reader(i).ToString()
                    Next
                    rows.Add(row)
                End While
            End Using

            Return rows
        End Function

        Public Sub addRow(ByVal sql As String)
            execute(sql)
        End Sub

        Public Sub updateRow(ByVal sql As String)
            execute(sql)
        End Sub

        Public Sub deleteRow(ByVal sql As String)
            execute(sql)
        End Sub

        Public Sub closeSql()
            con.Close()
        End Sub

        Private Sub execute(ByVal sql As String)
            Using cmd As New SqliteCommand(sql, con)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

    End Class

End Namespace
