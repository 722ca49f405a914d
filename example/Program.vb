''' <summary>
''' The calling program's part, and no more: dotnet run --project example -- FILE [TABLE] [SQL],
''' where FILE holds one connection element and TABLE is "table" or "schema.table".
''' </summary>
Module Program

    ''' <summary>
    ''' Main returns 2 when FILE is missing, 1 when the connection test fails, and 0 after the
    ''' listing. Any exception from loading the file, choosing a provider or running a query ends
    ''' the program uncaught.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: dotnet run --project example -- FILE [TABLE] [SQL]")
            Return 2
        End If
        ' rdDataProvider has no driver case for Vertica or 1010data, so it looks their factories
        ' up by the element's Type text through DbProviderFactories.GetFactory. Both names must be
        ' registered before any provider opens a connection, or that lookup fails.
        DbProviderFactories.RegisterFactory("Vertica", VerticaClient.VerticaClientFactory.Instance)
        DbProviderFactories.RegisterFactory("1010data", MySqlConnector.MySqlConnectorFactory.Instance)

        Dim doc As New XmlDocument()
        doc.Load(args(0))
        ' The parsed connection is used only for its type and its DataBaseName. The provider is
        ' given the raw element on the next lines and does its own reading of it.
        Dim connection As DatabaseConnection = DatabaseConnection.Create(doc.DocumentElement, False)
        ' Connection types that NewProvider has no case for, such as ODBC or OLE DB, throw an
        ' ArgumentException here, before any connection is tried.
        Dim provider As IDataBaseProvider = NewProvider(connection.dbConnectionType)
        provider.ConnectionElement = doc.DocumentElement

        Dim message As String = Nothing
        ' On failure, message carries the provider's "Could not connect to … data source." text
        ' together with the driver's error. On success it is left as Nothing.
        Dim connected As Boolean = provider.TestConnection(message)
        Console.WriteLine("TestConnection: " & connected)
        If Not connected Then
            Console.WriteLine(message)
            Return 1
        End If
        Console.WriteLine("Default schema: " & provider.GetDefaultSchema())

        Console.WriteLine("Tables and views:")
        For Each row As DataRow In provider.GetSchemaTable().Rows
            ' Qualified prints a bare table name when TABLE_SCHEMA is empty.
            Console.WriteLine("  {0} ({1})", Qualified(row("TABLE_SCHEMA").ToString(), row("TABLE_NAME").ToString()), row("TABLE_TYPE"))
        Next

        Console.WriteLine("Relations:")
        ' The key columns of a relation are printed in the order keyColumns gives them, so
        ' composite keys show their pk and fk lists position by position.
        For Each relation In provider.GetRelations(Of DataBaseRelation)(connection.DataBaseName)
            Console.WriteLine("  pk {0} ({1})  fk {2} ({3})", relation.pkFullTableName, String.Join(", ", relation.keyColumns.Select(Function(k) k.pkColumn)),
                              relation.fkFullTableName, String.Join(", ", relation.keyColumns.Select(Function(k) k.fkColumn)))
        Next

        If args.Length > 1 AndAlso args(1) <> "" Then
            ' The text is split at its first dot. "public.orders" gives schema "public" and name
            ' "orders". "orders" gives dot = -1, so the schema is Nothing and Substring(0) keeps
            ' the whole name. "a.b.c" gives schema "a" and name "b.c".
            Dim dot As Integer = args(1).IndexOf("."c)
            Dim schema As String = If(dot < 0, Nothing, args(1).Substring(0, dot))
            Console.WriteLine("Columns of {0}:", args(1))
            ' A Nothing SQL argument makes the provider describe the named table rather than a
            ' query.
            For Each column In provider.GetTableColumnList(schema, args(1).Substring(dot + 1), Nothing)
                Console.WriteLine("  {0} {1} {2} native={3} size={4} precision={5} scale={6}", column.ordinalPosition, column.name, column.dataType,
                                  column.nativeType, column.characterMaxLength, column.numericPrecision, column.numbericScale)
            Next
        End If

        If args.Length > 2 Then
            ' RunQuery returns a DataSet that also holds a "Schema" table. Only "TestData", the
            ' fetched rows, is printed.
            Dim data As DataTable = provider.RunQuery(args(2), Nothing).Tables("TestData")
            Console.WriteLine("Rows of {0}:", args(2))
            Console.WriteLine("  " & String.Join(vbTab, data.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
            For Each row As DataRow In data.Rows
                ' Row values are tab-joined through ToString, so a DBNull prints as an empty
                ' field.
                Console.WriteLine("  " & String.Join(vbTab, row.ItemArray))
            Next
        End If
        Return 0
    End Function

    Private Function NewProvider(connectionType As ConnectionType) As IDataBaseProvider
        Select Case connectionType
            Case ConnectionType.CN_TYPE_POSTGRESQL : Return New PostgreSqlDataBaseProvider()
            Case ConnectionType.CN_TYPE_MYSQL : Return New MySqlDataBaseProvider()
            Case ConnectionType.CN_TYPE_SQLSERVER : Return New SqlServerDataBaseProvider()
            Case ConnectionType.CN_TYPE_ORACLE : Return New OracleDataBaseProvider()
            Case ConnectionType.CN_TYPE_DB2 : Return New DB2DataBaseProvider()
            Case ConnectionType.CN_TYPE_ISERIES : Return New ISeriesDataBaseProvider()
            Case ConnectionType.CN_TYPE_REDSHIFT : Return New RedshiftDataBaseProvider()
            Case ConnectionType.CN_TYPE_VERTICA : Return New VerticaDataBaseProvider()
            Case ConnectionType.CN_TYPE_DATAHUB : Return New DataHubDataBaseProvider()
            Case ConnectionType.CN_TYPE_1010DATA : Return New _1010DataBaseProvider()
            Case ConnectionType.CN_TYPE_OPENEDGE : Return New OpenEdgeDataBaseProvider()
            Case Else : Throw New ArgumentException("No provider for connection type " & connectionType.ToString())
        End Select
    End Function

    Private Function Qualified(schema As String, name As String) As String
        ' Qualified("public", "orders") gives "public.orders". Because VB treats Nothing = "" as
        ' True, a Nothing schema also yields just "orders".
        Return If(schema = "", name, schema & "." & name)
    End Function

End Module
