' Adapts the DB2 provider to iSeries: it reports the iSeries connection type and friendly name,
' converts integer native type codes into an OleDbType and into a lower-case type name, and
' supplies the catalog queries for foreign keys and tables. The two converters cover the same
' codes, so a code added to one needs a matching case in the other to stay consistent. Both
' catalog queries read SYSIBM views and leave out system schemas such as SYSIBM, SYSTOOLS and
' those starting with Q.
Imports System.Data.OleDb

''' <summary>
''' Overrides only the identity, the type-code converters and the catalog queries; all other
''' behavior is inherited from DB2DataBaseProvider.
''' </summary>
Public Class ISeriesDataBaseProvider
    Inherits DB2DataBaseProvider

    ' -------------------------------------------------------------------------

    Public Sub New()
        MyBase.New()
    End Sub

    ' -------------------------------------------------------------------------

    Public Overrides ReadOnly Property ConnectionType As ConnectionType
        Get
            Return MetadataProviders.ConnectionType.CN_TYPE_ISERIES
        End Get
    End Property

    ' -------------------------------------------------------------------------

    Public Overrides ReadOnly Property FriendlyName As String
        Get
            ' Appears in error texts, such as 'Getting list of iSeries columns failed.' from
            ' GetTableColumnList.
            Return "iSeries"
        End Get
    End Property

    ' -------------------------------------------------------------------------

    Protected Overrides Function ConvertNativeTypeToOleDbType(dataType As Integer) As OleDbType
        ' Maps an integer native type code to an OleDbType; several codes share a result, some
        ' give IUnknown, and any unlisted code gives OleDbType.Empty.
        Select Case dataType
            '
            'Single row values
            '
            Case &H1
                Return OleDbType.BigInt
            Case &H12
                Return OleDbType.Binary
            Case &H14
                Return OleDbType.LongVarBinary
            Case &H6
                Return OleDbType.Char
            Case &H8
                Return OleDbType.Char
            Case &H15
                Return OleDbType.LongVarChar
            Case &H17
                Return OleDbType.VarChar
            Case &HC
                Return OleDbType.DBDate
            Case &H16
                Return OleDbType.LongVarWChar
            Case &H4
                Return OleDbType.Decimal
            Case &H18
                Return OleDbType.Decimal
            Case &H19
                Return OleDbType.Decimal
            Case &H11
                Return OleDbType.Double
            Case &HA
                Return OleDbType.IUnknown
            Case &H2
                Return OleDbType.Integer
            Case &H5
                Return OleDbType.Numeric
            Case &H10
                Return OleDbType.Single
            Case &HF
                Return OleDbType.IUnknown
            Case &H3
                Return OleDbType.SmallInt
            Case &HD
                Return OleDbType.DBTime
            Case &HE
                Return OleDbType.DBTimeStamp
            Case &H13
                Return OleDbType.VarBinary
            Case &H7
                Return OleDbType.VarChar
            '
            'Multi row values
            '
            Case &HB
                Return OleDbType.IUnknown
            '
            'Don't know about these values
            '
            Case &H1A
                Return OleDbType.IUnknown
            Case Else
                Return OleDbType.Empty
        End Select
    End Function

    ' -------------------------------------------------------------------------

    Protected Overrides Function ConvertNativeTypeToOleDbTypeString(dataType As Integer) As String
        ' Gives a lower-case type name for the same 25 codes handled by
        ' ConvertNativeTypeToOleDbType; several codes share a name.
        Select Case dataType
            Case &H1
                Return "bigint"
            Case &H12
                Return "varbinary"
            Case &H14
                Return "varbinary"
            Case &H6
                Return "char"
            Case &H8
                Return "char"
            Case &H15
                Return "clob"
            Case &H17
                Return "inet"
            Case &HC
                Return "date"
            Case &H16
                Return "clob"
            Case &H4
                Return "decimal"
            Case &H18
                Return "float"
            Case &H19
                Return "float"
            Case &H11
                Return "double"
            Case &HA
                Return "image"
            Case &H2
                Return "integer"
            Case &H5
                Return "numeric"
            Case &H10
                Return "real"
            Case &HF
                Return "string"
            Case &H3
                Return "smallint"
            Case &HD
                Return "dbtime"
            Case &HE
                Return "timestamp"
            Case &H13
                Return "varbinary"
            Case &H7
                Return "varchar"
            Case &HB
                Return "image"
            Case &H1A
                Return "xml"
            Case Else
                ' An unlisted code gives an empty string, matching OleDbType.Empty in the other
                ' converter.
                Return String.Empty
        End Select
    End Function

    ' -------------------------------------------------------------------------
    '
    'Helper Functions
    '
    Protected Overrides Function GetRelationsQuery() As String
        ' Lists foreign-key column pairs from SYSIBM.SQLFOREIGNKEYS under pk_ and fk_ aliases,
        ' skipping relations whose primary-key schema starts with Q or is ASN, #LIBRARY, SYSIBM,
        ' SYSTOOLS or SYSIBMADM. Only the primary-key side is filtered, and 'Q%' also drops any
        ' user schema starting with Q.
        Return _
            "SELECT " & _
            " pktable_cat AS pk_db, " & _
            " pktable_schem AS pk_schema, " & _
            " pktable_name AS pk_table, " & _
            " pkcolumn_name AS pk_column, " & _
            " fktable_cat AS fk_db, " & _
            " fktable_schem AS fk_schema, " & _
            " fktable_name AS fk_table, " & _
            " fkcolumn_name AS fk_column, " & _
            " fk_name AS fk_name " & _
            " FROM " & _
            " SYSIBM.SQLFOREIGNKEYS " & _
              "WHERE " & _
            "   pktable_schem NOT LIKE 'Q%' AND pktable_schem != 'ASN' AND pktable_schem != '#LIBRARY' AND pktable_schem != 'SYSIBM' " & _
                        "   AND pktable_schem != 'SYSTOOLS' AND pktable_schem != 'SYSIBMADM' "
    End Function
    Protected Overrides Function GetSchemaTableQuery() As String
        ' Lists base tables, views and aliases from SYSIBM.TABLES as schema, name, type and
        ' catalog, excluding the same system schemas plus VLPSAVE and any table whose name starts
        ' with SYS, sorted by schema and then table name.
        Return _
            "SELECT " & _
            "TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE,TABLE_CATALOG " & _
            "FROM " & _
            "SYSIBM.TABLES " & _
            "WHERE " & _
            " TABLE_TYPE IN ('BASE TABLE','VIEW','ALIAS') " & _
            "and TABLE_SCHEMA != 'SYSIBM' AND TABLE_SCHEMA != 'SYSTOOLS' AND TABLE_SCHEMA != 'SYSIBMADM' " & _
            "AND TABLE_SCHEMA NOT LIKE 'Q%' AND TABLE_SCHEMA != 'ASN' AND TABLE_SCHEMA != 'VLPSAVE' " & _
            "AND TABLE_SCHEMA != '#LIBRARY' AND TABLE_NAME NOT LIKE 'SYS%' " & _
            "order by table_schema,TABLE_NAME"
    End Function
End Class
