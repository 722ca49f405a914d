' Reads SQL Server catalog metadata: foreign-key relations, the columns of a table or of a custom
' query, and the list of tables and views. Each public method opens its own connection from
' GetConnection and applies GetCommandTimeout to its command. Each method catches any failure and
' throws a new Exception whose message names the step that failed. GetTableColumnList builds its
' query with GetTableColumnListQuery and reads column types from the reader's schema table. It
' maps each SqlDbType to an OleDbType through ConvertSQLDbTypeToOleDbType. Identifiers in
' generated SQL are quoted with the brackets from BRCT_OPN and BRCT_CLS.
Imports System.Data
Imports System.Data.Common
Imports System.Globalization
Imports System.Collections.Generic
Imports System.Data.OleDb

Public Class SqlServerDataBaseProvider
Inherits DbProviderBase
    ''' <summary>
    ''' GetTableColumnListQuery puts this pair around the schema, the table and the custom-query
    ''' alias, giving SQL such as [dbo].[Orders].
    ''' </summary>
    Public Overrides ReadOnly Property BRCT_CLS() As String
        Get
            Return "]"
        End Get
    End Property
    Public Overrides ReadOnly Property BRCT_OPN() As String
        Get
            Return "["
        End Get
    End Property
    Public Overrides ReadOnly Property ConnectionType() As ConnectionType
        Get
            Return ConnectionType.CN_TYPE_SQLSERVER
        End Get
    End Property
    ''' <summary>
    ''' The error-message builders receive this text, so failures name SQL Server.
    ''' </summary>
    Public Overrides ReadOnly Property FriendlyName() As String
        Get
            Return "SQL Server"
        End Get
    End Property

    'Get Relations Between tables
    Public Overloads Overrides Function GetRelations(Of T As DataBaseRelation)(Optional ByVal databaseName As String = Nothing) As List(Of T)
        ' One row per foreign-key column pair. tp is the table that holds the foreign key
        ' (parent_object_id), and tr is the table it points to, the primary-key side. Rows are
        ' sorted by the foreign-key table's name and then by column id.
        Dim sql As String = "SELECT distinct " & _
        " fk.name 'FK Name', " & _
        "tp.name 'fk_table_name', " & _
        "SCHEMA_NAME(tp.schema_id) 'fk_table_schema', " & _
        "cp.name 'fk_column_name', " & _
        "cp.column_id, " & _
        "tr.name 'pk_table_name', " & _
        "SCHEMA_NAME(tr.schema_id) 'pk_table_schema', " & _
        "cr.name 'pk_column_name' , " & _
        "cr.column_id, " & _
        "fk.name as constraint_name " & _
        "FROM sys.foreign_keys fk " & _
        "INNER Join sys.tables tp ON fk.parent_object_id = tp.object_id " & _
        "INNER Join sys.tables tr ON fk.referenced_object_id = tr.object_id " & _
        "INNER Join sys.foreign_key_columns fkc ON fkc.constraint_object_id = fk.object_id " & _
        "INNER Join sys.columns cp ON fkc.parent_column_id = cp.column_id AND fkc.parent_object_id = cp.object_id " & _
        "INNER Join sys.columns cr ON fkc.referenced_column_id = cr.column_id AND fkc.referenced_object_id = cr.object_id " & _
        "ORDER BY tp.name, cp.column_id"

        ' If the database has no foreign keys, this list is returned empty. Otherwise GetOrCreate
        ' receives this list and the row's constraint name on every row.
        Dim relations As New List(Of T)
        Try
            ' The Using blocks close the reader, the command and the connection even when a read
            ' or a cast throws partway through.
            Using dbc As IDbConnection = GetConnection()
                dbc.Open()
                Using cmd As IDbCommand = dbc.CreateCommand()
                    cmd.CommandTimeout = GetCommandTimeout()
                    cmd.CommandText = sql
                    Using reader As IDataReader = cmd.ExecuteReader()
                        While (reader.Read())
                            ' The id is the constraint name, so the key-column pairs of one
                            ' foreign key end up in one relation.
                            Dim id As String = CStr(reader("constraint_name"))
                            Dim pkTableSchema As String = CStr(reader("pk_table_schema"))
                            Dim pkTableName As String = CStr(reader("pk_table_name"))
                            Dim pkColumnName As String = CStr(reader("pk_column_name"))
                            Dim fkTableSchema As String = CStr(reader("fk_table_schema"))
                            Dim fkTableName As String = CStr(reader("fk_table_name"))
                            Dim fkColumnName As String = CStr(reader("fk_column_name"))

                            ' String.Empty fills the argument between the schema and the table
                            ' name on both the primary-key side and the foreign-key side.
                            Dim relation As T = DataBaseRelation.GetOrCreate(Of T)(relations, id, _
                                                            pkTableSchema, String.Empty, pkTableName, _
                                                            fkTableSchema, String.Empty, fkTableName)

                            ' Each row contributes one primary/foreign column pair, so a foreign
                            ' key over two columns adds two pairs.
                            Dim col As DataBaseRelationKeyColumns = New DataBaseRelationKeyColumns()
                            col.pkColumn = pkColumnName
                            col.fkColumn = fkColumnName

                            relation.keyColumns.Add(col)
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Any failure, including a failed connection or a failed CStr, ends here. The original
            ' exception goes only to GetRelationsErrorMessage and is not attached as an inner
            ' exception.
            Throw New Exception(GetRelationsErrorMessage(FriendlyName, ex))
        End Try
        Return relations
    End Function


    'Get the list of columns
    Protected Overrides Function GetTableColumnListQuery(schemaName As String, tableName As String, customSql As String) As String
        ' WHERE 1=2 returns no rows, but the reader still describes every result column, which is
        ' all GetTableColumnList needs. A non-empty customSql wins over the table name and becomes
        ' a derived table aliased [T1].
        If Not String.IsNullOrEmpty(customSql) Then
            Return String.Format("SELECT * FROM ({2}) {0}T1{1} WHERE 1=2", BRCT_OPN, BRCT_CLS, customSql)
        ElseIf schemaName = String.Empty Then
            Return String.Format("SELECT * FROM {0}{2}{1} WHERE 1=2", BRCT_OPN, BRCT_CLS, tableName)
        Else
            ' This strips a schema prefix that is repeated in the table name. For example, schema
            ' "dbo" and table "dbo.Orders" become "Orders" after skipping Len("dbo") + 1 = 4
            ' characters, giving [dbo].[Orders] rather than [dbo].[dbo.Orders].
            If (tableName.StartsWith(schemaName & ".")) Then tableName = tableName.Substring(Len(schemaName) + 1)
            Return String.Format("SELECT * FROM {0}{2}{1}.{0}{3}{1} WHERE 1=2", BRCT_OPN, BRCT_CLS, schemaName, tableName)
        End If
    End Function
    Public Overrides Function GetTableColumnList(ByVal schemaName As String, ByVal tableName As String, ByVal sqlSource As String) As List(Of DataBaseColumn)

        ' sqlSource is passed as the custom query, so a non-empty value makes schemaName and
        ' tableName affect only the labels copied onto each column.
        Dim sql As String = GetTableColumnListQuery(schemaName, tableName, sqlSource)

        Dim schemaTable As DataTable
        Dim list As List(Of DataBaseColumn)
        Try
            Using dbc As IDbConnection = GetConnection()
                dbc.Open()
                Using cmd As IDbCommand = dbc.CreateCommand()
                    cmd.CommandTimeout = GetCommandTimeout()
                    cmd.CommandText = sql
                    Using reader As IDataReader = cmd.ExecuteReader()
                        ' The schema table is read before the reader is disposed. It has one row
                        ' per result column, and the loop below walks those rows.
                        schemaTable = reader.GetSchemaTable()
                    End Using
                End Using
            End Using
            list = New List(Of DataBaseColumn)(schemaTable.Rows.Count)

            Dim dataRow As DataRow
            Dim currentColumn As DataBaseColumn
            For Each dataRow In schemaTable.Rows()
                currentColumn = New DataBaseColumn()
                currentColumn.characterMaxLength = CULng(dataRow("ColumnSize"))
                currentColumn.numbericScale = CInt(dataRow("NumericScale"))
                currentColumn.numericPrecision = CInt(dataRow("NumericPrecision"))

                'Add this variable since we cannot directly cast an int32 to the enumeration SqlDbType
                Dim n As Int32 = CInt(dataRow("ProviderType"))
                ' ProviderType is read as a SqlDbType number and mapped to the OleDbType that
                ' callers use.
                currentColumn.dataType = ConvertSQLDbTypeToOleDbType(CType(n, SqlDbType))

                ' nativeType is the enum member's name in lower case, so SqlDbType.NVarChar
                ' becomes "nvarchar". Only the text before the first "{" is kept.
                currentColumn.nativeType = CType(n, SqlDbType).ToString().Split("{"c)(0).Trim().ToLower(CultureInfo.InvariantCulture)
                currentColumn.name = CStr(dataRow("ColumnName"))
                currentColumn.ordinalPosition = CInt(dataRow("ColumnOrdinal"))

                ' These are the arguments as received, not as trimmed by GetTableColumnListQuery,
                ' so "dbo.Orders" keeps its prefix here.
                currentColumn.table = tableName
                currentColumn.schema = schemaName
                list.Add(currentColumn)
            Next dataRow
        Catch ex As Exception
            Throw New Exception(GetTableColumnListErrorMessage(FriendlyName, ex))
        End Try
        Return list
    End Function
    ''' <summary>
    ''' Types with no direct OLE DB match (DateTimeOffset, Image, Structured, Udt, Xml) return
    ''' IUnknown. DateTime, DateTime2 and Timestamp all return DBTimeStamp. Money and SmallMoney
    ''' both return Currency. Any value that no case matches returns Empty.
    ''' </summary>
    Public Shared Function ConvertSQLDbTypeToOleDbType(ByVal dataType As System.Data.SqlDbType) As OleDbType
        Select Case dataType
            Case SqlDbType.BigInt
                Return OleDbType.BigInt

            Case SqlDbType.Binary
                Return OleDbType.Binary

            Case SqlDbType.Bit
                Return OleDbType.Boolean

            Case SqlDbType.Char
                Return OleDbType.Char

            Case SqlDbType.Date
                Return OleDbType.Date

            Case SqlDbType.DateTime
                Return OleDbType.DBTimeStamp

            Case SqlDbType.DateTime2
                Return OleDbType.DBTimeStamp

            Case SqlDbType.DateTimeOffset
                Return OleDbType.IUnknown

            Case SqlDbType.Decimal
                Return OleDbType.Decimal

            Case SqlDbType.Float
                Return OleDbType.Double

            Case SqlDbType.Image
                Return OleDbType.IUnknown

            Case SqlDbType.Int
                Return OleDbType.Integer

            Case SqlDbType.Money
                Return OleDbType.Currency

            Case SqlDbType.NChar
                Return OleDbType.WChar

            Case SqlDbType.NText
                Return OleDbType.LongVarWChar

            Case SqlDbType.NVarChar
                Return OleDbType.VarWChar

            Case SqlDbType.Real
                Return OleDbType.Single

            Case SqlDbType.SmallDateTime
                Return OleDbType.Date

            Case SqlDbType.SmallInt
                Return OleDbType.SmallInt

            Case SqlDbType.SmallMoney
                Return OleDbType.Currency

            Case SqlDbType.Structured
                Return OleDbType.IUnknown

            Case SqlDbType.Text
                Return OleDbType.LongVarChar

            Case SqlDbType.Time
                Return OleDbType.DBTime

            Case SqlDbType.Timestamp
                Return OleDbType.DBTimeStamp

            Case SqlDbType.TinyInt
                Return OleDbType.TinyInt

            Case SqlDbType.Udt
                Return OleDbType.IUnknown

            Case SqlDbType.UniqueIdentifier
                Return OleDbType.Guid

            Case SqlDbType.VarBinary
                Return OleDbType.VarBinary

            Case SqlDbType.VarChar
                Return OleDbType.VarChar

            Case SqlDbType.Variant
                Return OleDbType.Variant

            Case SqlDbType.Xml
                Return OleDbType.IUnknown
        End Select
        Return OleDbType.Empty
    End Function

    'Convert column type (which is a string obtained from getSchema) to OLE DB type
    Public Overrides Function ColumnTypeToOleDBType(ByVal columnType As String) As System.Data.OleDb.OleDbType
        ' A null or empty type name returns IUnknown, and so does any name that no case lists,
        ' such as "nvarchar".
        If (String.IsNullOrEmpty(columnType)) Then Return OleDbType.IUnknown
        ' Any length or precision suffix is dropped, so "varchar(50)" is matched as "varchar" and
        ' "numeric(10,2)" as "numeric".
        If (columnType.Contains("(")) Then columnType = columnType.Split("("c)(0)
        Select Case columnType
            Case "int8"
                Return OleDbType.BigInt
            Case "bool", "bit"
                Return OleDbType.Boolean
            Case "date"
                Return OleDbType.DBDate
            Case "float8", "money", "numeric", "float4", "float"
                Return OleDbType.Numeric
            Case "int4", "int2", "int", "integer"
                Return OleDbType.Integer
            Case "text", "varchar", "char"
                Return OleDbType.VarChar
            Case "bpchar"
                Return OleDbType.VarChar
            Case "time", "timetz"
                Return OleDbType.DBTime
            Case "timestamp", "timestamptz"
                Return OleDbType.DBTimeStamp
            Case "interval"
                Return OleDbType.DBTimeStamp
            Case Else
                Return OleDbType.IUnknown
        End Select
    End Function

    'Get list of tables
    Public Overrides Function GetSchemaTable() As DataTable
        ' The rows are added to the table returned by CreateEmptySchemaTable, which must already
        ' hold the four TABLE_* columns set below.
        Dim returnTable As DataTable = CreateEmptySchemaTable()
        Dim cmdString As String = "SELECT TABLE_CATALOG, TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE FROM INFORMATION_SCHEMA.TABLES"
        Try
            Using dbc As IDbConnection = GetConnection()
                dbc.Open()
                Using getTables As IDbCommand = dbc.CreateCommand()
                    getTables.CommandTimeout = GetCommandTimeout()
                    getTables.CommandText = cmdString
                    Using reader As IDataReader = getTables.ExecuteReader()
                        While reader.Read()
                            Dim row As DataRow = returnTable.NewRow()
                            ' ToString turns a DBNull value into an empty string, so null catalog
                            ' values arrive as "".
                            row("TABLE_CATALOG") = reader.GetValue(0).ToString()
                            row("TABLE_SCHEMA") = reader.GetValue(1).ToString()
                            row("TABLE_NAME") = reader.GetValue(2).ToString()
                            Dim tType As String = reader.GetValue(3).ToString()
                            ' INFORMATION_SCHEMA reports "BASE TABLE" for tables, so they are
                            ' stored as "TABLE", while "VIEW" passes through unchanged.
                            tType = tType.Replace("BASE ", "")
                            row("TABLE_TYPE") = tType
                            returnTable.Rows.Add(row)
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Unlike the other methods, this one builds its message directly, and only ex.Message
            ' is kept.
            Throw New Exception(String.Format("Getting list of SqlServer Tables failed - {0}", ex.Message))
        End Try
        Return returnTable
    End Function
End Class
