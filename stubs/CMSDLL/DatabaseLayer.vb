' Stand-in for the CMSDLL database layer: runs the app's T-SQL on PostgreSQL through Npgsql.
' Each statement is rewritten where PostgreSQL cannot take it (see RewriteSQL); the rest comes
' from src/App_Data/compat.sql. Failures are kept per thread and reported by HandleError.
Imports System.Diagnostics
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql

Namespace CMSDLL
    Public Module DatabaseLayer

        <ThreadStatic> Private LastErr As Exception
        <ThreadStatic> Private LastSent As String

        Public Function sTrim(ByVal s As String) As String
            If s Is Nothing Then Return ""
            Return s.Trim()
        End Function

        ''' <summary>Every result set of the batch, or Nothing on failure.</summary>
        Public Function SQLReadDs(ByVal ConnStr As String, ByVal SQL As String, Optional ByVal Timeout As Integer = 120) As DataSet
            Dim ds As New DataSet
            If Run(ConnStr, SQL, Timeout, ds) < 0 Then Return Nothing
            Return ds
        End Function

        ''' <summary>Rows affected (-1 on failure). LastIdentity is the identity made by an INSERT of the batch, else "".</summary>
        Public Function SQLNonQueryWithIdentity(ByVal ConnStr As String, ByVal SQL As String, ByRef LastIdentity As String, Optional ByVal Timeout As Integer = 240) As Integer
            Return Run(ConnStr, SQL, Timeout, New DataSet, LastIdentity)
        End Function

        ''' <summary>The first row's FieldName as an Integer, or DefaultValue.</summary>
        Public Function SQLReadTopI(ByVal ConnStr As String, ByVal SQL As String, ByVal FieldName As String, ByVal DefaultValue As Integer, Optional ByVal Timeout As Integer = 120) As Integer
            Dim dt As DataTable = Nothing
            If SQLFillTable(ConnStr, SQL, dt, Timeout) > 0 AndAlso dt.Columns.Contains(FieldName) AndAlso Not IsDBNull(dt.Rows(0)(FieldName)) Then
                Return CInt(dt.Rows(0)(FieldName))
            End If
            Return DefaultValue
        End Function

        ''' <summary>First value of the first result set (as SqlCommand.ExecuteScalar); Nothing when no row, a null, or a failure.</summary>
        Public Function SQLScalar(ByVal ConnStr As String, ByVal SQL As String, Optional ByVal Timeout As Integer = 240) As Object
            Dim ds As New DataSet
            If Run(ConnStr, SQL, Timeout, ds) < 0 OrElse ds.Tables.Count = 0 Then Return Nothing
            Dim dt As DataTable = ds.Tables(0)
            ' Unlike SqlCommand.ExecuteScalar, which returns DBNull.Value when the first column of
            ' the first row is null, this stub returns Nothing for that case, the same as for no
            ' rows or a failure. A caller therefore cannot tell a null value from an empty result.
            If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then Return Nothing
            Return dt.Rows(0)(0)
        End Function

        ''' <summary>Appends the first result set to dt (made when Nothing); returns its row count, -1 on failure.</summary>
        Public Function SQLFillTable(ByVal ConnStr As String, ByVal SQL As String, ByRef dt As DataTable, Optional ByVal Timeout As Integer = 240) As Integer
            Dim ds As New DataSet
            If Run(ConnStr, SQL, Timeout, ds) < 0 Then Return -1
            If dt Is Nothing Then dt = New DataTable
            If ds.Tables.Count = 0 Then Return 0
            Dim src As DataTable = ds.Tables(0)
            For Each c As DataColumn In src.Columns
                If Not dt.Columns.Contains(c.ColumnName) Then dt.Columns.Add(c.ColumnName, c.DataType)
            Next
            For Each r As DataRow In src.Rows
                Dim nr As DataRow = dt.NewRow()
                For Each c As DataColumn In src.Columns
                    nr(c.ColumnName) = r(c)
                Next
                dt.Rows.Add(nr)
            Next
            Return src.Rows.Count
        End Function

        ''' <summary>Writes the calling thread's last failure, with its SQL, to Trace and stderr, and clears it.</summary>
        Public Sub HandleError(ByVal ConnStr As String, ByVal ModuleName As String, ByVal ProcName As String, ByVal SQL As String)
            If LastErr Is Nothing Then Return
            Dim msg As String = "DatabaseLayer error in " & ModuleName & "." & ProcName & ": " & LastErr.Message &
                vbLf & "  SQL: " & SQL & vbLf & "  sent: " & LastSent
            Trace.WriteLine(msg)
            Console.Error.WriteLine(msg)
            LastErr = Nothing
        End Sub

        ''' <summary>The batch as PostgreSQL statements joined by ";". An IF batch becomes a DO block.</summary>
        Public Function RewriteSQL(ByVal sql As String) As String
            Return String.Join(";" & vbLf, Statements(Lex(sql)).Select(Function(s) Rewrite(s)))
        End Function

        ' ---- running ----

        Private Function Run(ByVal ConnStr As String, ByVal SQL As String, ByVal Timeout As Integer, ByVal ds As DataSet, Optional ByRef Identity As String = Nothing) As Integer
            LastErr = Nothing
            LastSent = ""
            Identity = ""
            Try
                Using cn As New NpgsqlConnection(ConnStr)
                    cn.Open()
                    Dim n As Integer = 0
                    For Each st In Statements(Lex(SQL))
                        n += RunOne(cn, st, Timeout, ds)
                    Next
                    If Regex.IsMatch(SQL, "\bINSERT\b", RegexOptions.IgnoreCase) Then
                        ' Empty when no identity was made on this connection. No exception is caught here: under Mono,
                        ' the end of a Catch can raise again the abort of an earlier Response.End on the same thread.
                        Using cmd As New NpgsqlCommand("SELECT scope_identity()", cn)
                            Identity = Convert.ToString(cmd.ExecuteScalar())
                        End Using
                    End If
                    Return n
                End Using
            Catch ex As Exception
                LastErr = ex
                Return -1
            End Try
        End Function

        ' One statement. An IF is decided here so that the branch's row count comes back, as on SQL Server.
        Private Function RunOne(ByVal cn As NpgsqlConnection, ByVal t As List(Of String), ByVal Timeout As Integer, ByVal ds As DataSet) As Integer
            Dim f = SplitIf(t)
            If f IsNot Nothing Then
                Dim c As New DataSet
                RunOne(cn, Lex("SELECT CASE WHEN " & Txt(f(0)) & " THEN 1 ELSE 0 END"), Timeout, c)
                Dim branch = If(CInt(c.Tables(0).Rows(0)(0)) = 1, f(1), f(2))
                Return If(branch.Count = 0, 0, RunOne(cn, branch, Timeout, ds))
            End If
            LastSent = Rewrite(t)
            Using cmd As New NpgsqlCommand(LastSent, cn)
                cmd.CommandTimeout = Timeout
                Using rd = cmd.ExecuteReader()
                    If rd.FieldCount = 0 Then Return Math.Max(rd.RecordsAffected, 0)
                    ds.Tables.Add(ReadTable(rd, t, ds.Tables.Count))
                    Return 0
                End Using
            End Using
        End Function

        ' PostgreSQL folds names to lower case; a column takes back the spelling the SQL gave it.
        Private Function ReadTable(ByVal rd As NpgsqlDataReader, ByVal t As List(Of String), ByVal index As Integer) As DataTable
            Dim dt As New DataTable(If(index = 0, "Table", "Table" & index))
            Dim names As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each w In t
                If IsWord(w) AndAlso Not names.ContainsKey(w) Then names(w) = w
            Next
            For i = 0 To rd.FieldCount - 1
                Dim nm As String = rd.GetName(i)
                If nm = "?column?" Then nm = "Column" & (i + 1)
                If names.ContainsKey(nm) Then nm = names(nm)
                Dim u As String = nm, k As Integer = 0
                Do While dt.Columns.Contains(u)
                    k += 1
                    u = nm & k
                Loop
                dt.Columns.Add(u, rd.GetFieldType(i))
            Next
            Dim vals(rd.FieldCount - 1) As Object
            Do While rd.Read()
                rd.GetValues(vals)
                dt.Rows.Add(vals)
            Loop
            Return dt
        End Function

        ' ---- rewriting ----

        Private Function Rewrite(ByVal t As List(Of String)) As String
            t = Trimmed(t)
            If t.Count = 0 Then Return ""
            If SplitIf(t) IsNot Nothing Then Return "DO $$BEGIN " & PlIf(t) & "; END$$"
            Select Case Up(t(0))
                Case "UPDATE" : Return RewriteUpdate(t)
                Case "DELETE" : Return RewriteDelete(t)
            End Select
            Return Emit(t, 0, t.Count)
        End Function

        Private Function PlIf(ByVal t As List(Of String)) As String
            Dim f = SplitIf(t)
            If f Is Nothing Then Return Rewrite(t)
            Dim s As String = "IF " & Emit(f(0), 0, f(0).Count).Trim() & " THEN " & PlIf(f(1)) & ";"
            If f(2).Count > 0 Then s &= " ELSE " & PlIf(f(2)) & ";"
            Return s & " END IF"
        End Function

        ' IF cond stmt [ELSE stmt] -> {cond, then, else}; Nothing when t is no IF.
        Private Function SplitIf(ByVal t As List(Of String)) As List(Of List(Of String))
            t = Trimmed(t)
            If t.Count = 0 OrElse Up(t(0)) <> "IF" Then Return Nothing
            Dim d As Integer = 0, cases As Integer = 0, thenAt As Integer = -1, elseAt As Integer = t.Count
            For i = 1 To t.Count - 1
                Dim w As String = Up(t(i))
                If w = "(" Then d += 1
                If w = ")" Then d -= 1
                If d <> 0 Then Continue For
                If thenAt < 0 Then
                    If w = "INSERT" OrElse w = "UPDATE" OrElse w = "DELETE" OrElse w = "SELECT" OrElse w = "IF" Then thenAt = i
                Else
                    If w = "CASE" Then cases += 1
                    If w = "END" Then cases -= 1
                    If w = "ELSE" AndAlso cases = 0 Then
                        elseAt = i
                        Exit For
                    End If
                End If
            Next
            If thenAt < 0 Then Return Nothing
            Dim e As Integer = Math.Min(elseAt + 1, t.Count)
            Return New List(Of List(Of String)) From {
                Trimmed(t.GetRange(1, thenAt - 1)), Trimmed(t.GetRange(thenAt, elseAt - thenAt)), Trimmed(t.GetRange(e, t.Count - e))}
        End Function

        ' UPDATE x SET .. FROM x [a] JOIN y ON c [WHERE w] -> UPDATE x [AS a] SET .. FROM y WHERE (c) AND (w)
        Private Function RewriteUpdate(ByVal t As List(Of String)) As String
            Dim n As Integer = t.Count
            Dim iSet As Integer = Find(t, 0, n, "SET")
            Dim iFrom As Integer = If(iSet < 0, -1, Find(t, iSet, n, "FROM"))
            If iFrom < 0 Then Return Emit(t, 0, n)
            Dim iWhere As Integer = Find(t, iFrom, n, "WHERE")
            If iWhere < 0 Then iWhere = n
            Dim tgt As String = Up(t(NextIdx(t, 0)))
            Dim p = FromJoin(t, iFrom, iWhere)
            If p Is Nothing OrElse (Up(p(0)) <> tgt AndAlso Up(p(1)) <> tgt) Then Return Emit(t, 0, n)
            Return "UPDATE " & p(0) & If(p(1) = "", "", " AS " & p(1)) & " " & Emit(t, iSet, iFrom).Trim() &
                " FROM " & p(2) & " WHERE (" & p(3) & ")" & AndWhere(t, iWhere)
        End Function

        ' DELETE x FROM x [a] JOIN y ON c [WHERE w] -> DELETE FROM x [a] USING y WHERE (c) AND (w)
        Private Function RewriteDelete(ByVal t As List(Of String)) As String
            Dim n As Integer = t.Count, k As Integer = NextIdx(t, 0)
            If k >= n OrElse Up(t(k)) = "FROM" Then Return Emit(t, 0, n)
            Dim iFrom As Integer = Find(t, k, n, "FROM")
            If iFrom < 0 Then Return "DELETE FROM " & Emit(t, k, n)
            Dim iWhere As Integer = Find(t, iFrom, n, "WHERE")
            If iWhere < 0 Then iWhere = n
            Dim p = FromJoin(t, iFrom, iWhere)
            If p Is Nothing Then Return "DELETE " & Emit(t, iFrom, n)
            Return "DELETE FROM " & p(0) & If(p(1) = "", "", " " & p(1)) & " USING " & p(2) &
                " WHERE (" & p(3) & ")" & AndWhere(t, iWhere)
        End Function

        ' FROM a [alias] [INNER] JOIN b ON c [more joins] -> {a, alias, "b [more joins]", c}
        Private Function FromJoin(ByVal t As List(Of String), ByVal iFrom As Integer, ByVal iEnd As Integer) As String()
            Dim k As Integer = NextIdx(t, iFrom)
            If k >= iEnd Then Return Nothing
            Dim al As String = "", k2 As Integer = NextIdx(t, k)
            If k2 < iEnd AndAlso Up(t(k2)) = "AS" Then k2 = NextIdx(t, k2)
            If k2 < iEnd AndAlso IsWord(t(k2)) AndAlso Not JoinWords.Contains(Up(t(k2))) Then al = t(k2)
            Dim iJoin As Integer = Find(t, k, iEnd, "JOIN")
            Dim iOn As Integer = If(iJoin < 0, -1, Find(t, iJoin, iEnd, "ON"))
            If iOn < 0 Then Return Nothing
            Dim iNext As Integer = Find(t, iOn + 1, iEnd, "JOIN")
            Dim condEnd As Integer = iEnd
            If iNext >= 0 Then
                condEnd = iNext
                Do While condEnd > iOn + 1 AndAlso (IsSpace(t(condEnd - 1)) OrElse JoinWords.Contains(Up(t(condEnd - 1))))
                    condEnd -= 1
                Loop
            End If
            Return {t(k), al, (Emit(t, iJoin + 1, iOn) & Emit(t, condEnd, iEnd)).Trim(), Emit(t, iOn + 1, condEnd).Trim()}
        End Function

        Private ReadOnly JoinWords As String() = {"INNER", "LEFT", "RIGHT", "FULL", "OUTER", "CROSS", "JOIN", "ON", "WHERE", "SET"}

        Private Function AndWhere(ByVal t As List(Of String), ByVal iWhere As Integer) As String
            If iWhere >= t.Count Then Return ""
            Return " AND (" & Emit(t, iWhere + 1, t.Count).Trim() & ")"
        End Function

        ' Tokens a..b-1 as PostgreSQL: TOP n moves to a LIMIT at the end of its SELECT, and
        ' CONVERT, DATEADD and NVARCHAR(n) are rewritten. Parentheses are handled recursively.
        Private Function Emit(ByVal t As List(Of String), ByVal a As Integer, ByVal b As Integer) As String
            Dim sb As New StringBuilder, limit As String = Nothing, selAt As Integer = 0
            Dim i As Integer = a
            Do While i < b
                Dim w As String = Up(t(i)), nx As Integer = NextIdx(t, i)
                Dim isCall As Boolean = nx < b AndAlso t(nx) = "("
                If w = "(" Then
                    Dim j As Integer = Close(t, i, b)
                    sb.Append("(").Append(Emit(t, i + 1, j)).Append(")")
                    i = j + 1
                ElseIf isCall AndAlso (w = "CONVERT" OrElse w = "DATEADD") Then
                    Dim j As Integer = Close(t, nx, b)
                    sb.Append(Func(w, Args(t, nx + 1, j)))
                    i = j + 1
                ElseIf isCall AndAlso w = "NVARCHAR" Then
                    sb.Append(t(i))
                    i = Close(t, nx, b) + 1
                ElseIf w = "SELECT" Then
                    Dim at As Integer = sb.Length, k As Integer = nx
                    sb.Append(t(i))
                    i += 1
                    If k < b AndAlso Up(t(k)) = "DISTINCT" Then k = NextIdx(t, k)
                    Dim v As Integer = NextIdx(t, k)
                    If k < b AndAlso Up(t(k)) = "TOP" AndAlso v < b Then
                        If k <> nx Then sb.Append(" ").Append(t(nx))
                        If t(v) = "(" Then
                            Dim j As Integer = Close(t, v, b)
                            limit = Emit(t, v + 1, j).Trim()
                            i = j + 1
                        Else
                            limit = t(v)
                            i = v + 1
                        End If
                        selAt = at
                    End If
                ElseIf limit IsNot Nothing AndAlso (w = "UNION" OrElse w = "EXCEPT" OrElse w = "INTERSECT") Then
                    sb.Insert(selAt, "(").Append(" LIMIT " & limit & ") ").Append(t(i))
                    limit = Nothing
                    i += 1
                Else
                    sb.Append(t(i))
                    i += 1
                End If
            Loop
            If limit IsNot Nothing Then sb.Append(" LIMIT " & limit)
            Return sb.ToString()
        End Function

        Private Function Func(ByVal w As String, ByVal a As List(Of String)) As String
            If w = "DATEADD" AndAlso a.Count = 3 Then
                Dim unit As String
                Select Case Up(a(0))
                    Case "DD", "D", "DAY" : unit = "day"
                    Case "MM", "M", "MONTH" : unit = "month"
                    Case "YY", "YYYY", "YEAR" : unit = "year"
                    Case "HH", "HOUR" : unit = "hour"
                    Case "MI", "N", "MINUTE" : unit = "minute"
                    Case Else : unit = a(0)
                End Select
                Return "(" & a(2) & " + (" & a(1) & ") * interval '1 " & unit & "')"
            End If
            If w = "CONVERT" AndAlso a.Count >= 2 Then
                If a.Count > 2 AndAlso a(2) = "106" Then Return "to_char(" & a(1) & ", 'DD Mon YYYY')"
                If Up(a(0)) = "INT" OrElse Up(a(0)) = "INTEGER" Then Return "cvt_int(" & a(1) & ")"
                Return "CAST(" & a(1) & " AS " & a(0) & ")"
            End If
            Return w & "(" & String.Join(", ", a) & ")"
        End Function

        ' Top-level comma-separated arguments of tokens a..b-1, each rewritten.
        Private Function Args(ByVal t As List(Of String), ByVal a As Integer, ByVal b As Integer) As List(Of String)
            Dim r As New List(Of String), d As Integer = 0, s As Integer = a
            For i = a To b - 1
                If t(i) = "(" Then d += 1
                If t(i) = ")" Then d -= 1
                If t(i) = "," AndAlso d = 0 Then
                    r.Add(Emit(t, s, i).Trim())
                    s = i + 1
                End If
            Next
            r.Add(Emit(t, s, b).Trim())
            Return r
        End Function

        ' ---- tokens ----

        ' Words, string literals ('..', N'.. loses its N), [names] (become plain names),
        ' whitespace runs and single characters. Joining the tokens gives the SQL back.
        Private Function Lex(ByVal s As String) As List(Of String)
            Dim t As New List(Of String), i As Integer = 0
            Do While i < s.Length
                Dim c As Char = s(i), j As Integer = i + 1
                If c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso j < s.Length AndAlso s(j) = "'"c) Then
                    If c <> "'"c Then
                        i = j
                        j += 1
                    End If
                    Do While j < s.Length AndAlso Not (s(j) = "'"c AndAlso (j + 1 >= s.Length OrElse s(j + 1) <> "'"c))
                        j += If(s(j) = "'"c, 2, 1)
                    Loop
                    j = Math.Min(j + 1, s.Length)
                ElseIf c = "["c Then
                    Dim e As Integer = s.IndexOf("]"c, i)
                    If e < 0 Then e = s.Length
                    Dim nm As String = s.Substring(i + 1, e - i - 1)
                    t.Add(If(Regex.IsMatch(nm, "^\w+$"), nm, """" & nm & """"))
                    i = Math.Min(e + 1, s.Length)
                    Continue Do
                ElseIf c = """"c Then
                    j = s.IndexOf(""""c, j) + 1
                    If j = 0 Then j = s.Length
                ElseIf Char.IsWhiteSpace(c) Then
                    Do While j < s.Length AndAlso Char.IsWhiteSpace(s(j))
                        j += 1
                    Loop
                ElseIf IsWordChar(c) Then
                    Do While j < s.Length AndAlso IsWordChar(s(j))
                        j += 1
                    Loop
                End If
                t.Add(s.Substring(i, j - i))
                i = j
            Loop
            Return t
        End Function

        Private Function Statements(ByVal t As List(Of String)) As List(Of List(Of String))
            Dim r As New List(Of List(Of String)), cur As New List(Of String)
            For Each w In t
                If w = ";" Then
                    r.Add(Trimmed(cur))
                    cur = New List(Of String)
                Else
                    cur.Add(w)
                End If
            Next
            r.Add(Trimmed(cur))
            Return r.Where(Function(x) x.Count > 0).ToList()
        End Function

        Private Function Trimmed(ByVal t As List(Of String)) As List(Of String)
            Dim a As Integer = 0, b As Integer = t.Count
            Do While a < b AndAlso IsSpace(t(a))
                a += 1
            Loop
            Do While b > a AndAlso IsSpace(t(b - 1))
                b -= 1
            Loop
            Return t.GetRange(a, b - a)
        End Function

        ' First token in a..b-1 outside parentheses equal to kw, or -1.
        Private Function Find(ByVal t As List(Of String), ByVal a As Integer, ByVal b As Integer, ByVal kw As String) As Integer
            Dim d As Integer = 0
            For i = a To b - 1
                If t(i) = "(" Then d += 1
                If t(i) = ")" Then d -= 1
                If d = 0 AndAlso Up(t(i)) = kw Then Return i
            Next
            Return -1
        End Function

        ' The ")" closing the "(" at i, or b.
        Private Function Close(ByVal t As List(Of String), ByVal i As Integer, ByVal b As Integer) As Integer
            Dim d As Integer = 0
            For j = i To b - 1
                If t(j) = "(" Then d += 1
                If t(j) = ")" Then d -= 1
                If d = 0 Then Return j
            Next
            Return b
        End Function

        Private Function NextIdx(ByVal t As List(Of String), ByVal i As Integer) As Integer
            Dim j As Integer = i + 1
            Do While j < t.Count AndAlso IsSpace(t(j))
                j += 1
            Loop
            Return j
        End Function

        Private Function Txt(ByVal t As List(Of String)) As String
            Return String.Concat(t)
        End Function

        Private Function Up(ByVal s As String) As String
            Return s.ToUpperInvariant()
        End Function

        Private Function IsSpace(ByVal s As String) As Boolean
            Return s.Length > 0 AndAlso Char.IsWhiteSpace(s(0))
        End Function

        Private Function IsWord(ByVal s As String) As Boolean
            Return s.Length > 0 AndAlso (Char.IsLetter(s(0)) OrElse s(0) = "_"c OrElse s(0) = "@"c OrElse s(0) = "#"c)
        End Function

        Private Function IsWordChar(ByVal c As Char) As Boolean
            Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c
        End Function

    End Module
End Namespace
