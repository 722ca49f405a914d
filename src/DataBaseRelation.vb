' Describes a foreign-key link between a primary-key table and a foreign-key table, each given by
' schema, database and table, plus the key's column pairs. GetOrCreate finds or appends a matching
' relation in a caller's list, so column pairs can be gathered on one shared object. SwapTables
' reverses the direction, and the full-name properties leave out an empty or dbo schema.
Imports System.Collections.Generic

Public Class DataBaseRelationKeyColumns
	Public pkColumn As String
	Public fkColumn As String

	Public Sub SwapColumns()
		DataBaseRelation.SwapStrings(pkColumn, fkColumn)
	End Sub
End Class

Public Class DataBaseRelation
	''' <summary>
	''' Part of a relation's identity in GetOrCreate, which is the only place it is set.
	''' </summary>
	Private name As String
	Public pkSchema As String

	Public pkDataBase As String

	Public pkTable As String

	Public fkSchema As String

	Public fkDataBase As String

	Public fkTable As String

	Public keyColumns As New List(Of DataBaseRelationKeyColumns)()

	Public ReadOnly Property pkFullTableName() As String
		Get
			Return GetFullTableName(pkSchema, pkTable)
		End Get
	End Property

	Public ReadOnly Property fkFullTableName() As String
		Get
			Return GetFullTableName(fkSchema, fkTable)
		End Get
	End Property

	''' <summary>
	''' Each column pair is swapped as well, so every pk column stays with the pk table after the
	''' reversal.
	''' </summary>
	Public Overridable Sub SwapTables()
		SwapStrings(pkSchema, fkSchema)
		SwapStrings(pkDataBase, fkDataBase)
		SwapStrings(pkTable, fkTable)
		If keyColumns IsNot Nothing Then
			For Each c As DataBaseRelationKeyColumns In keyColumns
				c.SwapColumns()
			Next
		End If
	End Sub

	''' <summary>
	''' ByRef lets the swap rewrite the caller's own fields in place.
	''' </summary>
	Public Shared Sub SwapStrings(ByRef s1 As String, ByRef s2 As String)
		Dim tmp As String = s1
		s1 = s2
		s2 = tmp
	End Sub

	''' <summary>
	''' A linear scan that returns the first relation whose seven values are all equal. On a miss, T
	''' must have a public parameterless constructor, and the new relation starts with an empty
	''' keyColumns list.
	''' </summary>
	Public Shared Function GetOrCreate(Of T As MetadataProviders.DataBaseRelation)(relations As List(Of T), name As String, pkSchema As String, pkDataBase As String, pkTable As String, fkSchema As String, fkDataBase As String, fkTable As String) As T
		For Each rel As T In relations
			If rel.name = name AndAlso rel.pkSchema = pkSchema AndAlso rel.pkDataBase = pkDataBase AndAlso rel.pkTable = pkTable AndAlso rel.fkSchema = fkSchema AndAlso rel.fkDataBase = fkDataBase AndAlso rel.fkTable = fkTable Then
				Return rel
			End If
		Next
		Dim newRel As T
		newRel = Activator.CreateInstance(Of T)()
		newRel.name = name
		newRel.pkSchema = pkSchema
		newRel.pkDataBase = pkDataBase
		newRel.pkTable = pkTable
		newRel.fkSchema = fkSchema
		newRel.fkDataBase = fkDataBase
		newRel.fkTable = fkTable
		relations.Add(newRel)
		Return newRel
	End Function

	Private Shared Function GetFullTableName(schema As String, tableName As String) As String
		' dbo is matched case-insensitively, so ("DBO", "Orders") gives "Orders", while ("sales",
		' "Orders") gives "sales.Orders".
		If String.IsNullOrEmpty(schema) OrElse schema.Equals("dbo", StringComparison.InvariantCultureIgnoreCase) Then
			Return tableName
		End If
		Return String.Format("{0}.{1}", schema, tableName)
	End Function
End Class
