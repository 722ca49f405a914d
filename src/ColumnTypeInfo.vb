''' <summary>
''' One cached DataTypes schema row: provider code, type name, .NET type.
''' </summary>
Public Class ColumnTypeInfo
    Public ProviderDbType As String
    Public TypeName As String
    Public DataTypeName As String
End Class
