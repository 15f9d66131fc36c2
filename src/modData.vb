Imports CMSDLL.DatabaseLayer
Imports System.Data.SqlClient
Imports System.Web.UI
Imports IGWebAppSecure
Imports iControls

Module modData

    Public CallingPage As Page
        Public ConnStr As String

    Private Dim previousTimer As Integer = 0

    Public Enum DBType
        DBString = 0
        DBStringN = 1
        DBNumeric = 2
        DBDate = 3
    End Enum

    Public Function ReadSQL(ByVal cmdSQL As String, Optional ByVal cmdTimer As Integer = 120, Optional ByVal DebugMsg As Boolean = False, Optional ByVal DebugLogNo As Integer = 0) As DataSet
        Dim SQLstr As String
        SQLstr = cmdSQL

        Dim TimeStart As DateTime = Date.Now
        Dim tmpDS As DataSet = SQLReadDs(ConnStr, SQLstr, cmdTimer)
        Dim TimeDiff As TimeSpan = Date.Now - TimeStart

        HandleError(ConnStr, "modData", "ReadSQL", SQLstr)
        Return tmpDS
    End Function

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
    Public Function GetNextNo(ByVal sField As String, ByVal sTable As String, ByVal sWhere As String, Optional ByVal cmdTimer As Integer = 240) As Integer
        Dim strSQL As String

        strSQL = "SELECT TOP 1 " & sField & " + 1 As NextBatch FROM " & sTable & " " & sWhere
        Return SQLReadTopI(ConnStr, strSQL, "NextBatch", 1, cmdTimer)
    End Function

    Public Function SQLQuotes(ByVal psString As String, Optional ByVal DBType As DBType = DBType.DBStringN) As String
        Dim lHasMultipleBytes As Boolean = False
        If DBType = DBType.DBStringN Then
            For lIterator As Integer = 0 To psString.Length - 1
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
                SQLQuotes = lPrefix & "'" + sTrim(Left(Replace(psString, "'", "''"), 400)) + "'"
            Case Else
                SQLQuotes = "'" + sTrim(Left(Replace(psString, "'", "''"), 200)) + "'"
        End Select
    End Function
#End Region
#Region "Generic DropDown Controls populations"
#End Region
End Module
