Imports System.IO
Imports Mono.Data.Sqlite

''' <summary>Runs Schema.sql and the processors' SQL, with values bound as @p0, @p1, ...</summary>
Public MustInherit Class ProcessorBase

    ''' <summary>
    ''' A relative path, so the database file lands in the working folder.
    ''' </summary>
    Protected Const DefaultConnectionString = "Data Source=Records.db"
    Protected ReadOnly ConnectionString As String

    Protected Sub New(connectionString As String)
        Me.ConnectionString = connectionString
        ' Every processor constructed runs the whole embedded script, so the script must cope with
        ' a database it has already set up. A database that cannot open makes construction throw.
        Using schema As New StreamReader(GetType(ProcessorBase).Assembly.GetManifestResourceStream("Processors.Schema.sql"))
            Execute(schema.ReadToEnd())
        End Using
    End Sub

    Protected Function Rows(sql As String, ParamArray values As Object()) As List(Of Object())
        Dim result As New List(Of Object())
        Using connection As New SqliteConnection(ConnectionString), command = connection.CreateCommand()
            connection.Open()
            command.CommandText = sql
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Using reader = command.ExecuteReader()
                While reader.Read()
                    ' DBNull becomes Nothing, so callers test values with Is Nothing or If.
                    result.Add(Enumerable.Range(0, reader.FieldCount).Select(Function(i) If(reader.IsDBNull(i), Nothing, reader(i))).ToArray())
                End While
            End Using
        End Using
        Return result
    End Function

    Protected Sub Execute(sql As String, ParamArray values As Object())
        Rows(sql, values)
    End Sub

    Protected Function Scalar(sql As String, ParamArray values As Object()) As Object
        ' Gives the first column of the first row, or Nothing when no row comes back.
        Return Rows(sql, values).FirstOrDefault()?(0)
    End Function

    Public Function GetGlobalOption(name As String) As String
        ' An option that is not stored gives Nothing.
        Return Scalar("SELECT Value FROM GlobalOption WHERE Name = @p0", name)
    End Function

End Class
