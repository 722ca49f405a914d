' Turns one XML connection element into a DatabaseConnection that holds a connection string along
' with a connection type and a database type. Create reads the element in one of two forms. In the
' tokenized form a type-specific attribute already holds the string; in the older form the string
' is built from per-type server, port, database, user and password attributes, plus an optional
' params child element. The type properties keep raw text and enum values side by side:
' dbConnectionType prefers the stored type name and otherwise calls GetConnectionType, while
' DatabaseType caches GetDBType's answer until DBType is reassigned. GetConnectionType relies on
' GetDBType's connection-string heuristics, so a change to one shifts the results of the other.
Imports System.Globalization
Imports System.Xml
''' <summary>
''' Instances are normally built by Create from an XML element; a new instance starts with every
''' string field Nothing, a command timeout of zero and an unknown database type.
''' </summary>
<Serializable()>
Public Class DatabaseConnection

    Private myID As String
    Private myName As String
    Private myLabel As String
    ''' <summary>
    ''' Raw type name as text, such as "MySQL" or "Application"; when it is non-empty it alone
    ''' decides dbConnectionType, and when it is empty the connection string is inspected instead.
    ''' </summary>
    Private myConnectionType As String
    Private myConnStr As String
    ''' <summary>
    ''' Raw database-type name; assigning it through the DBType property resets the cached
    ''' myDatabaseType.
    ''' </summary>
    Private myDBType As String
    ''' <summary>
    ''' Cached result of GetDBType; DB_TYPE_UNKNOWN marks the cache as empty, so the DatabaseType
    ''' getter recomputes it on the next read.
    ''' </summary>
    Private myDatabaseType As DatabaseType = DatabaseType.DB_TYPE_UNKNOWN
    Private myCommandTimeOut As Integer
    ''' <summary>
    ''' Create sets this together with myConnStr and gives both the same string in every branch
    ''' except the old-style ado branch, which leaves this field Nothing.
    ''' </summary>
    Private myActualConnStr As String
    ''' <summary>
    ''' The XML element this connection was read from, stored by Create before any attribute is
    ''' read.
    ''' </summary>
    Private myDbElement As XmlElement
    Private myDataBaseName As String

    ''' <summary>
    ''' Within Create only the old-style MySQL branch fills this, from MySqlDatabase; every other
    ''' branch leaves it Nothing.
    ''' </summary>
    Public Property DataBaseName() As String
        Get
            Return myDataBaseName
        End Get
        Set(ByVal value As String)
            myDataBaseName = value
        End Set
    End Property
    Public Property dbElement() As XmlElement
        Get
            Return myDbElement
        End Get
        Set(ByVal value As XmlElement)
            myDbElement = value
        End Set
    End Property
    Public Property ID() As String
        Get
            Return myID
        End Get
        Set(ByVal Value As String)
            myID = Value
        End Set
    End Property
    Public Property Label() As String
        Get
            Return myLabel
        End Get
        Set(ByVal Value As String)
            myLabel = Value
        End Set
    End Property
    ' Make sure the list box items use label not the text
    Public Overrides Function ToString() As String
        ' Returns Nothing when no label has been assigned, because the field is never initialized.
        Return myLabel
    End Function
    Public Property dbConnectionType() As ConnectionType
        Get
            ' Stored text wins over inspecting the connection string; the comparison is
            ' case-insensitive, so "ORACLE" written by the setter reads back as CN_TYPE_ORACLE.
            If Not String.IsNullOrEmpty(myConnectionType) Then
                Select Case myConnectionType.ToLower(CultureInfo.InvariantCulture)
                    Case "application"
                        Return ConnectionType.CN_TYPE_OLEDB
                    Case "1010data"
                        Return ConnectionType.CN_TYPE_1010DATA
                    Case "mysql"
                        Return ConnectionType.CN_TYPE_MYSQL
                    Case "odbc"
                        Return ConnectionType.CN_TYPE_ODBC
                    Case "jdbc"
                        Return ConnectionType.CN_TYPE_JDBC
                    Case "db2"
                        Return ConnectionType.CN_TYPE_DB2
                    Case "iseries"
                        Return ConnectionType.CN_TYPE_ISERIES
                    Case "oracle"
                        Return ConnectionType.CN_TYPE_ORACLE
                    Case "postgresql"
                        Return ConnectionType.CN_TYPE_POSTGRESQL
                    Case "redshift"
                        Return ConnectionType.CN_TYPE_REDSHIFT
                    Case "sqlserver"
                        Return ConnectionType.CN_TYPE_SQLSERVER
                    Case "vertica"
                        Return ConnectionType.CN_TYPE_VERTICA
                    Case "datahub"
                        Return ConnectionType.CN_TYPE_DATAHUB
                    Case "openedge"
                        Return ConnectionType.CN_TYPE_OPENEDGE
                    ' An unrecognized stored name, such as a raw "ado" written by Create, yields
                    ' the enum's default (zero) value and does not fall back to the connection
                    ' string.
                    Case Else
                        Return Nothing
                End Select
            Else
                ' With no stored name the type is inferred from the connection string; for example
                ' "Data Source=s;Initial Catalog=d;" yields CN_TYPE_SQLSERVER.
                Return GetConnectionType(myConnStr)
            End If

        End Get
        Set(ByVal value As ConnectionType)
            ' Writes a canonical name that the getter maps back, so a set followed by a get
            ' returns the same value for each of the fourteen listed cases; CN_TYPE_OLEDB is
            ' stored as "Application". A value outside these cases leaves the stored text
            ' unchanged.
            Select Case value
                Case ConnectionType.CN_TYPE_MYSQL
                    myConnectionType = "MySQL"
                Case ConnectionType.CN_TYPE_1010DATA
                    myConnectionType = "1010data"
                Case ConnectionType.CN_TYPE_ODBC
                    myConnectionType = "ODBC"
                Case ConnectionType.CN_TYPE_OLEDB
                    myConnectionType = "Application"
                Case ConnectionType.CN_TYPE_JDBC
                    myConnectionType = "JDBC"
                Case ConnectionType.CN_TYPE_ORACLE
                    myConnectionType = "ORACLE"
                Case ConnectionType.CN_TYPE_POSTGRESQL
                    myConnectionType = "PostgreSQL"
                Case ConnectionType.CN_TYPE_REDSHIFT
                    myConnectionType = "Redshift"
                Case ConnectionType.CN_TYPE_DB2
                    myConnectionType = "DB2"
                Case ConnectionType.CN_TYPE_ISERIES
                    myConnectionType = "ISeries"
                Case ConnectionType.CN_TYPE_SQLSERVER
                    myConnectionType = "SqlServer"
                Case ConnectionType.CN_TYPE_VERTICA
                    myConnectionType = "Vertica"
                Case ConnectionType.CN_TYPE_DATAHUB
                    myConnectionType = "DataHub"
                Case ConnectionType.CN_TYPE_OPENEDGE
                    myConnectionType = "OpenEdge"
            End Select
        End Set
    End Property
    ' Original Type attribute
    Public Property ConnectionTypeString() As String
        Get
            ' Gives direct access to the raw text with no mapping; assigning an empty value hands
            ' type detection back to the connection string.
            Return myConnectionType
        End Get
        Set(ByVal Value As String)
            myConnectionType = Value
        End Set
    End Property
    Public Property DatabaseType() As DatabaseType
        ' gets the database type for this connection string
        Get
            ' The lookup runs only while the cache holds DB_TYPE_UNKNOWN. It prefers myDBType over
            ' myConnStr, and an UNKNOWN result, which comes only from both being empty, is
            ' recomputed on every read.
            If IsNothing(myDatabaseType) OrElse myDatabaseType = MetadataProviders.DatabaseType.DB_TYPE_UNKNOWN Then
                myDatabaseType = GetDBType(myDBType, myConnStr)
            End If
            Return myDatabaseType
        End Get
        Set(ByVal value As DatabaseType)
            ' A value set here lasts only until DBType is next assigned. For that reason the
            ' PostgreSQL, DataHub and ado branches in Create assign DBType first, so the type they
            ' pin survives.
            myDatabaseType = value
        End Set
    End Property
    ' Original DbType attribute
    Public Property DBType() As String
        Get
            Return myDBType
        End Get
        Set(ByVal value As String)
            myDBType = value
            ' Clearing the cache makes DatabaseType re-derive from the new name on its next read;
            ' for example DBType = "Oracle" followed by a read of DatabaseType gives
            ' DB_TYPE_ORACLE.
            myDatabaseType = MetadataProviders.DatabaseType.DB_TYPE_UNKNOWN
        End Set
    End Property
    Public Property ConnectionString() As String
        Get
            Return myConnStr
        End Get
        Set(ByVal Value As String)
            myConnStr = Value
        End Set
    End Property
    Public Property ActualConnectionString() As String
        Get
            Return myActualConnStr
        End Get
        Set(ByVal Value As String)
            myActualConnStr = Value
        End Set
    End Property
    Public Property CommandTimeOut() As Integer
        Get
            Return myCommandTimeOut
        End Get
        Set(ByVal value As Integer)
            myCommandTimeOut = value
        End Set
    End Property
    ''' <summary>
    ''' XmlElement.GetAttribute returns an empty string for a missing attribute, so no attribute is
    ''' required: absent values produce empty parts or the defaults below. The Tokenized test is an
    ''' exact, case-sensitive match against "True".
    ''' </summary>
    Public Shared Function Create(ByVal xmlConnection As XmlElement, ByVal bPopulateSettings As Boolean) As DatabaseConnection

        Dim aConnection As New DatabaseConnection
        aConnection.dbElement = xmlConnection

        Dim myUser As String = ""
        Dim myPassword As String = ""
        Dim myServer As String = ""
        Dim myDB As String = ""
        Dim myPort As String = ""
        Dim myCommandTimeOut As String = ""
        Dim myProvider As String = ""
        Dim myServerType As String = ""
        Dim myProtocol As String = ""
        Dim myHost As String = ""

        ' An empty ID is kept as is when the attribute is missing.
        aConnection.ID = xmlConnection.GetAttribute("ID")

        ' Build Actual Connection String
        If xmlConnection.GetAttribute("Tokenized") = "True" Then
            ' Action: Need to decode/create the actual Connection String
            Dim connStr As String = ""
            ' The database type comes from ahDBType here, not from Type as in the old branch. It is
            ' set first, so the DBType setter does not clear the type that a case below pins.
            aConnection.DBType = xmlConnection.GetAttribute("ahDBType")
            ' In the tokenized form most types read their ready-made string from one type-specific
            ' attribute; only vertica builds a string, using the same suffix scan as the old form.
            Select Case xmlConnection.GetAttribute("Type").ToLower(CultureInfo.InvariantCulture)
                Case "vertica"
                    aConnection.dbConnectionType = ConnectionType.CN_TYPE_VERTICA
                    Dim sConnstr As New System.Text.StringBuilder

                    ' Attributes are matched by name suffix, so VerticaUser or any other name
                    ' ending in User fills myUser, and a later matching attribute overwrites an
                    ' earlier one. The ElseIf order matters only for names that end in more than
                    ' one listed suffix.
                    For Each attr As XmlAttribute In xmlConnection.Attributes

                        If attr.Name.EndsWith("User") Then
                            myUser = attr.Value
                        ElseIf attr.Name.EndsWith("Password") Then
                            myPassword = attr.Value
                        ElseIf attr.Name.EndsWith("Server") Then
                            myServer = attr.Value
                        ElseIf attr.Name.EndsWith("Database") Then
                            myDB = attr.Value
                        ElseIf attr.Name.EndsWith("Port") Then
                            myPort = attr.Value.Trim
                        ElseIf attr.Name.EndsWith("CommandTimeOut") Then
                            myCommandTimeOut = attr.Value
                        ElseIf attr.Name.EndsWith("Provider") Then
                            myProvider = attr.Value
                        ElseIf attr.Name.EndsWith("ServerType") Then
                            myServerType = attr.Value
                        ElseIf attr.Name.EndsWith("Protocol") Then
                            myProtocol = attr.Value
                        ElseIf attr.Name.EndsWith("Host") Then
                            myHost = attr.Value
                        End If
                    Next attr
                    ' The port defaults to 5433, so a Port entry is always written. For example,
                    ' VerticaServer="db1" and VerticaUser="u" with nothing else give
                    ' "Host=db1;Port=5433;User=u;".
                    If (myPort.Length = 0) Then
                        myPort = "5433"
                    End If
                    If (myDB.Length > 0) Then
                        sConnstr.Append(String.Format("Database={0};", myDB))
                    End If
                    If (myHost.Length > 0) Then
                        sConnstr.Append(String.Format("Host={0};", myHost))
                    End If
                    ' A Host-suffixed attribute and a Server-suffixed attribute each add their own
                    ' Host entry.
                    If (myServer.Length > 0) Then
                        sConnstr.Append(String.Format("Host={0};", myServer))
                    End If
                    If (myPort.Length > 0) Then
                        sConnstr.Append(String.Format("Port={0};", myPort))
                    End If
                    If (myUser.Length > 0) Then
                        sConnstr.Append(String.Format("User={0};", myUser))
                    End If
                    If (myPassword.Length > 0) Then
                        sConnstr.Append(String.Format("Password={0};", myPassword))
                    End If
                    connStr = sConnstr.ToString
                Case "mysql"
                    aConnection.dbConnectionType = ConnectionType.CN_TYPE_MYSQL
                    connStr = xmlConnection.GetAttribute("MySqlConnectionString")
                Case "ado"
                    ' ado elements are told apart by SqlSyntax; anything other than 1010data keeps
                    ' the raw Type text as the connection type name.
                    If xmlConnection.GetAttribute("SqlSyntax").ToLower(CultureInfo.InvariantCulture).Equals("1010data") Then
                        aConnection.dbConnectionType = ConnectionType.CN_TYPE_1010DATA
                    Else
                        aConnection.ConnectionTypeString = xmlConnection.GetAttribute("Type")
                    End If
                    connStr = xmlConnection.GetAttribute("AdoConnectionString")
                Case "oracle"
                    aConnection.dbConnectionType = ConnectionType.CN_TYPE_ORACLE
                    connStr = xmlConnection.GetAttribute("OracleConnectionString")
                Case "postgresql"
                    aConnection.dbConnectionType = ConnectionType.CN_TYPE_POSTGRESQL
                    connStr = xmlConnection.GetAttribute("PostgreSQLConnectionString")
                Case "datahub"
                    aConnection.dbConnectionType = ConnectionType.CN_TYPE_DATAHUB
                    connStr = xmlConnection.GetAttribute("DataHubConnectionString")
                Case "redshift"
                    aConnection.dbConnectionType = ConnectionType.CN_TYPE_REDSHIFT
                    ' Set after DBType was assigned above, so this pinned type survives.
                    aConnection.DatabaseType = DatabaseType.DB_TYPE_REDSHIFT
                    connStr = xmlConnection.GetAttribute("ConnectionString")
                Case "sqlserver"
                    aConnection.dbConnectionType = ConnectionType.CN_TYPE_SQLSERVER
                    connStr = xmlConnection.GetAttribute("SqlServerConnectionString")
                ' Both names map to CN_TYPE_DB2 here, whereas the old form keeps iSeries as a
                ' separate type.
                Case "db2", "iseries"
                    aConnection.dbConnectionType = ConnectionType.CN_TYPE_DB2
                    connStr = xmlConnection.GetAttribute("DB2ConnectionString")
                Case "openedge"
                    aConnection.dbConnectionType = ConnectionType.CN_TYPE_OPENEDGE
                    connStr = xmlConnection.GetAttribute("OpenEdgeConnectionString")
                ' Unlisted types keep their raw Type text and rely on the ConnectionString
                ' fallback below for their string.
                Case Else
                    aConnection.ConnectionTypeString = xmlConnection.GetAttribute("Type")
            End Select
            ' Any case that found no string falls back to the generic ConnectionString attribute;
            ' for redshift this re-reads the attribute already used.
            If connStr = "" Then connStr = xmlConnection.GetAttribute("ConnectionString") ' Default if set
            aConnection.ActualConnectionString = connStr
            aConnection.ConnectionString = connStr ' Client needs to decode connection string
        Else ' old way

            ' Old form: the lowercased Type picks the branch, and a db2 element whose DB2Flavor is
            ' iseries, in any case, goes to the iSeries branch instead.
            Dim typeName As String = xmlConnection.GetAttribute("Type").ToLower(CultureInfo.InvariantCulture)
            If typeName = "db2" Then
                Dim DB2Flavor As String = xmlConnection.GetAttribute("DB2Flavor")
                If Not String.IsNullOrEmpty(DB2Flavor) Then
                    If (DB2Flavor.ToLower(CultureInfo.InvariantCulture) = "iseries") Then
                        typeName = "iseries"
                    End If
                End If
            End If

            If typeName = "mysql" Then
                Dim mySqlPort As String = ""
                Dim connStr As String = ""
                ' An explicit MySqlConnectionString is used as given; only when it is empty is the
                ' string built from the separate attributes.
                If Not String.IsNullOrEmpty(xmlConnection.GetAttribute("MySqlConnectionString")) Then
                    connStr = xmlConnection.GetAttribute("MySqlConnectionString")
                End If
                If String.IsNullOrEmpty(connStr) Then
                    ' PORT
                    If (xmlConnection.GetAttribute("MySqlPort").Length = 0) Then
                        ' For example, MySqlServer="h", MySqlUser="u" and MySqlDatabase="d" with
                        ' no password or port give
                        ' "User=u;Password=;Server=h;Database=d;Port=3306;"; every key is written
                        ' even when its value is empty.
                        mySqlPort = "3306"
                    Else
                        mySqlPort = xmlConnection.GetAttribute("MySqlPort")
                    End If
                    connStr = "User=" & xmlConnection.GetAttribute("MySqlUser") & ";Password=" & xmlConnection.GetAttribute("MySqlPassword") & ";Server=" & xmlConnection.GetAttribute("MySqlServer") & ";Database=" & xmlConnection.GetAttribute("MySqlDatabase") & ";Port=" & mySqlPort & ";"
                End If
                ' Each attribute of a MySqlParams child element is appended as name=value; this
                ' applies to an explicit string too, and names starting with rdIde are skipped.
                ' For example <MySqlParams SslMode="None"/> adds "SslMode=None;".
                Dim parms As XmlNode = xmlConnection.SelectSingleNode("MySqlParams")
                If Not IsNothing(parms) Then
                    For Each attr As XmlAttribute In parms.Attributes
                        If Not attr.Name.StartsWith("rdIde") Then
                            connStr &= attr.Name & "=" & attr.Value & ";"
                        End If
                    Next
                End If

                aConnection.dbConnectionType = ConnectionType.CN_TYPE_MYSQL
                aConnection.ActualConnectionString = connStr
                aConnection.ConnectionString = connStr
                ' DBType takes the raw Type text, such as "MySql", which GetDBType maps
                ' case-insensitively to DB_TYPE_MYSQL.
                aConnection.DBType = xmlConnection.GetAttribute("Type")
                aConnection.DataBaseName = xmlConnection.GetAttribute("MySqlDatabase")

            ElseIf (typeName = "vertica") Then
                aConnection.dbConnectionType = ConnectionType.CN_TYPE_VERTICA
                Dim sConnstr As New System.Text.StringBuilder

                ' Same suffix scan as the tokenized vertica case, filling the shared locals
                ' declared at the top of Create.
                For Each attr As XmlAttribute In xmlConnection.Attributes
                    If attr.Name.EndsWith("User") Then
                        myUser = attr.Value
                    ElseIf attr.Name.EndsWith("Password") Then
                        myPassword = attr.Value
                    ElseIf attr.Name.EndsWith("Server") Then
                        myServer = attr.Value
                    ElseIf attr.Name.EndsWith("Database") Then
                        myDB = attr.Value
                    ElseIf attr.Name.EndsWith("Port") Then
                        myPort = attr.Value.Trim
                    ElseIf attr.Name.EndsWith("CommandTimeOut") Then
                        myCommandTimeOut = attr.Value
                    ElseIf attr.Name.EndsWith("Provider") Then
                        myProvider = attr.Value
                    ElseIf attr.Name.EndsWith("ServerType") Then
                        myServerType = attr.Value
                    ElseIf attr.Name.EndsWith("Protocol") Then
                        myProtocol = attr.Value
                    ElseIf attr.Name.EndsWith("Host") Then
                        myHost = attr.Value
                    End If
                Next attr
                ' The same 5433 default applies, so the resulting string always carries a Port
                ' entry.
                If (myPort.Length = 0) Then
                    myPort = "5433"
                End If
                If (myDB.Length > 0) Then
                    sConnstr.Append(String.Format("Database={0};", myDB))
                End If
                If (myHost.Length > 0) Then
                    sConnstr.Append(String.Format("Host={0};", myHost))
                End If
                If (myServer.Length > 0) Then
                    sConnstr.Append(String.Format("Host={0};", myServer))
                End If
                If (myPort.Length > 0) Then
                    sConnstr.Append(String.Format("Port={0};", myPort))
                End If
                If (myUser.Length > 0) Then
                    sConnstr.Append(String.Format("User={0};", myUser))
                End If
                If (myPassword.Length > 0) Then
                    sConnstr.Append(String.Format("Password={0};", myPassword))
                End If

                Dim connStr As String = sConnstr.ToString
                aConnection.ActualConnectionString = connStr
                aConnection.ConnectionString = connStr
                aConnection.DBType = xmlConnection.GetAttribute("Type")

            ElseIf typeName = "oracle" Then
                Dim oraclePort As String = ""
                Dim connStr As String = ""
                ' An explicit OracleConnectionString is used as given; otherwise a descriptor
                ' string is built from the separate attributes.
                If Not String.IsNullOrEmpty(xmlConnection.GetAttribute("OracleConnectionString")) Then
                    connStr = xmlConnection.GetAttribute("OracleConnectionString")
                End If
                Dim sConnstr As New System.Text.StringBuilder()
                Dim OracleProtocol As String = ""
                If String.IsNullOrEmpty(connStr) Then
                    ' The protocol defaults to TCP and the port to 1521, so both always appear in
                    ' a built descriptor.
                    If (xmlConnection.GetAttribute("OracleProtocol").Length = 0) Then
                        OracleProtocol = "TCP"
                    Else
                        OracleProtocol = xmlConnection.GetAttribute("OracleProtocol")
                    End If

                    If (xmlConnection.GetAttribute("OraclePort").Length = 0) Then
                        oraclePort = "1521"
                    Else
                        oraclePort = xmlConnection.GetAttribute("OraclePort")
                    End If

                    ' For example, OracleServer="h" and OracleDatabase="orcl" with no other
                    ' attributes give
                    ' "SERVER=(DESCRIPTION=(ADDRESS=(PROTOCOL=TCP)(HOST=h)(PORT=1521))(CONNECT_DATA=(SERVICE_NAME=orcl)));".
                    ' The "server=(description=" prefix is what GetConnectionType and GetDBType
                    ' recognize as Oracle.
                    sConnstr.Append("SERVER=(DESCRIPTION=(ADDRESS=")
                    If OracleProtocol.Length > 0 Then sConnstr.Append(String.Format("(PROTOCOL={0})", OracleProtocol))
                    sConnstr.Append(String.Format("(HOST={0})", xmlConnection.GetAttribute("OracleServer")))
                    If oraclePort.Length > 0 Then sConnstr.Append(String.Format("(PORT={0})", oraclePort))
                    sConnstr.Append(")")
                    If xmlConnection.GetAttribute("OracleDatabase").Length > 0 Then sConnstr.Append(String.Format("(CONNECT_DATA=(SERVICE_NAME={0}))", xmlConnection.GetAttribute("OracleDatabase")))
                    sConnstr.Append(");")
                    ' The user and password are added only when present, as uid and pwd keys after
                    ' the descriptor.
                    If xmlConnection.GetAttribute("OracleUser").Length > 0 Then sConnstr.Append(String.Format("uid={0};", xmlConnection.GetAttribute("OracleUser")))
                    If xmlConnection.GetAttribute("OraclePassword").Length > 0 Then sConnstr.Append(String.Format("pwd={0};", xmlConnection.GetAttribute("OraclePassword")))
                    connStr = sConnstr.ToString
                End If
                ' OracleParams attributes are appended exactly as for MySQL, skipping names that
                ' start with rdIde.
                Dim parms As XmlNode = xmlConnection.SelectSingleNode("OracleParams")
                If Not IsNothing(parms) Then
                    For Each attr As XmlAttribute In parms.Attributes
                        If Not attr.Name.StartsWith("rdIde") Then
                            connStr &= attr.Name & "=" & attr.Value & ";"
                        End If
                    Next
                End If

                aConnection.dbConnectionType = ConnectionType.CN_TYPE_ORACLE
                aConnection.ActualConnectionString = connStr
                aConnection.ConnectionString = connStr
                aConnection.DBType = xmlConnection.GetAttribute("Type")

            ElseIf typeName = "postgresql" Then
                Dim conStr As String = ""
                If Not String.IsNullOrEmpty(xmlConnection.GetAttribute("PostgreSQLConnectionString")) Then
                    conStr = xmlConnection.GetAttribute("PostgreSQLConnectionString")
                End If
                If String.IsNullOrEmpty(conStr) Then
                    ' Each part is added only when its attribute is non-empty. For example
                    ' PostgreSQLServer="h" and PostgreSQLUser="u" give "Server=h;User Id=u;", with
                    ' no default port.
                    If Not String.IsNullOrEmpty(xmlConnection.GetAttribute("PostgreSQLServer")) Then conStr &= "Server=" & xmlConnection.GetAttribute("PostgreSQLServer") & ";"
                    If Not String.IsNullOrEmpty(xmlConnection.GetAttribute("PostgreSQLPort")) Then conStr &= "Port=" & xmlConnection.GetAttribute("PostgreSQLPort") & ";"
                    If Not String.IsNullOrEmpty(xmlConnection.GetAttribute("PostgreSQLDatabase")) Then conStr &= "Database=" & xmlConnection.GetAttribute("PostgreSQLDatabase") & ";"
                    If Not String.IsNullOrEmpty(xmlConnection.GetAttribute("PostgreSQLUser")) Then conStr &= "User Id=" & xmlConnection.GetAttribute("PostgreSQLUser") & ";"
                    If Not String.IsNullOrEmpty(xmlConnection.GetAttribute("PostgreSQLPassword")) Then conStr &= "Password=" & xmlConnection.GetAttribute("PostgreSQLPassword") & ";"
                End If
                ' Check for params
                Dim parms As XmlNode = xmlConnection.SelectSingleNode("PostgreSQLParams")
                If Not IsNothing(parms) Then
                    For Each attr As XmlAttribute In parms.Attributes
                        If Not attr.Name.StartsWith("rdIde") Then
                            conStr &= attr.Name & "=" & attr.Value & ";"
                        End If
                    Next
                End If

                aConnection.dbConnectionType = ConnectionType.CN_TYPE_POSTGRESQL
                aConnection.ActualConnectionString = conStr
                aConnection.ConnectionString = conStr
                aConnection.DBType = xmlConnection.GetAttribute("Type")
                ' Pinned after DBType is assigned, so the DBType setter does not clear it.
                aConnection.DatabaseType = DatabaseType.DB_TYPE_POSTGRESQL

            ElseIf typeName = "datahub" Then

                Dim conStr As String = ""
                If Not String.IsNullOrEmpty(xmlConnection.GetAttribute("DataHubConnectionString")) Then
                    conStr = xmlConnection.GetAttribute("DataHubConnectionString")
                End If
                If String.IsNullOrEmpty(conStr) Then
                    If Not String.IsNullOrEmpty(xmlConnection.GetAttribute("DataHubServer")) Then conStr &= "Server=" & xmlConnection.GetAttribute("DataHubServer") & ";"
                    If Not String.IsNullOrEmpty(xmlConnection.GetAttribute("DataHubPort")) Then conStr &= "Port=" & xmlConnection.GetAttribute("DataHubPort") & ";"
                    ' The database is the only part with a default: when DataHubDatabase is empty,
                    ' a fixed database name is written instead.
                    If Not String.IsNullOrEmpty(xmlConnection.GetAttribute("DataHubDatabase")) Then conStr &= "Database=" & xmlConnection.GetAttribute("DataHubDatabase") & ";" Else conStr &= "Database=logidatahub;"
                    If Not String.IsNullOrEmpty(xmlConnection.GetAttribute("DataHubUser")) Then conStr &= "User Id=" & xmlConnection.GetAttribute("DataHubUser") & ";"
                    If Not String.IsNullOrEmpty(xmlConnection.GetAttribute("DataHubPassword")) Then conStr &= "Password=" & xmlConnection.GetAttribute("DataHubPassword") & ";"
                End If
                Dim parms As XmlNode = xmlConnection.SelectSingleNode("DataHubParams")
                If Not IsNothing(parms) Then
                    For Each attr As XmlAttribute In parms.Attributes
                        If Not attr.Name.StartsWith("rdIde") Then
                            conStr &= attr.Name & "=" & attr.Value & ";"
                        End If
                    Next
                End If

                aConnection.dbConnectionType = ConnectionType.CN_TYPE_DATAHUB
                aConnection.ActualConnectionString = conStr
                aConnection.ConnectionString = conStr
                aConnection.DBType = xmlConnection.GetAttribute("Type")
                ' Pinned after DBType, as in the PostgreSQL branch.
                aConnection.DatabaseType = DatabaseType.DB_TYPE_DATAHUB

            ElseIf typeName = "sqlserver" Then
                Dim sqlServerPort As String = ""
                ' An explicit SqlServerConnectionString is used as given; otherwise every key is
                ' written even when its value is empty.
                Dim connStr As String = xmlConnection.GetAttribute("SqlServerConnectionString")
                If String.IsNullOrEmpty(connStr) Then
                    sqlServerPort = xmlConnection.GetAttribute("SqlServerPort")
                    If (sqlServerPort.Length = 0) Then
                        connStr = "Data Source=" & xmlConnection.GetAttribute("SqlServer") & _
                                  ";Initial Catalog=" & xmlConnection.GetAttribute("SqlServerDatabase") & _
                                  ";User Id=" & xmlConnection.GetAttribute("SqlServerUser") & _
                                  ";Password=" & xmlConnection.GetAttribute("SqlServerPassword") & ";"
                    Else
                        ' A port is joined to the server with a comma; for example SqlServer="s"
                        ' and SqlServerPort="1500" give "Data Source=s,1500;Initial Catalog=...".
                        connStr = "Data Source=" & xmlConnection.GetAttribute("SqlServer") & "," & sqlServerPort & _
                                  ";Initial Catalog=" & xmlConnection.GetAttribute("SqlServerDatabase") & _
                                  ";User Id=" & xmlConnection.GetAttribute("SqlServerUser") & _
                                  ";Password=" & xmlConnection.GetAttribute("SqlServerPassword") & ";"
                    End If
                End If
                ' SqlServerParams attributes are appended in the same way as the other params
                ' elements.
                Dim parms As XmlNode = xmlConnection.SelectSingleNode("SqlServerParams")
                If Not IsNothing(parms) Then
                    For Each attr As XmlAttribute In parms.Attributes
                        If Not attr.Name.StartsWith("rdIde") Then
                            connStr &= attr.Name & "=" & attr.Value & ";"
                        End If
                    Next
                End If

                aConnection.dbConnectionType = ConnectionType.CN_TYPE_SQLSERVER
                aConnection.ActualConnectionString = connStr
                aConnection.ConnectionString = connStr
                aConnection.DBType = xmlConnection.GetAttribute("Type")

            ElseIf typeName = "db2" Then
                ' Standard DB2 not iSeries
                Dim myInitStr As String = ""
                Dim db2Port As String
                ' DB2 has no explicit-string attribute in this form, so the string is always
                ' built, with the port defaulting to 50000. For example DB2Server="h" and
                ' DB2Database="d" give "Server=h:50000;Database=d;UID=;PWD=;".
                db2Port = xmlConnection.GetAttribute("DB2Port")
                If String.IsNullOrEmpty(db2Port) Then
                    db2Port = "50000"
                End If
                myInitStr = "Server=" & xmlConnection.GetAttribute("DB2Server") & ":" & db2Port & ";Database=" & xmlConnection.GetAttribute("DB2Database") & ";UID=" & xmlConnection.GetAttribute("DB2User") & ";PWD=" & xmlConnection.GetAttribute("DB2Password") & ";"
                Dim parms = xmlConnection.SelectSingleNode("DB2Params")
                If Not IsNothing(parms) Then
                    For Each attr As XmlAttribute In parms.Attributes
                        If Not attr.Name.StartsWith("rdIde") Then
                            myInitStr &= attr.Name & "=" & attr.Value & ";"
                        End If
                    Next
                End If

                aConnection.dbConnectionType = ConnectionType.CN_TYPE_DB2
                aConnection.ActualConnectionString = myInitStr
                aConnection.ConnectionString = myInitStr
                aConnection.DBType = xmlConnection.GetAttribute("Type")

            ElseIf (typeName = "iseries") Then

                Dim iSeriesPort As String = xmlConnection.GetAttribute("DB2Port")
                ' The iSeries port has no default; when one is given it is joined to the server
                ' with a colon, and otherwise the server stands alone.
                If iSeriesPort.Length > 0 Then
                    iSeriesPort = ":" & iSeriesPort
                End If
                ' For example DB2Server="h" and DB2Port="446" give
                ' "DataSource=h:446;Database=...;UserID=...;Password=...;", using key names that
                ' differ from the DB2 branch.
                Dim myInitStr = "DataSource=" & xmlConnection.GetAttribute("DB2Server") & iSeriesPort & ";Database=" & xmlConnection.GetAttribute("DB2Database") & ";UserID=" & xmlConnection.GetAttribute("DB2User") & ";Password=" & xmlConnection.GetAttribute("DB2Password") & ";"

                Dim parms As XmlNode = xmlConnection.SelectSingleNode("DB2Params")
                If Not IsNothing(parms) Then
                    For Each attr As XmlAttribute In parms.Attributes
                        If Not attr.Name.StartsWith("rdIde") Then
                            myInitStr &= attr.Name & "=" & attr.Value & ";"
                        End If
                    Next
                End If

                aConnection.dbConnectionType = ConnectionType.CN_TYPE_ISERIES
                aConnection.ActualConnectionString = myInitStr
                aConnection.ConnectionString = myInitStr
                aConnection.DatabaseType = DatabaseType.DB_TYPE_ISERIES
                ' This DBType assignment clears the type pinned just above; the getter later
                ' re-derives it from "ISeries", which GetDBType maps to DB_TYPE_ISERIES, so the
                ' result is the same.
                aConnection.DBType = "ISeries"

            ElseIf (typeName = "ado") Then
                Dim syntax As String = xmlConnection.GetAttribute("SqlSyntax")

                ' A missing SqlSyntax is treated as MySql.
                If String.IsNullOrEmpty(syntax) Then
                    syntax = "MySql"
                End If

                ' Uppercasing is required because GetConnectionTypeSqlSyntax matches exact
                ' uppercase names; "MySql" becomes "MYSQL".
                syntax = syntax.ToUpper()

                If (syntax = "DB2") Then
                    Dim DB2Flavor = xmlConnection.GetAttribute("DB2Flavor")

                    If Not String.IsNullOrEmpty(DB2Flavor) Then
                        If (DB2Flavor.ToLower() = "iseries") Then
                            syntax = "ISERIES"
                        End If
                    End If
                End If

                ' An unrecognized syntax maps to CN_TYPE_SQLSERVER through
                ' GetConnectionTypeSqlSyntax's default.
                aConnection.dbConnectionType = GetConnectionTypeSqlSyntax(syntax)
                ' Only ConnectionString is set in this branch; ActualConnectionString keeps its
                ' initial Nothing.
                aConnection.ConnectionString = xmlConnection.GetAttribute("AdoConnectionString")
                aConnection.DBType = xmlConnection.GetAttribute("Type")
                ' The type is pinned after DBType from the syntax, which takes priority over the
                ' connection string inside GetDBType.
                aConnection.DatabaseType = GetDBType(syntax, aConnection.ConnectionString)

            ElseIf typeName = "openedge" Then

                Dim conStr As String = xmlConnection.GetAttribute("OpenEdgeConnectionString")
                ' The string is looked up in order from OpenEdgeConnectionString, then the generic
                ' ConnectionString, and only when both are empty is it built from parts.
                If conStr.Length = 0 Then
                    conStr = xmlConnection.GetAttribute("ConnectionString")
                    If conStr.Length = 0 Then
                        Dim drvr = xmlConnection.GetAttribute("OpenEdgeDriver")
                        Dim pw = xmlConnection.GetAttribute("OpenEdgePassword")
                        Dim usr = xmlConnection.GetAttribute("OpenEdgeUser")
                        Dim svr = xmlConnection.GetAttribute("OpenEdgeServer")
                        Dim port = xmlConnection.GetAttribute("OpenEdgePort")
                        Dim db = xmlConnection.GetAttribute("OpenEdgeDatabase")
                        Dim dil = xmlConnection.GetAttribute("OpenEdgeDIL")
                        Dim sConnstr As New System.Text.StringBuilder()
                        ' The DRIVER entry is always written, even with an empty driver, and HOST
                        ' falls back to localhost, so the builder is never empty before the trim
                        ' below.
                        sConnstr.AppendFormat("DRIVER={0};", drvr)
                        If Not String.IsNullOrEmpty(svr) Then
                            sConnstr.AppendFormat("HOST={0};", svr)
                        Else
                            sConnstr.Append("HOST=localhost;")
                        End If
                        If Not String.IsNullOrEmpty(port) Then
                            sConnstr.AppendFormat("PORT={0};", port)
                        End If
                        If Not String.IsNullOrEmpty(db) Then
                            sConnstr.AppendFormat("DB={0};", db)
                        End If
                        If Not String.IsNullOrEmpty(usr) Then
                            sConnstr.AppendFormat("UID={0};", usr)
                        End If
                        If Not String.IsNullOrEmpty(pw) Then
                            sConnstr.AppendFormat("PWD={0};", pw)
                        End If
                        If Not String.IsNullOrEmpty(dil) Then
                            sConnstr.AppendFormat("DIL={0};", dil)
                        End If
                        ' Shortening the builder by one character drops the final semicolon; for
                        ' example OpenEdgeDriver="D" and OpenEdgeDatabase="x" give
                        ' "DRIVER=D;HOST=localhost;DB=x".
                        sConnstr.Length -= 1    ' Remove last semicolon
                        conStr = sConnstr.ToString
                    End If
                End If

                aConnection.dbConnectionType = ConnectionType.CN_TYPE_OPENEDGE
                aConnection.ActualConnectionString = conStr
                aConnection.ConnectionString = conStr
                aConnection.DBType = xmlConnection.GetAttribute("Type")

            Else
                ' Any other Type keeps its raw text and the generic ConnectionString attribute
                ' unchanged.
                aConnection.ConnectionTypeString = xmlConnection.GetAttribute("Type")
                aConnection.ActualConnectionString = xmlConnection.GetAttribute("ConnectionString")
                aConnection.ConnectionString = xmlConnection.GetAttribute("ConnectionString")
                aConnection.DBType = xmlConnection.GetAttribute("Type")
            End If

        End If
        Return aConnection

    End Function
    ''' <summary>
    ''' Infers a connection type from a connection string alone. Keyword checks on the lowercased
    ''' text come first, then GetDBType's heuristics; strings that match neither fall to a SQL
    ''' Server pattern test and finally to OLEDB.
    ''' </summary>
    Public Shared Function GetConnectionType(ByVal connStr As String) As ConnectionType
        ' Nothing or an empty string returns the enum's default (zero) value.
        If String.IsNullOrEmpty(connStr) Then Return Nothing
        Dim sConstring As String = connStr.ToLower(CultureInfo.InvariantCulture)
        ' InStr returns a position, and any non-zero position counts as True. The order matters: a
        ' string containing both "oledb" and "odbc" is reported as OLEDB.
        If InStr(1, sConstring, "oledb", CompareMethod.Text) Then
            Return ConnectionType.CN_TYPE_OLEDB
        ElseIf InStr(1, sConstring, "odbc", CompareMethod.Text) Then
            Return ConnectionType.CN_TYPE_ODBC
        ElseIf InStr(1, sConstring, "jdbc", CompareMethod.Text) Then
            Return ConnectionType.CN_TYPE_JDBC
        ElseIf InStr(1, sConstring, "server=(description=", CompareMethod.Text) Then
            Return ConnectionType.CN_TYPE_ORACLE
        End If

        ' Calling with an empty type name forces GetDBType to use only its connection-string
        ' heuristics.
        Dim detectedType As DatabaseType = GetDBType("", connStr)
        Select Case detectedType
            Case DatabaseType.DB_TYPE_MYSQL
                Return ConnectionType.CN_TYPE_MYSQL
            Case DatabaseType.DB_TYPE_1010DATA
                Return ConnectionType.CN_TYPE_1010DATA
            ' For example "Driver={PostgreSQL};Server=h;" passes none of the keyword checks,
            ' GetDBType returns DB_TYPE_POSTGRESQL because of the "postgresql" text, and the inner
            ' test then returns CN_TYPE_ODBC.
            Case DatabaseType.DB_TYPE_POSTGRESQL
                ' DANGER Allows default postgres to be ODBC!
                If InStr(1, sConstring, "jdbc", CompareMethod.Text) = 0 Then
                    If InStr(1, sConstring, "postgresql", CompareMethod.Text) Then
                        Return ConnectionType.CN_TYPE_ODBC
                    Else
                        Return ConnectionType.CN_TYPE_POSTGRESQL
                    End If
                End If
            ' The same rule as the PostgreSQL case: a string naming postgresql is reported as
            ' ODBC.
            Case DatabaseType.DB_TYPE_REDSHIFT
                ' DANGER Allows default postgres to be ODBC!
                If InStr(1, sConstring, "jdbc", CompareMethod.Text) = 0 Then
                    If InStr(1, sConstring, "postgresql", CompareMethod.Text) Then
                        Return ConnectionType.CN_TYPE_ODBC
                    Else
                        Return ConnectionType.CN_TYPE_REDSHIFT
                    End If
                End If
            Case DatabaseType.DB_TYPE_DB2
                Return ConnectionType.CN_TYPE_DB2
            Case DatabaseType.DB_TYPE_ISERIES
                Return ConnectionType.CN_TYPE_ISERIES
            Case DatabaseType.DB_TYPE_DATAHUB
                Return ConnectionType.CN_TYPE_DATAHUB
            Case DatabaseType.DB_TYPE_OPENEDGE
                Return ConnectionType.CN_TYPE_OPENEDGE
            ' Any other database type, including the SQL Server and MySQL defaults of GetDBType,
            ' continues to the pattern test below.
            Case Else
        End Select

        ' StartsWith is case-sensitive while the Initial Catalog check is not. For example "Data
        ' Source=s;Initial Catalog=d;User Id=u;" gets DB_TYPE_SQLSERVER from GetDBType and then
        ' CN_TYPE_SQLSERVER here; every other string becomes OLEDB.
        If connStr.StartsWith("Data Source=") AndAlso InStr(1, sConstring, "Initial Catalog=", CompareMethod.Text) Then
            Return ConnectionType.CN_TYPE_SQLSERVER
        Else
            Return ConnectionType.CN_TYPE_OLEDB
        End If

    End Function
    ''' <summary>
    ''' Maps an uppercase SQL syntax name to a connection type. The match is case-sensitive, so
    ''' callers uppercase first, as Create's ado branch does.
    ''' </summary>
    Public Shared Function GetConnectionTypeSqlSyntax(ByVal sSqlSyntax As String) As ConnectionType
        Select Case sSqlSyntax
            Case "DB2"
                Return ConnectionType.CN_TYPE_DB2
            Case "VERTICA"
                Return ConnectionType.CN_TYPE_VERTICA
            Case "ISERIES"
                Return ConnectionType.CN_TYPE_ISERIES
            Case "MYSQL"
                Return ConnectionType.CN_TYPE_MYSQL
            Case "1010DATA"
                Return ConnectionType.CN_TYPE_1010DATA
            Case "ORACLE"
                Return ConnectionType.CN_TYPE_ORACLE
            Case "SQLSERVER"
                Return ConnectionType.CN_TYPE_SQLSERVER
            Case "POSTGRESQL"
                Return ConnectionType.CN_TYPE_POSTGRESQL
            Case "DATAHUB"
                Return ConnectionType.CN_TYPE_DATAHUB
            Case "REDSHIFT"
                Return ConnectionType.CN_TYPE_REDSHIFT
            Case Else
                ' Anything unrecognized, including lowercase input and "OPENEDGE", falls back to
                ' CN_TYPE_SQLSERVER.
                Return ConnectionType.CN_TYPE_SQLSERVER
        End Select
    End Function
    ''' <summary>
    ''' Resolves a database type from an explicit name when one is given, and otherwise from
    ''' keywords in the connection string. DB_TYPE_UNKNOWN results only when both inputs are empty.
    ''' </summary>
    Public Shared Function GetDBType(Optional ByVal sDBType As String = "", Optional ByVal ConnStr As String = "") As DatabaseType

        Dim result As DatabaseType
        ' The VB = operator treats Nothing as an empty string, so Nothing arguments take the same
        ' path as "".
        If sDBType = "" And ConnStr = "" Then
            result = DatabaseType.DB_TYPE_UNKNOWN
        End If
        ' A non-empty name always wins, even when a connection string is also supplied, and it is
        ' matched case-insensitively.
        If sDBType <> "" Then
            Select Case sDBType.ToUpper(CultureInfo.InvariantCulture)
                Case "1010DATA"
                    result = DatabaseType.DB_TYPE_1010DATA
                Case "SQLCE"
                    result = DatabaseType.DB_TYPE_SQLCE
                Case "DB2"
                    result = DatabaseType.DB_TYPE_DB2
                Case "VERTICA"
                    result = DatabaseType.DB_TYPE_VERTICA
                Case "ISERIES"
                    result = DatabaseType.DB_TYPE_ISERIES
                Case "MYSQL"
                    result = DatabaseType.DB_TYPE_MYSQL
                Case "ORACLE"
                    result = DatabaseType.DB_TYPE_ORACLE
                Case "SQLSERVER"
                    result = DatabaseType.DB_TYPE_SQLSERVER
                Case "POSTGRESQL"
                    result = DatabaseType.DB_TYPE_POSTGRESQL
                Case "DATAHUB"
                    result = DatabaseType.DB_TYPE_DATAHUB
                Case "REDSHIFT"
                    result = DatabaseType.DB_TYPE_REDSHIFT
                Case "OPENEDGE"
                    result = DatabaseType.DB_TYPE_OPENEDGE
                Case "OTHER"
                    result = DatabaseType.DB_TYPE_OTHER
                Case Else
                    ' Any unrecognized non-empty name becomes DB_TYPE_SQLSERVER rather than
                    ' UNKNOWN.
                    result = DatabaseType.DB_TYPE_SQLSERVER
            End Select
        ElseIf ConnStr <> "" Then
                ' The heuristics run in order and the first match wins; for example
                ' "Provider=OraOLEDB.Oracle;Data Source=x" matches ".Oracle" and gives
                ' DB_TYPE_ORACLE before any later test is reached.
                If ConnStr.ToLower(CultureInfo.InvariantCulture).IndexOf(".sdf") > -1 Then
                    result = DatabaseType.DB_TYPE_SQLCE
                ElseIf InStr(1, ConnStr, ".Oracle", CompareMethod.Text) Then
                    result = DatabaseType.DB_TYPE_ORACLE
                ElseIf InStr(1, ConnStr, "ORAOLEDB", CompareMethod.Text) Then
                    result = DatabaseType.DB_TYPE_ORACLE
                ElseIf InStr(1, ConnStr, "MSDAORA", CompareMethod.Text) Then
                    result = DatabaseType.DB_TYPE_ORACLE
                ElseIf ConnStr.ToLower(CultureInfo.InvariantCulture).IndexOf("sqlserver") > -1 Then
                    result = DatabaseType.DB_TYPE_SQLSERVER
                ElseIf ConnStr.ToUpper(CultureInfo.InvariantCulture).IndexOf("IBMDA400") > -1 Or ConnStr.ToUpper(CultureInfo.InvariantCulture).IndexOf("IBMDADB2") > -1 Then
                    result = DatabaseType.DB_TYPE_DB2
                ElseIf ConnStr.ToLower(CultureInfo.InvariantCulture).IndexOf("postgresql") > -1 Then
                    result = DatabaseType.DB_TYPE_POSTGRESQL
                ElseIf InStr(1, ConnStr.ToLower(CultureInfo.InvariantCulture), "server=(description=", CompareMethod.Text) Then
                    result = DatabaseType.DB_TYPE_ORACLE
                ElseIf Not (InStr(1, ConnStr, "MySql", CompareMethod.Text) = 0) Or Not (InStr(1, ConnStr, "User=", CompareMethod.Text) = 0) Then
                    result = DatabaseType.DB_TYPE_MYSQL
                Else
                    ' A non-empty string that matches nothing else defaults to DB_TYPE_SQLSERVER.
                    result = DatabaseType.DB_TYPE_SQLSERVER
                End If
        End If
        Return result

    End Function

End Class
