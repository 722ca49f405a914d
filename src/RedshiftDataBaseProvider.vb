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

        ' Each constraint is joined to its own table through conrelid, and to each of its key
        ' columns in turn: k.i is the column's place in the key (32 at most), and refattnum the
        ' referenced column in the same place.
        innerQuery = "SELECT " & _
            " co.connamespace, " & _
            " co.conrelid, " & _
            " tab.schemaname, " & _
            " cl.relfilenode, " & _
            " cl.relname, " & _
            " co.conname, " & _
            " co.confrelid, " & _
            " tab.tablename, " & _
            " att.attname, " & _
            " co.confkey[k.i] AS refattnum " & _
            "FROM " & _
            " pg_tables tab, " & _
            " pg_class cl, " & _
            " pg_namespace ns, " & _
            " pg_constraint co, " & _
            " pg_attribute att, " & _
            " (SELECT generate_series(1, 32) AS i) k " & _
            "WHERE " & _
            " cl.oid = co.conrelid " & _
            " AND tab.tablename = cl.relname " & _
            " AND ns.oid = cl.relnamespace " & _
            " AND tab.schemaname = ns.nspname " & _
            " AND tab.schemaname NOT IN ('template1','template0','postgres','pg_catalog','information_schema') " & _
            " AND cl.oid = att.attrelid " & _
            " AND " & _
            " att.attnum = co.conkey[k.i]"

        ' The outer join on confrelid keeps only constraints that reference another table, because
        ' confrelid is zero for other constraint kinds. The referenced column is refattnum, and
        ' pk_table_schema comes from the referenced table's namespace.
        query = String.Format("SELECT " & _
                              " t.schemaname AS table_schema, " & _
                              " t.tablename AS table_name, " & _
                              " t.attname AS column_name, " & _
                              " n.nspname AS pk_table_schema, " & _
                              " cl.relname AS pk_table_name, " & _
                              " att.attname AS pk_column_name, " & _
                              " t.conname AS constraint_name " & _
                              "FROM " & _
                              " ({0}) t, " & _
                              " pg_class cl, " & _
                              " pg_attribute att, " & _
                              " pg_namespace n " & _
                              "WHERE " & _
                              " cl.oid = t.confrelid " & _
                              " AND n.oid = cl.relnamespace " & _
                              " AND cl.oid = att.attrelid " & _
                              " AND att.attnum = t.refattnum;", innerQuery)
        Try
            Using conn As IDbConnection = GetConnection()
                conn.Open()
                Using com As IDbCommand = conn.CreateCommand()
                    com.CommandTimeout = GetCommandTimeout()
                    com.CommandText = query
                    Using reader As IDataReader = com.ExecuteReader
                        While (reader.Read())
                            ' The constraint name is the relation ID, so the columns of one
                            ' foreign key end up in one relation.
                            Dim strRelationID As String = CStr(reader.Item("constraint_name"))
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
