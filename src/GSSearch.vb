' Parses a free-text query into exact, required (+) and excluded (-) terms, stores them as a new
' search row, then builds and runs one INSERT…SELECT that scores every matching record. Search
' normalizes the text with regular expressions and walks the term list to build SQL fragments
' containing «Fields» and «Points» placeholders. It then reads a lookup table of source|field
' pairs with weights and expands the fragments once per field. Results go to the result table
' under the new search ID, which is returned; on failure it returns 0 and sets strError.
Imports System.Text.RegularExpressions

Module GSSearch
    Friend Function Search(SearchString As String, tblSearch As String, tblResult As String, tblLookup As String, LookupCat As String, KeyField As String, Optional ByRef strError As String = "") As Integer
        ' Returning 0 marks failure, and both early exits rely on this default.
        Search = 0
        Dim m As Match
        ' Quoted phrases become «phrase», leftover quotes and empty «» pairs become spaces, and
        ' runs of whitespace collapse to one; e.g. `say "hi there" "` becomes `say «hi there» `.
        Dim sTemp As String = Regex.Replace(Regex.Replace(Regex.Replace(SearchString, """([^""]*)""", "«$1»"), """|«\s*»", " "), "\s+", " ")
        ' sExact holds the term list, with each term closed by »; the leading » lets every term be
        ' matched as »term» wherever it sits.
        Dim sExact As String = "»"
        m = Regex.Match(sTemp, "«([^»]+)»")
        While m.Success
            ' Duplicates are compared case-insensitively, so "Cat" and "cat" are stored once.
            If Not Regex.IsMatch(sExact, "»" + Regex.Escape(m.Groups(1).Value) + "»", RegexOptions.IgnoreCase) Then
                sExact = sExact + m.Groups(1).Value + "»"
            End If
            ' The phrase is removed from sTemp so its words are not picked up again as loose words
            ' below.
            sTemp = Replace(sTemp, "«" + m.Groups(1).Value + "»", "", 1, 1)
            m = m.NextMatch()
        End While
        m = Regex.Match(sTemp, "(\+([^+ ]+))")
        While m.Success
            ' A +word that already exists in plain or required form is rewritten as required
            ' rather than added twice.
            If Not Regex.IsMatch(sExact, "»\+?" + Regex.Escape(m.Groups(2).Value) + "»", RegexOptions.IgnoreCase) Then
                sExact = sExact + m.Groups(1).Value + "»"
            Else
                sExact = Regex.Replace(sExact, "»\+?" + Regex.Escape(m.Groups(2).Value) + "»", "»" + m.Groups(1).Value + "»", RegexOptions.IgnoreCase)
            End If
            sTemp = Replace(sTemp, m.Groups(1).Value, "", 1, 1)
            m = m.NextMatch()
        End While
        ' The lookbehind takes a minus only at the start of a token, so a hyphenated word such as
        ' "e-mail" stays whole.
        m = Regex.Match(sTemp, "(?<!\S)(-([^ ]+))")
        While m.Success
            If Not Regex.IsMatch(sExact, "»[+\-]?" + Regex.Escape(m.Groups(2).Value) + "»", RegexOptions.IgnoreCase) Then
                sExact = sExact + m.Groups(1).Value + "»"
            Else
                ' The required and excluded forms of one word cancel out: the entry is dropped
                ' entirely, so "+cat -cat" leaves no cat term.
                If Regex.IsMatch(sExact, "»\+" + Regex.Escape(m.Groups(2).Value) + "»", RegexOptions.IgnoreCase) Then
                    sExact = Regex.Replace(sExact, "»\+" + Regex.Escape(m.Groups(2).Value) + "»", "»", RegexOptions.IgnoreCase)
                Else
                    sExact = Regex.Replace(sExact, "»-?" + Regex.Escape(m.Groups(2).Value) + "»", "»" + m.Groups(1).Value + "»", RegexOptions.IgnoreCase)
                End If
            End If
            sTemp = Replace(sTemp, m.Groups(1).Value, "", 1, 1)
            m = m.NextMatch()
        End While
        ' Padding with spaces lets single-character words and the listed stop words match at
        ' either end before they are stripped; e.g. " the cat " leaves "cat".
        Dim sRegular As String = Trim(Regex.Replace(" " + sTemp + " ", "\s[^ ]\s|\s(is|are|was|were|the|of)\s", " "))
        Dim sFields, sOR, sAND, sWhere, sSource, sExclude As String
        If Len(sRegular) > 0 Then
            Dim sField As String
            For Each sField In Regex.Split(sRegular, "\s+")
                ' Plain words already present as required or excluded terms are not added again.
                If Not Regex.IsMatch(sExact, "»[+\-]?" + Regex.Escape(sField) + "»", RegexOptions.IgnoreCase) Then
                    sExact = sExact + sField + "»"
                End If
            Next
            If Len(sExact) = 1 Then
                For Each sField In Regex.Split(Trim(sTemp), "\s+")
                    If Not Regex.IsMatch(sExact, "»" + Regex.Escape(sField) + "»", RegexOptions.IgnoreCase) Then
                        sExact = sExact + sField + "»"
                    End If
                Next
            End If
        End If
        Dim sSQL, sLookup As String
        Dim sFieldRiff, sFieldName, sPoints, sBonus, sCond, sBonusRiffs, sORFields As String

        ' Nothing usable remains, for example only stop words or only excluded words, and no search
        ' row is written.
        If Not Regex.IsMatch(sExact, "»[^\-»]") Then
            strError = "Invalid search string. Please refine your search string."
            Exit Function
        End If
        ' SCOPE_IDENTITY returns the identity of the row just inserted in this batch, which
        ' becomes the ID that tags all result rows.
        sSQL = "INSERT INTO " & tblSearch & " (SearchString) Values (" & SQLQuotes(sExact, modData.DBType.DBStringN) & ");SELECT SCOPE_IDENTITY();"

        Dim SearchID As Integer = NZInt(modData.ExecSQLScalar(sSQL, 240, False, ""), 0)
        If SearchID <= 0 Then
            strError = "Error inserting into " & tblSearch
            Exit Function
        End If
        sAND = ""
        sOR = ""
        sFields = ""
        sBonusRiffs = ""
        Dim PointsCount As Integer = 0
        Dim ForceOR As Boolean = False


        ' Dropping the outer » characters before splitting gives one entry per term; e.g.
        ' "»+cat»dog»-fish»" yields "+cat", "dog" and "-fish".
        For Each sCond In Regex.Split(Mid(sExact, 2, Len(sExact) - 2), "»")
            Select Case Left(sCond, 1)
                Case "+"
                    ' Padding both the field and the pattern with spaces makes LIKE match whole
                    ' words only.
                    sAND = sAND + " AND ' '+«Fields»+' ' LIKE " & SQLQuotes("% " + Mid(sCond, 2) + " %", modData.DBType.DBStringN)
                Case "-"
                    sOR = sOR + " OR ' '+«Fields»+' ' LIKE " & SQLQuotes("% " + Mid(sCond, 2) + " %", modData.DBType.DBStringN)
                Case Else
                    sFields &= " OR ' '+«Fields»+' ' LIKE " & SQLQuotes("% " + sCond + " %", modData.DBType.DBStringN)
                    ' Each plain term gets a bonus CASE; its «Points» value is filled in later and
                    ' depends on whether any required terms exist.
                    sBonusRiffs = sBonusRiffs & "+CASE WHEN ' '+«Fields»+' ' LIKE " & SQLQuotes("% " + sCond + " %", modData.DBType.DBStringN) & " THEN «Points» ELSE 0 END"
                    PointsCount = PointsCount + 1
            End Select
        Next


        'If no exact match at all, make search a little more relaxed
        If PointsCount > 0 Then
            sBonusRiffs = Mid(sBonusRiffs, 2)
        Else
            sBonusRiffs = "0"
        End If
        sFieldRiff = sAND
        ' With required terms, the row filter is the AND chain minus its leading " AND ", and each
        ' plain term found adds 5 bonus points.
        If Len(sFieldRiff) > 5 Then
            sFieldRiff = Mid(sFieldRiff, 6)
            sBonusRiffs = Replace(sBonusRiffs, "«Points»", "5")
        Else
            ' Without required terms, the filter is the OR of the plain terms, and bonuses flip to
            ' NOT LIKE so each missing term subtracts part of the field's weight. The sExact check
            ' above guarantees at least one plain term in this branch.
            ForceOR = True
            sFieldRiff = Mid(sFields, 5)
            sBonusRiffs = Replace(sBonusRiffs, " LIKE ", " NOT LIKE ")
        End If
        ' Excluded terms are OR-ed into the filter so that rows containing them are still fetched
        ' and can be flagged by Exclude.
        sFieldRiff = "(" & sFieldRiff & ")" & sOR
        If Len(sOR) > 3 Then
            sOR = Mid(sOR, 4)
        Else
            ' "0" is a sentinel meaning no excluded terms and is tested when the Exclude columns
            ' are built.
            sOR = "0"
        End If
        ' Description holds "source|field" and DispOrder the field's weight; ordering by
        ' Description keeps all fields of one source adjacent, which the grouping loop below
        ' depends on.
        sSQL = "SELECT Description as tblFields, DispOrder as Points FROM " & tblLookup & " WHERE LookupCat = " & SQLQuotes(LookupCat, modData.DBType.DBStringN) & " ORDER BY Description"

        Dim rsFields As New DataTable
        modData.ExecSQLDR(sSQL, rsFields, 240, False, "")
        sSQL = ""
        sSource = ""
        sPoints = ""
        sWhere = ""
        sBonus = ""
        sExclude = ""
        Dim Index As Integer
        For Each row As DataRow In rsFields.Rows
            sLookup = modData.NZStr(row("tblFields"), "")
            Index = InStr(sLookup, "|")
            ' Every Description must contain "|": the text before it is the source table and the
            ' text after it is the column.
            sCond = Left(sLookup, Index - 1)
            sFieldName = Mid(sLookup, Index + 1)
            sFields = Replace(sFieldRiff, "«Fields»", sFieldName)
            sORFields = Replace(sOR, "«Fields»", sFieldName)
            ' Consecutive fields of the same source merge into one SELECT, where points and
            ' bonuses add up and the filters and exclusions are OR-ed.
            If sCond = sSource Then
                If ForceOR Then
                    sPoints = sPoints + "+" + modData.NZStr(row("Points"), "")
                Else
                    sPoints = sPoints + "+CASE WHEN " & sFields & " THEN " & modData.NZStr(row("Points"), "") & " ELSE 0 END"
                End If
                ' In OR mode, a field weighted 100 with 4 plain terms, 3 of them present, scores
                ' 100 + (100 / -4.0) = 75. In AND mode «Points» is already 5, so this replacement
                ' has no effect. The ".0" forces decimal division in SQL.
                sBonus = sBonus + "+" + Replace(Replace(sBonusRiffs, "«Points»", modData.NZStr(row("Points"), "") & " / -" & PointsCount & ".0"), "«Fields»", sFieldName)
                If sORFields <> "0" Then sExclude = sExclude & " OR " & sORFields
                sWhere = sWhere & " OR " & sFields
            Else
                ' A change of source first flushes the previous source's SELECT, then starts new
                ' accumulators.
                If Len(sSource) > 0 Then
                    If sExclude <> "0" Then sExclude = "CASE WHEN " & sExclude & " THEN 1 ELSE 0 END"
                    sSQL = sSQL & " UNION ALL SELECT " + SearchID.ToString + " AS SearchID, " & KeyField & ", " & sPoints _
                        & " AS Points, " & sBonus & " AS Bonus, " & sExclude & " AS Exclude FROM " & sSource _
                        & " WHERE " & sWhere
                End If
                If ForceOR Then
                    sPoints = modData.NZStr(row("Points"), "")
                Else
                    sPoints = "CASE WHEN " & sFields & " THEN " & modData.NZStr(row("Points"), "") & " ELSE 0 END"
                End If
                sBonus = Replace(Replace(sBonusRiffs, "«Points»", modData.NZStr(row("Points"), "") & " / -" & PointsCount & ".0"), "«Fields»", sFieldName)
                sExclude = sORFields
                sWhere = sFields
                sSource = sCond
            End If

        Next
        ' Flushes the last source, which no change of source inside the loop ever reaches.
        If sExclude <> "0" Then sExclude = "CASE WHEN " & sExclude & " THEN 1 ELSE 0 END"
        sSQL = sSQL & " UNION ALL SELECT " + SearchID.ToString + " AS SearchID, " & KeyField & ", " & sPoints _
            & " AS Points, " & sBonus & " AS Bonus, " & sExclude & " AS Exclude FROM " & sSource _
            & " WHERE " & sWhere

        ' Mid(sSQL, 12) strips the leading " UNION ALL ". Points and bonuses are summed per key
        ' across all fields, and HAVING drops any key where any field contained an excluded term.
        sSQL = "INSERT INTO " & tblResult & " (SearchID, " & KeyField & ", PercentMatch) SELECT SearchID, " _
            & KeyField & ", SUM(Points + Bonus) AS PercentMatch FROM (" & Mid(sSQL, 12) _
            & ") tbResult GROUP BY SearchID, " & KeyField & " HAVING SUM(Exclude) = 0"
        modData.ExecSQLNonQuery(sSQL, 240, False, "")
        Search = SearchID
    End Function

End Module
