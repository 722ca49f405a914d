''' <summary>
''' Extends the MySQL provider with a fixed display name and a table listing from sys_tables in
''' place of the inherited query. Column types are remapped after the base mapping: Enum becomes
''' Text, Bit becomes Int32, and every other type becomes Decimal.
''' </summary>
Public Class _1010DataBaseProvider
    Inherits MySqlDataBaseProvider

    Public Overrides ReadOnly Property FriendlyName() As String
        Get
            Return "1010data"
        End Get
    End Property

    Protected Overrides Function GetNativeProviderType(ByVal drCol As DataRow) As MySqlDbType
        Dim myType As MySqlDbType = MyBase.GetNativeProviderType(drCol)

        If myType = MySqlDbType.Enum Then
            Return MySqlDbType.Text
        ElseIf myType = MySqlDbType.Bit Then
            Return MySqlDbType.Int32
        Else
            Return MySqlDbType.Decimal  ' number
        End If
    End Function

    Protected Overrides Function GetSchemaTableQuery() As String
        Return "SELECT TABLE_NAME, TABLE_TYPE FROM sys_tables"
    End Function
End Class
