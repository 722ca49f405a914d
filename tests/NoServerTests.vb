''' <summary>
''' SQL Server, Oracle, DB2 and iSeries have no server here: their connections stop at the real
''' driver against a closed port, and their type maps run alone.
''' </summary>
Public Class NoServerTests

    <Fact>
    Public Sub SqlServer_TestConnectionReachesTheDriver()
        ' Port 1 on localhost has no listener, so the real SqlClient driver fails. The Timeout='2'
        ' attribute of the child SqlServerParams element joins the connection string and keeps the
        ' failing attempt short.
        Dim provider As New SqlServerDataBaseProvider With {.ConnectionElement = Servers.Element(
            "<C Type='SqlServer' SqlServer='localhost' SqlServerPort='1' SqlServerDatabase='d' SqlServerUser='u' SqlServerPassword='p'>" &
            "<SqlServerParams Timeout='2'/></C>")}
        Dim message As String = Nothing
        Assert.False(provider.TestConnection(message))
        ' The driver's own "network-related" wording in the message proves that the connection
        ' string reached SqlClient and was accepted as valid.
        Assert.StartsWith("Could not connect to SqlServer data source.", message)
        Assert.Contains("network-related", message)
    End Sub

    <Fact>
    Public Sub Oracle_TestConnectionReachesTheDriverWithRenamedKeys()
        ' rdDataProvider renames SERVER, uid and pwd to Data Source, User Id and Password for
        ' Oracle. A TCP connect failure, rather than a keyword error, shows that the renamed
        ' string parsed.
        Dim provider As New OracleDataBaseProvider With {.ConnectionElement = Servers.Element(
            "<C Type='Oracle' OracleServer='localhost' OraclePort='1' OracleDatabase='d' OracleUser='u' OraclePassword='p'/>")}
        Dim message As String = Nothing
        Assert.False(provider.TestConnection(message))
        Assert.StartsWith("Could not connect to Oracle data source.", message)
        Assert.Contains("TCP transport address connect failure", message)
    End Sub

    <Fact>
    Public Sub UnregisteredType_TestConnectionFailsWithTheFactoryError()
        ' "Informix" is neither a case in rdDataProvider.GetConnection nor a registered factory
        ' name. The test expects TestConnection to return False with a message naming the type,
        ' not to throw.
        Dim provider As New PostgreSqlDataBaseProvider With {.ConnectionElement = Servers.Element("<C Type='Informix' ConnectionString='Host=h'/>")}
        Dim message As String = Nothing
        Assert.False(provider.TestConnection(message))
        Assert.Contains("Informix", message)
    End Sub

    <Fact>
    Public Sub SqlServer_MapsTypeNames()
        Dim provider As New SqlServerDataBaseProvider()
        ' SQL Server names are matched in lower case with any size suffix ignored, so
        ' "varchar(50)" gives VarChar while "VARCHAR" falls through to IUnknown.
        Assert.Equal(OleDb.OleDbType.VarChar, provider.ColumnTypeToOleDBType("varchar(50)"))
        Assert.Equal(OleDb.OleDbType.IUnknown, provider.ColumnTypeToOleDBType("VARCHAR"))
        ' The SqlDbType map has two fallbacks. A listed type such as Xml gives IUnknown, while a
        ' value outside the enum such as 99 gives Empty. Float maps to Double and Real to Single.
        Assert.Equal(OleDb.OleDbType.VarWChar, SqlServerDataBaseProvider.ConvertSQLDbTypeToOleDbType(SqlDbType.NVarChar))
        Assert.Equal(OleDb.OleDbType.IUnknown, SqlServerDataBaseProvider.ConvertSQLDbTypeToOleDbType(SqlDbType.Xml))
        Assert.Equal(OleDb.OleDbType.Double, SqlServerDataBaseProvider.ConvertSQLDbTypeToOleDbType(SqlDbType.Float))
        Assert.Equal(OleDb.OleDbType.Single, SqlServerDataBaseProvider.ConvertSQLDbTypeToOleDbType(SqlDbType.Real))
        Assert.Equal(OleDb.OleDbType.Empty, SqlServerDataBaseProvider.ConvertSQLDbTypeToOleDbType(CType(99, SqlDbType)))
    End Sub

    <Fact>
    Public Sub Oracle_MapsTypeNamesWithoutSizesOrDigits()
        Dim provider As New OracleDataBaseProvider()
        ' Oracle names are matched in upper case with sizes and digits dropped. An empty name
        ' gives IUnknown.
        Assert.Equal(OleDb.OleDbType.Numeric, provider.ColumnTypeToOleDBType("NUMBER(10,2)"))
        Assert.Equal(OleDb.OleDbType.VarChar, provider.ColumnTypeToOleDBType("VARCHAR2"))
        Assert.Equal(OleDb.OleDbType.IUnknown, provider.ColumnTypeToOleDBType(""))
    End Sub

    <Fact>
    Public Sub DB2AndISeries_MapTypeNames()
        ' The DB2 map is case-sensitive too: "BIGINT" gives Numeric, and lower-case "blob" gives
        ' IUnknown.
        Assert.Equal(OleDb.OleDbType.Numeric, New DB2DataBaseProvider().ColumnTypeToOleDBType("BIGINT"))
        Assert.Equal(OleDb.OleDbType.IUnknown, New DB2DataBaseProvider().ColumnTypeToOleDBType("blob"))
        Dim iSeries As New ISeriesDataBaseProvider()
        ' The iSeries lookup matches lower-case names only. "bit" becomes DB2Type.Boolean, and
        ' upper-case "BIGINT" returns 0.
        Assert.Equal(DB2DataBaseProvider.DB2Type.BigInt, CType(iSeries.ColumnTypeToDB2Type("bigint"), DB2DataBaseProvider.DB2Type))
        Assert.Equal(DB2DataBaseProvider.DB2Type.Boolean, CType(iSeries.ColumnTypeToDB2Type("bit"), DB2DataBaseProvider.DB2Type))
        Assert.Equal(0, iSeries.ColumnTypeToDB2Type("BIGINT"))
    End Sub

    <Fact>
    Public Sub PostgreSqlAndMySql_MapTypeNames()
        ' PostgreSQL accepts mixed case with a size, as in "Character Varying(255)". A Nothing
        ' name gives IUnknown instead of throwing.
        Assert.Equal(OleDb.OleDbType.VarChar, New PostgreSqlDataBaseProvider().ColumnTypeToOleDBType("Character Varying(255)"))
        Assert.Equal(OleDb.OleDbType.IUnknown, New PostgreSqlDataBaseProvider().ColumnTypeToOleDBType(Nothing))
        Assert.Equal(OleDb.OleDbType.Numeric, New MySqlDataBaseProvider().ColumnTypeToOleDBType("MEDIUMINT"))
        ' MySQL maps "binary" to Boolean and MEDIUMINT to Numeric.
        Assert.Equal(OleDb.OleDbType.Boolean, New MySqlDataBaseProvider().ColumnTypeToOleDBType("binary"))
    End Sub

End Class
