' Finds @-prefixed, ~-terminated tokens such as @Request.id~ in a string and splits each into
' type, encodings, sub-type and name. The constructor builds a regex from the allowed type names
' and passes each match to subAddToken, which appends a Token to Tokens. A token whose body holds
' another token is re-parsed by a second Tokenizer, and that result replaces the entry.
Imports System.Text.RegularExpressions


Friend Class Tokenizer
    ''' <summary>
    ''' Holds the concatenated Text of each token accepted under bUniqueValuesOnly, searched by
    ''' substring, so uniqueness holds per instance.
    ''' </summary>
    Private sUniqueTokenList As String = ""

    ''' <summary>
    ''' Text is the whole match with @ and ~; Type is the word after @; Encodings are the
    ''' !-separated words before the first period; SubType and Name come from the rest.
    ''' </summary>
    Friend Structure Token
        Dim Text As String
        Dim Type As String
        Dim SubType As String
        Dim Name As String
        Dim DoubleQuoted As Boolean
        Dim SingleQuoted As Boolean
        Dim NestedToken As Boolean
        Dim Encodings() As String
    End Structure

    Public Tokens() As Token = {}

    Friend Sub New(ByVal TokenString As String, _
                   Optional ByVal MaxTokens As Integer = 999999, _
                   Optional ByVal LookForBracketingQuotes As Boolean = False, _
                   Optional ByVal TokenList() As String = Nothing, _
                   Optional ByVal bUniqueValuesOnly As Boolean = False)

        Dim m As Match
        Dim sTokenListRegExPattern As String

        If IsNothing(TokenString) Then Exit Sub
        If TokenString.Length = 0 Then Exit Sub
        If Not TokenString.Contains("@") Then Exit Sub

        If IsNothing(TokenList) Then
            sTokenListRegExPattern = "Application" & _
                                     "|Constant|ConstantJScript|ConstantJScriptLink" & _
                                     "|Constants|ConstantsJScript|ConstantsJScriptLink" & _
                                     "|Data|DataJScriptLink|DataJScriptParam|DataJScript|DataJScriptXml|DataHrefLink|DataIndex|Date" & _
                                     "|Function|Functions" & _
                                     "|Session|SessionHtmlEncoded|SessionXmlEncoded|SessionJScript|SessionJScriptLink" & _
                                     "|Cookie|CookieJScript|CookieJScriptLink" & _
                                     "|LinkParams" & _
                                     "|Repeat" & _
                                     "|Request|RequestHtmlEncoded|RequestHrefLink|RequestJScript|RequestJScriptLink|RequestJScriptFormLink|RequestJScriptProcessLink|RequestXmlEncoded|RequestJScriptXml|RequestJScriptAppDevLink" & _
                                     "|SingleQuote|SingleQuoteXmlEncoded" & _
                                     "|CommaDelimitNumbers|CommaDelimitText" & _
                                     "|Task|Summary|Procedure" & _
                                     "|Local|LocalJScript|LocalJScriptLink|LocalJScriptButton|LocalHtmlEncoded|LocalXmlEncoded|LocalJScriptXml|LocalHrefLink"
        Else
            ' Replaces the default names; nested Tokenizers built in subAddToken get no list and
            ' so use the default.
            sTokenListRegExPattern = Join(TokenList, "|")
        End If

        ' Matches @, a listed name, then ! plus encodings up to the first period or a plain
        ' period, then non-tilde text and ~. Backtracking lets @ConstantJScript.x~ match
        ' ConstantJScript after Constant fails on the J.
        sTokenListRegExPattern = "(@(" & sTokenListRegExPattern & ")(\!.+?\.|\.)[^~]+~)"

        If MaxTokens = 1 Then
            m = Regex.Match(TokenString, sTokenListRegExPattern, RegexOptions.None)

            If m.Success Then
                Call subAddToken(TokenString, m.Value, m.Index, LookForBracketingQuotes, bUniqueValuesOnly)
            End If
        Else
            Dim i As Integer
            Dim oMatches As MatchCollection
            oMatches = Regex.Matches(TokenString, sTokenListRegExPattern, RegexOptions.None)
            For Each m In oMatches
                Call subAddToken(TokenString, m.Value, m.Index, LookForBracketingQuotes, bUniqueValuesOnly)
                i = i + 1
                ' Counts matches, not tokens added, so duplicates skipped under bUniqueValuesOnly
                ' still use up the limit; a MaxTokens of zero or less still lets one match
                ' through.
                If i >= MaxTokens Then Exit For
            Next
        End If

    End Sub

    Private Sub subAddToken(ByRef TokenString As String, _
                  ByVal sMatchValue As String, _
                  ByVal nMatchIndex As Integer, _
                  ByVal LookForBracketingQuotes As Boolean, _
                  ByVal bUniqueValuesOnly As Boolean)

        Dim sNameParts() As String
        Dim nTotal As Integer
        Dim i As Integer

        ' The non-tilde run stops only at the next ~, so a token missing its ~ swallows text up to
        ' another token's end.
        If sMatchValue.Length > 500 Then Throw New Exception("A Token variable is too long.  Make sure it has an ending ""~"". It is """ & sMatchValue & """.")

        If bUniqueValuesOnly Then
            If sUniqueTokenList.IndexOf(sMatchValue) <> -1 Then
                'This token was already in the list.
                Exit Sub
            Else
                'This token was new
                sUniqueTokenList = sUniqueTokenList & sMatchValue
            End If
        End If
        ReDim Preserve Tokens(Tokens.Length)
        nTotal = Tokens.Length - 1 'incremented by redim preserve side-effect.

        Tokens(nTotal).Text = sMatchValue

        sNameParts = sMatchValue.Split("."c)

        Dim sEncodedNameParts() As String
        If sNameParts(0).Contains("!") Then
            sEncodedNameParts = sNameParts(0).Split("!"c)
            ' For @Request!A!B.x~ the split gives three parts, so Encodings holds A and B and Type
            ' becomes Request.
            ReDim Tokens(nTotal).Encodings(sEncodedNameParts.Length - 2)
            For i = 1 To sEncodedNameParts.Length - 1
                Tokens(nTotal).Encodings(i - 1) = sEncodedNameParts(i)
            Next
            Tokens(nTotal).Type = sEncodedNameParts(0).Substring(1)
        Else
            ReDim Tokens(nTotal).Encodings(-1)
            Tokens(nTotal).Type = sNameParts(0).Substring(1)
        End If

        Dim oNestedTokenizer As Tokenizer, oSubTypeTokenizer As Tokenizer
        If Tokens(nTotal).Type.StartsWith("Data") Then
            If sNameParts(1).StartsWith("@") Then 'Only forms here are Data.[Table].Column, or Data.!JScript.[Table.Column] data field or a Nested Token
                'This must be a nested token.  Fix the Type and add a new Tokens entry.
                oNestedTokenizer = New  Tokenizer(sMatchValue.Substring(6))
                'should only have one token in here
                If oNestedTokenizer.Tokens.Length = 1 Then
                    ' The inner token replaces this entry, Text included, and Exit Sub skips the
                    ' quote check, so DoubleQuoted and SingleQuoted stay unset.
                    Tokens(nTotal) = oNestedTokenizer.Tokens(0)
                    Tokens(nTotal).NestedToken = True
                    Exit Sub
                End If
            Else
                ' @Data.[Orders].Total~ gives Name [Orders].Total: everything after the first
                ' period, tilde removed.
                Tokens(nTotal).SubType = ""
                'Set the name to this remainder of the Sub-Type and .Column name. Otherwise leave it as the name.
                'Make sure there is one continuous period between the tablename and the column.
                Tokens(nTotal).Name = sMatchValue.Substring(sMatchValue.IndexOf(".") + 1)
                Tokens(nTotal).Name = Tokens(nTotal).Name.Substring(0, Tokens(nTotal).Name.Length - 1) 'Remove the ending tilde
            End If

        ElseIf sNameParts.Length = 3 AndAlso Not sMatchValue.Contains("].[") Then '  Name = Param name
            ' Reached by non-Data tokens with three parts and no ].[; @Session.Grid.Row~ gives
            ' SubType Grid and Name Row.
            Tokens(nTotal).SubType = sNameParts(1)
            Tokens(nTotal).Name = sNameParts(2).Substring(0, sNameParts(2).Length - 1) 'Remove the ending tilde

            If Tokens(nTotal).SubType.Contains("@") Then
                'This is a KeyTrack and the subtype is dynamic and will need to be looked up.
                oSubTypeTokenizer = New  Tokenizer(Tokens(nTotal).SubType & "." & Tokens(nTotal).Name & "~")
                If oSubTypeTokenizer.Tokens.Length = 1 Then
                    Tokens(nTotal) = oSubTypeTokenizer.Tokens(0)
                    Tokens(nTotal).NestedToken = True
                    Exit Sub
                End If
            End If
        Else
            'Part of the name is just part of the name, see below.
            Tokens(nTotal).SubType = ""
            ' @Request.id~ gives Name id; @Local.[a].[b]~, whose ].[ skips the branch above, gives
            ' Name [a].[b].
            Tokens(nTotal).Name = sMatchValue.Substring(sMatchValue.IndexOf(".") + 1)
            'Make sure there is one continuous period between the tablename and the column.
            Tokens(nTotal).Name = Tokens(nTotal).Name.Substring(0, Tokens(nTotal).Name.Length - 1) 'Remove the ending tilde
        End If
        Dim nLenOfTag As Integer
        ' Needs a character on each side: for @Request.id~ wrapped in double quotes, 14
        ' characters, nMatchIndex is 1 and nLenOfTag, the index just past the token, is 13, so
        ' DoubleQuoted is set.
        If LookForBracketingQuotes AndAlso nMatchIndex > 0 Then
            nLenOfTag = nMatchIndex + sMatchValue.Length
            If nLenOfTag < TokenString.Length Then
                If TokenString(nMatchIndex - 1) = """" _
                  AndAlso TokenString.Substring(nLenOfTag, 1) = """" Then
                    Tokens(Tokens.Length - 1).DoubleQuoted = True
                ElseIf TokenString(nMatchIndex - 1) = "'" _
                   AndAlso TokenString.Substring(nLenOfTag, 1) = "'" Then
                    Tokens(Tokens.Length - 1).SingleQuoted = True
                End If
            End If
        End If
    End Sub


End Class
