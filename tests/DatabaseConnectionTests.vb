Public Class DatabaseConnectionTests

    ''' <summary>
    ''' Some rows pin down less obvious rules. The ADO row takes its types from SqlSyntax and
    ''' DB2Flavor but keeps AdoConnectionString verbatim. DataHub fills in Database=logidatahub.
    ''' OpenEdge writes HOST=localhost and ends with no trailing semicolon. Redshift's plain
    ''' ConnectionString attribute is used as it stands.
    ''' </summary>
    <Theory>
    <InlineData("<C Type='MySQL' MySqlServer='h' MySqlDatabase='d' MySqlUser='u' MySqlPassword='p'><MySqlParams SslMode='None' rdIdeHint='x'/></C>",
                "User=u;Password=p;Server=h;Database=d;Port=3306;SslMode=None;", ConnectionType.CN_TYPE_MYSQL, DatabaseType.DB_TYPE_MYSQL)>
    <InlineData("<C Type='PostgreSQL' PostgreSQLServer='h' PostgreSQLPort='5433' PostgreSQLDatabase='d' PostgreSQLUser='u' PostgreSQLPassword='p'/>",
                "Server=h;Port=5433;Database=d;User Id=u;Password=p;", ConnectionType.CN_TYPE_POSTGRESQL, DatabaseType.DB_TYPE_POSTGRESQL)>
    <InlineData("<C Type='SqlServer' SqlServer='h' SqlServerPort='1433' SqlServerDatabase='d' SqlServerUser='u' SqlServerPassword='p'/>",
                "Data Source=h,1433;Initial Catalog=d;User Id=u;Password=p;", ConnectionType.CN_TYPE_SQLSERVER, DatabaseType.DB_TYPE_SQLSERVER)>
    <InlineData("<C Type='Oracle' OracleServer='h' OracleDatabase='d' OracleUser='u' OraclePassword='p'/>",
                "SERVER=(DESCRIPTION=(ADDRESS=(PROTOCOL=TCP)(HOST=h)(PORT=1521))(CONNECT_DATA=(SERVICE_NAME=d)));uid=u;pwd=p;", ConnectionType.CN_TYPE_ORACLE, DatabaseType.DB_TYPE_ORACLE)>
    <InlineData("<C Type='DB2' DB2Server='h' DB2Database='d' DB2User='u' DB2Password='p'/>",
                "Server=h:50000;Database=d;UID=u;PWD=p;", ConnectionType.CN_TYPE_DB2, DatabaseType.DB_TYPE_DB2)>
    <InlineData("<C Type='DB2' DB2Flavor='iSeries' DB2Server='h' DB2Port='446' DB2Database='d' DB2User='u' DB2Password='p'><DB2Params rdIdeHint='x' CCSID='37'/></C>",
                "DataSource=h:446;Database=d;UserID=u;Password=p;CCSID=37;", ConnectionType.CN_TYPE_ISERIES, DatabaseType.DB_TYPE_ISERIES)>
    <InlineData("<C Type='Vertica' VerticaServer='h' VerticaDatabase='d' VerticaUser='u' VerticaPassword='p'/>",
                "Database=d;Host=h;Port=5433;User=u;Password=p;", ConnectionType.CN_TYPE_VERTICA, DatabaseType.DB_TYPE_VERTICA)>
    <InlineData("<C Type='DataHub' DataHubServer='h' DataHubUser='u' DataHubPassword='p'/>",
                "Server=h;Database=logidatahub;User Id=u;Password=p;", ConnectionType.CN_TYPE_DATAHUB, DatabaseType.DB_TYPE_DATAHUB)>
    <InlineData("<C Type='OpenEdge' OpenEdgeDriver='d' OpenEdgePort='5' OpenEdgeDatabase='x' OpenEdgeUser='u'/>",
                "DRIVER=d;HOST=localhost;PORT=5;DB=x;UID=u", ConnectionType.CN_TYPE_OPENEDGE, DatabaseType.DB_TYPE_OPENEDGE)>
    <InlineData("<C Type='ADO' SqlSyntax='DB2' DB2Flavor='iSeries' AdoConnectionString='DataSource=h;'/>",
                "DataSource=h;", ConnectionType.CN_TYPE_ISERIES, DatabaseType.DB_TYPE_ISERIES)>
    <InlineData("<C Tokenized='True' Type='PostgreSQL' PostgreSQLConnectionString='Host=@Constant.host~;' ahDBType='PostgreSQL'/>",
                "Host=@Constant.host~;", ConnectionType.CN_TYPE_POSTGRESQL, DatabaseType.DB_TYPE_POSTGRESQL)>
    <InlineData("<C Tokenized='True' Type='Redshift' ConnectionString='Server=h;Port=5439;Database=d;User Id=u;Password=p;'/>",
                "Server=h;Port=5439;Database=d;User Id=u;Password=p;", ConnectionType.CN_TYPE_REDSHIFT, DatabaseType.DB_TYPE_REDSHIFT)>
    Public Sub Create_BuildsEachEnginesConnection(xml As String, connectionString As String, connectionType As ConnectionType, databaseType As DatabaseType)
        ' Servers.Element only parses the XML. The class carries no Collection attribute, so it
        ' does not wait for the database fixture.
        Dim connection = DatabaseConnection.Create(Servers.Element(xml), False)
        Assert.Equal(connectionString, connection.ConnectionString)
        Assert.Equal(connectionType, connection.dbConnectionType)
        Assert.Equal(databaseType, connection.DatabaseType)
    End Sub

    <Fact>
    Public Sub GetDBType_ReadsTheNameWhenItIsGiven()
        Assert.Equal(DatabaseType.DB_TYPE_MYSQL, DatabaseConnection.GetDBType("MySQL"))
        ' "Sybase" maps to the SQL Server database type.
        Assert.Equal(DatabaseType.DB_TYPE_SQLSERVER, DatabaseConnection.GetDBType("Sybase"))
        ' When both the name and the connection string are empty, the result is DB_TYPE_UNKNOWN
        ' rather than an exception.
        Assert.Equal(DatabaseType.DB_TYPE_UNKNOWN, DatabaseConnection.GetDBType("", ""))
    End Sub

    <Fact>
    Public Sub GetDBType_ReadsTheStringWhenNoNameIsGiven()
        ' With no name, the type is read from the string itself: a plain MySQL-style key list in
        ' one case, and an ODBC Driver={PostgreSQL Unicode} string in the other.
        Assert.Equal(DatabaseType.DB_TYPE_MYSQL, DatabaseConnection.GetDBType("", "User=u;Password=p;Server=h;Database=d;Port=3306;"))
        Assert.Equal(DatabaseType.DB_TYPE_POSTGRESQL, DatabaseConnection.GetDBType("", "Driver={PostgreSQL Unicode};Server=h;"))
    End Sub

    <Fact>
    Public Sub GetConnectionType_TellsMySqlFromItsText()
        ' This is the same MySQL-style text that Create writes for a MySQL element, so a bare
        ' string is enough to recover the connection type.
        Assert.Equal(ConnectionType.CN_TYPE_MYSQL, DatabaseConnection.GetConnectionType("User=u;Password=p;Server=h;Database=d;Port=3306;"))
    End Sub

End Class
