''' <summary>
''' Vertica provider that inherits from the PostgreSQL provider and overrides only its identity and
''' two catalog queries. ConnectionType and FriendlyName mark it as Vertica. GetRelationQuery reads
''' foreign keys from v_catalog.foreign_keys. GetSchemaTableQuery takes distinct schema and table
''' pairs from v_catalog.columns, tagged is_view 0, and from v_catalog.view_columns, tagged is_view
''' 1. It combines them with UNION ALL and sorts by schema, then by name. Only objects with at least
''' one row in those column catalogs can appear in the list.
''' </summary>
Public Class VerticaDataBaseProvider
Inherits PostgreSqlDataBaseProvider

    Public Overrides ReadOnly Property ConnectionType() As ConnectionType
        Get
            Return ConnectionType.CN_TYPE_VERTICA
        End Get
    End Property

    Public Overrides ReadOnly Property FriendlyName() As String
        Get
            Return "Vertica"
        End Get
    End Property
    ''' <summary>
    ''' constraint_type 'f' keeps only foreign keys. The reference_* columns, the referenced table,
    ''' are renamed pk_* and follow the table that holds the key, the order GetRelations reads.
    ''' </summary>
    Protected Overrides Function GetRelationQuery() As String
        Return " " & _
        "SELECT      foreign_keys.table_schema,  " & _
        "    foreign_keys.table_name,  " & _
        "    foreign_keys.column_name,   " & _
        "    foreign_keys.reference_table_schema AS pk_table_schema,  " & _
        "    foreign_keys.reference_table_name AS pk_table_name,  " & _
        "    foreign_keys.reference_column_name AS pk_column_name,  " & _
        "    foreign_keys.constraint_name  " & _
        " FROM   " & _
        "    v_catalog.foreign_keys  " & _
        "WHERE  " & _
        "    foreign_keys.constraint_type = 'f' " & _
        ""
    End Function

    'Get the list of tables
    Public Overrides Function GetSchemaTableQuery() As String
        Return "SELECT " & _
        " table_schema, " & _
        " table_name, " & _
        " is_view" & _
        " FROM " & _
        "(SELECT DISTINCT " & _
        " table_schema, " & _
        " table_name, " & _
        " 0 AS is_view " & _
        "FROM v_catalog.columns " & _
        "UNION ALL " & _
        "SELECT DISTINCT " & _
        " table_schema, " & _
        " table_name, " & _
        " 1 AS is_view " & _
        "FROM v_catalog.view_columns) a " & _
        "ORDER BY " & _
        " table_schema, " & _
        " table_name"
    End Function


End Class
