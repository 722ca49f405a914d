Imports System.Data.Common

''' <summary>
''' Represents an IDataBaseProvider implementation that retrieves metadata from a PostgreSQL database.
''' </summary>
Public Class PostgreSqlDataBaseProvider
    Inherits DbProviderBase

    Public Sub New()
        MyBase.New()
    End Sub


    ''' <summary>
    ''' Columns are read by position, so this loop depends on the select order of GetRelationQuery:
    ''' foreign-key schema, table and column first, then the referenced schema, table and column,
    ''' then the constraint name.
    ''' </summary>
    Public Overrides Function GetRelations(Of T As DataBaseRelation)(Optional ByVal databaseName As String = Nothing) As System.Collections.Generic.List(Of T)
        Dim query As String = GetRelationQuery()
        Dim relations As New System.Collections.Generic.List(Of T)
        Try
            Using connection As IDbConnection = GetConnection()
                connection.Open()
                Using com As IDbCommand = connection.CreateCommand()
                    com.CommandTimeout = GetCommandTimeout()
                    com.CommandText = query
                    Using reader As IDataReader = com.ExecuteReader
                        While (reader.Read())
                            ' The ID is the constraint name, so the columns of one foreign key
                            ' end up in one relation.
                            Dim strRelationID As String = CStr(reader.Item(6))
                            ' CStr throws on a DBNull value, and the Catch below turns that into a
                            ' relations error.
                            Dim fkTableSchema As String = CStr(reader.Item(0))
                            Dim fkTableName As String = CStr(reader.Item(1))
                            Dim fkColumn As String = CStr(reader.Item(2))
                            Dim pkTableSchema As String = CStr(reader.Item(3))
                            Dim pkTableName As String = CStr(reader.Item(4))
                            Dim pkColumn As String = CStr(reader.Item(5))

                            'Get the existing DataBaseRelation (if any) for the specified pkTableName, fkTableName, and fkColumn
                            Dim relation As T = DataBaseRelation.GetOrCreate(Of T)(relations, strRelationID, pkTableSchema, "", pkTableName, fkTableSchema, "", fkTableName)

                            'Add the column keys.
                            Dim k As New DataBaseRelationKeyColumns
                            k.pkColumn = pkColumn
                            k.fkColumn = fkColumn
                            relation.keyColumns.Add(k)
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Any failure while connecting, querying or reading surfaces as one exception carrying
            ' the provider's friendly name.
            Throw New Exception(DbProviderBase.GetRelationsErrorMessage(Me.FriendlyName, ex))
        End Try
        Return relations
    End Function

    ''' <summary>
    ''' One row comes back per foreign-key column, paired with the referenced column in the same
    ''' place of the constraint, and the constraint's name last. Rows keep the key's column order.
    ''' </summary>
    Protected Overridable Function GetRelationQuery() As String
        Return " SELECT " & _
               "     fk_schema.nspname AS table_schema, " & _
               "     fk_table.relname AS table_name, " & _
               "     fk_column.attname AS column_name,  " & _
               "     pk_schema.nspname AS pk_table_schema, " & _
               "     pk_table.relname AS pk_table_name, " & _
               "     pk_column.attname AS pk_column_name,  " & _
               "     con.conname AS constraint_name " & _
               " FROM  " & _
               "     pg_catalog.pg_constraint con, " & _
               "     generate_subscripts(con.conkey, 1) AS k(i), " & _
               "     pg_catalog.pg_class fk_table, pg_catalog.pg_namespace fk_schema, pg_catalog.pg_attribute fk_column, " & _
               "     pg_catalog.pg_class pk_table, pg_catalog.pg_namespace pk_schema, pg_catalog.pg_attribute pk_column " & _
               " WHERE " & _
               "     con.contype = 'f' " & _
               "     AND fk_table.oid = con.conrelid AND fk_schema.oid = fk_table.relnamespace " & _
               "     AND fk_column.attrelid = con.conrelid AND fk_column.attnum = con.conkey[k.i] " & _
               "     AND pk_table.oid = con.confrelid AND pk_schema.oid = pk_table.relnamespace " & _
               "     AND pk_column.attrelid = con.confrelid AND pk_column.attnum = con.confkey[k.i] " & _
               " ORDER BY con.conname, k.i "
    End Function

    ''' <summary>
    ''' Gets the friendly name for the current data base provider
    ''' </summary>
    Public Overrides ReadOnly Property FriendlyName() As String
        Get
            Return "PostgreSQL"
        End Get
    End Property

    'Identifier value to specify the closing identifier bracket.
    Public Overrides ReadOnly Property BRCT_CLS() As String
        Get
            ' PostgreSQL quotes identifiers with double quotes, so the opening and closing
            ' brackets are the same character.
            Return ControlChars.Quote
        End Get
    End Property

    'Identifier value to specify the opening identifier bracket.
    Public Overrides ReadOnly Property BRCT_OPN() As String
        Get
            Return ControlChars.Quote
        End Get
    End Property
    Public Overrides ReadOnly Property ConnectionType() As ConnectionType
        Get
            Return ConnectionType.CN_TYPE_POSTGRESQL
        End Get
    End Property

    ''' <summary>
    ''' Column 2 of the query is is_view, which is 0 for a table and 1 for a view. Any nonzero value
    ''' is treated as a view.
    ''' </summary>
    Public Overrides Function GetSchemaTable() As DataTable
        Dim newTable As DataTable = CreateEmptySchemaTable()
        Dim newRow As DataRow
        Using con As IDbConnection = GetConnection()
            con.Open()
            Using com As IDbCommand = con.CreateCommand()
                com.CommandTimeout = GetCommandTimeout()
                com.CommandText = GetSchemaTableQuery()
                Using reader As IDataReader = com.ExecuteReader()
                    While (reader.Read())
                        newRow = newTable.NewRow
                        newRow("TABLE_SCHEMA") = reader.Item(0)
                        newRow("TABLE_NAME") = reader.Item(1)
                        ' Convert.ToInt32 accepts whatever integer type the provider returns for
                        ' the CASE expression.
                        If Convert.ToInt32(reader.Item(2)) = 0 Then
                            newRow("TABLE_TYPE") = "TABLE"
                        Else
                            newRow("TABLE_TYPE") = "VIEW"
                        End If
                        newTable.Rows.Add(newRow)
                    End While
                End Using
            End Using
        End Using
        Return newTable
    End Function

    ''' <summary>
    ''' Objects are taken from information_schema.columns, so a table or view with no columns is not
    ''' listed. DISTINCT collapses the one-row-per-column result to one row per object. The left
    ''' join to views sets the is_view flag, and system schemas are left out.
    ''' </summary>
    Public Overridable Function GetSchemaTableQuery() As String
        Return "SELECT DISTINCT " & _
               " a.table_schema, " & _
               " a.table_name, " & _
               " case when b.table_name is null then 0 else 1 end as is_view " & _
               "FROM " & _
               " information_schema.columns a " & _
               " left join information_schema.views b " & _
               "  on b.table_schema = a.table_schema " & _
               "  and b.table_name = a.table_name " & _
               "WHERE " & _
               " a.table_schema NOT IN ('pg_catalog','information_schema') " & _
               "ORDER BY " & _
               " a.table_schema, " & _
               " a.table_name"
    End Function

#Region " Type Conversion "

    ''' <summary>
    ''' Gets the appropriate OleDb type from a Postgresql state table from information_schema.columns
    ''' </summary>
    ''' <param name="columnType">Data type of column from PostgreSQL information_schema.columns</param>
    Public Overrides Function ColumnTypeToOleDBType(ByVal columnType As String) As System.Data.OleDb.OleDbType
        If String.IsNullOrEmpty(columnType) Then Return OleDb.OleDbType.IUnknown

        ' Lower-casing makes the match case-insensitive, so "VARCHAR" and "varchar" map alike.
        columnType = columnType.ToLower()

        ' This strips length and precision. For example, "character varying(255)" becomes
        ' "character varying", and "numeric(10,2)" becomes "numeric".
        If columnType.Contains("(") Then
            columnType = columnType.Split("("c)(0)
        End If
        Select Case columnType
            Case "decimal"
                Return OleDb.OleDbType.Decimal
            Case "double", "double precision", "real"
                Return OleDb.OleDbType.Double
            Case "int8", "int16", "int32", "int64", "bigint", "bigserial"
                Return OleDb.OleDbType.BigInt
            Case "bool", "bit", "boolean", "bit varying"
                Return OleDb.OleDbType.Boolean
            Case "date", "datetime"
                Return OleDb.OleDbType.DBDate
            Case "float", "float8", "money", "numeric", "float4"
                Return OleDb.OleDbType.Numeric
            Case "smallint", "int2", "smallserial"
                Return OleDb.OleDbType.SmallInt
            Case "int4", "int", "integer"
                Return OleDb.OleDbType.Integer
            ' The array forms "_text" and "string[]" are also treated as VarChar.
            Case "text", "varchar", "_text", "string", "string[]", "character varying", "character", "uuid", "xml", _
                 "char", "nchar", "nvarchar", "bpchar"
                Return OleDb.OleDbType.VarChar
            Case "time", "timetz"
                Return OleDb.OleDbType.DBTime
            Case "timestamp", "timestamptz", "interval", "datetimeoffset"
                Return OleDb.OleDbType.DBTimeStamp
            Case Else
                Return OleDb.OleDbType.IUnknown
        End Select
    End Function

    ''' <summary>
    ''' Given a PostgreSQL column type, find the native data type from information_schema.columns (or the PostgreSQL equivalent)
    ''' </summary>
    ''' <param name="oProviderType">PostgreSQL data type in Integer format</param>
    ''' <param name="sDataType">PostgreSQL data type return by OleDb</param>
    ''' <returns>A .Net data type in the appropriate type (System.Type) or string format</returns>
    ''' <remarks>This function returns the closest approximation of a .Net type to its origin PostgreSQL type.
    ''' Remarks regarding .Net - SQL connection mappings can be found here: http://msdn.microsoft.com/en-us/library/ms131092.aspx 
    ''' A comprehensive analysis of PostgreSQL and .Net data type mapping can be found here: http://stackoverflow.com/questions/3812881/.net-type-to-corresponding-postgresql-column-type/3813039#3813039</remarks>
    Public Overrides Function ProviderTypeToNativeType(ByVal oProviderType As Object, ByVal sDataType As String) As Object
        ' A null or DBNull type returns an OleDbType, while known names return an NpgsqlDbType.
        ' Callers receive different enum types depending on the input.
        If oProviderType Is Nothing OrElse IsDBNull(oProviderType) Then Return OleDb.OleDbType.VarChar

        ' Matching is exact and case-sensitive, with no lower-casing or removal of "(…)" as in
        ' ColumnTypeToOleDBType. Empty or unknown names return Nothing.
        Dim providerType As String = oProviderType.ToString()
        If String.IsNullOrEmpty(providerType) Then Return Nothing
        Select Case providerType
            Case "int8"
                Return NpgsqlDbType.Bigint
            Case "bool", "bit"
                Return NpgsqlDbType.Boolean
            Case "date"
                Return NpgsqlDbType.Date
            Case "float8", "numeric", "float4"
                Return NpgsqlDbType.Numeric
            Case "money"
                Return NpgsqlDbType.Money
            Case "int4", "int2"
                Return NpgsqlDbType.Integer
            Case "text", "varchar", "_text"
                Return NpgsqlDbType.Varchar
            Case "bpchar"
                Return NpgsqlDbType.Varchar
            Case "time"
                Return NpgsqlDbType.Time
            Case "timetz"
                Return NpgsqlDbType.TimeTZ
            Case "timestamp"
                Return NpgsqlDbType.Timestamp
            Case "timestamptz"
                Return NpgsqlDbType.TimestampTZ
            Case "interval"
                Return NpgsqlDbType.Interval
            Case Else
                Return Nothing
        End Select
    End Function

#End Region

    ''' <summary>
    ''' commandText is a composite format string in which {0} is replaced by databaseName, so
    ''' literal braces in the SQL must be doubled.
    ''' </summary>
    Public Overrides Function RunQuery(ByVal commandText As String, ByVal databaseName As String) As DataSet
        Dim newSet As New DataSet("TestData")
        Dim schemaTable As DataTable

        schemaTable = Nothing
        Try
            Using con As IDbConnection = GetConnection()
                con.Open()
                Using com As IDbCommand = con.CreateCommand()
                    com.CommandTimeout = GetCommandTimeout()
                    com.CommandText = String.Format(commandText, databaseName)
                    Dim da As DbDataAdapter
                    ' The reader only captures the column schema. It must be disposed before the
                    ' adapter runs the same command again on this connection.
                    Using reader As IDataReader = com.ExecuteReader
                        schemaTable = reader.GetSchemaTable()
                    End Using
                    da = DataObject.GetDataAdapter()
                    da.SelectCommand = CType(com, DbCommand)
                    ' The query runs a second time here, filling at most 1000 rows starting at
                    ' record 0 into the table "TestData".
                    da.Fill(newSet, 0, 1000, "TestData")
                End Using
            End Using
            ' The schema table is added only after both runs succeed. It is named "Schema" so it
            ' does not clash with "TestData".
            schemaTable.TableName = "Schema"
            newSet.Tables.Add(schemaTable)
        Catch ex As Exception
            Throw New Exception(String.Format("Running PostgreSQL query failed - {0}", ex.Message))
        End Try

        Return newSet
    End Function

End Class
