''' <summary>
''' Plain public fields describing one database column: its name, position, OLE DB and native types,
''' comment, size and precision limits, and owning schema and table.
''' </summary>
Public Class DataBaseColumn
        Public name As String
        Public ordinalPosition As Integer
        Public dataType As OleDb.OleDbType
        Public nativeType
        Public comment As String
        Public characterMaxLength As ULong
        Public numericPrecision As Integer
        Public numbericScale As Integer
        Public schema As String
        Public table As String
    End Class
