''' <summary>
''' Holds a database object's schema, name and type, with no behaviour.
''' </summary>
Public Class DataBaseObject
	Public schema As String
	Public name As String
	Public tableType As DataBaseObjectType
End Class
