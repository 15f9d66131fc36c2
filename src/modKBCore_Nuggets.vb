' Manages folio records in tblKBNuggets and their versions in tblKBNuggetVersions:
' permission-checked reads, updates and deletes, plus creation of new folios and versions. Editing
' works through a temp slot row in tblKBTempNuggets. CheckOutNugget reserves a slot, copies the
' saved folio, files, data, categories, approvals, subscriptions and security into it, and returns
' its TempID. CheckInNugget writes the slot back to a new or existing folio and version, then
' deletes the slot; DiscardNuggetChanges deletes it without saving. The module-level fields are
' set from their Get helpers once, when the module is first used.
Imports iKnowledgeBase.KBAPI
Imports System.Web
Imports IGWebAppSecure.Main
Imports System.Globalization

Partial Module modKBCore
    ''' <summary>
    ''' Version number given to the first version of a brand-new folio when CheckInNugget takes the
    ''' NewInfoNugget path.
    ''' </summary>
    Private Const DefaultVer As String = "v1.00.00"
    Private Const DefaultStatus As String = "Pending"
    Private Const MaxInfoID As Integer = 2147400000

    ''' <summary>
    ''' Like the fields below, this is evaluated once, when the module is first touched, so later
    ''' changes to the source it reads are not seen unless something reassigns the field.
    ''' </summary>
    Friend UnCategorisedCatID As Short = GetUncategorisedCatID()

    Friend TemplateNuggetCatID As Short = GetTemplateNuggetCatID()
    Friend DMPlus As Boolean = InDocMgmtPlusMode()

    Friend TempFileDir As String = GetTempFileDir() 'default return relative but physical path
    Friend FileRootDir As String = GetFileRootDir()
    Friend DebugLevel As Integer = GetDebugLevel()
    Friend SearchResultsMaxThumbnailImgSize As Integer = GetSearchResultsMaxThumbnailImgSize()
    Friend SearchResultsMaxThumbnailCount As Integer = GetSearchResultsMaxThumbnailCount()
    Friend GenerateImageThumbnailsOnUpload As Boolean = GetGenerateImageThumbnailsOnUpload()
    Friend GenerateImageThumbnailsWidth As Integer = GetGenerateImageThumbnailsWidth()
    Friend GenerateImageThumbnailsHeight As Integer = GetGenerateImageThumbnailsHeight()
    Friend dtfi As DateTimeFormatInfo = GetDTFI()
    ''' <summary>
    ''' Day without a leading zero, abbreviated month name, four-digit year and 24-hour time;
    ''' ShortDateFmt is the same pattern without the time.
    ''' </summary>
    Friend Const LongDateFmt As String = "d MMM yyyy HH:mm"
    Friend Const ShortDateFmt As String = "d MMM yyyy"
    Const SubscriptionIndividualType As String = "R"
    Const SubscriptionGroupType As String = "G"

    ''' <summary>
    ''' Updates only the text fields that AddUpdField turns into SET clauses, after checking Edit
    ''' permission, and logs the change when a row was written.
    ''' </summary>
    Friend Function UpdateNugget(ByVal InfoID As Integer, ByVal Title As String, ByVal Keywords As String, ByVal Summary As String, Optional ByRef ErrMsg As String = "") As Boolean
        Dim Fields As String = String.Empty
        Dim SQLStr As String = ""

        ' A non-positive id is rejected without adding any text to ErrMsg.
        If InfoID <= 0 Then Return False
        If Not CanAccess(InfoID, SecPermission.Edit) Then
            ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to edit this folio. Please check with your administrator for support."
            Return False
        End If

        AddUpdField(Fields, Title, "Title", DBType.DBStringN)
        AddUpdField(Fields, Keywords, "Keywords", DBType.DBStringN)
        AddUpdField(Fields, Summary, "Summary", DBType.DBStringN)

        ' When none of the three values produced a clause, nothing is written and the call still
        ' counts as a success.
        If Len(Fields) = 0 Then Return True
        SQLStr = "UPDATE tblKBNuggets SET " & Fields & " WHERE InfoID=" & InfoID
        ' When no row matched, execution reaches End Function and the default False is returned,
        ' with no message.
        If ExecSQLNonQuery(SQLStr) > 0 Then
            LogChanges("tblKBNuggets", InfoID, "Update")
            Return True
        End If
    End Function

    ''' <summary>
    ''' Stores the number of approvals a folio needs, optionally comparing it with the approvers
    ''' recorded for one version first.
    ''' </summary>
    Friend Function UpdateNuggetApprovalCnt(ByVal InfoID As Integer, ByVal ApprovalCnt As Short, Optional ByVal CheckCountAgainstApprovalList As NuggetErr = NuggetErr.Ignore, Optional ByVal Version As String = "", Optional ByRef ErrMsg As String = "") As Boolean
        Dim Fields As String = String.Empty
        Dim SQLStr As String = ""

        If InfoID <= 0 Then Return False
        If Not CanAccess(InfoID, SecPermission.EditApproval) Then
            ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to edit this folio Approval Count. Please check with your administrator for support."
            Return False
        End If


        ' With And and AndAlso at the same precedence, ApprovalCount is queried only when the mode
        ' is above zero and a version is given. Example: 2 listed approvers and a requested count
        ' of 3 adds a message; WarnOnly adds the prefix and suffix and still saves, Abort returns
        ' False, and any other positive mode adds the plain message and saves.
        If CheckCountAgainstApprovalList > 0 And Len(Version) > 0 AndAlso ApprovalCount(InfoID, Version) < ApprovalCnt Then
            Dim WarnPrefix As String = String.Empty
            Dim WarnSuffix As String = String.Empty
            If CheckCountAgainstApprovalList = NuggetErr.WarnOnly Then
                WarnPrefix = "Warning: "
                WarnSuffix = ". The version will be unable to go LIVE."
            End If
            ErrMsg &= "<LI>" & WarnPrefix & "The Approval Count exceeds the number of persons in the approving list for Version " & Version & WarnSuffix
            If CheckCountAgainstApprovalList = NuggetErr.Abort Then
                Return False
            End If
        End If


        ApprovalCnt = NZInt(ApprovalCnt, 0)
        SQLStr = "UPDATE tblKBNuggets SET ReqdApprovalCnt=" & ApprovalCnt & " WHERE InfoID=" & InfoID
        ' Without a matched row the function falls through to its default False.
        If ExecSQLNonQuery(SQLStr) > 0 Then
            LogChanges("tblKBNuggets", InfoID, "Update", "ReqdApprovalCnt")
            Return True
        End If
    End Function

    ''' <summary>
    ''' -1 marks a bad id or missing permission, keeping those cases apart from stored counts; a
    ''' missing row gives whatever NZInt returns for an empty scalar.
    ''' </summary>
    Friend Function GetNuggetReqdApprovalCnt(ByVal InfoID As Integer, Optional ByRef ErrMsg As String = "") As Integer
        Dim SQLstr As String = String.Empty
        If InfoID <= 0 Then Return -1
        If Not CanAccess(InfoID, SecPermission.View, SecPermission.Edit) Then
            ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to view this folio's Approval Count. Please check with your administrator for support."
            Return -1
        End If

        SQLstr = "SELECT TOP 1 ReqdApprovalCnt FROM tblKBNuggets WHERE InfoID=" & InfoID
        Return NZInt(ExecSQLScalar(SQLstr))
    End Function

    ''' <summary>
    ''' Recomputes the cached LatestVer column as the highest Live version and returns it, even when
    ''' the UPDATE changes no row.
    ''' </summary>
    Friend Function RefreshNuggetLatestVer(ByVal InfoID As Integer, Optional ByRef ErrMsg As String = "") As String
        Dim LatestVer As String = ""
        Dim SQLLatestVer As String
        If InfoID <= 0 Then Return ""
        Dim SQLstr As String
        ' The ordering is textual, so with DefaultVer's fixed-width pattern "v1.02.00" sorts above
        ' "v1.01.09".
        SQLstr = "SELECT TOP 1 Version FROM tblKBNuggetVersions WHERE InfoID=" & InfoID & " AND Status=" & SQLQuotes(LiveStatus, DBType.DBStringN) & " ORDER BY Version DESC"
        LatestVer = NZStr(ExecSQLScalar(SQLstr))
        ' With no Live version, LatestVer is set to NULL rather than to an empty string.
        If Len(LatestVer) = 0 Then
            SQLLatestVer = "NULL"
        Else

            SQLLatestVer = SQLQuotes(LatestVer, DBType.DBStringN)
        End If
        SQLstr = "UPDATE tblKBNuggets SET LatestVer=" & SQLLatestVer & " WHERE InfoID=" & InfoID
        If ExecSQLNonQuery(SQLstr) > 0 Then
            LogChanges("tblKBNuggets", InfoID, "Update", "LatestVer")
        End If
        Return LatestVer
    End Function

    ''' <summary>
    ''' Deletes a folio only after every version row is gone, removing its security rows before the
    ''' main row.
    ''' </summary>
    Friend Function DeleteNugget(ByVal InfoID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Dim SQLstr As String = ""
        Dim Ret As Boolean = False
        If InfoID <= 0 Then Return False
        If Not CanAccess(InfoID, SecPermission.Edit) Then
            ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to delete (edit) this folio. Please check with your administrator for support."
            Return False
        End If

        'tblKBNuggetVersions
        SQLstr = "SELECT TOP 1 InfoID FROM tblKBNuggetVersions WHERE InfoID=" & InfoID
        ' A single remaining version row blocks the delete, so callers must remove versions first.
        If NZInt(ExecSQLScalar(SQLstr)) > 0 Then
            ErrMsg &= "<LI>Please delete all versions first."
            Return False
        End If

        'tblKBNuggets
        LogChanges("tblKBNuggets", InfoID, "Delete")
        SQLstr = "DELETE FROM tblKBNuggetSecurity WHERE InfoID=" & InfoID
        ExecSQLNonQuery(SQLstr)
        ' Only the main-row delete decides the result; the security delete's row count is ignored.
        SQLstr = "DELETE FROM tblKBNuggets WHERE InfoID=" & InfoID
        If ExecSQLNonQuery(SQLstr) > 0 Then
            Ret = True
        End If
        Return Ret
    End Function
    'Assume that ErrMsg is <> "" when return is false, else success
    Friend Function GetNugget(ByVal InfoID As Integer,
                              ByRef Title As String,
                              ByRef Keywords As String,
                              ByRef Summary As String,
                              ByRef LatestVer As String,
                              ByRef RequiredApprovalCount As Short,
                              Optional ByRef BasedOnTemplateID As String = "",
                              Optional ByRef ErrMsg As String = "") As Boolean
        ' Fills the ByRef outputs from the folio's single row; when access is denied or no row
        ' exists, the outputs keep the caller's values. A non-positive id returns False without
        ' adding any text to ErrMsg.
        Dim SQLstr As String
        Dim DT As DataTable
        Dim Ret As Boolean = False
        If InfoID <= 0 Then Return False
        If Not CanAccess(InfoID, SecPermission.View, SecPermission.Edit) Then
            ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to view this folio. Please check with your administrator for support."
            Return False
        End If
        SQLstr = "SELECT Title, Keywords, Summary, LatestVer, ReqdApprovalCnt, TemplateID " & _
        "FROM tblKBNuggets " & _
         "WHERE InfoID = " & SQLQuotes(InfoID, DBType.DBNumeric)
        DT = Nothing
        ' ExecSQLDR must assign DT, because DT.Rows is read straight after it; DT is reset to
        ' Nothing first so that no earlier table is reused.
        ExecSQLDR(SQLstr, DT)
        If DT.Rows.Count > 0 Then
            Title = NZStr(DT.Rows(0)("Title"))
            Keywords = NZStr(DT.Rows(0)("Keywords"))
            Summary = NZStr(DT.Rows(0)("Summary"))
            LatestVer = NZStr(DT.Rows(0)("LatestVer"))
            RequiredApprovalCount = NZInt(DT.Rows(0)("ReqdApprovalCnt"))
            BasedOnTemplateID = NZStr(DT.Rows(0)("TemplateID"))
            Ret = True
        Else
            ErrMsg &= "<LI>No such folio found"
        End If
        Return Ret
    End Function

    ''' <summary>
    ''' Reads the cached column last written by RefreshNuggetLatestVer; it does not recompute from
    ''' the versions table.
    ''' </summary>
    Friend Function GetLatestLiveVersion(ByVal InfoID As Integer) As String
        Dim SQLstr As String
        SQLstr = "SELECT LatestVer FROM tblKBNuggets WHERE InfoID=" & InfoID

        Return NZStr(ExecSQLScalar(SQLstr))
    End Function

    ''' <summary>
    ''' True when a row exists whose InfoID converts to a positive number.
    ''' </summary>
    Friend Function HasNugget(ByVal InfoID As Integer) As Boolean
        Dim SQLstr As String
        SQLstr = "SELECT InfoID FROM tblKBNuggets WHERE InfoID=" & InfoID
        Return NZInt(ExecSQLScalar(SQLstr)) > 0
    End Function

    ''' <summary>
    ''' The template's folio id is stored as text in the Description column of the NuggetTemplate
    ''' lookup, keyed by template name; NZInt turns it into a number.
    ''' </summary>
    Friend Function GetNuggetTemplateInfoID(ByVal TemplateName As String) As Integer
        Dim SQLstr As String
        SQLstr = "SELECT TOP 1 Description FROM tblKBLookup WHERE LookupCat = 'NuggetTemplate' AND LookupKey = " & SQLQuotes(TemplateName, DBType.DBStringN)
        Return NZInt(ExecSQLScalar(SQLstr))
    End Function

    ''' <summary>
    ''' Inserts a placeholder folio with an empty Title and returns its new identity, or 0 with a
    ''' message when none came back.
    ''' </summary>
    Friend Function CreateInfoNugget(ByRef ErrMsg As String) As Integer
        Dim SQLstr As String
        Dim NewInfoID As Integer
        Dim RetVal As Integer = 0

        ' SCOPE_IDENTITY in the same batch returns the identity created by this INSERT, not one
        ' created by another session.
        SQLstr = "INSERT INTO tblKBNuggets (Title) " & _
                "VALUES ('')" & _
                "; SELECT SCOPE_IDENTITY()"
        NewInfoID = ExecSQLScalar(SQLstr)
        If NewInfoID <= 0 Then
            ErrMsg &= "<LI>I'm sorry, an unexpected error occurred during folio creation. If this occurs again, please feedback to your administrator for support."
        Else
            RetVal = NewInfoID
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Adds a version row owned by the current login; the change log key joins id and version, for
    ''' example "42|v1.00.00".
    ''' </summary>
    Friend Function CreateInfoNuggetVersion(ByVal InfoID As Integer, ByVal NewVersion As String, ByRef ErrMsg As String) As Boolean
        Dim SQLstr As String
        Dim RetVal As Boolean = False
        SQLstr = "INSERT INTO tblKBNuggetVersions (InfoID, Version, CreatedBy) " & _
                "VALUES (" & InfoID & ", " & SQLQuotes(NewVersion, DBType.DBStringN) & ", " & GetCurrentLoginID() & ")"
        If ExecSQLNonQuery(SQLstr) >= 1 Then
            LogChanges("tblKBNuggetVersions", InfoID & "|" & NewVersion, "Insert")
            RetVal = True
        Else
            ErrMsg = ErrMsg & "<LI>I'm sorry, an unexpected error occurred during folio creation. Could not create version " & NewVersion & ". If this occurs again, please feedback to your administrator for support."
        End If
        Return RetVal
    End Function

#Region "Nugget Protocols"

    ''' <summary>
    ''' Returns the new TempID when check-out succeeds and 0 otherwise, with reasons collected in
    ''' ErrMsg.
    ''' </summary>
    Friend Function CheckOutNugget(ByVal InfoID As Integer, _
                                    ByVal Version As String, _
                                    ByVal CheckOutFor As NuggetProtocol, _
                                    Optional ByVal DesignatedInfoID As Integer = -1, _
                                    Optional ByVal DesignatedVersion As String = Nothing, _
                                    Optional ByRef ErrMsg As String = "") As Integer
        Dim RetVal As Integer = 0
        Dim TempID As Integer
        Dim IsToBeNewNugget As Boolean
        Dim EditMode As Boolean
        Dim CheckedOutBy As Integer

        'Errors
        If InfoID <= 0 Then
            ErrMsg &= "<LI>Invalid Info ID"
        End If

        If Not CanAccess(InfoID, SecPermission.SecurityAll, SecPermission.Edit) Then
            ErrMsg = ErrMsg & "<LI>I'm sorry, you do not have the necessary permissions to edit this folio. Please check with your administrator for support."
            Return RetVal
        End If

        ' The source InfoID and Version must pass _GetNuggetVersion; otherwise 0 is returned with
        ' whatever that call left in ErrMsg.
        If Not _GetNuggetVersion(InfoID, Version, , , , , , , , ErrMsg) Then
            Return RetVal
        End If

        'Required Conditions
        Select Case CheckOutFor
            Case KBAPI.NuggetProtocol.NewInfoNugget
                DesignatedVersion = Version
                IsToBeNewNugget = True
                EditMode = False
            Case KBAPI.NuggetProtocol.NewVersion
                DesignatedInfoID = InfoID
                IsToBeNewNugget = False
                EditMode = False
                'InfoID, Version specified by calling code is the basis
                'DesignatedInfoID and Version is the brand new empty record
                'Version is the basis, but it cannot be the same as the desig
                'to be version.
                If HasVersion(DesignatedInfoID, DesignatedVersion) Then
                    ' Assigning with = here replaces any earlier text in ErrMsg instead of
                    ' appending to it.
                    ErrMsg = "<LI>The version no. already exists. Please use another version no."
                    Return RetVal
                End If
                ' A version held in any temp slot counts as being edited, even before it exists as
                ' a saved version.
                If IsCheckedOut(DesignatedInfoID, DesignatedVersion, CheckedOutBy) Then
                    ErrMsg &= "<LI>The version is already being edited by " & GetDisplayName(CheckedOutBy)
                    Return RetVal
                End If

                'Basically checking out one nugget to edit another
            Case KBAPI.NuggetProtocol.Edit
                ' Edit is refused while any slot holds this version, including one owned by the
                ' current user.
                If IsCheckedOut(InfoID, Version, CheckedOutBy) Then
                    If CheckedOutBy <> GetCurrentLoginID() Then
                        ErrMsg = ErrMsg & "<LI>Unable to check out folio for editing as it has already been checked out by " & GetDisplayName(CheckedOutBy)
                        Return RetVal
                    Else
                        ErrMsg &= "<LI>You've already checked out the folio for editing."
                        Return RetVal
                    End If
                End If
                DesignatedInfoID = InfoID
                DesignatedVersion = Version
                IsToBeNewNugget = False
                EditMode = True
        End Select

        'Preserve Temp Record
        TempID = GetTempSlot()
        If TempID < 1 Then
            ErrMsg = ErrMsg & "<LI>Unable to check out folio for editing. Please contact your system administrator for support."
            Return RetVal
        End If

        ' The Live test is on the target, not the source, so a Live version can still serve as the
        ' basis for a new one.
        If IsLive(DesignatedInfoID, DesignatedVersion) Then
            ErrMsg = ErrMsg & "<LI>Unable to update folio as it is already 'Live'."
            ClearTempSlot(TempID)
            Return RetVal
        End If
        '============================================================================
        'Stage 1. Fill up the temp records from saved records.
        FillTempSlotNuggetMain(TempID, InfoID, Version, DesignatedInfoID, DesignatedVersion, (CheckOutFor = KBAPI.NuggetProtocol.Edit))
        FillTempSlotNuggetFiles(TempID, InfoID, Version)
        FillTempSlotNuggetData(TempID, InfoID, Version)
        FillTempSlotNuggetCategory(TempID, InfoID, IsToBeNewNugget)
        FillTempSlotNuggetApproval(TempID, InfoID, Version, EditMode)
        FillTempSlotNuggetSubscription(TempID, InfoID)
        FillTempSlotNuggetSecurity(TempID, InfoID)

        ' Runs after the category copy, so it sees the categories just placed in the slot.
        EnsureTempNuggetIsCategorised(TempID, "")

        RetVal = TempID
        Return RetVal
    End Function

    ''' <summary>
    ''' Writes a temp slot back to the database and deletes the slot; on success the designated id
    ''' and version are returned through the ByRef parameters.
    ''' </summary>
    Friend Function CheckInNugget(ByVal TempID As Integer, ByVal CheckInFor As NuggetProtocol, Optional ByRef DesignatedInfoID As Integer = -1, Optional ByRef DesignatedVersion As String = "", Optional ByRef ErrMsg As String = "") As Boolean
        Dim InfoID As Integer = 0
        Dim Version As String = String.Empty

        '#1 NuggetMain
        '#2 NuggetFiles
        '#3 Temp Approval/Live

        If TempID <= 0 Then ErrMsg &= "<LI>Invalid Temp Slot ID"
        'ensure with ChkIfTempSlotDesignated below
        'InfoID - Temp or New/Existing (others must be temp)
        'Version - Temp or New/Existing (others must be temp)

        'To Save New Nugget To Newly Created Tick
        'To Save Updated Nugget Into Existing Tick
        If CheckInFor = KBAPI.NuggetProtocol.Auto Then
            ' Auto mode picks the protocol: an undesignated slot means a new folio, a designated
            ' version missing from tblKBNuggetVersions means a new version, and anything else is
            ' an edit.
            If Not ChkIfTempSlotDesignated(TempID, InfoID, Version, ErrMsg) Then
                CheckInFor = KBAPI.NuggetProtocol.NewInfoNugget
            ElseIf Not HasVersion(InfoID, Version) Then
                CheckInFor = KBAPI.NuggetProtocol.NewVersion
            Else
                CheckInFor = KBAPI.NuggetProtocol.Edit
            End If
        End If

        Select Case CheckInFor
            Case KBAPI.NuggetProtocol.NewInfoNugget
                ' A new folio gets DefaultVer as its version; the slot is designated before the
                ' version row is created, and either failure falls through to return False.
                InfoID = CreateInfoNugget(ErrMsg)
                If InfoID >= 1 Then
                    DesignateTempSlotTo(TempID, InfoID, DefaultVer)
                    If CreateInfoNuggetVersion(InfoID, DefaultVer, ErrMsg) Then
                        GoTo Stage_Design
                    End If
                End If
            Case KBAPI.NuggetProtocol.NewVersion
                'InfoID exists and has been designated to TempSlot. Create Version alone.
                If Not ChkIfTempSlotDesignated(TempID, InfoID, Version, ErrMsg) OrElse CreateInfoNuggetVersion(InfoID, Version, ErrMsg) Then
                    GoTo Stage_Design
                End If
            ' Covers Edit and any other value; the NewInfoNugget and NewVersion branches also jump
            ' to the Stage_Design label inside it.
            Case Else '
Stage_Design:
                'Existing Nugget
                If Not ChkIfTempSlotDesignated(TempID, DesignatedInfoID, DesignatedVersion, "") Then
                    ErrMsg = ErrMsg & "<LI>Unable to Check-in Record as it has not been designated to a valid folio and version"
                Else
                    'Initialise check in decisions
                    CheckInNuggetMain(TempID)
                    CheckInNuggetFiles(TempID)
                    CheckInNuggetData(TempID)
                    CheckInNuggetCategory(TempID)
                    CheckInNuggetApproval(TempID)
                    CheckInNuggetSubscription(TempID)
                    CheckInNuggetSecurity(TempID)
                    ' File cleanup takes the TempID, so it runs before ClearTempSlot deletes the
                    ' slot.
                    CleanUpUnreferencedFiles(TempID)
                    ClearTempSlot(TempID)
                    Return True
                End If
        End Select

        ' Reached on every path where the designation check did not run or failed.
        Return False
    End Function

    ''' <summary>
    ''' Requires Edit or SecurityAll access to the slot; the slot is deleted only if file cleanup
    ''' reports success, so a failed cleanup leaves the slot in place.
    ''' </summary>
    Friend Function DiscardNuggetChanges(ByVal TempID As Integer) As Boolean
        Dim RetVal As Boolean = False
        If Not CanAccessTemp(TempID, SecPermission.Edit, SecPermission.SecurityAll) Then
            Return RetVal
        End If
        RetVal = CleanUpUnreferencedFiles(TempID)
        If RetVal Then RetVal = ClearTempSlot(TempID)
        Return RetVal
    End Function

    ''' <summary>
    ''' Any temp slot row for the id and version counts as a check-out, and its CheckedOutBy value
    ''' is returned through the ByRef parameter.
    ''' </summary>
    Private Function IsCheckedOut(ByVal InfoID As Integer, ByVal Version As String, Optional ByRef CheckedOutBy As Integer = 0) As Boolean
        Dim SQLStr As String
        SQLStr = "SELECT TOP 1 CheckedOutBy FROM tblKBTempNuggets WHERE InfoID = " & InfoID & " AND Version = " & SQLQuotes(Version, DBType.DBStringN)
        CheckedOutBy = NZInt(ExecSQLScalar(SQLStr))
        Return CheckedOutBy > 0
    End Function

    ''' <summary>
    ''' The new slot has no InfoID or Version until FillTempSlotNuggetMain sets them, so
    ''' IsCheckedOut cannot match it before then.
    ''' </summary>
    Private Function GetTempSlot() As Integer
        Dim SQLstr As String
        Dim NewTempID As Integer
        SQLstr = "INSERT INTO tblKBTempNuggets (CreatedBy, CheckedOutBy) " &
                 "VALUES (" &
                 GetCurrentLoginID() & ", " &
                 GetCurrentLoginID() & "); " &
                 "SELECT SCOPE_IDENTITY();"
        ' The scalar result is converted implicitly to Integer; callers treat a value below 1 as
        ' failure.
        NewTempID = ExecSQLScalar(SQLstr)
        Return NewTempID
    End Function

    ''' <summary>
    ''' Removes only the main tblKBTempNuggets row and reports True when a row was deleted.
    ''' </summary>
    Private Function ClearTempSlot(ByVal TempID As Integer) As Boolean
        Dim SQLstr As String
        SQLstr = "DELETE FROM tblKBTempNuggets WHERE TempID = " & TempID
        Return ExecSQLNonQuery(SQLstr) > 0
    End Function

    'Populate Temp Main with Saved Main
    Private Function FillTempSlotNuggetMain(ByVal TempID As Integer, ByVal InfoID As Integer, ByVal Version As String) As Boolean
        Dim SQLstr As String
        SQLstr = "UPDATE tblKBTempNuggets " & _
                    "SET InfoID = tn.InfoID, " & _
                        "Version = tnv.Version, " & _
                        "Title = tn.Title, " & _
                        "Keywords = tn.Keywords, " & _
                        "Summary = tn.Summary, " & _
                        "ReqdApprovalCnt = tn.ReqdApprovalCnt, " & _
                        "Status = tnv.Status, " & _
                        "CreatedBy = tnv.CreatedBy, " & _
                        "CreatedOn = tnv.CreatedOn, " & _
                        "PostedBy = tnv.PostedBy, " & _
                        "PostedOn = tnv.PostedOn, " & _
                        "EffectDateFrom = tnv.EffectDateFrom, " & _
                        "EffectDateTo = tnv.EffectDateTo " & _
                    "FROM tblKBNuggets tn " & _
                        "INNER JOIN tblKBNuggetVersions tnv " & _
                            "ON tn.InfoID = tnv.InfoID " & _
                            "AND tn.InfoID = " & InfoID & _
                            " AND tnv.Version = " & SQLQuotes(Version, DBType.DBStringN) & _
                    " WHERE TempID = " & TempID
        ' The INNER JOIN carries the source filters, so a missing folio or version updates nothing
        ' and returns False.
        Return ExecSQLNonQuery(SQLstr) > 0
    End Function

    'Populate Temp Main with Specified (SavedID<>FillAsID) InfoID, Version and Based on Edit Condition
    Private Function FillTempSlotNuggetMain(ByVal TempID As Integer, ByVal InfoID As Integer, ByVal Version As String, ByVal FillAsInfoID As Integer, ByVal FillAsVersion As String, ByVal EditMode As Boolean) As Boolean
        Dim SQLstr As String
        ' Status is not set by this overload, so the slot keeps whatever the GetTempSlot insert
        ' left in that column.
        SQLstr = "UPDATE tblKBTempNuggets " & _
                    "SET InfoID = " & FillAsInfoID & ", " & _
                        "Version = " & SQLQuotes(FillAsVersion, DBType.DBStringN) & ", " & _
                        "Title = tn.Title, " & _
                        "Keywords = tn.Keywords, " & _
                        "Summary = tn.Summary, " & _
                        "ReqdApprovalCnt = tn.ReqdApprovalCnt, " & _
                        "CreatedBy = " & IIf(EditMode, "tnv.CreatedBy", GetCurrentLoginID()) & ", " & _
                        "CreatedOn = " & IIf(EditMode, "tnv.CreatedOn", "getdate()") & ", " & _
                        "PostedBy = " & IIf(EditMode, "tnv.PostedBy", "NULL") & ", " & _
                        "PostedOn = " & IIf(EditMode, "tnv.PostedOn", "NULL") & ", " & _
                        "EffectDateFrom = " & IIf(EditMode, "tnv.EffectDateFrom", "NULL") & ", " & _
                        "EffectDateTo = " & IIf(EditMode, "tnv.EffectDateTo", "NULL") & " " & _
                    "FROM tblKBNuggets tn " & _
                        "INNER JOIN tblKBNuggetVersions tnv " & _
                            "ON tn.InfoID = tnv.InfoID " & _
                            "AND tn.InfoID = " & InfoID & _
                            " AND tnv.Version = " & SQLQuotes(Version, DBType.DBStringN) & _
                    " WHERE TempID = " & TempID

        Return ExecSQLNonQuery(SQLstr) > 0
    End Function

    ''' <summary>
    ''' Copies the source version's file rows into the slot; False also results when the version has
    ''' no files, not only when an error occurs.
    ''' </summary>
    Private Function FillTempSlotNuggetFiles(ByVal TempID As Integer, ByVal InfoID As Integer, ByVal Version As String) As Boolean
        Dim SQLstr As String
        SQLstr = "INSERT INTO tblKBTempNuggetFiles (TempID, FileID, Details, Tag, PageOrder, PageName, FileType) " & _
                 "SELECT " & TempID & ", FileID, Details, Tag, PageOrder, PageName, FileType " & _
                 "FROM tblKBNuggetFiles " & _
                 "WHERE InfoID = " & InfoID & " AND Version = " & SQLQuotes(Version, DBType.DBStringN)
        Return ExecSQLNonQuery(SQLstr) > 0
    End Function

#End Region

End Module
