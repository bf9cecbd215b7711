' Replacement for System.Data.OleDb, which Mono does not implement: compiled into the service off
' Windows, it hands the OLE DB calls on to MySqlConnector (MariaDB stands in for SQL Server).
Imports MySqlConnector

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly Connection As MySqlConnection

        ' The OLE DB connection string less its Provider key.
        Public Sub New(ByVal connectionString As String)
            Dim builder As New Common.DbConnectionStringBuilder With {.ConnectionString = connectionString}
            builder.Remove("Provider")
            Connection = New MySqlConnection(builder.ConnectionString)
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Dispose()
        End Sub
    End Class

    Public Class OleDbParameter
        Public ReadOnly Value As Object

        Public Sub New(ByVal name As String, ByVal value As Object)
            Me.Value = value
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly CommandText As String
        Private ReadOnly Connection As OleDbConnection
        Public Property CommandType As CommandType = CommandType.Text
        Public ReadOnly Property Parameters As New List(Of OleDbParameter)

        Public Sub New(ByVal text As String, ByVal connection As OleDbConnection)
            CommandText = text
            Me.Connection = connection
        End Sub

        ' A stored procedure runs as CALL name(?, ?, …); like OLE DB, the parameters are bound by
        ' position, not by name.
        Public Function ExecuteNonQuery() As Integer
            Dim text As String = CommandText
            If CommandType = CommandType.StoredProcedure Then
                text = "CALL " & CommandText & "(" & String.Join(", ", Parameters.Select(Function(p) "?")) & ")"
            End If
            Using command As New MySqlCommand(text, Connection.Connection)
                For Each parameter As OleDbParameter In Parameters
                    command.Parameters.Add(New MySqlParameter With {.Value = parameter.Value})
                Next
                Return command.ExecuteNonQuery()
            End Using
        End Function
    End Class

End Namespace
