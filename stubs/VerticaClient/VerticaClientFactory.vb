''' <summary>
''' STAND-IN for the Vertica ADO.NET driver, which no package registry serves. Each connection is
''' handed on to Npgsql, so a PostgreSQL server with a v_catalog schema answers for Vertica.
''' Vertica's User keyword is read as Npgsql's Username. Register it as "Vertica".
''' </summary>
Public NotInheritable Class VerticaClientFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New VerticaClientFactory()

    Public Overrides Function CreateConnection() As DbConnection
        Return New VerticaConnection()
    End Function

    Public Overrides Function CreateDataAdapter() As DbDataAdapter
        Return Npgsql.NpgsqlFactory.Instance.CreateDataAdapter()
    End Function

End Class

''' <summary>
''' A connection that does its work through an Npgsql connection.
''' </summary>
Public Class VerticaConnection
    Inherits DbConnection

    Private ReadOnly _inner As New Npgsql.NpgsqlConnection()

    Public Overrides Property ConnectionString As String
        Get
            Return _inner.ConnectionString
        End Get
        Set(value As String)
            Dim builder As New DbConnectionStringBuilder With {.ConnectionString = value}
            Dim oUser As Object = Nothing
            If builder.TryGetValue("User", oUser) Then
                builder.Remove("User")
                builder("Username") = oUser
            End If
            _inner.ConnectionString = builder.ConnectionString
        End Set
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            Return _inner.Database
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return _inner.DataSource
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return _inner.ServerVersion
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return _inner.State
        End Get
    End Property

    Public Overrides Sub Open()
        _inner.Open()
    End Sub

    Public Overrides Sub Close()
        _inner.Close()
    End Sub

    Public Overrides Sub ChangeDatabase(databaseName As String)
        _inner.ChangeDatabase(databaseName)
    End Sub

    Public Overrides Function GetSchema() As DataTable
        Return _inner.GetSchema()
    End Function

    Public Overrides Function GetSchema(collectionName As String) As DataTable
        Return _inner.GetSchema(collectionName)
    End Function

    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        Return _inner.BeginTransaction(isolationLevel)
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return _inner.CreateCommand()
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _inner.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
