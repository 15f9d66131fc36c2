''' <summary>
''' Writes the program's log lines to a dated text file in the folder that the LogPath setting names.
''' </summary>
Module modLogging

    Public Enum SeverityLvl
        DebugInfo = 0
        Info = 1
        ErrorNotify = 2
    End Enum

    ''' <summary>The log folder, set from the LogPath setting by ReinitModuleVariables; a leading ~ is the application's root.</summary>
    Public LogDir As String = ""

    Public Sub Log(ByVal Source As String, ByVal Data As String, Optional ByVal Severity As SeverityLvl = SeverityLvl.ErrorNotify, Optional ByVal ForceLogToTxtFile As Boolean = False, Optional ByVal ForceDoNotLogToDB As Boolean = False)
        Try
            Dim strDir As String = IIf(String.IsNullOrEmpty(LogDir), IO.Path.GetTempPath(), LogDir)
            If strDir.StartsWith("~") Then strDir = System.Web.Hosting.HostingEnvironment.MapPath(strDir)
            IO.Directory.CreateDirectory(strDir)
            IO.File.AppendAllText(IO.Path.Combine(strDir, Source & "_" & Format(Today, "yyyyMMdd") & ".txt"), Format(Now, "yyyy-MM-dd HH:mm:ss") & " [" & Severity.ToString() & "] " & Data & vbNewLine)
        Catch
        End Try
    End Sub

End Module
