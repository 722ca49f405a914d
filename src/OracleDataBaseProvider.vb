' Reads Oracle metadata from the data dictionary views for a generic provider base: foreign keys,
' table or query columns, the tables and views, and the current schema. Each query method opens
' its own connection from GetConnection, applies GetCommandTimeout, and reads the results with a
' data reader. Every method except GetDefaultSchema wraps failures in a new Exception that carries
' only a composed message. The owner list in sBadOwners is shared by the relation and table
' queries, so both skip the same built-in accounts. GetTableColumnList sends every type name
' through ColumnTypeToOleDBType to get an OleDbType.
Imports System.Data.OleDb

Public Class OracleDataBaseProvider
    Inherits DbProviderBase

    Public Overrides ReadOnly Property BRCT_OPN As String
        Get
            ' A doubled quote inside a VB string literal is an escaped quote, so this
            ' four-character literal yields one double-quote character, which GetTableColumnList
            ' places around its T1 alias.
            Return """"
        End Get
    End Property

    Public Overrides ReadOnly Property BRCT_CLS As String
        Get
            Return """"
        End Get
    End Property
    
#Region " DATABASE CONNECTION CLASS "

#Region " FIELDS "
    ''' <summary>
    ''' The quoted, comma-separated entries are pasted as they stand into NOT IN (...) clauses, so
    ''' each entry must keep its single quotes and the list must have no trailing comma, or the
    ''' generated SQL fails.
    ''' </summary>
    Private sBadOwners As String = "'SYS','SYSTEM','SYSMAN','DBSNMP','OUTLN','MDSYS','ORDSYS','ORDPLUGINS','CTXSYS','DSSYS','PERFSTAT','WKPROXY','WKSYS','WMSYS','XDB','ODM','ODM_MTR','OLAPSYS','TRACESVR','DMSYS','EXFSYS','ORDDATA'"
#End Region

#Region " OVERRIDES "

#Region " PROPERTIES "
    Public Overrides ReadOnly Property ConnectionType() As ConnectionType
        Get
            Return MetadataProviders.ConnectionType.CN_TYPE_ORACLE
        End Get
    End Property

    Public Overrides ReadOnly Property FriendlyName As String
        Get
            Return "Oracle"
        End Get
    End Property
#End Region

#Region " FUNCTIONS "
    Overrides Function GetRelations(Of T As DataBaseRelation)(Optional ByVal databaseName As String = Nothing) As List(Of T)
        ' Alias a holds the referential constraints (type 'R'), b their own columns, and c the
        ' columns of the constraint they reference, found through r_constraint_name and r_owner.
        ' Matching c.position to b.position pairs each foreign key column with the key column in
        ' the same slot, so a two-column key yields two rows and not four.
        Dim strSQL As String = "select " & _
            "b.owner as reference_table_schema, " & _
            "b.table_name as reference_table_name, " & _
            "b.column_name as reference_column_name, " & _
            "c.owner as pk_table_schema, " & _
            "c.table_name as pk_table_name, " & _
            "c.column_name as pk_column_name, " & _
            "a.constraint_name as constraint_name " & _
        "from " & _
            "all_cons_columns b, " & _
            "all_constraints a, " & _
            "all_cons_columns c " & _
        "where " & _
            "b.owner not in (" & sBadOwners & ") " & _
            "and a.constraint_type = 'R' " & _
            "and a.constraint_name = b.constraint_name " & _
            "and a.owner = b.owner " & _
            "and c.position = b.position " & _
            "and c.constraint_name = a.r_constraint_name " & _
            "and c.owner = a.r_owner"

        Dim relations As New List(Of T)
        Try
            Using sourceConn As IDbConnection = GetConnection()
                sourceConn.Open()
                Using linkCmd As IDbCommand = sourceConn.CreateCommand()
                    linkCmd.CommandTimeout = GetCommandTimeout()
                    linkCmd.CommandText = strSQL
                    Using linkReader As IDataReader = linkCmd.ExecuteReader()
                        While linkReader.Read()

                            ' The id is the constraint name, so the columns of one foreign key
                            ' end up in one relation.
                            Dim relationId As String = linkReader("constraint_name")
                            Dim fkSchema As String = linkReader("reference_table_schema")
                            Dim fkTable As String = linkReader("reference_table_name")
                            Dim pkSchema As String = linkReader("pk_table_schema")
                            Dim pkTable As String = linkReader("pk_table_name")
                            Dim fkColumn As String = linkReader("reference_column_name")
                            Dim pkColumn As String = linkReader("pk_column_name")

                            ' Each row adds one column pair to the relation returned here, so a
                            ' two-column foreign key ends up as one relation with two keyColumns
                            ' entries.
                            Dim relation As T = DataBaseRelation.GetOrCreate(Of T)(relations, relationId, pkSchema, "", pkTable, fkSchema, "", fkTable)
                            Dim keyColumnCon As New DataBaseRelationKeyColumns
                            keyColumnCon.pkColumn = pkColumn
                            keyColumnCon.fkColumn = fkColumn
                            relation.keyColumns.Add(keyColumnCon)
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' The caught exception is not attached as InnerException, so callers see only the
            ' message built by GetRelationsErrorMessage.
            Throw New Exception(GetRelationsErrorMessage(FriendlyName, ex))
        End Try
        Return relations
    End Function
    Overrides Function GetTableColumnList(ByVal schemaName As String, ByVal tableName As String, ByVal sqlSource As String) As System.Collections.Generic.List(Of DataBaseColumn)
        ' This strips a schema prefix. For example, schema "HR" and table "HR.EMP" give "EMP",
        ' because Len plus one also skips the dot.
        If tableName.StartsWith(schemaName & ".") Then tableName = tableName.Substring(Len(schemaName) + 1)
        Dim columnList As New System.Collections.Generic.List(Of DataBaseColumn)
        Dim strSQL As String
        If Not String.IsNullOrEmpty(sqlSource) Then
            ' The query is wrapped as a derived table with WHERE 1=2, so it returns no rows but
            ' still exposes its result columns. For example, "select a from x" becomes SELECT *
            ' FROM (select a from x) "T1" WHERE 1=2.
            strSQL = String.Format("SELECT * FROM ({2}) {0}T1{1} WHERE 1=2", BRCT_OPN, BRCT_CLS, sqlSource)
            Try
                Dim table As DataTable
                Using conn As IDbConnection = GetConnection()
                    conn.Open()
                    Using cmd As IDbCommand = conn.CreateCommand()
                        cmd.CommandTimeout = GetCommandTimeout()
                        cmd.CommandText = strSQL

                        Using dr As IDataReader = cmd.ExecuteReader()
                            table = dr.GetSchemaTable
                        End Using
                    End Using
                End Using
                ' Each row of the schema table describes one result column of the wrapped query.
                For Each row As DataRow In table.Rows
                    Dim col As New DataBaseColumn
                    col.characterMaxLength = row("ColumnSize")

                    Dim numericValue As Object = row("NumericScale")
                    ' Scale and precision can be DBNull for non-numeric columns, and then the
                    ' column keeps its default values.
                    If Not numericValue Is Nothing AndAlso Not IsDBNull(numericValue) Then col.numbericScale = numericValue

                    numericValue = row("NumericPrecision")
                    If Not numericValue Is Nothing AndAlso Not IsDBNull(numericValue) Then col.numericPrecision = numericValue

                    Dim obType As Object = row("DataType")
                    ' DataType holds a System.Type, and its Name goes through the same mapping as
                    ' Oracle type names. "Decimal" becomes Numeric, "String" becomes VarChar, and
                    ' "DateTime" becomes DBDate. Because obType is an Object, .Name is resolved
                    ' late-bound.
                    col.dataType = ColumnTypeToOleDBType(obType.Name)
                    col.nativeType = row("ProviderType")
                    col.name = row("ColumnName")
                    col.ordinalPosition = row("ColumnOrdinal")
                    ' The table and schema come from the parameters, not from the query, because a
                    ' query result has no single source table.
                    col.table = tableName
                    col.schema = schemaName

                    columnList.Add(col)
                Next
            Catch ex As Exception
                Throw New Exception(GetTableColumnListErrorMessage(FriendlyName, ex))
            End Try

            Return columnList
        Else
            ' With no schema, every visible owner's table of that name matches, so columns of
            ' same-named tables in different schemas come back together.
            If schemaName = String.Empty Then
                ' Single quotes are doubled so that a name such as O'BRIEN stays inside the string
                ' literal.
                strSQL = "select * from ALL_TAB_COLUMNS where table_name = '" & tableName.Replace("'", "''") & "'"
            Else
                strSQL = "select * from ALL_TAB_COLUMNS where TABLE_NAME = '" & tableName.Replace("'", "''") & "' and OWNER = '" & schemaName.Replace("'", "''") & "'"
            End If
            Try
                Using sourceConn As IDbConnection = GetConnection()
                    sourceConn.Open()
                    Using linkCmd As IDbCommand = sourceConn.CreateCommand
                        linkCmd.CommandTimeout = GetCommandTimeout()
                        linkCmd.CommandText = strSQL
                        Using linkReader As IDataReader = linkCmd.ExecuteReader
                            While linkReader.Read
                                Dim col As New DataBaseColumn
                                col.name = linkReader("COLUMN_NAME")
                                col.ordinalPosition = linkReader("COLUMN_ID")
                                col.dataType = ColumnTypeToOleDBType(linkReader("DATA_TYPE"))
                                col.nativeType = linkReader("DATA_TYPE")
                                ' A null DEFAULT_LENGTH is stored as 0.
                                col.characterMaxLength = If(linkReader("DEFAULT_LENGTH") Is DBNull.Value, 0, linkReader("DEFAULT_LENGTH"))
                                ' This tests for DBNull by runtime type, which has the same effect
                                ' as the Is DBNull.Value test above. A null scale or precision
                                ' becomes 0.
                                col.numbericScale = If(linkReader("DATA_SCALE").GetType.Equals(GetType(DBNull)), 0, linkReader("DATA_SCALE"))
                                col.numericPrecision = If(linkReader("DATA_PRECISION").GetType.Equals(GetType(DBNull)), 0, linkReader("DATA_PRECISION"))
                                col.table = tableName
                                col.schema = schemaName
                                columnList.Add(col)
                            End While
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                Throw New Exception(GetTableColumnListErrorMessage(FriendlyName, ex))
            End Try

            Return columnList
        End If
    End Function
    Public Overrides Function ColumnTypeToOleDBType(ByVal columnType As String) As System.Data.OleDb.OleDbType
        ' Empty or null input returns IUnknown, the same result as any name not listed below.
        If String.IsNullOrEmpty(columnType) Then Return OleDbType.IUnknown
        ' The size part is cut off first, so "NUMBER(10,2)" becomes "NUMBER", which maps to
        ' Numeric.
        If columnType.Contains("(") Then columnType = columnType.Split("("c)(0)
        Dim nonLetters As New System.Text.RegularExpressions.Regex("[^a-zA-Z]")
        ' Removing non-letters turns "VARCHAR2" into "varchar" and "NVARCHAR2" into "nvarchar".
        ' "INTERVAL DAY(2) TO SECOND(6)" becomes "intervalday", which matches no case and returns
        ' IUnknown.
        columnType = nonLetters.Replace(columnType, "").ToLower()
        Select Case columnType
            Case "int"
                Return OleDbType.BigInt
            Case "bool", "bit"
                Return OleDbType.Boolean
            Case "date", "datetime"
                Return OleDbType.DBDate
            Case "float", "money", "numeric", "number", "decimal"
                Return OleDbType.Numeric
            Case "text", "varchar", "char", "nchar", "nvarchar", "string", "clob", "nclob", "bpchar"
                Return OleDbType.VarChar
            Case "time", "timetz"
                Return OleDbType.DBTime
            Case "timestamp", "timestamptz", "interval"
                Return OleDbType.DBTimeStamp
            Case Else
                Return OleDbType.IUnknown
        End Select
    End Function
    ''' <summary>
    ''' Return SchemaTable for DB
    ''' </summary>
    Public Overrides Function GetSchemaTable() As DataTable
        ' The result starts from the base class's empty table, and the loop below fills its
        ' TABLE_SCHEMA, TABLE_NAME and TABLE_TYPE columns.
        Dim dtReturn = CreateEmptySchemaTable()
        ' ALL_CATALOG lists every object visible to the session, so the TABLE_TYPE filter leaves
        ' out synonyms and sequences, and the owner filter drops the listed system accounts.
        Dim strSQL As String = "SELECT OWNER AS TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE FROM ALL_CATALOG WHERE TABLE_TYPE IN ('TABLE','VIEW') AND OWNER NOT IN (" & sBadOwners & ")"

        Try
            Using sourceConn As IDbConnection = GetConnection()
                sourceConn.Open()
                Using linkCmd As IDbCommand = sourceConn.CreateCommand()
                    linkCmd.CommandTimeout = GetCommandTimeout()
                    linkCmd.CommandText = strSQL
                    Using linkReader As IDataReader = linkCmd.ExecuteReader()
                        While linkReader.Read
                            Dim dr As DataRow = dtReturn.NewRow
                            dr("TABLE_SCHEMA") = linkReader.GetValue(0).ToString()
                            dr("TABLE_NAME") = linkReader.GetValue(1).ToString()
                            dr("TABLE_TYPE") = linkReader.GetValue(2).ToString()
                            dtReturn.Rows.Add(dr)
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Only ex.Message is kept in the new exception, not the original exception object.
            Throw New Exception(String.Format("Getting list of {0} Tables failed - {1}", FriendlyName, ex.Message))
        End Try
        Return dtReturn
    End Function

    ''' <summary>
    ''' Return a DB schema name, which selected by default 
    ''' </summary>
    Public Overrides Function GetDefaultSchema() As String
        ' CURRENT_SCHEMA is the schema used for name resolution, which can differ from the login
        ' user after ALTER SESSION SET CURRENT_SCHEMA. Selecting from dual returns exactly one
        ' row.
        Dim strSQL As String = "select sys_context('USERENV', 'CURRENT_SCHEMA') from dual"
        Using conData As IDbConnection = GetConnection()
            conData.Open()
            Using cmd As IDbCommand = conData.CreateCommand()
                cmd.CommandTimeout = GetCommandTimeout()
                cmd.CommandText = strSQL
                ' Assigning to the function name sets the return value. ExecuteScalar gives the
                ' first column of the first row. There is no Try here, so connection or query
                ' errors reach the caller unwrapped.
                GetDefaultSchema = cmd.ExecuteScalar().ToString()
            End Using
        End Using
    End Function
#End Region
#End Region

#End Region

End Class
