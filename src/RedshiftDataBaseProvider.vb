''' <summary>
''' Represents an IDataBaseProvider implementation that retrieves metadata from an Amazon Redshift database.
''' </summary>
Public Class RedshiftDataBaseProvider
    Inherits PostgreSqlDataBaseProvider

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' This reads pg_catalog directly instead of information_schema. Rows are read by column alias,
    ''' so column order in the query does not matter here.
    ''' </summary>
    Public Overrides Function GetRelations(Of T As DataBaseRelation)(Optional ByVal databaseName As String = Nothing) As System.Collections.Generic.List(Of T)
        Dim innerQuery, query As String
        Dim relations As New System.Collections.Generic.List(Of T)

        ' Each constraint is joined to its own table through conrelid, and to that table's first
        ' column only (attnum = 1), not to the constraint's key columns.
        innerQuery = "SELECT " & _
            " co.connamespace, " & _
            " co.conrelid, " & _
            " tab.schemaname, " & _
            " cl.relfilenode, " & _
            " cl.relname, " & _
            " co.conname, " & _
            " co.confrelid, " & _
            " tab.tablename, " & _
            " att.attname " & _
            "FROM " & _
            " pg_tables tab, " & _
            " pg_class cl, " & _
            " pg_constraint co, " & _
            " pg_attribute att " & _
            "WHERE " & _
            " cl.oid = co.conrelid " & _
            " AND tab.tablename = cl.relname " & _
            " AND tab.schemaname NOT IN ('template1','template0','postgres','pg_catalog','information_schema') " & _
            " AND cl.oid = att.attrelid " & _
            " AND " & _
            " 1 = att.attnum"

        ' The outer join on confrelid keeps only constraints that reference another table, because
        ' confrelid is zero for other constraint kinds. The referenced column is again that
        ' table's first column. pk_table_schema comes from the constraint's namespace.
        query = String.Format("SELECT " & _
                              " t.schemaname AS table_schema, " & _
                              " t.tablename AS table_name, " & _
                              " t.attname AS column_name, " & _
                              " n.nspname AS pk_table_schema, " & _
                              " cl.relname AS pk_table_name, " & _
                              " att.attname AS pk_column_name " & _
                              "FROM " & _
                              " ({0}) t, " & _
                              " pg_class cl, " & _
                              " pg_attribute att, " & _
                              " pg_namespace n " & _
                              "WHERE " & _
                              " cl.oid = t.confrelid " & _
                              " AND n.oid = t.connamespace " & _
                              " AND cl.oid = att.attrelid " & _
                              " AND 1 = att.attnum;", innerQuery)
        Try
            Using conn As IDbConnection = GetConnection()
                conn.Open()
                Using com As IDbCommand = conn.CreateCommand()
                    com.CommandTimeout = GetCommandTimeout()
                    com.CommandText = query
                    Using reader As IDataReader = com.ExecuteReader
                        Dim relationCount As Integer = 0
                        While (reader.Read())
                            ' The row index is the relation ID, so each row passes a distinct ID
                            ' to GetOrCreate.
                            Dim strRelationID As String = relationCount.ToString()
                            Dim pkSchemaName As String = CStr(reader.Item("pk_table_schema"))
                            Dim pkTableName As String = CStr(reader.Item("pk_table_name"))
                            Dim pkColumn As String = CStr(reader.Item("pk_column_name"))
                            Dim fkSchemaName As String = CStr(reader.Item("table_schema"))
                            Dim fkTableName As String = CStr(reader.Item("table_name"))
                            Dim fkColumn As String = CStr(reader.Item("column_name"))

                            'Get the existing DataBaseRelation (if any) for the specified pkTableName, fkTableName, and fkColumn
                            Dim relation As T = DataBaseRelation.GetOrCreate(Of T)(relations, strRelationID, pkSchemaName, "", pkTableName, fkSchemaName, "", fkTableName)

                            'Add the column keys.
                            Dim k As New DataBaseRelationKeyColumns
                            k.pkColumn = pkColumn
                            k.fkColumn = fkColumn
                            relation.keyColumns.Add(k)
                            relationCount += 1
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(DbProviderBase.GetRelationsErrorMessage(FriendlyName, ex))
        End Try
        Return relations
    End Function


    ''' <summary>
    ''' Gets the friendly name for the current data base provider
    ''' </summary>
    Public Overrides ReadOnly Property FriendlyName() As String
        Get
            Return "Redshift"
        End Get
    End Property

    Public Overrides ReadOnly Property ConnectionType() As ConnectionType
        Get
            Return ConnectionType.CN_TYPE_REDSHIFT
        End Get
    End Property

    ''' <summary>
    ''' A configured ConnectionElement takes precedence over ConnectionString. The inherited schema,
    ''' type and query methods all connect through this override.
    ''' </summary>
    Protected Overrides Function GetConnection() As IDbConnection
        If Not IsNothing(Me.ConnectionElement) Then
            Return DataObject.GetConnection(ConnectionElement)
        End If
        Return DataObject.GetConnection("redshift", ConnectionString)
    End Function
End Class
