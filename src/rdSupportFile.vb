''' <summary>
''' Finds support files for an application folder, looking in _SupportFiles first and then in a
''' folder chosen by the file type.
''' </summary>
Friend Class rdSupportFile
	Friend Enum SupportFileType
		StyleSheet
		IncHTML
		Script
		Image
		DataXML
		Template
	End Enum

    '*******************************************************************************************************************
	'* This file holds a small number of functions that are pure duplicates of the corresponding functions in the 
	'* main site that use the DLL rdCoreFunctions
    '*******************************************************************************************************************
    Friend Shared Function getLocalPath(ByVal fileName As String, ByVal localAppPath As String, ByVal suppFileType As SupportFileType, ByVal slash As Char, ByVal sID As String) As String
        ' Adds the separator so the concatenations below form valid paths. For example, "C:\App"
        ' becomes "C:\App\".
        If Not localAppPath.EndsWith(slash) Then
            localAppPath = localAppPath + slash
        End If

        'First check  _SupportFiles
        If System.IO.File.Exists(localAppPath + "_SupportFiles" + slash + fileName) Then
            Return localAppPath + "_SupportFiles" + slash + fileName
        End If

        'SupportFiles have moved to _SupportFiles, but for some reason, the application is coming up in an interestingly simplified
        'form from metadata, which is outmoded and transitionary.  That way, previous localAppPaths will still be able to locate to
        'the supportFiles.  
        Select Case suppFileType
            ' Except for Script, these cases return the type folder path without checking that the
            ' file exists there.
            Case SupportFileType.StyleSheet
                Return localAppPath & "_StyleSheets" & slash & fileName

            Case SupportFileType.IncHTML
                Return localAppPath & "_IncHtmls" & slash & fileName

            Case SupportFileType.Script
                ' Script looks in the application's _Scripts folder, then in the parent folder's
                ' _Scripts, and throws if neither has the file. The error message includes sID.
                If System.IO.File.Exists(localAppPath & "_Scripts" & slash & fileName) Then
                    Return localAppPath & "_Scripts" & slash & fileName
                Else
                    If System.IO.File.Exists(localAppPath & ".." & slash & "_Scripts" & slash & fileName) Then
                        Return localAppPath & ".." & slash & "_Scripts" & slash & fileName
                    End If
                End If

                'throw an error here.  It had to have been a missing ScriptFile file for the Script to end up at null.
                Throw New Exception("The ""ScriptFile"" file was not found for Script " & sID & ".")

            Case SupportFileType.Image
                Return localAppPath & "_Images" & slash & fileName

            Case SupportFileType.Template
                Return localAppPath & "_Templates" & slash & fileName

            Case SupportFileType.DataXML
                Return localAppPath & "_DataXMLs" & slash & fileName

            ' Any value outside the enum falls back to _Templates.
            Case Else
                Return localAppPath & "_Templates" & slash & fileName
        End Select

    End Function

    '*******************************************************************************************************************
    Friend Shared Function getRelativeWebPath(ByVal fileName As String, ByVal localAppPath As String, _
                                                    ByVal suppFileType As SupportFileType) As String
        'returns just SupportFilesish/fileName where SupportFilesish is for example _Images/
        'used for linking fom filesystem or Items rather than the rdo for better transportability and development
        If fileName.Contains("//") Then
            'full path on disk or web path, just use it directly.  This is a file or exe reference hyperlink.
            Return fileName
        End If

        Dim slash As String = rdState.GetSlash()

        If Not localAppPath.EndsWith(slash) Then
            localAppPath = localAppPath & slash
        End If

        Dim suppFilePath As String

        ' Drops any query string before the file checks, so "chart.png?v=2" is looked up and
        ' returned as "chart.png".
        If fileName.Contains("?") Then
            fileName = fileName.Split("?"c)(0)
        End If

        If System.IO.File.Exists(localAppPath & "_SupportFiles" & slash & fileName) Then
            suppFilePath = "_SupportFiles/"
        Else
            ' Unlike getLocalPath, this picks the type folder without checking that the file is
            ' there.
            Select Case suppFileType
                Case SupportFileType.StyleSheet
                    suppFilePath = "_StyleSheets/"

                Case SupportFileType.IncHTML
                    suppFilePath = "_IncHtmls/"

                Case SupportFileType.Script
                    suppFilePath = "_Scripts/"

                Case SupportFileType.Image
                    suppFilePath = "_Images/"

                Case SupportFileType.Template
                    suppFilePath = "_Templates/"

                Case SupportFileType.DataXML
                    suppFilePath = "_DataXMLs/"

                Case Else
                    suppFilePath = "_Templates/"
            End Select
        End If
  
        'Now we've identified where it SHOULD be according to the new location plan.  If it is there, we're good to go, otherwise
        'if the old style location within the VA exists, return that instead.
        If Not IO.File.Exists(localAppPath & suppFilePath & fileName) AndAlso IO.File.Exists(localAppPath & fileName) Then
            ' If the file is missing from the chosen folder but sits directly in the application
            ' folder, the bare file name is returned.
            Return fileName
        End If

        ' Web paths always use "/", so the result looks like "_Images/logo.png" whatever the disk
        ' separator is.
        Return suppFilePath & fileName

    End Function

End Class
