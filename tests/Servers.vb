''' <summary>
''' The servers that tests/run starts, with the test tables that the SQL files in sql/ build once.
''' </summary>
Public Class Servers

    Public Const PostgreSqlConnectionString As String = "Host=localhost;Port=5432;Database=mdtest;Username=mdtest;Password=mdtest"
    Public Const MySqlConnectionString As String = "Server=localhost;Port=3306;Database=mdtest;User ID=mdtest;Password=mdtest"

    Public Sub New()
        Using connection As New Npgsql.NpgsqlConnection(PostgreSqlConnectionString)
            Run(connection, "postgresql.sql", "vertica.sql", "openedge.sql")
        End Using
        Using connection As New MySqlConnector.MySqlConnection(MySqlConnectionString)
            Run(connection, "mysql.sql", "1010data.sql")
        End Using
        ' The calling program's part: the factories of the engines that have no driver here.
        DbProviderFactories.RegisterFactory("Vertica", VerticaClient.VerticaClientFactory.Instance)
        DbProviderFactories.RegisterFactory("1010data", MySqlConnector.MySqlConnectorFactory.Instance)
    End Sub

    Private Shared Sub Run(connection As DbConnection, ParamArray files As String())
        connection.Open()
        For Each file In files
            Using command As DbCommand = connection.CreateCommand()
                command.CommandText = IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "sql", file))
                command.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' One connection element, as a calling program reads it from its definition.
    ''' </summary>
    Public Shared Function Element(xml As String) As XmlElement
        Dim doc As New XmlDocument()
        doc.LoadXml(xml)
        Return doc.DocumentElement
    End Function

    ''' <summary>
    ''' A relation's key columns as sorted "pk=fk" pairs.
    ''' </summary>
    Public Shared Function KeyPairs(relation As DataBaseRelation) As String()
        Return relation.keyColumns.Select(Function(k) k.pkColumn & "=" & k.fkColumn).OrderBy(Function(k) k).ToArray()
    End Function

    Public Shared Function PostgreSqlElement(Optional password As String = "mdtest") As XmlElement
        Return Element("<Connection ID=""pg"" Type=""PostgreSQL"" PostgreSQLServer=""localhost"" PostgreSQLPort=""5432"" " &
                       "PostgreSQLDatabase=""mdtest"" PostgreSQLUser=""mdtest"" PostgreSQLPassword=""" & password & """ />")
    End Function

    Public Shared Function MySqlElement(Optional password As String = "mdtest") As XmlElement
        Return Element("<Connection ID=""my"" Type=""MySQL"" MySqlServer=""localhost"" MySqlDatabase=""mdtest"" " &
                       "MySqlUser=""mdtest"" MySqlPassword=""" & password & """ />")
    End Function

End Class

<CollectionDefinition("Servers")>
Public Class ServersCollection
    Implements ICollectionFixture(Of Servers)
End Class
