' Provides the shared machinery for database metadata providers: derived classes supply the
' connection type, identifier brackets, friendly name, relations and schema table, while the base
' opens connections, reads column metadata and runs preview queries. Every connection comes from
' GetConnection, which rewrites token placeholders in the ConnectionElement attributes and then
' asks the lazily created rdDataProvider for a connection. GetTableColumnList first calls
' InitializeTypeMap, which loads the provider's DataTypes schema collection once per connection
' key into a process-wide cache. It then runs a zero-row query and turns each schema-table row
' into a DataBaseColumn, using ColumnTypeToOleDBType and ProviderTypeToNativeType for the type
' fields.
Imports System.Data.OleDb
Imports System.Xml

''' <summary>
''' Instance state is the connection element, connection string, data provider and type map, while
''' the type-map cache below is one dictionary shared by every instance of every derived provider.
''' </summary>
Public MustInherit Class DbProviderBase
    Implements IDataBaseProvider

    ' -------------------------------------------------------------------------

    Protected Sub New()

    End Sub

    ' -------------------------------------------------------------------------

    Public MustOverride ReadOnly Property ConnectionType As ConnectionType Implements IDataBaseProvider.ConnectionType

    ' -------------------------------------------------------------------------

    Public MustOverride ReadOnly Property BRCT_OPN As String Implements IDataBaseProvider.BRCT_OPN
    ''' <summary>
    ''' The opening and closing identifier brackets; GetTableColumnListQuery places each schema,
    ''' table and alias name between them.
    ''' </summary>
    Public MustOverride ReadOnly Property BRCT_CLS As String Implements IDataBaseProvider.BRCT_CLS

    ' -------------------------------------------------------------------------

    Public MustOverride ReadOnly Property FriendlyName As String

    ''' <summary>
    ''' Returns an empty string unless a derived provider overrides it.
    ''' </summary>
    Public Overridable Function GetDefaultSchema() As String Implements IDataBaseProvider.GetDefaultSchema
        Return String.Empty
    End Function

    ' -------------------------------------------------------------------------
    Private _eleConnection As XmlElement
    ''' <summary>
    ''' Token replacer that GetConnection runs over every ConnectionElement attribute value before
    ''' connecting.
    ''' </summary>
    Private _State As New rdState
    Private _connectionString As String
    ''' <summary>
    ''' XML element describing the connection; GetConnection and DataObject read it, and its
    ''' OuterXml becomes the type-map cache key when ConnectionString is Nothing.
    ''' </summary>
    Public Property ConnectionElement As XmlElement Implements IDataBaseProvider.ConnectionElement
        Get
            Return _eleConnection
        End Get
        Set(value As XmlElement)
            _eleConnection = value
        End Set
    End Property

    ''' <summary>
    ''' Within this class it only serves as the type-map cache key, taking precedence over the
    ''' element XML whenever it is not Nothing.
    ''' </summary>
    Public Property ConnectionString As String Implements IDataBaseProvider.ConnectionString
        Get
            Return _connectionString
        End Get
        Set(value As String)
            _connectionString = value
        End Set
    End Property
    Private _dataObj As rdDataProvider
    ''' <summary>
    ''' Created from ConnectionElement on first access and reused afterwards; it supplies the
    ''' connections, the command timeout and the data adapter used by RunQuery.
    ''' </summary>
    Public ReadOnly Property DataObject As rdDataProvider Implements IDataBaseProvider.DataObject
        Get
            If _dataObj Is Nothing Then
                _dataObj = New rdDataProvider(ConnectionElement)
            End If
            Return _dataObj
        End Get
    End Property
    ' -------------------------------------------------------------------------
    Protected TypeMap As List(Of ColumnTypeInfo)
    ''' <summary>
    ''' Per-instance flag; once True, InitializeTypeMap returns at once and TypeMap keeps whatever
    ''' list, possibly Nothing, was loaded or found in the cache.
    ''' </summary>
    Protected TypeMapInitialized As Boolean = False
    ''' <summary>
    ''' Process-wide cache keyed by connection string or element XML, so instances pointing at the
    ''' same source share one TypeMap list and query DataTypes only once.
    ''' </summary>
    Private Shared _staticTypeMap As Dictionary(Of String, List(Of ColumnTypeInfo)) = Nothing
    Private Shared _staticTypeMapLock As New Object
    ''' <summary>
    ''' Creates the shared dictionary lazily with a double-checked lock; InitializeTypeMap performs
    ''' the same creation itself inside its own lock.
    ''' </summary>
    Private Shared ReadOnly Property StaticTypeMap As Dictionary(Of String, List(Of ColumnTypeInfo))
        Get
            If _staticTypeMap Is Nothing Then
                SyncLock _staticTypeMapLock
                    If _staticTypeMap Is Nothing Then
                        _staticTypeMap = New Dictionary(Of String, List(Of ColumnTypeInfo))
                    End If
                End SyncLock
            End If
            Return _staticTypeMap
        End Get
    End Property
    ''' <summary>
    ''' Loads TypeMap from the provider's DataTypes schema collection before native type names are
    ''' resolved. If ConnectionGetSchema throws, the exception propagates, nothing is cached and the
    ''' flag stays False, so the next call tries again.
    ''' </summary>
    Public Overridable Sub InitializeTypeMap()
        ' Unlocked fast path; the flag is checked again under the lock because two threads can
        ' both pass here before either sets it.
        If TypeMapInitialized Then Exit Sub
        SyncLock _staticTypeMapLock
            If TypeMapInitialized Then Exit Sub
            TypeMap = Nothing
            If _staticTypeMap Is Nothing Then
                _staticTypeMap = New Dictionary(Of String, List(Of ColumnTypeInfo))
            End If
            ' A Nothing TypeMap is also cached, so a connection string whose DataTypes collection
            ' was unusable is not queried again.
            ' A provider set up from ConnectionElement alone has no ConnectionString; its element
            ' then stands for the connection.
            Dim sKey As String = If(ConnectionString, ConnectionElement.OuterXml)
            ' On a hit TryGetValue fills TypeMap directly, including a cached Nothing, and no
            ' connection is opened.
            If Not _staticTypeMap.TryGetValue(sKey, TypeMap) Then
                Dim dt As DataTable = ConnectionGetSchema("DataTypes")
                If dt IsNot Nothing Then
                    Dim dbTypeIndex As Integer = -1
                    Dim typeNameIndex As Integer = -1
                    Dim typeIndex As Integer = -1
                    ' Locates the ProviderDbType, TypeName and DataType columns by
                    ' case-insensitive name, keeping the first match of each and leaving the loop
                    ' once all three are known, so their order in the provider's table does not
                    ' matter.
                    For i As Integer = 0 To dt.Columns.Count - 1
                        Dim sColumnName As String = dt.Columns(i).ColumnName
                        If dbTypeIndex < 0 AndAlso _
                           "ProviderDbType".Equals(sColumnName, StringComparison.InvariantCultureIgnoreCase) Then
                            dbTypeIndex = i
                            If typeNameIndex >= 0 AndAlso typeIndex >= 0 Then
                                Exit For
                            End If
                            Continue For
                        End If

                        If typeNameIndex < 0 AndAlso _
                           "TypeName".Equals(sColumnName, StringComparison.InvariantCultureIgnoreCase) Then
                            typeNameIndex = i
                            If dbTypeIndex >= 0 AndAlso typeIndex >= 0 Then
                                Exit For
                            End If
                            Continue For
                        End If

                        If typeIndex < 0 AndAlso _
                           "DataType".Equals(sColumnName, StringComparison.InvariantCultureIgnoreCase) Then
                            typeIndex = i
                            If dbTypeIndex >= 0 AndAlso typeNameIndex >= 0 Then
                                Exit For
                            End If
                            Continue For
                        End If
                    Next

                    ' If any of the three columns is missing, TypeMap stays Nothing and that
                    ' Nothing is what gets cached.
                    If (dbTypeIndex >= 0) AndAlso (typeNameIndex >= 0) AndAlso (typeIndex >= 0) Then
                        TypeMap = New List(Of ColumnTypeInfo)(dt.Rows.Count)
                        For Each dr As DataRow In dt.Rows
                            ' Rows with a null in any of the three columns are dropped, so the
                            ' list can hold fewer entries than the table has rows.
                            If dr.IsNull(dbTypeIndex) Then
                                Continue For
                            ElseIf dr.IsNull(typeNameIndex) Then
                                Continue For
                            ElseIf dr.IsNull(typeIndex) Then
                                Continue For
                            End If
                            ' All three values are kept as strings; a row with TypeName 'int' and
                            ' DataType 'System.Int32' later lets ProviderTypeToNativeType map the
                            ' full .NET name 'System.Int32' back to 'int'.
                            Dim cti As New ColumnTypeInfo With {.ProviderDbType = dr(dbTypeIndex).ToString(), _
                                                                .TypeName = dr(typeNameIndex).ToString(), _
                                                                .DataTypeName = dr(typeIndex).ToString()}
                            TypeMap.Add(cti)
                        Next dr
                    End If
                End If

                ' Added only after a failed lookup and under the lock, so Add never meets a
                ' duplicate key.
                _staticTypeMap.Add(sKey, TypeMap)
            End If

            TypeMapInitialized = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Fetches a named schema collection through the connection's own GetSchema methods, found by
    ''' reflection because IDbConnection does not declare them. Returns Nothing when either overload
    ''' is missing or does not return DataTable, when the collection list is empty, when the name is
    ''' not listed, or when the collection comes back empty; with an empty name it returns the
    ''' collection list itself.
    ''' </summary>
    Protected Overridable Function ConnectionGetSchema(schemaTableName As String) As DataTable
        Using connection As IDbConnection = GetConnection()
            Dim connType As Type = connection.GetType()
            ' The parameterless overload returns the list of available collections, whose column 0
            ' holds the names searched below.
            Dim getSchema0 As System.Reflection.MethodInfo = connType.GetMethod("GetSchema", Type.EmptyTypes)
            ' Return types are compared by Name only; both checks run before the connection is
            ' opened.
            If getSchema0 Is Nothing OrElse getSchema0.ReturnType.Name <> GetType(DataTable).Name Then
                Return Nothing
            End If
            Dim getSchema1 As System.Reflection.MethodInfo = Nothing
            If Not String.IsNullOrEmpty(schemaTableName) Then
                getSchema1 = connType.GetMethod("GetSchema", New Type() {GetType(String)})
                If getSchema1 Is Nothing OrElse getSchema1.ReturnType.Name <> GetType(DataTable).Name Then
                    Return Nothing
                End If
            End If
            connection.Open()
            Dim tables As DataTable = CType(getSchema0.Invoke(connection, Nothing), DataTable)
            If tables Is Nothing OrElse tables.Rows Is Nothing OrElse tables.Rows.Count < 1 OrElse tables.Columns Is Nothing OrElse tables.Columns.Count < 1 Then
                Return Nothing
            End If
            If String.IsNullOrEmpty(schemaTableName) Then
                'look what they want directly
                Return tables
            End If

            'ok, see if requested schema table exists
            Dim fFound As Boolean = False
            For Each table As DataRow In tables.Rows
                If table.IsNull(0) Then Continue For
                Dim sValue As String = table(0).ToString()
                If sValue.Equals(schemaTableName, StringComparison.InvariantCultureIgnoreCase) Then
                    fFound = True
                    ' The listed spelling replaces the requested one, so 'datatypes' is passed on
                    ' as 'DataTypes' when the provider lists it that way.
                    schemaTableName = sValue
                    Exit For
                End If
            Next table

            If Not fFound Then
                Return Nothing
            End If

            Dim parms(0) As Object
            parms(0) = schemaTableName
            tables = CType(getSchema1.Invoke(connection, parms), DataTable)
            If tables Is Nothing OrElse tables.Rows Is Nothing OrElse tables.Rows.Count < 1 OrElse tables.Columns Is Nothing OrElse tables.Columns.Count < 1 Then
                Return Nothing
            End If
            Return tables
        End Using
    End Function

    ''' <summary>
    ''' Resolves a column's native type name: with TypeMap loaded it returns the TypeName of the
    ''' first entry whose ProviderDbType and DataTypeName match the inputs case-insensitively, an
    ''' empty input matching any entry. Without a match it falls back to the provider type text,
    ''' then to sDataType. Provider type 8 with 'System.Int32' and an entry (8, 'int',
    ''' 'System.Int32') gives 'int'; with no TypeMap it gives '8'.
    ''' </summary>
    Public Overridable Function ProviderTypeToNativeType(oProviderType As Object, sDataType As String) As Object

        ' Each distinct sDataType is written to the console the first time this instance sees it.
        If dataTypes.Add(sDataType) Then
            Console.WriteLine(sDataType)
        End If
        Dim sProviderType As String = If(oProviderType Is Nothing, Nothing, oProviderType.ToString())

        ' With neither input there is nothing to look up, and the boxed OleDbType.VarChar enum
        ' value is returned instead of a type-name string.
        If String.IsNullOrEmpty(sProviderType) AndAlso _
           String.IsNullOrEmpty(sDataType) Then
            Return OleDbType.VarChar
        End If

        If TypeMap IsNot Nothing Then
            For Each cti As ColumnTypeInfo In TypeMap
                If Not String.IsNullOrEmpty(sProviderType) Then
                    If Not sProviderType.Equals(cti.ProviderDbType, StringComparison.InvariantCultureIgnoreCase) Then
                        Continue For
                    End If
                End If

                If Not String.IsNullOrEmpty(sDataType) Then
                    If Not sDataType.Equals(cti.DataTypeName, StringComparison.InvariantCultureIgnoreCase) Then
                        Continue For
                    End If
                End If

                Return cti.TypeName
            Next cti
        End If

        If Not String.IsNullOrEmpty(sProviderType) Then
            Return sProviderType
        End If
        Return sDataType
    End Function

    ''' <summary>
    ''' Per-instance set of data type names already written to the console by
    ''' ProviderTypeToNativeType.
    ''' </summary>
    Private dataTypes As New HashSet(Of String)

    ''' <summary>
    ''' Maps a .NET type's short Name, compared lower-case, to an OleDbType, so 'DateTime' becomes
    ''' DBTimeStamp. Empty or unlisted names, including full names such as 'System.Int32', give
    ''' IUnknown.
    ''' </summary>
    Public Overridable Function ColumnTypeToOleDBType(columnType As String) As OleDbType Implements IDataBaseProvider.ColumnTypeToOleDBType

        If String.IsNullOrEmpty(columnType) Then
            Return OleDbType.IUnknown
        End If

        Select Case columnType.ToLowerInvariant
            Case "guid" : Return OleDbType.Guid
            Case "sbyte" : Return OleDbType.TinyInt
            Case "byte" : Return OleDbType.UnsignedTinyInt
            Case "uint16" : Return OleDbType.UnsignedSmallInt
            Case "uint32" : Return OleDbType.UnsignedInt
            Case "uint64" : Return OleDbType.UnsignedBigInt
            Case "int16" : Return OleDbType.SmallInt
            Case "int32" : Return OleDbType.Integer
            Case "int64" : Return OleDbType.BigInt
            Case "boolean" : Return OleDbType.Boolean
            Case "datetime" : Return OleDbType.DBTimeStamp
            Case "string" : Return OleDbType.VarChar
            Case "single" : Return OleDbType.Single
            Case "double" : Return OleDbType.Double
            Case "decimal" : Return OleDbType.Decimal
            Case Else : Return OleDbType.IUnknown
        End Select
    End Function


    ''' <summary>
    ''' Describes the columns of a table, or of sqlSource's result when that is given, by running a
    ''' query that returns no rows and reading the reader's schema table. An empty schema table
    ''' gives an empty list; any exception is replaced by a new Exception carrying the friendly name
    ''' and the joined inner messages, without the original as InnerException.
    ''' </summary>
    Public Overridable Function GetTableColumnList(schemaName As String, tableName As String, sqlSource As String) As List(Of DataBaseColumn) Implements IDataBaseProvider.GetTableColumnList

        InitializeTypeMap()
        ' Strips a leading schema qualifier so the name is not bracketed twice: schema 'dbo' and
        ' table 'dbo.Orders' give 'Orders'. The prefix test is case-sensitive, and tableName must
        ' not be Nothing when a schema is given.
        If Not String.IsNullOrEmpty(schemaName) AndAlso tableName.StartsWith(schemaName + ".") Then
            tableName = tableName.Substring(schemaName.Length + 1)
        End If
        Dim sSql As String = GetTableColumnListQuery(schemaName, tableName, sqlSource)
        Dim schemaTable As DataTable = Nothing
        Dim numberofCharacters As Integer = 0
        Try

            '
            ' Query the schema table for the column list
            '
            Using connection As IDbConnection = GetConnection()
                connection.Open()
                Using cmd As IDbCommand = connection.CreateCommand()
                    cmd.CommandTimeout = GetCommandTimeout()
                    cmd.CommandText = sSql
                    cmd.Prepare()

                    ' SchemaCommandBehavior together with the WHERE 1=0 query asks only for column
                    ' metadata; the schema table is taken before the reader closes.
                    Using reader As IDataReader = cmd.ExecuteReader(SchemaCommandBehavior)
                        schemaTable = reader.GetSchemaTable()
                    End Using
                End Using
            End Using

            If schemaTable Is Nothing OrElse _
               schemaTable.Rows Is Nothing OrElse _
               schemaTable.Rows.Count < 1 Then
                Return New List(Of DataBaseColumn)(0)
            End If
            Dim list As New List(Of DataBaseColumn)(schemaTable.Rows.Count)

            For Each rdr As DataRow In schemaTable.Rows
                Dim col As New DataBaseColumn()
                ' Columns are read by name, so a schema table lacking any of them throws, which
                ' ends in the wrapped exception below.
                Dim o As Object = rdr("ColumnSize")
                If (o IsNot Nothing) AndAlso (Not IsDBNull(o)) Then
                    numberofCharacters = CType(o, Integer)
                    ' Only a positive size is stored; zero or negative leaves characterMaxLength
                    ' at its default.
                    If numberofCharacters > 0 Then col.characterMaxLength = CType(numberofCharacters, UInt64)

                End If
                o = rdr("NumericScale")
                If (o IsNot Nothing) AndAlso (Not IsDBNull(o)) Then
                    col.numbericScale = CType(o, Integer)
                End If

                o = rdr("NumericPrecision")
                If (o IsNot Nothing) AndAlso (Not IsDBNull(o)) Then
                    col.numericPrecision = CType(o, Integer)
                End If
                o = rdr("ColumnName")
                If (o IsNot Nothing) AndAlso (Not IsDBNull(o)) Then
                    col.name = o.ToString()
                End If
                o = rdr("ColumnOrdinal")
                If (o IsNot Nothing) AndAlso (Not IsDBNull(o)) Then
                    col.ordinalPosition = CType(o, Integer)
                End If

                Dim sDataType As String
                o = rdr("DataType")
                If (o IsNot Nothing) AndAlso (Not IsDBNull(o)) Then
                    ' DataType holds a System.Type: its full name feeds the TypeMap lookup, while
                    ' its short name feeds ColumnTypeToOleDBType.
                    Dim dataType As Type = CType(o, Type)
                    sDataType = dataType.FullName
                    col.dataType = ColumnTypeToOleDBType(dataType.Name)
                Else
                    sDataType = Nothing
                End If

                ' The ProviderType cell is passed as is; a DBNull there turns into empty text
                ' inside ProviderTypeToNativeType and then matches any entry.
                col.nativeType = ProviderTypeToNativeType(rdr("ProviderType"), sDataType)
                col.table = tableName
                col.schema = schemaName
                list.Add(col)
            Next rdr
            Return list
            '
            ' Handle exceptions
            '
        Catch ex As Exception
            Throw (New Exception(GetTableColumnListErrorMessage(FriendlyName, ex)))
        End Try

    End Function

    Public MustOverride Function GetRelations(Of T As DataBaseRelation)(Optional databaseName As String = Nothing) As List(Of T) Implements IDataBaseProvider.GetRelations

    Public MustOverride Function GetSchemaTable() As DataTable Implements IDataBaseProvider.GetSchemaTable


    ''' <summary>
    ''' Runs commandText as a preview and returns a DataSet holding a 'Schema' table from the
    ''' reader's schema table and up to 1000 rows in a 'TestData' table. Failures are rethrown with
    ''' only the outermost message.
    ''' </summary>
    Public Overridable Function RunQuery(commandText As String, databaseName As String) As DataSet Implements IDataBaseProvider.RunQuery
        Dim testResult As New DataSet("TestData")
        '
        'Get the schema table from the database
        '
        Dim schemaTable As DataTable = Nothing
        Try
            '
            'Query the schema table for the table
            '
            Using connection As IDbConnection = GetConnection()
                connection.Open()
                Using cmd As IDbCommand = connection.CreateCommand()
                    cmd.CommandTimeout = GetCommandTimeout()
                    ' commandText is a composite format string with {0} replaced by databaseName,
                    ' so literal braces in the SQL must be doubled.
                    cmd.CommandText = String.Format(commandText, databaseName)
                    Using reader As IDataReader = cmd.ExecuteReader()
                        schemaTable = reader.GetSchemaTable()
                        schemaTable.TableName = "Schema"
                    End Using
                    testResult.Tables.Add(schemaTable)


                    'Execute the query and dump the contents to the testResults table
                    Dim dataAdapter As Data.Common.DbDataAdapter = DataObject.GetDataAdapter
                    ' The same command runs a second time here, after the reader above has been
                    ' closed, on the still-open connection; the cast needs a DbCommand.
                    dataAdapter.SelectCommand = CType(cmd, Data.Common.DbCommand)
                    ' Starting at record 0, at most 1000 rows are added to the 'TestData' table.
                    dataAdapter.Fill(testResult, 0, 1000, "TestData")

                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(String.Format("Running {0} query failed - {1}", FriendlyName, ex.Message))
        End Try

        Return testResult
    End Function

    ''' <summary>
    ''' Replaces tokens in every ConnectionElement attribute and writes the results back into the
    ''' element before getting the connection from DataObject, so later reads of ConnectionElement
    ''' see the replaced values.
    ''' </summary>
    Protected Overridable Function GetConnection() As IDbConnection
        For Each xmlAttr As XmlAttribute In ConnectionElement.Attributes
            xmlAttr.Value = _State.sReplaceTokens(xmlAttr.Value, False, Nothing, "", False, Nothing, False, False, Nothing)
        Next

        Return DataObject.GetConnection(ConnectionElement)
    End Function
    ''' <summary>
    ''' Timeout applied to every command built in this class.
    ''' </summary>
    Protected Function GetCommandTimeout() As Integer
        Return DataObject.CommandTimeOut
    End Function

    ''' <summary>
    ''' Opens and closes a connection; returns True and sets sMessage to Nothing only when the state
    ''' is Open after Open(), otherwise sets sMessage to an error text.
    ''' </summary>
    Public Function TestConnection(ByRef sMessage As String) As Boolean Implements IDataBaseProvider.TestConnection

        '
        'Try to open a data connection to the server
        '
        Dim connectionSuccessful As Boolean = False
        Try
            Using connection As IDbConnection = GetConnection()
                connection.Open()
                ' if the provider returned to us because it didn't throw
                ' check if it was open.
                If connection.State = ConnectionState.Open Then
                    connectionSuccessful = True
                    sMessage = Nothing
                Else
                    ' With no exception the text ends after its first line, as
                    ' GetFullExceptionMessage returns an empty string for Nothing.
                    sMessage = GetTestConnectionErrorMessage(Me.GetType().Name, Nothing)
                End If
            End Using

            '
            'If the connection failed, show the user an error
            '
        Catch ex As Exception
            sMessage = GetTestConnectionErrorMessage(Me.GetType().Name, ex)
        End Try
        Return connectionSuccessful
    End Function

    '
    'Helper Functions
    '
    Protected Shared Function CreateEmptySchemaTable() As DataTable
        ' Empty 'Schema' table with the four string columns that the iSeries table query also
        ' selects.
        Dim table As New DataTable("Schema")
        Dim stringType As Type = GetType(String)
        table.Columns.Add(New DataColumn("TABLE_CATALOG", stringType))
        table.Columns.Add(New DataColumn("TABLE_SCHEMA", stringType))
        table.Columns.Add(New DataColumn("TABLE_NAME", stringType))
        table.Columns.Add(New DataColumn("TABLE_TYPE", stringType))
        Return table
    End Function

    ''' <summary>
    ''' Joins the messages of the exception and each inner exception, outermost first, one per line;
    ''' Nothing gives an empty string.
    ''' </summary>
    Private Shared Function GetFullExceptionMessage(ex As Exception) As String
        '
        'Gather up all of the inner exception messages to display as an error
        '
        Dim exceptionMessage As String = String.Empty
        While Not IsNothing(ex)
            If exceptionMessage.Length > 0 Then
                exceptionMessage += vbCrLf
            End If
            exceptionMessage += ex.Message
            ex = ex.InnerException
        End While
        Return exceptionMessage
    End Function

    Protected Shared Function GetTableColumnListErrorMessage(sSourceType As String, ex As Exception) As String
        Return String.Format("Getting list of {0} columns failed.{1}{2}", sSourceType, vbCrLf, GetFullExceptionMessage(ex))
    End Function

    Protected Shared Function GetRelationsErrorMessage(sSourceType As String, ex As Exception) As String
        Return String.Format("Failed to retrieve list of {0} relations.{1}{2}", sSourceType, vbCrLf, GetFullExceptionMessage(ex))
    End Function

    Public Shared Function GetTestConnectionErrorMessage(sSourceType As String, ex As Exception) As String
        ' 'DataBaseProvider' is removed from the text, so ISeriesDataBaseProvider is reported as
        ' 'ISeries'.
        Return String.Format("Could not connect to {0} data source.{1}{2}", sSourceType, vbCrLf, GetFullExceptionMessage(ex)).Replace("DataBaseProvider", "")
    End Function


    ''' <summary>
    ''' Returns the cell as text, or Nothing for DBNull or Nothing; the overload below does the same
    ''' by column name.
    ''' </summary>
    Protected Shared Function GetString(reader As IDataReader, i As Integer) As String
        Dim obj As Object = reader(i)
        If IsDBNull(obj) OrElse obj Is Nothing Then
            Return Nothing
        Else
            Return obj.ToString()
        End If
    End Function
    '---------------------------------------------------------------------
    Protected Shared Function GetString(reader As IDataReader, columnName As String) As String
        Dim obj As Object = reader(columnName)
        If IsDBNull(obj) OrElse obj Is Nothing Then
            Return Nothing
        Else
            Return obj.ToString()
        End If
    End Function
    ''' <summary>
    ''' Behavior passed to ExecuteReader in GetTableColumnList; derived providers can override it.
    ''' </summary>
    Protected Overridable ReadOnly Property SchemaCommandBehavior As System.Data.CommandBehavior
        Get
            Return CommandBehavior.SchemaOnly
        End Get
    End Property
    ''' <summary>
    ''' Builds the zero-row query for GetTableColumnList: custom SQL becomes a derived table aliased
    ''' T1, otherwise the table, schema-qualified when a schema is given, is bracketed. With
    ''' brackets '[' and ']', schema 'dbo' and table 'Orders' give SELECT * FROM [dbo].[Orders]
    ''' WHERE 1=0.
    ''' </summary>
    Protected Overridable Function GetTableColumnListQuery(schemaName As String, tableName As String, customSql As String) As String
        If Not String.IsNullOrEmpty(customSql) Then
            Return String.Format("SELECT * FROM ({2}) {0}T1{1} WHERE 1=0", BRCT_OPN, BRCT_CLS, customSql)
        End If

        If String.IsNullOrEmpty(schemaName) Then
            Return String.Format("SELECT * FROM {0}{2}{1} WHERE 1=0", BRCT_OPN, BRCT_CLS, tableName)
        End If
        Return String.Format("SELECT * FROM {0}{2}{1}.{0}{3}{1} WHERE 1=0", BRCT_OPN, BRCT_CLS, schemaName, tableName)

    End Function

End Class
