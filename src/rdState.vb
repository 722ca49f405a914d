''' <summary>
''' The state that token replacement reads. A new state has no request, session or definition
''' behind it, so it knows only the @Date tokens; any other token stays as written.
''' </summary>
Friend Class rdState

    Friend Shared Function GetSlash() As String
        Return IO.Path.DirectorySeparatorChar.ToString()
    End Function

    ''' <summary>
    ''' Replaces each token that Tokenizer finds in sText by its value where this state knows one.
    ''' The other arguments carry encodings and sources that a new state does not have.
    ''' </summary>
    Friend Function sReplaceTokens(ByVal sText As String, ByVal bHtmlEncode As Boolean, ByVal eleDefinition As XmlElement, _
                                   ByVal sID As String, ByVal bJScriptEncode As Boolean, ByVal drData As DataRow, _
                                   ByVal bXmlEncode As Boolean, ByVal bSqlQuote As Boolean, ByVal oRequest As Object) As String
        For Each tok As Tokenizer.Token In New Tokenizer(sText).Tokens
            Dim sValue As String = GetTokenValue(tok)
            If sValue IsNot Nothing Then sText = sText.Replace(tok.Text, sValue)
        Next
        Return sText
    End Function

    Private Function GetTokenValue(ByVal tok As Tokenizer.Token) As String
        If tok.Type <> "Date" Then Return Nothing
        Select Case tok.Name
            Case "Today"
                Return Date.Today.ToString("yyyy-MM-dd")
            Case "Yesterday"
                Return Date.Today.AddDays(-1).ToString("yyyy-MM-dd")
            Case "Tomorrow"
                Return Date.Today.AddDays(1).ToString("yyyy-MM-dd")
            Case Else
                Return Nothing
        End Select
    End Function

End Class
