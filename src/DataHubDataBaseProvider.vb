' Adapts the PostgreSQL provider to a connection type of its own and keeps the base behaviour
' except for schema reads. Column lists come from queries that return no rows. Table listing
' returns views only, and no relations are ever reported.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common

Public Class DataHubDataBaseProvider
	Inherits PostgreSqlDataBaseProvider

	Public Overrides ReadOnly Property ConnectionType As ConnectionType
		Get
			Return MetadataProviders.ConnectionType.CN_TYPE_DATAHUB
		End Get
	End Property

	Public Overrides ReadOnly Property FriendlyName As String
		Get
			Return "Garlanix DataHub"
		End Get
	End Property

	Protected Overrides ReadOnly Property SchemaCommandBehavior() As CommandBehavior
		Get
			Return CommandBehavior.[Default]
		End Get
	End Property

	''' <summary>
	''' WHERE 1=0 returns no rows, so only the column metadata is read. Custom SQL takes priority
	''' over the names and is wrapped as subquery T1. With a schema, both parts are wrapped in
	''' BRCT_OPN/BRCT_CLS and joined by a dot.
	''' </summary>
	Protected Overrides Function GetTableColumnListQuery(schemaName As String, tableName As String, customSql As String) As String
		If Not String.IsNullOrEmpty(customSql) Then
			Return String.Format("SELECT * FROM ({2}) {0}T1{1} WHERE 1=0 LIMIT 1", BRCT_OPN, BRCT_CLS, customSql)
		End If
		If String.IsNullOrEmpty(schemaName) Then
			Return String.Format("SELECT * FROM {0}{2}{1} WHERE 1=0 LIMIT 1", BRCT_OPN, BRCT_CLS, tableName)
		End If
		Return String.Format("SELECT * FROM {0}{2}{1}.{0}{3}{1} WHERE 1=0 LIMIT 1", BRCT_OPN, BRCT_CLS, schemaName, tableName)
	End Function

	Public Overrides Function GetSchemaTableQuery() As String
		' Reads only information_schema.views, so every row has is_view 1. System schemas and
		' names matching 'lgv_v%' (case-insensitive ilike) are skipped, and rows are sorted by
		' schema, then name.
		Return "SELECT DISTINCT " & " table_schema, " & " table_name, " & " 1 as is_view" & " FROM " & " information_schema.views" & " WHERE " & " table_schema NOT IN ('pg_catalog','information_schema') " & " AND table_name not ilike 'lgv_v%'" & " ORDER BY " & " table_schema, " & " table_name"
	End Function

	Public Overrides Function GetRelations(Of T As MetadataProviders.DataBaseRelation)(Optional databaseName As String = Nothing) As List(Of T)
		' Returns an empty list whatever databaseName is.
		Return New List(Of T)(0)
	End Function
End Class
