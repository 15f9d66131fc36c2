' Loads text or HTML files into a rich-text editor, and writes editor content back out as HTML
' files in modKBCore.TempFileDir before handing them to modKBCore routines that attach them to
' nuggets, templates or view templates. Every save wrapper goes through SaveEditorHTML, which
' settles the file name, keeps the path inside the temp directory and cleans characters with
' MakeHTMLSave. The wrappers call the modKBCore step only when a non-empty path comes back.
' Failures are appended as "<LI>" items to a ByRef message string rather than thrown, so callers
' can gather several into one list. The module also extracts keywords from editor text, rewrites
' image URLs that point at the file-access page, and fetches a web page as text.
Imports Telerik.Web.UI
Imports System.Text.RegularExpressions

Partial Module edtFunction

    ''' <summary>
    ''' CanAccessFile fills in the file name and full path. Only .txt, .html and .htm files, in any
    ''' case, are read into edt.Html. Mid drops the leading dot, so ".HTM" becomes "HTM", and a file
    ''' with no extension falls to Case Else. Returns False when access is refused, when the type is
    ''' wrong or when reading fails.
    ''' </summary>
    Friend Function SetEditorHTML(ByVal FileID As Integer, ByRef edt As RadEditor, Optional ByRef strError As String = Nothing) As Boolean
        Dim strFileName As String = ""
        Dim strFullPath As String = ""

        Dim fi As System.IO.FileInfo
        Dim edfContents As System.IO.TextReader
        Dim bln As Boolean

        bln = modKBCore.CanAccessFile(FileID, strFileName, strFullPath, , strError)
        If bln Then
            fi = New System.IO.FileInfo(strFullPath)
            Select Case UCase(Mid(fi.Extension, 2))
                Case "TXT", "HTML", "HTM"
                    ' The handler is armed only here, so an exception raised before this point
                    ' goes to the caller instead of FileErr.
                    On Error GoTo FileErr
                    edfContents = System.IO.File.OpenText(strFullPath)
                    edt.Html = edfContents.ReadToEnd()
                    edfContents.Close()
                    fi = Nothing
                Case Else 'not valid type
                    strError = strError & "<LI>" & strFileName & " is not text/html type and cannot be edited in the Rich text editor"
                    Return False
            End Select
        End If

        Return bln

' Reached when opening or reading fails. The full path is reported, not just the file name.
FileErr:
        strError = strError & "<LI>Error opening " & strFullPath
        Return False

    End Function

    ''' <summary>
    ''' Same flow as SetEditorHTML, except that access to the checked-out copy identified by TempID
    ''' is checked with CanAccessTempFile.
    ''' </summary>
    Friend Function SetTempEditorHTML(ByVal FileID As Integer, ByVal TempID As Integer, ByRef edt As RadEditor, Optional ByRef strError As String = Nothing) As Boolean
        Dim strFileName As String = ""
        Dim strFullPath As String = ""

        Dim fi As System.IO.FileInfo
        Dim edfContents As System.IO.TextReader
        Dim bln As Boolean

        bln = modKBCore.CanAccessTempFile(FileID, TempID, strFileName, strFullPath, , strError)
        If bln Then
            fi = New System.IO.FileInfo(strFullPath)
            Select Case UCase(Mid(fi.Extension, 2))
                Case "TXT", "HTML", "HTM"
                    On Error GoTo FileErr
                    edfContents = System.IO.File.OpenText(strFullPath)
                    edt.Html = edfContents.ReadToEnd()
                    edfContents.Close()
                    fi = Nothing
                Case Else 'not valid type
                    strError = strError & "<LI>" & strFileName & " is not text/html type and cannot be edited in the Rich text editor"
                    Return False
            End Select
        End If

        Return bln

FileErr:
        strError = strError & "<LI>Error opening " & strFullPath
        Return False

    End Function


    ''' <summary>
    ''' Returns the full path written, or "" on any failure, and "" is what every wrapper tests with
    ''' Len. Naming examples: "notes.htm" is kept, "notes.doc" becomes "notes.doc.html", "readme"
    ''' becomes "readme.html", and Nothing becomes DefaultFileName &amp; ".html".
    ''' </summary>
    Friend Function SaveEditorHTML(ByVal edt As RadEditor, ByVal DefaultFileName As String, Optional ByVal FileName As String = Nothing, Optional ByRef ErrMsgs As String = "") As String
        Dim strFilePath As String
        Dim wr As System.IO.TextWriter

        On Error GoTo FileErr

        If Not (FileName Is Nothing) Then
            ' The pattern takes the text after the last dot. "a.b.HTM" gives "HTM", while a name
            ' ending in a dot fails to match, because [^.]+ needs at least one character, and so
            ' gets ".html".
            Dim m As Match = Regex.Match(FileName, "\.(?<ext>[^.]+)$")
            If m.Success Then
                Select Case UCase(m.Groups("ext").ToString)
                    Case "TXT", "HTML", "HTM"
                    Case Else
                        FileName = FileName & ".html"
                End Select
            Else
                FileName = FileName & ".html"
            End If
        Else
            FileName = DefaultFileName & ".html"
        End If

        strFilePath = modKBCore.TempFileDir & "\" & FileName
        ' A name holding "..\" segments or a rooted path resolves outside the temp directory. It
        ' is refused here before any file is created.
        If Not IsInTempFileDir(strFilePath) Then
            ErrMsgs = ErrMsgs & "<LI>Error saving " & FileName
            Return ""
        End If
        ' CreateText overwrites an existing file, so two saves with the same name replace each
        ' other.
        wr = System.IO.File.CreateText(strFilePath)
        wr.Write(MakeHTMLSave(edt.Content))
        wr.Close()
        wr = Nothing

        Return strFilePath

FileErr:
        ErrMsgs = ErrMsgs & "<LI>Error saving " & FileName
        Return ""
    End Function

    ''' <summary>
    ''' Identical rules to the editor overload; only the source of the content differs, a string
    ''' here instead of edt.Content.
    ''' </summary>
    Friend Function SaveEditorHTML(ByVal HTML As String, ByVal DefaultFileName As String, Optional ByVal FileName As String = Nothing, Optional ByRef ErrMsgs As String = "") As String
        Dim strFilePath As String
        Dim wr As System.IO.TextWriter

        On Error GoTo FileErr

        If Not (FileName Is Nothing) Then
            Dim m As Match = Regex.Match(FileName, "\.(?<ext>[^.]+)$")
            If m.Success Then
                Select Case UCase(m.Groups("ext").ToString)
                    Case "TXT", "HTML", "HTM"
                    Case Else
                        FileName = FileName & ".html"
                End Select
            Else
                FileName = FileName & ".html"
            End If
        Else
            FileName = DefaultFileName & ".html"
        End If

        strFilePath = modKBCore.TempFileDir & "\" & FileName
        If Not IsInTempFileDir(strFilePath) Then
            ErrMsgs = ErrMsgs & "<LI>Error saving " & FileName
            Return ""
        End If
        wr = System.IO.File.CreateText(strFilePath)
        wr.Write(MakeHTMLSave(HTML))
        wr.Close()
        wr = Nothing

        Return strFilePath

FileErr:
        ErrMsgs = ErrMsgs & "<LI>Error saving " & FileName
        Return ""
    End Function

    ''' <summary>
    ''' The trailing "\" is added before resolving so that a sibling such as "C:\Data\Temp2\a.html"
    ''' does not pass the prefix test for base "C:\Data\Temp\". The comparison ignores case,
    ''' matching Windows paths.
    ''' </summary>
    Private Function IsInTempFileDir(ByVal strFilePath As String) As Boolean
        Dim strBase As String = System.IO.Path.GetFullPath(modKBCore.TempFileDir & "\")
        Return System.IO.Path.GetFullPath(strFilePath).StartsWith(strBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Saves under the default name "DefaultView" and swaps the file into temp nugget TempID.
    ''' Returns the ID from ReplaceTempNuggetFile, or 0 when the save failed. FileName is passed on
    ''' as the caller gave it, not with ".html" added, because SaveEditorHTML takes it ByVal.
    ''' </summary>
    Friend Function SaveTempNuggetEditorHTML(ByVal HTML As String, ByVal TempID As Integer, ByVal FileID As Integer, ByVal Details As String, Optional ByVal FileName As String = Nothing, Optional ByVal PageOrder As Integer = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Short = -1, Optional ByRef ErrMsgs As String = "") As Integer
        Dim strFilePath As String
        Dim retFileID As Integer = 0

        strFilePath = SaveEditorHTML(HTML, "DefaultView", FileName, ErrMsgs)
        If Len(strFilePath) > 0 Then
            retFileID = modKBCore.ReplaceTempNuggetFile(TempID, FileID, FileName, strFilePath, Details, PageOrder, PageName, FileType, True, ErrMsgs)
        End If

        Return retFileID
    End Function

    ''' <summary>
    ''' The default name is built from InfoID and Version; for example, 42 and "1.0" give
    ''' "Default_42_1.0.html". The file is added to the nugget as a new file.
    ''' </summary>
    Friend Function SaveNuggetEditorHTML(ByVal HTML As String, ByVal InfoID As Integer, ByVal Version As String, ByVal Details As String, Optional ByVal FileName As String = Nothing, Optional ByVal PageOrder As Integer = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Short = -1, Optional ByRef ErrMsgs As String = "") As Integer
        Dim strFilePath As String
        Dim retFileID As Integer = 0
        strFilePath = SaveEditorHTML(HTML, "Default_" & InfoID & "_" & Version, FileName, ErrMsgs)
        If Len(strFilePath) > 0 Then
            retFileID = modKBCore.UploadNuggetFile(strFilePath, InfoID, Version, Details, PageOrder, PageName, FileType, ErrMsgs)
        End If

        Return retFileID
    End Function

    ''' <summary>
    ''' Uses the same default naming, but the saved file replaces the existing nugget file FileID.
    ''' </summary>
    Friend Function SaveOverNuggetEditorHTML(ByVal HTML As String, ByVal InfoID As Integer, ByVal Version As String, ByVal FileID As Integer, ByVal Details As String, Optional ByVal FileName As String = Nothing, Optional ByVal PageOrder As Integer = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Short = -1, Optional ByRef ErrMsgs As String = "") As Integer
        Dim strFilePath As String
        Dim retFileID As Integer = 0
        strFilePath = SaveEditorHTML(HTML, "Default_" & InfoID & "_" & Version, FileName, ErrMsgs)
        If Len(strFilePath) > 0 Then
            retFileID = modKBCore.ReplaceNuggetFile(InfoID, Version, FileID, FileName, strFilePath, Details, PageOrder, PageName, FileType, ErrMsgs)
        End If

        Return retFileID
    End Function

    ''' <summary>
    ''' Overloads without a FileID upload a new template file and return its ID, or 0 on failure.
    ''' Overloads with a FileID replace a file and return a Boolean instead.
    ''' </summary>
    Friend Function SaveTemplateEditorHTML(ByVal edt As RadEditor, ByVal TemplateID As String, ByVal Details As String, Optional ByVal FileName As String = Nothing, Optional ByVal PageOrder As Integer = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Short = -1, Optional ByRef ErrMsgs As String = "") As Integer
        Dim strFilePath As String
        Dim retFileID As Integer = 0

        strFilePath = SaveEditorHTML(edt, "Default_" & TemplateID, FileName, ErrMsgs)
        If Len(strFilePath) > 0 Then
            retFileID = modKBCore.UploadTemplateFile(strFilePath, TemplateID, Details, PageOrder, PageName, FileType, ErrMsgs)
        End If

        Return retFileID
    End Function

    ''' <summary>
    ''' File details are updated only after ReplaceTemplateFile succeeds, so a failed replace leaves
    ''' the stored details untouched.
    ''' </summary>
    Friend Function SaveTemplateEditorHTML(ByVal edt As RadEditor, ByVal TemplateID As String, ByVal FileID As Integer, ByVal Details As String, Optional ByVal FileName As String = Nothing, Optional ByVal PageOrder As Integer = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Short = -1, Optional ByRef ErrMsgs As String = "") As Boolean
        Dim strFilePath As String
        Dim bln As Boolean = False
        strFilePath = SaveEditorHTML(edt, "Default_" & TemplateID, FileName, ErrMsgs)
        If Len(strFilePath) > 0 Then
            bln = modKBCore.ReplaceTemplateFile(strFilePath, FileID, TemplateID, ErrMsgs)
            If bln Then bln = modKBCore.UpdTemplateFileDetails(TemplateID, FileID, Details, PageOrder, PageName, FileType, ErrMsgs)
        End If

        Return bln
    End Function

    Friend Function SaveTemplateEditorHTML(ByVal HTML As String, ByVal TemplateID As String, ByVal Details As String, Optional ByVal FileName As String = Nothing, Optional ByVal PageOrder As Integer = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Short = -1, Optional ByRef ErrMsgs As String = "") As Integer
        Dim strFilePath As String
        Dim retFileID As Integer = 0

        strFilePath = SaveEditorHTML(HTML, "Default_" & TemplateID, FileName, ErrMsgs)
        If Len(strFilePath) > 0 Then
            retFileID = modKBCore.UploadTemplateFile(strFilePath, TemplateID, Details, PageOrder, PageName, FileType, ErrMsgs)
        End If

        Return retFileID
    End Function

    ''' <summary>
    ''' String-content twin of the replace overload above, with the same two-step order.
    ''' </summary>
    Friend Function SaveTemplateEditorHTML(ByVal HTML As String, ByVal TemplateID As String, ByVal FileID As Integer, ByVal Details As String, Optional ByVal FileName As String = Nothing, Optional ByVal PageOrder As Integer = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Short = -1, Optional ByRef ErrMsgs As String = "") As Boolean
        Dim strFilePath As String
        Dim bln As Boolean = False
        strFilePath = SaveEditorHTML(HTML, "Default_" & TemplateID, FileName, ErrMsgs)
        If Len(strFilePath) > 0 Then
            bln = modKBCore.ReplaceTemplateFile(strFilePath, FileID, TemplateID, ErrMsgs)
            If bln Then bln = modKBCore.UpdTemplateFileDetails(TemplateID, FileID, Details, PageOrder, PageName, FileType, ErrMsgs)
        End If

        Return bln
    End Function

    ''' <summary>
    ''' Default name "ViewTemplate_&lt;ID&gt;.html". The view template is replaced if it already
    ''' exists and added otherwise. AddViewTemplate receives the caller's FileName, which may be
    ''' Nothing.
    ''' </summary>
    Friend Function SaveViewTemplateEditorHTML(ByVal edt As RadEditor, ByVal ViewTemplateID As String, Optional ByVal FileName As String = Nothing, Optional ByRef ErrMsgs As String = "") As Boolean
        Dim strFilePath As String
        Dim bln As Boolean = False
        strFilePath = SaveEditorHTML(edt, "ViewTemplate_" & ViewTemplateID, FileName, ErrMsgs)
        If Len(strFilePath) > 0 Then
            If modKBCore.ChkViewTemplateExists(ViewTemplateID) Then
                bln = modKBCore.ReplaceViewTemplateFile(strFilePath, ViewTemplateID, ErrMsgs)
            Else
                bln = modKBCore.AddViewTemplate(ViewTemplateID, strFilePath, FileName, ErrMsgs)
            End If
        End If

        Return bln
    End Function

    ''' <summary>
    ''' Scores each distinct word by occurrences divided by length and keeps the
    ''' NumOfKeyWordsToReturn words with the lowest scores. In "data data model", data scores
    ''' 2/4=0.5 and model 1/5=0.2. The returned order is insertion order, not score order. With a
    ''' count of 0 or less, nothing is added, because no positive score is below the starting
    ''' maximum of 0.
    ''' </summary>
    Friend Function GenerateKeyWords(ByVal edt As RadEditor, Optional ByVal NumOfKeyWordsToReturn As Integer = 10, Optional ByRef strError As String = "") As ArrayList
        Dim strContent As String
        Dim strCurrWord As String
        Dim intCnt As Integer
        Dim objMatch As MatchCollection
        Dim intMaxRatio As Double
        Dim intIndexOfMinWord As Integer
        Dim cpArrWords As ArrayList
        Dim cpArrRatio As ArrayList
        Dim cpArrRatio2 As ArrayList

        ' Only letters, digits and single spaces survive, with one padding space at each end. So
        ' every word sits between two spaces and can go into the regex pattern below unescaped.
        ' Text with no word left gives an empty list and the warning below.
        strContent = " " & Trim(Regex.Replace(Regex.Replace(Replace(Replace(edt.Text, Chr(13), " "), Chr(10), " "), "[^a-zA-Z0-9 ]", " "), "\s+", " ")) & " "

        intCnt = 2
        intMaxRatio = 0
        intIndexOfMinWord = -1
        cpArrWords = New ArrayList
        cpArrRatio = New ArrayList

        ' Each pass takes the word starting at position 2, counts it, then removes all its
        ' occurrences. Replacing with one space keeps the leading space, so the next word again
        ' starts at position 2.
        Do While Len(Trim(strContent)) > 0 'match all of the words in the string
            strCurrWord = Mid(strContent, intCnt, InStr(intCnt + 1, strContent, " ", vbTextCompare) - intCnt)
            ' Matching is case-sensitive, so "Data" and "data" count as different words.
            objMatch = Regex.Matches(strContent, " " & strCurrWord & " ")
            If cpArrWords.Count < NumOfKeyWordsToReturn Then
                cpArrWords.Add(strCurrWord)
                cpArrRatio.Add(objMatch.Count / Len(strCurrWord))

                If objMatch.Count / Len(strCurrWord) > intMaxRatio Then
                    intMaxRatio = objMatch.Count / Len(strCurrWord)
                    intIndexOfMinWord = cpArrWords.Count - 1
                End If
            Else
                ' intIndexOfMinWord actually holds the index of the highest score. Once the list
                ' is full, a new word replaces that entry only if it scores strictly lower; ties
                ' do not replace.
                If intMaxRatio > objMatch.Count / Len(strCurrWord) Then
                    cpArrWords.RemoveAt(intIndexOfMinWord)
                    cpArrRatio.RemoveAt(intIndexOfMinWord)

                    cpArrWords.Add(strCurrWord)
                    cpArrRatio.Add(objMatch.Count / Len(strCurrWord))

                    cpArrRatio2 = cpArrRatio.Clone
                    cpArrRatio2.Sort()
                    ' The list holds exactly NumOfKeyWordsToReturn entries here, so the last
                    ' sorted item is the highest score. IndexOf finds the first entry with that
                    ' score.
                    intMaxRatio = cpArrRatio2(NumOfKeyWordsToReturn - 1)
                    intIndexOfMinWord = cpArrRatio.IndexOf(intMaxRatio)
                End If
            End If

            strContent = Replace(strContent, " " & strCurrWord & " ", " ")
        Loop

        ' The shorter list is still returned; only a warning is added.
        If NumOfKeyWordsToReturn > cpArrWords.Count Then
            strError = strError & "<LI>There is insufficient word(s) to form " & NumOfKeyWordsToReturn & " of keyword(s)."
        End If

        Return cpArrWords
    End Function

    ''' <summary>
    ''' For each img whose src contains the local FileAccess.aspx URL, swaps that prefix for the
    ''' host chosen by the mode and makes the query carry iid=InfoID and vn=Version. ExternalAccess
    ''' uses AppIP over http, and Embedded uses EmailAppIP with the current request's scheme. Any
    ''' other mode leaves protocol and host empty.
    ''' </summary>
    Friend Function CompleteImgSrcDescriptor(ByVal HTML As String, ByVal InfoID As Integer, ByVal Version As String, ByVal CompleteImgSrcMode As modKBCore.CompleteImgSrcDescriptorMode) As String
        Dim img As Match
        Dim strImgTagCurr As String
        Dim strEmbeddedImgTagDesired As String
        Dim p As Short
        Dim strReplace As String
        Dim strReplaceUrl As String = GetAbsPath(True, False) & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx"
        Dim strInfoIDWithinImgTagCurr As String
        Dim strVersionWithinImgTagCurr As String
        Dim strReplacePartialUrl As String = ""
        Dim strProtocol As String = ""

        Select Case CompleteImgSrcMode
            Case modKBCore.CompleteImgSrcDescriptorMode.ExternalAccess
                strReplacePartialUrl = iContact.iContact.AppIP
                strProtocol = "http://"
            Case modKBCore.CompleteImgSrcDescriptorMode.Embedded
                strReplacePartialUrl = iContact.iContact.EmailAppIP
                strProtocol = System.Web.HttpContext.Current.Request.Url.Scheme & System.Uri.SchemeDelimiter
        End Select

        strReplace = strProtocol & strReplacePartialUrl & iContact.iContact.AppName & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx"

        ' The capture includes src= and both quotes, so Right(...,1) is the closing quote, and
        ' text inserted before it lands inside the attribute value.
        img = Regex.Match(HTML, "\<img[^>]*(?<imgsrc>src=['""]{1}[^'""]+['""]{1})[^>]*/?>")
        Do While img.Success
            strImgTagCurr = img.Groups("imgsrc").ToString

            ' p counts from the start of the captured text. A URL at the start of the value, for
            ' example, sits after the five characters src=".
            p = InStr(strImgTagCurr, strReplaceUrl)  'start pos of ...<contact app path>/iKB/InfoNugget/ExtFunc/FileAccess.aspx
            If p > 0 Then  '=0 means not found
                Dim imgTagEnd As Integer
                strEmbeddedImgTagDesired = strImgTagCurr

                'Take the proto if found in <contact app path> or ignore if at other position ,such as path to image, etc
                Select Case p
                    Case 1
                        strEmbeddedImgTagDesired = Replace(strEmbeddedImgTagDesired, strReplaceUrl, strReplace)
                    Case Else
                        ' Example: src="<local>/iKB/InfoNugget/ExtFunc/FileAccess.aspx?fid=3"
                        ' becomes src=" & strReplace & ?fid=3", dropping anything before the
                        ' matched URL.
                        strEmbeddedImgTagDesired = Left(strEmbeddedImgTagDesired, 5) & strReplace & Mid(strEmbeddedImgTagDesired, p + Len(strReplaceUrl))
                End Select

                ' Later replacements start after the "?" so that only the query string is touched.
                imgTagEnd = InStr(strEmbeddedImgTagDesired, "?")

                'Next take the iid if found (there should always be one each since only iKB/InfoNugget/ExtFunc/FileAccess.aspx is expected here
                strInfoIDWithinImgTagCurr = Regex.Replace(strImgTagCurr, ".*[?&]iid=(\d+).*", "$1")
                ' When no iid=digits is found, Regex.Replace returns the whole src text unchanged,
                ' not an empty string.
                If Len(strInfoIDWithinImgTagCurr) < 1 Then
                    ' Example: ...?fid=3" becomes ...?fid=3&iid=42".
                    strEmbeddedImgTagDesired = Left(strEmbeddedImgTagDesired, Len(strEmbeddedImgTagDesired) - 1) & "&iid=" & InfoID & Right(strEmbeddedImgTagDesired, 1)
                ElseIf NZInt(strInfoIDWithinImgTagCurr, 0) <> InfoID Then
                    'Just take the 1st match
                    If InStr(imgTagEnd + 1, strEmbeddedImgTagDesired, "iid=") Then
                        ' VB Replace with a start position returns only the text from that
                        ' position onward, so the part up to the "?" is put back in front.
                        strEmbeddedImgTagDesired = Left(strEmbeddedImgTagDesired, imgTagEnd) & Replace(strEmbeddedImgTagDesired, "iid=" & strInfoIDWithinImgTagCurr, "iid=" & InfoID, imgTagEnd + 1)
                    Else
                        strEmbeddedImgTagDesired = Left(strEmbeddedImgTagDesired, Len(strEmbeddedImgTagDesired) - 1) & "&iid=" & InfoID & Right(strEmbeddedImgTagDesired, 1)
                    End If
                End If

                'Take the Version if found (if not given a version number then nuggeteditor_View.ascx will determine version internally)
                strVersionWithinImgTagCurr = Regex.Replace(strImgTagCurr, ".*[?&](vn=[^&'""]*).*", "$1")
                ' A vn= that is empty or differs from Version, ignoring case, is rewritten; a
                ' missing vn is appended before the closing quote, for example &vn=2".
                If Left(strVersionWithinImgTagCurr, 3) = "vn=" Then
                    If Len(strVersionWithinImgTagCurr) = 3 Or LCase(strVersionWithinImgTagCurr) <> "vn=" & LCase(Version) Then
                        strEmbeddedImgTagDesired = Left(strEmbeddedImgTagDesired, imgTagEnd) & Replace(strEmbeddedImgTagDesired, strVersionWithinImgTagCurr, "vn=" & Version, imgTagEnd + 1)
                    End If
                Else
                    strEmbeddedImgTagDesired = Left(strEmbeddedImgTagDesired, Len(strEmbeddedImgTagDesired) - 1) & "&vn=" & Version & Right(strEmbeddedImgTagDesired, 1)
                End If

                ' Every identical src in HTML changes at once. The loop keeps walking matches of
                ' the original string, because each Match keeps its own input.
                HTML = Replace(HTML, strImgTagCurr, strEmbeddedImgTagDesired)
            End If

            img = img.NextMatch
        Loop

        Return HTML
    End Function


    ''' <summary>
    ''' Returns the response body, or whatever was read before a failure. Errors append the number
    ''' and description with "&lt;br&gt;" rather than throwing.
    ''' </summary>
    Friend Function GetWebPage(ByVal strUrl As String, ByRef strResultMsg As String) As String
        On Error GoTo UrlErr
        Dim myWebRequest As System.Net.WebRequest
        Dim myWebResponse As System.Net.WebResponse
        Dim reader As System.IO.StreamReader
        Dim strResults As String = ""

        myWebRequest = System.Net.WebRequest.Create(strUrl)
        myWebResponse = myWebRequest.GetResponse()
        reader = New System.IO.StreamReader(myWebResponse.GetResponseStream())
        strResults = strResults & reader.ReadToEnd
        reader.Close()
' Shared exit: the error path jumps back here, so both paths return strResults.
UrlExit:
        myWebRequest = Nothing
        myWebResponse = Nothing
        reader = Nothing

        Return strResults

UrlErr:
        strResultMsg = strResultMsg & "Error " & Err.Number & " during URL retrieve: " & Err.Description & "<br>"
        GoTo UrlExit
    End Function

    ''' <summary>
    ''' Chr maps codes 128–255 through the thread's ANSI code page, so which characters match
    ''' depends on that page. The bullet becomes an "&lt;li&gt;" tag, not a text character. Both
    ''' SaveEditorHTML overloads run content through this before writing.
    ''' </summary>
    Friend Function MakeHTMLSave(ByVal HTML As String) As String
        'convert invalid characters to proper replacements so does not reveal as invalid characters from tools like TechSmith Camtaisa
        '‘ (Left single quotation	145	010010001)
        '’ (Right single quotation mark	146	010010010)
        '“ (Left double quote	147	010010011)
        '” (Right double quote	148	010010100)
        '• (Bullet	149	010010101)
        '– (En Dash	150	010010110)
        MakeHTMLSave = Replace(Replace(Replace(Replace(Replace(Replace(HTML, Chr(145), "'"), Chr(146), "'"), Chr(147), """"), Chr(148), """"), Chr(149), "<li>"), Chr(150), "-")
    End Function


End Module
