Imports System
Imports System.Collections.Generic
Imports System.Data.Common

''' <summary>
''' Represents table information to be used in SuperScript
''' </summary>
Public Class TableInfo
    Public Property ObjectSchema As String
    Public Property ObjectName As String
    ''' <summary>
    ''' Stored separately. Nothing here keeps it in step with ObjectSchema and ObjectName.
    ''' </summary>
    Public Property QualifiedName As String
    Public Property ObjectDesc As String
    Public Property ObjectType As String
    Public Property DefaultSchema As String
    ''' <summary>
    ''' Nothing until it is set.
    ''' </summary>
    Public Property Columns As List(Of DataBaseColumn)
End Class
