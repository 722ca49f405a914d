<Collection("Servers")>
Public Class TokenTests

    <Fact>
    Public Sub DateTokenIsReplacedBeforeConnecting_UnknownTokenStays()
        Dim element = Servers.Element("<Connection Type=""PostgreSQL"" Label=""@Request.x~"" PostgreSQLConnectionString=""" &
                                      Servers.PostgreSqlConnectionString & ";Application Name=load @Date.Today~;"" />")
        Dim provider As New PostgreSqlDataBaseProvider With {.ConnectionElement = element}
        Dim message As String = Nothing
        Assert.True(provider.TestConnection(message), message)
        ' rdState formats the date as yyyy-MM-dd.
        Assert.EndsWith("Application Name=load " & Date.Today.ToString("yyyy-MM-dd") & ";", element.GetAttribute("PostgreSQLConnectionString"))
        ' rdState knows only @Date tokens, so @Request.x~ keeps its text.
        Assert.Equal("@Request.x~", element.GetAttribute("Label"))
    End Sub

End Class
