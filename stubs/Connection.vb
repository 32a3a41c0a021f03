' Stand-in for the host program's database connection (EarthSoft.Common.Data), not the host's own
' code: a SQLite database file (schema in stubs/database.sql) opened through Mono.Data.Sqlite.
Imports Mono.Data.Sqlite

Namespace EarthSoft.Common.Data

    Public Class Connection
        Private ReadOnly _connectionString As System.String

        ''' <summary>The database file and the signed-in user's id, both from the program's settings.</summary>
        Public Sub New(ByVal databaseFile As System.String, ByVal userId As System.String)
            _connectionString = "Data Source=" & databaseFile & ";Version=3"
            User = New User With {.Id = userId}
        End Sub

        Public ReadOnly Property User As User
        Public Property FacilityId As Integer

        ''' <summary>The rows that the query returns, filled into the data set's table; their count.</summary>
        Public Function Fill(ByVal dataSet As DataSet, ByVal tableName As System.String, ByVal sql As SafeSqlString) As Integer
            Using connection As New SqliteConnection(_connectionString), adapter As New SqliteDataAdapter(sql.ToString, connection)
                Return adapter.Fill(dataSet, tableName)
            End Using
        End Function

        ''' <summary>The first cell of the query's first row; Nothing when no row comes back.</summary>
        Public Function ExecuteScalar(ByVal sql As System.String) As Object
            Using connection As New SqliteConnection(_connectionString), command As New SqliteCommand(sql, connection)
                connection.Open()
                Return command.ExecuteScalar
            End Using
        End Function

        ''' <summary>Reserves count ids of the given name for the facility, none given before; the first of them.</summary>
        Public Function ReserveIds(ByVal idName As System.String, ByVal facilityId As Integer, ByVal count As Integer) As Integer
            Using connection As New SqliteConnection(_connectionString)
                connection.Open()
                Using transaction = connection.BeginTransaction, command As New SqliteCommand("select next_id from st_reserved_id where id_name = @name and facility_id = @facility", connection, transaction)
                    command.Parameters.AddWithValue("@name", idName)
                    command.Parameters.AddWithValue("@facility", facilityId)
                    Dim nextId As Object = command.ExecuteScalar
                    Dim first As Integer = If(nextId Is Nothing, 1, CInt(nextId))
                    command.CommandText = If(nextId Is Nothing, "insert into st_reserved_id (id_name, facility_id, next_id) values (@name, @facility, @next)",
                                             "update st_reserved_id set next_id = @next where id_name = @name and facility_id = @facility")
                    command.Parameters.AddWithValue("@next", first + count)
                    command.ExecuteNonQuery()
                    transaction.Commit()
                    Return first
                End Using
            End Using
        End Function
    End Class

    Public Class User
        Public Property Id As System.String
    End Class

    Public Class SafeSqlString
        Private ReadOnly _sql As System.String

        Public Sub New(ByVal sql As System.String)
            _sql = sql
        End Sub

        Public Overrides Function ToString() As System.String
            Return _sql
        End Function
    End Class

End Namespace
