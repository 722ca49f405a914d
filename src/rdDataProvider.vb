''' <summary>
''' Builds the connections and adapters of the providers from a connection element. The
''' connection type picks the driver; types with no driver here come from the factories that the
''' calling program registers under the Type text.
''' </summary>
Public Class rdDataProvider

    Private _eleConnection As XmlElement
    Private _factory As DbProviderFactory

    Public Sub New(ByVal eleConnection As XmlElement)
        _eleConnection = eleConnection
    End Sub

    Public Function GetConnection(ByVal eleConnection As XmlElement) As IDbConnection
        Return GetConnection(DatabaseConnection.Create(eleConnection, False))
    End Function

    ''' <summary>
    ''' sType is a Type attribute's text, for example "redshift".
    ''' </summary>
    Public Function GetConnection(ByVal sType As String, ByVal sConnectionString As String) As IDbConnection
        Return GetConnection(New DatabaseConnection With {.ConnectionTypeString = sType, .ConnectionString = sConnectionString})
    End Function

    Private Function GetConnection(ByVal oConnection As DatabaseConnection) As IDbConnection
        Dim sConnectionString As String = oConnection.ConnectionString
        Select Case oConnection.dbConnectionType
            Case ConnectionType.CN_TYPE_POSTGRESQL, ConnectionType.CN_TYPE_REDSHIFT, ConnectionType.CN_TYPE_DATAHUB
                _factory = Npgsql.NpgsqlFactory.Instance
            Case ConnectionType.CN_TYPE_MYSQL
                _factory = MySqlConnector.MySqlConnectorFactory.Instance
            Case ConnectionType.CN_TYPE_SQLSERVER
                _factory = Microsoft.Data.SqlClient.SqlClientFactory.Instance
            Case ConnectionType.CN_TYPE_ORACLE
                _factory = Oracle.ManagedDataAccess.Client.OracleClientFactory.Instance
                sConnectionString = RenameKeys(sConnectionString, "SERVER", "Data Source", "uid", "User Id", "pwd", "Password")
            Case ConnectionType.CN_TYPE_DB2
                _factory = IBM.Data.Db2.DB2Factory.Instance
            Case ConnectionType.CN_TYPE_ISERIES
                _factory = IBM.Data.Db2.DB2Factory.Instance
                sConnectionString = RenameKeys(sConnectionString, "DataSource", "Server", "UserID", "UID")
            Case ConnectionType.CN_TYPE_ODBC, ConnectionType.CN_TYPE_OPENEDGE
                _factory = System.Data.Odbc.OdbcFactory.Instance
            Case ConnectionType.CN_TYPE_OLEDB
                _factory = System.Data.OleDb.OleDbFactory.Instance
            Case Else
                _factory = DbProviderFactories.GetFactory(oConnection.ConnectionTypeString)
        End Select
        Dim connection As DbConnection = _factory.CreateConnection()
        connection.ConnectionString = sConnectionString
        Return connection
    End Function

    ''' <summary>
    ''' asKeys holds pairs of the key that Create writes and the key that the driver reads.
    ''' </summary>
    Private Shared Function RenameKeys(ByVal sConnectionString As String, ByVal ParamArray asKeys() As String) As String
        Dim builder As New DbConnectionStringBuilder With {.ConnectionString = sConnectionString}
        For i As Integer = 0 To asKeys.Length - 2 Step 2
            Dim oValue As Object = Nothing
            If builder.TryGetValue(asKeys(i), oValue) Then
                builder.Remove(asKeys(i))
                builder(asKeys(i + 1)) = oValue
            End If
        Next
        Return builder.ConnectionString
    End Function

    ''' <summary>
    ''' A new adapter of the driver that GetConnection used last.
    ''' </summary>
    Public Function GetDataAdapter() As DbDataAdapter
        Return _factory.CreateDataAdapter()
    End Function

    ''' <summary>
    ''' The element's CommandTimeOut attribute when it is a whole number, else 30.
    ''' </summary>
    Public ReadOnly Property CommandTimeOut As Integer
        Get
            Dim nTimeOut As Integer
            If _eleConnection IsNot Nothing AndAlso Integer.TryParse(_eleConnection.GetAttribute("CommandTimeOut"), nTimeOut) Then Return nTimeOut
            Return 30
        End Get
    End Property

End Class
