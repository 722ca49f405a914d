' Declares what a database provider supplies: connection settings, a query runner returning a
' DataSet, schema, column and relation lookups, mapping of column type names to OleDbType, and a
' connection test.
Imports System.Xml
Imports System.Data.OleDb

Public Interface IDataBaseProvider
    ReadOnly Property BRCT_OPN As String
    ReadOnly Property BRCT_CLS As String
    ReadOnly Property ConnectionType As ConnectionType
    ReadOnly Property DataObject As rdDataProvider
    Function RunQuery(ByVal commandText As String, ByVal databaseName As String) As DataSet
    Property ConnectionString As String
    Property ConnectionElement As XmlElement
    Function GetSchemaTable() As DataTable
    Function GetTableColumnList(ByVal schemaName As String, ByVal tableName As String, ByVal sqlSource As String) As List(Of DataBaseColumn)
    Function GetRelations(Of T As DataBaseRelation)(Optional ByVal databaseName As String = Nothing) As List(Of T)
    Function ColumnTypeToOleDBType(ByVal columnType As String) As OleDbType
    Function GetDefaultSchema() As String
    ''' <summary>
    ''' Returns a Boolean and can hand a message back through the ByRef sMessage.
    ''' </summary>
    Function TestConnection(ByRef sMessage As String) As Boolean
End Interface
