' Supplies the OpenEdge behavior of the shared provider base: double-quote identifier quoting, a
' default schema of PUB, foreign keys read from the SYSPROGRESS catalog, and the table list from
' SYSTABLES. GetRelations copies each catalog row into a seven-slot array and passes it to
' AddRelation. AddRelation merges rows into relations by constraint name. Each method opens and
' disposes its own connection.
Imports System.Collections.Generic
Imports System.Data

Public Class OpenEdgeDataBaseProvider
	Inherits DbProviderBase

#Region "Public methods"

	Public Overrides ReadOnly Property BRCT_CLS() As String
		Get
			Return """"
		End Get
	End Property
	Public Overrides ReadOnly Property BRCT_OPN() As String
		Get
			Return """"
		End Get
	End Property
	Public Overrides ReadOnly Property ConnectionType() As ConnectionType
		Get
			Return ConnectionType.CN_TYPE_OPENEDGE
		End Get
	End Property
	Public Overrides ReadOnly Property FriendlyName() As String
		Get
			Return "OpenEdge"
		End Get
	End Property
	''' <summary>
	''' Returns the inherited value unchanged.
	''' </summary>
	Protected Overrides ReadOnly Property SchemaCommandBehavior() As System.Data.CommandBehavior
		Get
			Return MyBase.SchemaCommandBehavior
		End Get
	End Property
	Public Overrides Function GetDefaultSchema() As String
		Return "PUB"
	End Function
	''' <summary>
	''' Joins each referential constraint to its own key columns (B) and to the key columns of the
	''' constraint it references (C). It pairs them by COLPOSITION, so the first child column
	''' matches the first parent column. The ORDER BY keeps each constraint's rows together in
	''' column order, so pairs are appended by position.
	''' </summary>
	Private Function GetRelationQuery() As String
		Return "SELECT " & _
			"""A"".""CNSTRNAME"" AS ""ConstraintName"", " & _
			"""A"".""REFOWNER"" AS ""ParentSchema"", " & _
			"""A"".""REFTBLNAME"" AS ""ParentTable"", " & _
			"""C"".""COLNAME"" AS ""ParentColumn"", " & _
			"""A"".""OWNER"" AS ""ChildSchema"", " & _
			"""A"".""TBLNAME"" AS ""ChildTable"", " & _
			"""B"".""COLNAME"" AS ""ChildColumn"" " & _
			"FROM ""SYSPROGRESS"".""SYS_REF_CONSTRS"" ""A"", ""SYSPROGRESS"".""SYS_KEYCOL_USAGE"" ""B"", ""SYSPROGRESS"".""SYS_KEYCOL_USAGE"" ""C"" " & _
			"WHERE ""B"".""OWNER"" = ""A"".""OWNER"" AND " & _
			"""B"".""TBLNAME"" = ""A"".""TBLNAME"" AND " & _
			"""B"".""CNSTRNAME"" = ""A"".""CNSTRNAME"" AND " & _
			"""C"".""OWNER"" = ""A"".""REFOWNER"" AND " & _
			"""C"".""TBLNAME"" = ""A"".""REFTBLNAME"" AND " & _
			"""C"".""CNSTRNAME"" = ""A"".""REFCNSTRNAME"" AND " & _
			"""C"".""COLPOSITION"" = ""B"".""COLPOSITION"" " & _
			"ORDER BY ""A"".""CNSTRNAME"", ""A"".""REFOWNER"", ""A"".""REFTBLNAME"", ""A"".""OWNER"", ""A"".""TBLNAME"", ""B"".""COLPOSITION"""
	End Function

	Public Overrides Function GetRelations(Of T As DataBaseRelation)(Optional databaseName As String = Nothing) As List(Of T)
		Dim strSql As String = GetRelationQuery()
		Dim lstRelations As New List(Of T)()
		' Slots 0 to 6 match the seven selected columns. GetValues overwrites this array on every
		' row, and AddRelation copies the values out before the next Read.
		Dim row(6) As Object

		Try
			Using cn As IDbConnection = GetConnection()
				cn.Open()
				Using cmRel As IDbCommand = cn.CreateCommand()
					cmRel.CommandTimeout = GetCommandTimeout()
					cmRel.CommandText = strSql
					Using dr As IDataReader = cmRel.ExecuteReader()
						While (dr.Read())
							dr.GetValues(row)
							AddRelation(lstRelations, row)
						End While
					End Using
				End Using
			End Using
		Catch ex As Exception
			' Any failure is rethrown with a message from GetRelationsErrorMessage, as in the
			' MySQL provider.
			Throw New Exception(GetRelationsErrorMessage(FriendlyName, ex))
		End Try

		Return lstRelations
	End Function

	''' <summary>Retrieves the list of tables from the datasource</summary>
	''' <returns>The list of found tables or empty list if no tables were found</returns>
	Public Overrides Function GetSchemaTable() As DataTable
		' This method has no catch, so errors reach the caller unwrapped.
		Dim dtTables As DataTable = DbProviderBase.CreateEmptySchemaTable()
		Dim drNew As DataRow
		Using cn As IDbConnection = GetConnection()
			cn.Open()
			' The read runs in a ReadUncommitted transaction that is committed only after every
			' row is read. If the reader throws, Commit is skipped.
			Using dbTx As IDbTransaction = cn.BeginTransaction(IsolationLevel.ReadUncommitted)
				Using cmSch As IDbCommand = cn.CreateCommand()
					cmSch.Transaction = dbTx
					cmSch.CommandTimeout = GetCommandTimeout()
					' Catalog tables owned by SYSPROGRESS are excluded, and only types T and V are
					' selected. Any row that is not T is therefore stored as a view.
					cmSch.CommandText = "SELECT ""OWNER"", ""TBL"", ""TBLTYPE"" FROM ""SYSPROGRESS"".""SYSTABLES"" WHERE ""OWNER"" <> 'SYSPROGRESS' AND ""TBLTYPE"" IN ('T','V')"
					Using reader As IDataReader = cmSch.ExecuteReader()
						While (reader.Read())
							drNew = dtTables.NewRow()
							drNew("TABLE_SCHEMA") = reader.GetString(0)
							drNew("TABLE_NAME") = reader.GetString(1)
							If reader.GetString(2) = "T" Then
								drNew("TABLE_TYPE") = "TABLE"
							Else
								drNew("TABLE_TYPE") = "VIEW"
							End If
							dtTables.Rows.Add(drNew)
						End While
					End Using
				End Using
				dbTx.Commit()
			End Using
		End Using
		Return dtTables
	End Function

	''' <summary>
	''' Adds a relation to the input list
	''' </summary>
	''' <typeparam name="T">The return type for the relation list</typeparam>
	''' <param name="lstRelations">Current relation list</param>
	''' <param name="row">ConstraintName, ParentSchema, ParentTable, ParentColumn, ChildSchema, ChildTable, ChildColumn</param>
	Private Sub AddRelation(Of T As DataBaseRelation)(lstRelations As List(Of T), row As Object())
		' DirectCast needs each value to be a String, so a DBNull in any column makes it throw.
		Dim tmpConstraintName As String = DirectCast(row(0), String)
		Dim tmpParentSchema As String = DirectCast(row(1), String)
		Dim tmpParentTable As String = DirectCast(row(2), String)
		Dim tmpParentColumn As String = DirectCast(row(3), String)
		Dim tmpChildSchema As String = DirectCast(row(4), String)
		Dim tmpChildTable As String = DirectCast(row(5), String)
		Dim tmpChildColumn As String = DirectCast(row(6), String)

		' The constraint name is passed as the key. The parent (referenced) schema and table go
		' in the first set and the child in the second, as in the MySQL provider.
		Dim oRelation As T = DataBaseRelation.GetOrCreate(Of T)(lstRelations, tmpConstraintName, tmpParentSchema, "", tmpParentTable, tmpChildSchema, "", tmpChildTable)
		Dim oKeyColumns As DataBaseRelationKeyColumns = New DataBaseRelationKeyColumns()
		' pkColumn pairs with the first table set passed above, so here it receives the parent
		' column.
		oKeyColumns.pkColumn = tmpParentColumn
		oKeyColumns.fkColumn = tmpChildColumn
		oRelation.keyColumns.Add(oKeyColumns)
	End Sub

#End Region

End Class
