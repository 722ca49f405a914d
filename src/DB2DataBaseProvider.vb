' Reads metadata from a DB2 database and translates DB2 type information into OleDb types and type
' names. It reads the tables and views, the columns of a table or custom query, and the
' foreign-key relations. Each public reader opens its own connection from GetConnection, applies
' GetCommandTimeout and reads its result columns by position. Any failure is rethrown as a new
' Exception with a provider-specific message. The SQL comes from overridable query functions, so a
' subclass can change them if it keeps the column order. Column types come from the result schema
' of a one-row query, whose ProviderType codes are translated through the DB2Type enum.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data

Public Class DB2DataBaseProvider
    Inherits DbProviderBase

    Public Overrides ReadOnly Property BRCT_CLS As String
        Get
            Return String.Empty
        End Get
    End Property

    Public Overrides ReadOnly Property BRCT_OPN As String
        Get
            Return String.Empty
        End Get
    End Property

    Public Overrides ReadOnly Property ConnectionType As ConnectionType
        Get
            Return MetadataProviders.ConnectionType.CN_TYPE_DB2
        End Get
    End Property

    ''' <summary>
    ''' This text is passed to GetRelationsErrorMessage and GetTableColumnListErrorMessage, so it
    ''' appears in the messages those two methods throw.
    ''' </summary>
    Public Overrides ReadOnly Property FriendlyName As String
        Get
            Return "DB2"
        End Get
    End Property

    ''' <summary>
    ''' GetRelations reads this result by position, so an override must return these nine columns
    ''' in this order. CURRENT SERVER fills both database columns because the catalog only describes
    ''' the connected database.
    ''' </summary>
    Protected Overridable Function GetRelationsQuery() As String
        ' Gives one row per key column of each foreign-key constraint (TYPE 'F'), joined by
        ' schema, table and constraint name, with the parent key's column in the same place. The
        ' excluded schemas are matched by exact name here, unlike the prefix patterns in
        ' GetSchemaTableQuery.
        Return "SELECT CURRENT SERVER AS pk_db, " &
            "SYSCAT.REFERENCES.REFTABSCHEMA AS pk_schema, " &
            "SYSCAT.REFERENCES.REFTABNAME AS pk_table, " &
            "PKCOL.COLNAME AS pk_column, " &
            "CURRENT SERVER AS fk_db, " &
            "SYSCAT.TABCONST.TABSCHEMA AS fk_schema, " &
            "SYSCAT.TABCONST.TABNAME AS fk_table, " &
            "SYSCAT.KEYCOLUSE.COLNAME AS fk_column, " &
            "SYSCAT.TABCONST.CONSTNAME AS fk_name " &
            "FROM " &
            "   SYSCAT.TABCONST, " &
            "   SYSCAT.REFERENCES, " &
            "   SYSCAT.KEYCOLUSE, " &
            "   SYSCAT.KEYCOLUSE PKCOL " &
            "WHERE " &
            "   SYSCAT.REFERENCES.TABSCHEMA NOT IN ('HEALTHMETRICS','DSJOBMGR','DSSHSV1','IBMPDQ','DSSCHED','PROCMGMT') " &
            "   AND SYSCAT.TABCONST.TYPE = 'F' " &
            "   AND SYSCAT.REFERENCES.CONSTNAME = SYSCAT.TABCONST.CONSTNAME " &
            "   AND SYSCAT.REFERENCES.TABSCHEMA = SYSCAT.TABCONST.TABSCHEMA " &
            "   AND SYSCAT.REFERENCES.TABNAME = SYSCAT.TABCONST.TABNAME " &
            "   AND SYSCAT.KEYCOLUSE.CONSTNAME = SYSCAT.TABCONST.CONSTNAME " &
            "   AND SYSCAT.KEYCOLUSE.TABSCHEMA = SYSCAT.TABCONST.TABSCHEMA " &
            "   AND SYSCAT.KEYCOLUSE.TABNAME = SYSCAT.TABCONST.TABNAME " &
            "   AND PKCOL.CONSTNAME = SYSCAT.REFERENCES.REFKEYNAME " &
            "   AND PKCOL.TABSCHEMA = SYSCAT.REFERENCES.REFTABSCHEMA " &
            "   AND PKCOL.TABNAME = SYSCAT.REFERENCES.REFTABNAME " &
            "   AND PKCOL.COLSEQ = SYSCAT.KEYCOLUSE.COLSEQ"
    End Function

    ''' <summary>
    ''' Runs GetRelationsQuery on a fresh connection and turns each result row into one
    ''' primary/foreign column pair. Rows are grouped by constraint name. For example, a constraint
    ''' ORD_CUST on ORDERS(CUST_ID, REGION) that references a two-column key of CUSTOMERS comes back
    ''' as two rows with the same fk_name. Those rows give one relation holding two key-column
    ''' pairs. The databaseName argument does not affect the query.
    ''' </summary>
    Public Overrides Function GetRelations(Of T As DataBaseRelation)(Optional databaseName As String = Nothing) As System.Collections.Generic.List(Of T)
        Dim ret As New List(Of T)

        Try
            Using cn As IDbConnection = GetConnection()
                cn.Open()
                Using cmd = cn.CreateCommand
                    cmd.CommandTimeout = GetCommandTimeout()
                    cmd.CommandText = GetRelationsQuery()
                    Using rdr = cmd.ExecuteReader()
                        Dim pk_Db, pk_Schema, pk_Table, pk_Col, fk_Db, fk_Schema, fk_Table, fk_Col As String
                        ' An empty catalog result leaves the loop at once, and the method returns
                        ' an empty list instead of failing.
                        While rdr.Read
                            ' The relation ID is the constraint name, so the columns of one
                            ' foreign key end up in one relation.
                            Dim relationId As String = rdr.Item(8).ToString
                            pk_Db = rdr.Item(0).ToString
                            ' The schema names and the foreign table name are trimmed before they
                            ' reach the relation, while the parent table and both column names are
                            ' kept exactly as read.
                            pk_Schema = rdr.Item(1).ToString.Trim
                            pk_Table = rdr.Item(2).ToString
                            pk_Col = rdr.Item(3).ToString
                            fk_Db = rdr.Item(4).ToString
                            fk_Schema = rdr.Item(5).ToString.Trim
                            fk_Table = rdr.Item(6).ToString.Trim
                            fk_Col = rdr.Item(7).ToString

                            ' Every value passed here comes from the current row, so rows with the
                            ' same constraint name must carry the same schema and table values to
                            ' describe one relation.
                            Dim relation As DataBaseRelation = DataBaseRelation.GetOrCreate(ret, relationId, pk_Schema, pk_Db, pk_Table, fk_Schema, fk_Db, fk_Table)
                            Dim keyColumn As New DataBaseRelationKeyColumns
                            keyColumn.pkColumn = pk_Col
                            keyColumn.fkColumn = fk_Col
                            ' Pairs are appended in the order rows arrive, and the query has no
                            ' ORDER BY. The join on COLSEQ still keeps each foreign column matched
                            ' to the parent column at the same key position.
                            relation.keyColumns.Add(keyColumn)

                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' A failure at any point, whether opening the connection, running the query or reading
            ' a row, discards the partly filled list. The caller then sees only this wrapped
            ' exception.
            Throw New Exception(GetRelationsErrorMessage(FriendlyName, ex))
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Builds a query whose only purpose is to expose the result schema. FETCH FIRST 1 ROWS ONLY
    ''' keeps the database from returning more than one row. A non-empty customSql takes precedence
    ''' over the schema and table names.
    ''' </summary>
    Protected Overrides Function GetTableColumnListQuery(schemaName As String, tableName As String, customSql As String) As String
        If Not String.IsNullOrEmpty(customSql) Then
            ' Custom SQL is wrapped as a derived table named mytable, so the text must be a
            ' complete SELECT that can appear inside parentheses.
            Return String.Format("SELECT * FROM ({0}) mytable FETCH FIRST 1 ROWS ONLY", customSql)
        ElseIf String.IsNullOrEmpty(schemaName) Then
            ' Without a schema the table name is used unqualified and is resolved against the
            ' connection's current schema. For example, ORDERS gives SELECT * FROM ORDERS FETCH
            ' FIRST 1 ROWS ONLY, and with schema SALES it gives FROM SALES.ORDERS.
            Return String.Format("SELECT * FROM {0} FETCH FIRST 1 ROWS ONLY", tableName)
        Else
            Return String.Format("SELECT * FROM {0}.{1} FETCH FIRST 1 ROWS ONLY", schemaName, tableName)
        End If
    End Function

    ''' <summary>
    ''' Describes each column of a table, or of the custom query in sqlSource, by reading the schema
    ''' table of a one-row reader rather than the catalog. Comments are always empty, and the native
    ''' type code is translated by both conversion functions.
    ''' </summary>
    Public Overrides Function GetTableColumnList(schemaName As String, tableName As String, sqlSource As String) As System.Collections.Generic.List(Of DataBaseColumn)

        ' Removes a schema prefix that the caller already put on the table name, so the query does
        ' not qualify it twice. For example, schema SALES with table SALES.ORDERS becomes ORDERS.
        ' The match is case-sensitive, so sales.ORDERS with schema SALES is left unchanged.
        If tableName.StartsWith(schemaName + ".") Then
            tableName = tableName.Substring(Len(schemaName) + 1)
        End If

        Dim ret As New List(Of DataBaseColumn)
        Dim dt As DataTable
        Dim sql = GetTableColumnListQuery(schemaName, tableName, sqlSource)

        Try
            Using cn As IDbConnection = GetConnection()
                cn.Open()
                Using cmd = cn.CreateCommand
                    cmd.CommandTimeout = GetCommandTimeout()
                    cmd.CommandText = sql
                    Using rdr = cmd.ExecuteReader()
                        ' The schema table is a standalone DataTable, so it stays usable after the
                        ' reader and connection are disposed at the end of these Using blocks.
                        dt = rdr.GetSchemaTable()
                    End Using
                End Using
            End Using

            ' Rows are processed in schema-table order, and ColumnOrdinal is copied as reported.
            ' The result list therefore follows the column order of the query.
            For Each row As DataRow In dt.Rows

                'A row from the schema table corresponds to a column in the table that was queried
                Dim col As New DataBaseColumn
                col.comment = String.Empty
                col.table = tableName
                col.schema = schemaName

                ' ProviderType is the provider's integer type code. It is compared directly with
                ' the DB2Type values, and a code that matches none of them gives IUnknown and an
                ' empty type name.
                Dim dbNativeType As Integer = CInt(row("ProviderType"))
                col.nativeType = ConvertNativeTypeToOleDbTypeString(dbNativeType)
                col.dataType = ConvertNativeTypeToOleDbType(dbNativeType)
                col.name = row("ColumnName").ToString

                ' Each size field is copied only when present. A DBNull leaves the column's
                ' property at its default instead of failing the conversion.
                If row.IsNull("NumericScale") = False Then
                    col.numbericScale = CInt(row("NumericScale"))
                End If
                If row.IsNull("NumericPrecision") = False Then
                    col.numericPrecision = CInt(row("NumericPrecision"))
                End If
                If row.IsNull("ColumnSize") = False Then
                    ' ColumnSize is converted with CULng, so a negative size would make the
                    ' conversion fail. That failure surfaces as the wrapped exception below.
                    col.characterMaxLength = CULng(row("ColumnSize"))
                End If
                If row.IsNull("ColumnOrdinal") = False Then
                    col.ordinalPosition = CInt(row("ColumnOrdinal"))
                End If

                ret.Add(col)
            Next
        Catch ex As Exception
            Throw New Exception(GetTableColumnListErrorMessage(FriendlyName, ex))
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Maps a type name written by a user or another source to an OleDb type. The name is compared
    ''' in lower case, so INT and int give the same result. A Nothing or empty name gives IUnknown.
    ''' </summary>
    Public Overrides Function ColumnTypeToOleDBType(columnType As String) As OleDb.OleDbType
        If String.IsNullOrEmpty(columnType) Then Return OleDbType.IUnknown

        Select Case columnType.ToLower
            ' Every integer width maps to Numeric here, not to OleDbType.Integer or BigInt. That
            ' differs from ConvertNativeTypeToOleDbType, which keeps integer widths apart.
            Case "bigint",
                "int",
                "tinyint",
                "smallint",
                "mediumint"
                Return OleDbType.Numeric
            Case "bool",
                "bit"
                Return OleDbType.Boolean
            Case "date"
                Return OleDbType.Date
            Case "datetime",
                "datetime2",
                "datetimeoffset"
                Return OleDbType.DBTimeStamp
            ' The names timestamp and interval both map to DBTimeStamp, the same result as the
            ' datetime group above.
            Case "timestamp",
                "interval"
                Return OleDbType.DBTimeStamp
            Case "time",
                "timetz"
                Return OleDbType.DBTime
            Case "text",
                "ntext",
                "tinytext",
                "mediumtext",
                "longtext"
                Return OleDbType.VarChar
            ' The name year is grouped with the character types, so it gives VarChar rather than a
            ' date type.
            Case "char",
                "varchar",
                "nvarchar",
                "nchar",
                "year"
                Return OleDbType.VarChar
            Case "money"
                Return OleDbType.Numeric
            Case "numeric"
                Return OleDbType.Numeric
            Case "float",
                "float8",
                "float4"
                Return OleDbType.Numeric
            Case "dec",
                "decimal"
                Return OleDbType.Numeric
            ' Any name not listed gives IUnknown. For example, double is not listed here even
            ' though ColumnTypeToDB2Type accepts it.
            Case Else
                Return OleDbType.IUnknown
        End Select

    End Function

    ''' <summary>
    ''' These numbers are compared directly with the ProviderType code read from the schema table.
    ''' Changing a value changes which columns each conversion case matches.
    ''' </summary>
    Public Enum DB2Type
        BigInt = 3
        BigSerial = 30
        Binary = 15
        BinaryXml = 31
        Blob = 22
        [Boolean] = 1015
        [Byte] = 40
        ByteArray = 128
        [Char] = 12
        Clob = 21
        [Date] = 9
        DbClob = 23
        DecimalFloat = 28
        [Double] = 5
        [Float] = 6
        Graphic = 18
        Int8 = 35
        Int64 = 20
        [Integer] = 2
        LongVarBinary = 17
        Money = 37
        NChar = 1006
        Numeric = 8
        Real = 4
        Real370 = 27
        RowId = 25
        Serial = 34
        Serial8 = 36
        SmallFloat = 1002
        SmallInt = 1
        Time = 10
        TimeSpan = 134
        TimeStampWithTimeZone = 32
        VarBinary = 16
        VarGraphic = 19
        Xml = 26
        DateTime = 38
        [Decimal] = 7
        LongVarChar = 14
        NVarchar = 1007
        Text = 39
        Timestamp = 11
        VarChar = 13
    End Enum

    ''' <summary>
    ''' Maps a type name to a DB2Type code returned as a plain Integer. Nothing, an empty name or an
    ''' unlisted name gives 0, which is not a member of DB2Type.
    ''' </summary>
    Public Function ColumnTypeToDB2Type(columnType As String) As Integer
        If String.IsNullOrEmpty(columnType) Then Return 0

        ' Unlike ColumnTypeToOleDBType, the name is not lower-cased here. So smallint gives 1, but
        ' SMALLINT falls to the Else branch and gives 0.
        Select Case columnType
            Case "binary"
                Return DB2Type.Binary
            Case "bigint"
                Return DB2Type.BigInt
            Case "double"
                Return DB2Type.Double
            Case "int8"
                Return DB2Type.Int8
            ' tinyint and smallint share the SmallInt code, and int and mediumint share Integer,
            ' so the original name cannot be recovered from the code.
            Case "tinyint",
                "smallint"
                Return DB2Type.SmallInt
            Case "int",
                "mediumint"
                Return DB2Type.Integer
            Case "bool",
                "bit"
                Return DB2Type.Boolean
            Case "date"
                Return DB2Type.Date
            Case "time"
                Return DB2Type.Time
            Case "datetime",
                "datetime2",
                "datetimeoffset"
                Return DB2Type.DateTime
            Case "timestamp"
                Return DB2Type.Timestamp
            Case "timestampwithtimezone"
                Return DB2Type.TimeStampWithTimeZone
            Case "text",
                "ntext",
                "tinytext",
                "mediumtext",
                "longtext"
                Return DB2Type.Text
            Case "char",
                "varchar",
                "nvarchar",
                "nchar"
                Return DB2Type.VarChar
            Case "longvarchar"
                Return DB2Type.LongVarChar
            Case "money"
                Return DB2Type.Money
            Case "numeric"
                Return DB2Type.Numeric
            Case "smallfloat"
                Return DB2Type.SmallFloat
            Case "float",
                "float8",
                "float4"
                Return DB2Type.Float
            Case "dec",
                "decimal"
                Return DB2Type.Decimal
            Case "decimalfloat"
                Return DB2Type.DecimalFloat
            Case "bigserial"
                Return DB2Type.BigSerial
            Case "serial"
                Return DB2Type.Serial
            Case "serial8"
                Return DB2Type.Serial8
            ' Several names produced by ConvertNativeTypeToOleDbTypeString, such as integer, clob
            ' and xml, are not listed above. Passing them back here gives 0.
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Maps a provider type code from the schema table to an OleDb type. Select Case runs the first
    ''' Case whose value equals dataType. Codes with no matching Case give IUnknown.
    ''' </summary>
    Protected Overridable Function ConvertNativeTypeToOleDbType(dataType As Integer) As OleDbType
        Select Case dataType
            ' Several DB2 codes share one OleDb type. BigInt, BigSerial, Int8, Int64 and Serial8
            ' all give BigInt, so a caller cannot tell these apart from the result.
            Case DB2Type.BigInt
                Return OleDbType.BigInt
            Case DB2Type.BigSerial
                Return OleDbType.BigInt
            Case DB2Type.Binary
                Return OleDbType.Binary
            Case DB2Type.Blob, DB2Type.ByteArray
                Return OleDbType.LongVarBinary
            Case DB2Type.Boolean
                Return OleDbType.Boolean
            Case DB2Type.Byte
                Return OleDbType.Binary
            Case DB2Type.Char
                Return OleDbType.Char
            Case DB2Type.Clob
                Return OleDbType.LongVarChar
            Case DB2Type.Date
                Return OleDbType.DBDate
            Case DB2Type.DateTime
                Return OleDbType.DBTimeStamp
            Case DB2Type.DbClob
                Return OleDbType.LongVarWChar
            Case DB2Type.Decimal
                Return OleDbType.Decimal
            Case DB2Type.DecimalFloat
                Return OleDbType.Decimal
            Case DB2Type.Double
                Return OleDbType.Double
            Case DB2Type.Float
                Return OleDbType.Single
            ' Graphic, VarGraphic and RowId give IUnknown, the same value as an unrecognized code.
            Case DB2Type.Graphic
                Return OleDbType.IUnknown
            Case DB2Type.Integer
                Return OleDbType.Integer
            Case DB2Type.Int8
                Return OleDbType.BigInt
            Case DB2Type.Int64
                Return OleDbType.BigInt
            Case DB2Type.LongVarBinary
                Return OleDbType.LongVarBinary
            Case DB2Type.LongVarChar
                Return OleDbType.LongVarChar
            Case DB2Type.Money
                Return OleDbType.Currency
            Case DB2Type.NChar
                Return OleDbType.WChar
            Case DB2Type.Numeric
                Return OleDbType.Numeric
            Case DB2Type.NVarchar
                Return OleDbType.VarWChar
            Case DB2Type.Real
                Return OleDbType.Single
            Case DB2Type.Real370
                Return OleDbType.Single
            Case DB2Type.RowId
                Return OleDbType.IUnknown
            Case DB2Type.Serial
                Return OleDbType.Integer
            Case DB2Type.Serial8
                Return OleDbType.BigInt
            Case DB2Type.SmallFloat
                Return OleDbType.Double
            Case DB2Type.SmallInt
                Return OleDbType.SmallInt
            Case DB2Type.Int64
                Return OleDbType.Integer
            Case DB2Type.Text
                Return OleDbType.VarChar
            Case DB2Type.Time
                Return OleDbType.DBTime
            Case DB2Type.TimeSpan
                Return OleDbType.DBTime
            Case DB2Type.Timestamp
                Return OleDbType.DBTimeStamp
            Case DB2Type.TimeStampWithTimeZone
                Return OleDbType.DBTimeStamp
            Case DB2Type.VarBinary
                Return OleDbType.VarBinary
            Case DB2Type.VarChar
                Return OleDbType.VarChar
            Case DB2Type.VarGraphic
                Return OleDbType.IUnknown
            Case DB2Type.Xml
                Return OleDbType.VarChar
            Case Else
                Return OleDbType.IUnknown
        End Select
    End Function

    ''' <summary>
    ''' Gives the lower-case type name stored in each column's nativeType. Like the OleDb mapping,
    ''' it takes the provider's integer code and falls back when no Case matches.
    ''' </summary>
    Protected Overridable Function ConvertNativeTypeToOleDbTypeString(dataType As Integer) As String
        Select Case dataType
            ' Names are shared across codes. BigSerial, Serial and Serial8 all give serial, Clob
            ' and DbClob give clob, and Graphic and VarGraphic give image.
            Case DB2Type.BigInt
                Return "bigint"
            Case DB2Type.BigSerial
                Return "serial"
            Case DB2Type.Binary
                Return "binary"
            Case DB2Type.Blob
                Return "blob"
            Case DB2Type.Boolean
                Return "bool"
            Case DB2Type.Byte
                Return "byte"
            Case DB2Type.ByteArray
                Return "bytearray"
            Case DB2Type.Char
                Return "char"
            Case DB2Type.Clob
                Return "clob"
            Case DB2Type.Date
                Return "date"
            Case DB2Type.DateTime
                Return "datetime"
            Case DB2Type.DbClob
                Return "clob"
            Case DB2Type.Decimal
                Return "decimal"
            Case DB2Type.DecimalFloat
                Return "decimal"
            Case DB2Type.Double
                Return "double"
            Case DB2Type.Float
                Return "float"
            Case DB2Type.Graphic
                Return "image"
            ' Int64, Int8, Integer and SmallInt all give the name integer, so integer width is
            ' lost in this string. The width remains visible only in dataType.
            Case DB2Type.Int64
                Return "integer"
            Case DB2Type.Int8
                Return "integer"
            Case DB2Type.Integer
                Return "integer"
            Case DB2Type.LongVarBinary
                Return "binary"
            Case DB2Type.LongVarChar
                Return "varchar"
            Case DB2Type.Money
                Return "money"
            Case DB2Type.NChar
                Return "char"
            Case DB2Type.Numeric
                Return "numeric"
            Case DB2Type.NVarchar
                Return "nvarchar"
            Case DB2Type.Real
                Return "real"
            Case DB2Type.Real370
                Return "real"
            Case DB2Type.RowId
                Return "string"
            Case DB2Type.Serial
                Return "serial"
            Case DB2Type.Serial8
                Return "serial"
            Case DB2Type.SmallFloat
                Return "float"
            Case DB2Type.SmallInt
                Return "integer"
            Case DB2Type.Text
                Return "text"
            Case DB2Type.Time
                Return "time"
            Case DB2Type.TimeSpan
                Return "time"
            Case DB2Type.Timestamp
                Return "timestamp"
            Case DB2Type.TimeStampWithTimeZone
                Return "timestampwithtimezone"
            Case DB2Type.VarBinary
                Return "binary"
            Case DB2Type.VarChar
                Return "varchar"
            Case DB2Type.VarGraphic
                Return "image"
            Case DB2Type.Xml
                Return "xml"
            ' An unmatched code gives an empty string rather than a name, so callers see an empty
            ' nativeType for such columns.
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Returns schema, name and type in that order, because GetSchemaTable reads the columns by
    ''' position. Only tables (T) and views (V) are listed. Each LIKE pattern drops every schema
    ''' starting with that prefix, so SYS% removes any schema whose name begins with SYS.
    ''' </summary>
    Protected Overridable Function GetSchemaTableQuery() As String
        Return "SELECT " &
                    "TABSCHEMA AS TABLE_SCHEMA, " &
                    "TABNAME AS TABLE_NAME, " &
                    "TYPE AS TABLE_TYPE " &
                    "FROM SYSCAT.TABLES " &
                    "WHERE " &
                    "TYPE IN ('T','V') " &
                    "AND tabschema NOT LIKE 'SYS%' " &
                    "AND tabschema NOT LIKE 'DB2%' " &
                    "AND tabschema NOT LIKE 'HEALTHMETRICS%' " &
                    "AND TABSCHEMA NOT LIKE 'DSJOB%' " &
                    "AND TABSCHEMA NOT LIKE 'DSS%' " &
                    "AND TABSCHEMA NOT LIKE 'IBMPDQ%' " &
                    "AND TABSCHEMA NOT LIKE 'PROCMGMT%'"
    End Function

    ''' <summary>
    ''' Fills the base schema table with every table and view the catalog query returns. Each row is
    ''' tagged with the name of the connected server as its catalog.
    ''' </summary>
    Public Overrides Function GetSchemaTable() As DataTable
        Dim ret As DataTable
        Dim dr As DataRow
        Dim tableType As String
        ' The catalog stays an empty string if the server-name query returns no row.
        Dim dbCatalog As String = ""

        ret = CreateEmptySchemaTable()

        Try
            Using conn As IDbConnection = GetConnection()
                conn.Open()
                Using cmd As IDbCommand = conn.CreateCommand
                    cmd.CommandTimeout = GetCommandTimeout()
                    ' Both queries share one command object. The first reader is disposed at the
                    ' end of its Using block before the command runs again.
                    cmd.CommandText = "SELECT current server from sysibm.sysdummy1"
                    Using reader As IDataReader = cmd.ExecuteReader
                        If reader.Read Then
                            dbCatalog = reader.GetValue(0).ToString
                        End If
                    End Using
                    ' Only the text of the command changes here, so the timeout set above also
                    ' applies to the catalog query.
                    cmd.CommandText = GetSchemaTableQuery()
                    Using reader As IDataReader = cmd.ExecuteReader
                        While reader.Read
                            dr = ret.NewRow
                            dr("TABLE_CATALOG") = dbCatalog
                            ' The schema name is trimmed but the table name is not, matching how
                            ' GetRelations trims the foreign schema.
                            dr("TABLE_SCHEMA") = reader.GetValue(0).ToString.Trim
                            dr("TABLE_NAME") = reader.GetValue(1).ToString
                            tableType = reader.GetValue(2).ToString
                            ' Catalog codes are normalized to VIEW or TABLE. A value that matches
                            ' neither case is stored unchanged, although the default query only
                            ' returns T and V.
                            Select Case tableType
                                Case "ALIAS", "A", "V"
                                    tableType = "VIEW"
                                Case "T", "BASE TABLE"
                                    tableType = "TABLE"
                            End Select
                            dr("TABLE_TYPE") = tableType
                            ret.Rows.Add(dr)
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Any failure in either query, or in opening the connection, is rethrown with this
            ' fixed prefix and the original message text.
            Throw New Exception(String.Format("Getting list of DB2 Tables failed - {0}", ex.Message))
        End Try

        ' When no tables match, the result is the empty schema table from CreateEmptySchemaTable
        ' rather than Nothing.
        Return ret
    End Function

End Class
