Imports CMSDLL.DatabaseLayer
Imports System.Data.SqlClient
Imports System.Web.UI
Imports IGWebAppSecure
Imports iControls

''' <summary>
''' Wraps the data-layer calls SQLReadDs, SQLNonQueryWithIdentity, SQLReadTopI, SQLScalar and
''' SQLFillTable, passing each of them the shared ConnStr, which must be set before any wrapper
''' runs. ReadSQL, ExecSQLNonQuery, ExecSQLScalar and ExecSQLDR then give HandleError the module
''' name, method name and SQL text. The rest helps build SQL text: SQLQuotes and SQLValue turn
''' values into literals by DBType, AddUpdField and AddInsertField append those literals to SET or
''' INSERT lists, and the NZ functions turn Nothing or DBNull into defaults.
''' </summary>
Module modData

    Public CallingPage As Page
        ''' <summary>
        ''' Module fields are shared, so this single connection string serves every caller in the
        ''' process.
        ''' </summary>
        Public ConnStr As String

    Private Dim previousTimer As Integer = 0

    ''' <summary>
    ''' Chooses the literal form in SQLQuotes and SQLValue; in SQLQuotes, DBShortDateTime falls to
    ''' the quoted 200-character case.
    ''' </summary>
    Public Enum DBType
        DBString = 0
        DBStringN = 1
        DBNumeric = 2
        DBDate = 3
        DBShortDateTime = 4
    End Enum

    ''' <summary>
    ''' Returns the DataSet from SQLReadDs with cmdTimer passed on, 120 by default against 240 in
    ''' the other wrappers.
    ''' </summary>
    Public Function ReadSQL(ByVal cmdSQL As String, Optional ByVal cmdTimer As Integer = 120, Optional ByVal DebugMsg As Boolean = False, Optional ByVal DebugLogNo As Integer = 0) As DataSet
        Dim SQLstr As String
        SQLstr = cmdSQL

        Dim TimeStart As DateTime = Date.Now
        Dim tmpDS As DataSet = SQLReadDs(ConnStr, SQLstr, cmdTimer)
        Dim TimeDiff As TimeSpan = Date.Now - TimeStart

        HandleError(ConnStr, "modData", "ReadSQL", SQLstr)
        Return tmpDS
    End Function

    ''' <summary>
    ''' Returns SQLNonQueryWithIdentity's result, which btnSearch_Click uses as the inserted row
    ''' count; lLastIdentity is passed by reference for the data layer to fill.
    ''' </summary>
    Public Function ExecSQLNonQuery(ByVal cmdSQL As String,
                                    Optional ByVal cmdTimer As Integer = 240,
                                    Optional ByVal DebugMsg As Boolean = False,
                                    Optional ByRef lLastIdentity As String = "") As Integer
        Dim SQLstr As String
        SQLstr = cmdSQL

        Dim TimeStart As DateTime = Date.Now
        Dim tmpI As Integer = SQLNonQueryWithIdentity(ConnStr, SQLstr, lLastIdentity, cmdTimer)
        Dim TimeDiff As TimeSpan = Date.Now - TimeStart

        HandleError(ConnStr, "modData", "ExecSQLNonQuery_Short", SQLstr)
        Return tmpI
    End Function
#Region "Common Functions"
    ''' <summary>
    ''' sWhere must include its WHERE keyword. With Count(LoginID) the text is SELECT TOP 1
    ''' Count(LoginID) + 1 As NextBatch FROM tblKBShortlist WHERE …, and the NextBatch column is
    ''' read back.
    ''' </summary>
    Public Function GetNextNo(ByVal sField As String, ByVal sTable As String, ByVal sWhere As String, Optional ByVal cmdTimer As Integer = 240) As Integer
        Dim strSQL As String

        strSQL = "SELECT TOP 1 " & sField & " + 1 As NextBatch FROM " & sTable & " " & sWhere
        Return SQLReadTopI(ConnStr, strSQL, "NextBatch", 1, cmdTimer)
    End Function

    ''' <summary>
    ''' For DBStringN, any character above code 128 adds the N prefix: O'Brien gives 'O''Brien',
    ''' while text containing é (233) gives N'…'. Text is cut to 400 characters, or 200 for the
    ''' other quoted types, before quotes are doubled. DBNumeric and DBDate come back unquoted.
    ''' </summary>
    Public Function SQLQuotes(ByVal psString As String, Optional ByVal DBType As DBType = DBType.DBStringN) As String
        Dim lHasMultipleBytes As Boolean = False
        If DBType = DBType.DBStringN Then
            For lIterator As Integer = 0 To Len(psString) - 1
                If AscW(psString(lIterator)) > 128 Or AscW(psString(lIterator)) < 0 Then
                    lHasMultipleBytes = True
                End If
            Next
        End If
        Select Case DBType
            Case DBType.DBDate
                SQLQuotes = "" & sTrim(psString) + ""
            Case DBType.DBNumeric
                SQLQuotes = "" & sTrim(psString) + ""
            Case DBType.DBStringN
                Dim lPrefix As String = ""
                If lHasMultipleBytes Then
                    lPrefix = "N"
                End If
                SQLQuotes = lPrefix & "'" + sTrim(Replace(Left(psString, 400), "'", "''")) + "'"
            Case Else
                SQLQuotes = "'" + sTrim(Replace(Left(psString, 200), "'", "''")) + "'"
        End Select
    End Function
    ''' <summary>The first column of the first row, or Nothing when there is no row or value.</summary>
    Public Function ExecSQLScalar(ByVal cmdSQL As String, Optional ByVal cmdTimer As Integer = 240, Optional ByVal DebugMsg As Boolean = False, Optional ByRef ErrMsg As String = "") As Object
        Dim tmpO As Object = SQLScalar(ConnStr, cmdSQL, cmdTimer)
        HandleError(ConnStr, "modData", "ExecSQLScalar", cmdSQL)
        ' DBNull becomes Nothing, so callers need only one test.
        If IsDBNull(tmpO) Then Return Nothing
        Return tmpO
    End Function

    ''' <summary>Fills dt (made when Nothing) with the rows of cmdSQL and returns their count.</summary>
    Public Function ExecSQLDR(ByVal cmdSQL As String, ByRef dt As DataTable, Optional ByVal cmdTimer As Integer = 240, Optional ByVal DebugMsg As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
        If dt Is Nothing Then dt = New DataTable
        Dim tmpI As Integer = SQLFillTable(ConnStr, cmdSQL, dt, cmdTimer)
        HandleError(ConnStr, "modData", "ExecSQLDR", cmdSQL)
        ' A negative count from SQLFillTable is reported as 0.
        Return Math.Max(tmpI, 0)
    End Function

    Public Function NZStr(ByVal Value As Object, Optional ByVal DefaultValue As String = "") As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return DefaultValue
        Return CStr(Value)
    End Function

    Public Function NZInt(ByVal Value As Object, Optional ByVal DefaultValue As Integer = 0) As Integer
        ' "12" gives 12, while "abc" or DBNull gives DefaultValue; CInt rounds halves to even, so
        ' "2.5" gives 2.
        If Value Is Nothing OrElse IsDBNull(Value) OrElse Not IsNumeric(Value) Then Return DefaultValue
        Return CInt(Value)
    End Function

    Public Function NZDate(ByVal Value As Object, Optional ByVal DefaultValue As Date = Nothing) As Date
        ' The default of Nothing is Date.MinValue, which SQLValue writes as NULL.
        If Value Is Nothing OrElse IsDBNull(Value) OrElse Not IsDate(Value) Then Return DefaultValue
        Return CDate(Value)
    End Function

    ''' <summary>The text with all but its letters and digits left out.</summary>
    Public Function OnlyAlphaNum(ByVal Value As String) As String
        ' Only ASCII letters and digits survive, so é-12 gives 12, and Nothing gives an empty
        ' string.
        Return System.Text.RegularExpressions.Regex.Replace(NZStr(Value), "[^A-Za-z0-9]", "")
    End Function

    ''' <summary>The value as a SQL literal of its type; NULL when it is empty.</summary>
    Private Function SQLValue(ByVal Value As Object, ByVal DBType As DBType) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return "NULL"
        Select Case DBType
            Case DBType.DBNumeric
                If CStr(Value) = "" Then Return "NULL"
                ' The invariant culture keeps 1.5 as 1.5 whatever the server's culture is.
                Return Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)
            Case DBType.DBDate, DBType.DBShortDateTime
                ' Date.MinValue counts as empty, matching NZDate's default.
                If CStr(Value) = "" OrElse CDate(Value) = Date.MinValue Then Return "NULL"
                ' DBShortDateTime also gets the full time.
                Return "'" & Format(CDate(Value), "yyyy-MM-dd HH:mm:ss") & "'"
            Case Else
                Return SQLQuotes(CStr(Value), DBType)
        End Select
    End Function

    ''' <summary>Adds "FieldName=value" to an UPDATE's SET list. An empty value writes NULL when NullIfEmpty, else it is left out.</summary>
    Public Sub AddUpdField(ByRef SQLUpdFields As String, ByVal Value As Object, ByVal FieldName As String, ByVal DBType As DBType, Optional ByVal NullIfEmpty As Boolean = True)
        Dim strVal As String = SQLValue(Value, DBType)
        ' A string value never yields a bare NULL, because SQLQuotes quotes it.
        If strVal = "NULL" And Not NullIfEmpty Then Exit Sub
        ' Starting from an empty list, 5 as DBNumeric for Qty gives Qty=5, and a following Name of
        ' x gives Qty=5, Name='x'.
        SQLUpdFields &= IIf(Len(SQLUpdFields) > 0, ", ", "") & FieldName & "=" & strVal
    End Sub

    ''' <summary>Adds a column and its value to an INSERT's lists; an empty value is left out, so the column's default applies.</summary>
    Public Sub AddInsertField(ByRef SQLInsFlds As String, ByRef SQLInsVals As String, ByVal Value As Object, ByVal FieldName As String, ByVal DBType As DBType)
        Dim strVal As String = SQLValue(Value, DBType)
        If strVal = "NULL" Then Exit Sub
        SQLInsFlds &= IIf(Len(SQLInsFlds) > 0, ", ", "") & FieldName
        ' Qty 5 followed by Name x gives the fields Qty, Name and the values 5, 'x', which the
        ' caller places in INSERT INTO t (…) VALUES (…).
        SQLInsVals &= IIf(Len(SQLInsVals) > 0, ", ", "") & strVal
    End Sub
#End Region
#Region "Generic DropDown Controls populations"
#End Region
End Module
