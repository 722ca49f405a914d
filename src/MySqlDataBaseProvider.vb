' Supplies the MySQL behavior of the shared provider base: backtick identifier quoting, foreign
' keys read from INFORMATION_SCHEMA, column metadata taken from an empty result set, and the table
' list from SHOW FULL TABLES. Each database method opens its own connection through GetConnection
' and applies GetCommandTimeout. It disposes both before returning. Column metadata flows from
' GetTableColumnListQuery into GetTableColumnList, which maps each provider type code through
' GetNativeProviderType, NativeTypeToOleDBType and NativeTypeToTypeString. Failures are rethrown
' as a plain Exception whose message includes FriendlyName.
Imports System.Collections.Generic
Imports System.Data

Public Class MySqlDataBaseProvider
	Inherits DbProviderBase

	#Region "Public methods"

	''' <summary>
	''' Both quote properties return a backtick. The query builders double any closing backtick
	''' inside a name, so a table named my`tab becomes `my``tab`.
	''' </summary>
	Public Overrides ReadOnly Property BRCT_CLS() As String
		Get
			Return "`"
		End Get
	End Property
	Public Overrides ReadOnly Property BRCT_OPN() As String
		Get
			Return "`"
		End Get
	End Property
	Public Overrides ReadOnly Property ConnectionType() As ConnectionType
		Get
			Return ConnectionType.CN_TYPE_MYSQL
		End Get
	End Property
	Public Overrides ReadOnly Property FriendlyName() As String
		Get
			Return "MySQL"
		End Get
	End Property

	''' <summary>
	''' Returns an empty list for ADO connections. Otherwise it returns one entry per
	''' foreign-key constraint found in INFORMATION_SCHEMA for the given schema.
	''' </summary>
	Public Overrides Function GetRelations(Of T As DataBaseRelation)(Optional databaseName As String = Nothing) As System.Collections.Generic.List(Of T)
		' GetOrCreate reuses an existing entry for a constraint name, so each row either starts a
		' relation or adds one more column pair to it.
		Dim lstRelations As List(Of T) = New List(Of T)()
		Dim pkSchema, pkTable, pkColumn, fkSchema, fkTable, fkColumn As String
		Dim cKey As String
		Dim strSQL As String
		Dim oRelation As T
		Dim oKeyColumns As DataBaseRelationKeyColumns

		' The {0} placeholder receives the escaped schema name. REFERENCED_TABLE_NAME IS NOT NULL
		' keeps only foreign-key rows, because primary and unique key columns also appear in
		' KEY_COLUMN_USAGE with no referenced table.
		strSQL = "SELECT " & _
				 " TABLE_SCHEMA AS table_schema, " & _
				 " TABLE_NAME AS table_name, " & _
				 " COLUMN_NAME AS column_name, " & _
				 " REFERENCED_TABLE_SCHEMA AS foreign_table_schema,  " & _
				 " REFERENCED_TABLE_NAME AS foreign_table_name,  " & _
				 " REFERENCED_COLUMN_NAME AS foreign_column_name,  " & _
				 " CONSTRAINT_NAME AS constraint_name  " & _
				 " FROM INFORMATION_SCHEMA.KEY_COLUMN_USAGE  " & _
				 " WHERE REFERENCED_TABLE_NAME IS NOT NULL AND TABLE_SCHEMA = '{0}'"

		Select Case ConnectionElement.GetAttribute("Type")
			Case "ADO"
				Return lstRelations
			Case Else
				Try
					Using cn As IDbConnection = GetConnection()
						cn.Open()
						Using cm As Data.IDbCommand = cn.CreateCommand()
							cm.CommandTimeout = GetCommandTimeout()
							' Backslashes are doubled before quotes are doubled, because MySQL
							' treats a backslash in a string literal as an escape. For example,
							' O'Brien becomes O''Brien. A null databaseName is compared as an
							' empty string.
							cm.CommandText = String.Format(strSQL, If(databaseName, "").Replace("\", "\\").Replace("'", "''"))
							Using drRel As Data.IDataReader = cm.ExecuteReader()
								Do While drRel.Read()
									' The key is the constraint name, so the columns of a
									' multi-column key are grouped under one key.
									cKey = CStr(drRel("constraint_name"))
									pkSchema = CStr(drRel("foreign_table_schema"))
									pkTable = CStr(drRel("foreign_table_name"))
									pkColumn = CStr(drRel("foreign_column_name"))
									fkSchema = CStr(drRel("table_schema"))
									fkTable = CStr(drRel("table_name"))
									fkColumn = CStr(drRel("column_name"))
									' The referenced (parent) schema and table go in the first
									' set, and the referencing table in the second.
									oRelation = DataBaseRelation.GetOrCreate(Of T)(lstRelations, cKey, "", pkSchema, pkTable, "", fkSchema, fkTable)
									' Nothing removes duplicates, so a repeated catalog row would
									' append a repeated pair.
									oKeyColumns = New DataBaseRelationKeyColumns()
									oKeyColumns.pkColumn = pkColumn
									oKeyColumns.fkColumn = fkColumn
									oRelation.keyColumns.Add(oKeyColumns)
								Loop
							End Using
						End Using
					End Using
				Catch ex As Exception
					' The original exception goes only to GetRelationsErrorMessage. The new
					' Exception carries no InnerException.
					Throw New Exception(GetRelationsErrorMessage(FriendlyName, ex))
				End Try
		End Select

		Return lstRelations
	End Function

	''' <summary>
	''' Returns the query used to retrieve the table/view schema from the database
	''' </summary>
	''' <param name="schemaName">Schema name</param>
	''' <param name="tableName">Table name</param>
	''' <param name="customSql">Custom SQL Source (if available)</param>
	''' <returns>Output SQL String</returns>
	Protected Overrides Function GetTableColumnListQuery(schemaName As String, tableName As String, customSql As String) As String
		' WHERE 1=2 returns no rows, so the query yields only column metadata. A custom source is
		' inserted verbatim as a derived table aliased `T1`, because MySQL requires an alias on a
		' subquery in FROM.
		If Not String.IsNullOrEmpty(customSql) Then
			Return String.Format("SELECT * FROM ({2}) {0}T1{1} WHERE 1=2", BRCT_OPN, BRCT_CLS, customSql)
		Else
			If String.IsNullOrEmpty(schemaName) Then
				Return String.Format("SELECT * FROM {0}{2}{1} WHERE 1=2", BRCT_OPN, BRCT_CLS, If(tableName, "").Replace(BRCT_CLS, BRCT_CLS & BRCT_CLS))
			Else
				' With a schema the name is qualified. For example, schema db and table t give
				' SELECT * FROM `db`.`t` WHERE 1=2.
				Return String.Format("SELECT * FROM {0}{2}{1}.{0}{3}{1} WHERE 1=2", BRCT_OPN, BRCT_CLS, schemaName.Replace(BRCT_CLS, BRCT_CLS & BRCT_CLS), If(tableName, "").Replace(BRCT_CLS, BRCT_CLS & BRCT_CLS))
			End If
		End If
	End Function

	''' <summary>
	''' Returns a DataBaseColumn object for each column of the table, view or custom SQL source.
	''' </summary>
	''' <param name="schemaName">Schema name</param>
	''' <param name="tableName">Table name</param>
	''' <param name="sqlSource">Custom SQL Source (if available)</param>
	''' <returns>Table column list</returns>
	''' <remarks>This method uses the connection specified by GetConnection</remarks>
	Public Overrides Function GetTableColumnList(schemaName As String, tableName As String, sqlSource As String) As List(Of DataBaseColumn)
		Dim TabColList As New List(Of DataBaseColumn)
		Dim oColumn As DataBaseColumn
		Dim columnSize As Long = 0
		Dim strSQL As String = GetTableColumnListQuery(schemaName, tableName, sqlSource)
		Dim myTable As DataTable
		Try
			'Ejecutamos la consulta
			Using cn As IDbConnection = GetConnection()
				cn.Open()
				Using cm As Data.IDbCommand = cn.CreateCommand()
					cm.CommandTimeout = GetCommandTimeout()
					cm.CommandText = strSQL
					Using dr As Data.IDataReader = cm.ExecuteReader()
						' Only the schema table is kept. GetSchemaTable returns a separate
						' DataTable, so its rows can be walked after the reader and connection are
						' disposed.
						myTable = dr.GetSchemaTable()

					End Using
				End Using
			End Using


			' Each schema row describes one result column. A ColumnSize of zero or less leaves
			' characterMaxLength at its default.
			For Each dr As DataRow In myTable.Rows
				oColumn = New DataBaseColumn()
				columnSize = CLng(dr("ColumnSize"))
				If columnSize > 0 Then
					oColumn.characterMaxLength = CULng(columnSize)
				End If
				oColumn.numbericScale = CInt(dr("NumericScale"))
				oColumn.numericPrecision = CInt(dr("NumericPrecision"))
				' One type code feeds both mappers, so dataType and nativeType stay consistent.
				' For example, a DateTime code gives DBTimeStamp and the string DateTime.
				Dim n As MySqlDbType = GetNativeProviderType(dr)
				oColumn.dataType = NativeTypeToOleDBType(n)
				oColumn.nativeType = NativeTypeToTypeString(n)
				oColumn.name = CStr(dr("ColumnName"))
				oColumn.ordinalPosition = CInt(dr("ColumnOrdinal"))
				' table and schema are copied from the arguments, so for a custom SQL source they
				' hold whatever the caller passed.
				oColumn.table = tableName
				oColumn.schema = schemaName
				TabColList.Add(oColumn)
			Next
		Catch ex As Exception
			Throw New Exception(GetTableColumnListErrorMessage(FriendlyName, ex))
		End Try

		Return TabColList
	End Function

	''' <summary>
	''' Integer, decimal, float and year codes all collapse to Numeric, while Double keeps its own
	''' type. Any unlisted code, such as Blob, falls to IUnknown.
	''' </summary>
	Protected Function NativeTypeToOleDBType(ByVal iColumnType As MySqlDbType) As System.Data.OleDb.OleDbType

		Select Case iColumnType

			Case MySqlDbType.Int16, MySqlDbType.Int24, MySqlDbType.UInt16, MySqlDbType.UInt24, MySqlDbType.Int32, MySqlDbType.UInt32, MySqlDbType.Int64, MySqlDbType.UInt64, MySqlDbType.Byte, MySqlDbType.UByte, MySqlDbType.Decimal, MySqlDbType.Float, MySqlDbType.NewDecimal, MySqlDbType.Year
				Return OleDb.OleDbType.Numeric
			Case MySqlDbType.Bit, MySqlDbType.Binary
				Return OleDb.OleDbType.Boolean
			Case MySqlDbType.Date, MySqlDbType.Newdate
				Return OleDb.OleDbType.Date
			Case MySqlDbType.DateTime, MySqlDbType.Timestamp
				Return OleDb.OleDbType.DBTimeStamp
			Case MySqlDbType.Time
				Return OleDb.OleDbType.DBTime
			Case MySqlDbType.Char, MySqlDbType.String, MySqlDbType.VarChar, MySqlDbType.MediumText, MySqlDbType.LongText, MySqlDbType.Text, MySqlDbType.Guid, MySqlDbType.VarString
				Return OleDb.OleDbType.VarChar
			Case MySqlDbType.Double
				Return OleDb.OleDbType.Double
			Case Else
				Return OleDb.OleDbType.IUnknown
		End Select

	End Function

	''' <summary>
	''' The base reads the ProviderType column of the schema row and casts it to MySqlDbType. A
	''' subclass may override how the code is found.
	''' </summary>
	Protected Overridable Function GetNativeProviderType(drCol As DataRow) As MySqlDbType
		Return CType(CInt(drCol("ProviderType")), MySqlDbType)
	End Function

	''' <summary>
	''' Groups the same codes as NativeTypeToOleDBType but returns a name. It splits DateTime and
	''' Timestamp, which share DBTimeStamp there, and names the Boolean group Bit. The MySqlDbType
	''' argument widens to Integer.
	''' </summary>
	Protected Function NativeTypeToTypeString(ByVal iColumnType As Integer) As String
		Select Case iColumnType
			Case MySqlDbType.Int16, MySqlDbType.Int24, MySqlDbType.UInt16, MySqlDbType.UInt24, MySqlDbType.Int32, MySqlDbType.UInt32, MySqlDbType.Int64, MySqlDbType.UInt64, MySqlDbType.Byte, MySqlDbType.UByte, MySqlDbType.Decimal, MySqlDbType.Float, MySqlDbType.NewDecimal, MySqlDbType.Year
				Return "Numeric"
			Case MySqlDbType.Bit, MySqlDbType.Binary
				Return "Bit"
			Case MySqlDbType.Date, MySqlDbType.Newdate
				Return "Date"
			Case MySqlDbType.DateTime
				Return "DateTime"
			Case MySqlDbType.Timestamp
				Return "TimeStamp"
			Case MySqlDbType.Time
				Return "Time"
			Case MySqlDbType.Char, MySqlDbType.Guid, MySqlDbType.String, MySqlDbType.VarChar, MySqlDbType.VarString, MySqlDbType.MediumText, MySqlDbType.LongText, MySqlDbType.Text
				Return "VarChar"
			Case MySqlDbType.Double
				Return "Double"
			Case Else
				Return "IUnknown"
		End Select
	End Function

	''' <summary>
	''' Matching is case-insensitive through ToLower. For example, INT gives Numeric and Year gives
	''' VarChar. A null or empty name gives IUnknown.
	''' </summary>
	Public Overrides Function ColumnTypeToOleDBType(ByVal columnType As String) As System.Data.OleDb.OleDbType

		If String.IsNullOrEmpty(columnType) Then
			Return OleDb.OleDbType.IUnknown
		End If

		Select Case columnType.ToLower()
			Case "bigint", "int", "tinyint", "smallint", "mediumint", "uint8", "uint16", "uint32", "uint64", "int5", "int8", "int16", "int32", "int64", "ubyte", "byte"
				Return OleDb.OleDbType.Numeric

			Case "bool", "bit", "binary"
				Return OleDb.OleDbType.Boolean

			Case "date"
				Return OleDb.OleDbType.Date

			Case "datetime", "datetime2", "datetimeoffset"
				Return OleDb.OleDbType.DBTimeStamp
			Case "timestamp", "interval"
				Return OleDb.OleDbType.DBTimeStamp
			Case "time", "timetz"
				Return OleDb.OleDbType.DBTime

			Case "text", "ntext", "tinytext", "mediumtext", "longtext"
				Return OleDb.OleDbType.VarChar
			Case "char", "varchar", "nvarchar", "nchar", "year", "string", "guid"
				Return OleDb.OleDbType.VarChar

			Case "money", "numeric"
				Return OleDb.OleDbType.Numeric

			Case "float", "float8", "float4"
				Return OleDb.OleDbType.Numeric
			Case "dec", "decimal", "newdecimal"
				Return OleDb.OleDbType.Numeric

			Case "double"
				Return OleDb.OleDbType.Double

			Case Else
				Return OleDb.OleDbType.IUnknown

		End Select

	End Function

	''' <summary>
	''' Returns the query used to retrieve the table list to get the schema of
	''' </summary>
	Protected Overridable Function GetSchemaTableQuery() As String
		' GetSchemaTable reads the table name from column 0 and the type from Table_type, so an
		' override of this query must return both.
		Return "SHOW FULL TABLES"
	End Function

	''' <summary>Returns list of tables accessible to the user</summary>
	''' <returns>The list of found tables or empty list if no tables were found</returns>
	Public Overrides Function GetSchemaTable() As System.Data.DataTable
		' Tries the full query first. On failure it reuses the same command with SHOW TABLES,
		' which has no type column, so every row from that path is labeled TABLE.
		Dim dtTables As DataTable = DbProviderBase.CreateEmptySchemaTable()
		Dim drNew As DataRow
		Try
			Using cn As IDbConnection = GetConnection()
				cn.Open()
				Using cmSch As IDbCommand = cn.CreateCommand()
					cmSch.CommandTimeout = GetCommandTimeout()
					cmSch.CommandText = GetSchemaTableQuery()
					Try
						Using reader As IDataReader = cmSch.ExecuteReader()
							While (reader.Read())
								drNew = dtTables.NewRow()
								' A double colon is replaced by an underscore, so a::b becomes
								' a_b. TABLE_SCHEMA is left unset.
								drNew("TABLE_NAME") = reader(0).ToString().Replace("::", "_")
								' Only the exact value VIEW marks a view. Any other type, such as
								' BASE TABLE, is stored as TABLE.
								drNew("TABLE_TYPE") = IIf(reader("Table_type").ToString().Equals("VIEW"), "VIEW", "TABLE")
								dtTables.Rows.Add(drNew)
							End While
						End Using
					Catch ex As Exception
						' An error whose message contains this marker skips the fallback and
						' reaches the outer catch.
						If ex.Message.Contains("CppCLISDK1010") Then
							Throw
						End If

						cmSch.CommandText = "SHOW TABLES"
						Using reader As IDataReader = cmSch.ExecuteReader()
							While (reader.Read())
								drNew = dtTables.NewRow()
								drNew("TABLE_NAME") = reader(0).ToString().Replace("::", "_")
								drNew("TABLE_TYPE") = "TABLE"
								dtTables.Rows.Add(drNew)
							End While
						End Using
					End Try
				End Using
			End Using
		Catch ex As Exception
			' The inner message is kept as text. A failing fallback ends here too, giving a
			' message such as: Getting list of MySQL Tables failed - followed by that message.
			Throw New Exception(String.Format("Getting list of {0} Tables failed - {1}", FriendlyName, ex.Message))
		End Try

		Return dtTables

	End Function

	#End Region

End Class
