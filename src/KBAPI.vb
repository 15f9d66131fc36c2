Imports Telerik.Web.UI

''' <summary>
''' A module, so every member is shared and needs no instance. Nearly every member forwards its
''' arguments unchanged to modKBCore or modFileMgmt. The exceptions are the ones that convert types,
''' look up a version, or fix arguments; GetActualKBFilename is the only one that queries the
''' database directly.
''' </summary>
Namespace Global
Public Module KBAPI
    ''' <summary>
    ''' The numbers are explicit and not consecutive. Anything that passes or compares 0, 254 or 255
    ''' depends on them staying as written.
    ''' </summary>
    Public Enum RichTextEditCtrlSaveFileTo
        InfoNugget = 0
        UserDefinedOnNewFileOnly = 254  ' Give a specific (render) file ID to save to (if latest instance of the specified file is not new based on a TempID, it will just show an info message instead)
        UserDefined = 255               ' Give a specific (render) file ID to save to (will directly save to the render file if same TempID, instead of insert a new record)
    End Enum

    ''' <summary>
    ''' Numbered by declaration order: OnInfoFileIDChange = 0, Always = 1. Reordering the members
    ''' changes those numbers.
    ''' </summary>
    Public Enum RichTextPostBack
        OnInfoFileIDChange         ' Postback when the linked InfoID or FileID value of the Rich Text editor customer control changed
        Always                     ' Always postback on Rich Text editor customer control if save viewstate is true
    End Enum
    ''' <summary>
    ''' Numbered by declaration order: OnNewFile = 0, Always = 1. Reordering the members changes
    ''' those numbers.
    ''' </summary>
    Public Enum RichTextEditCtrlPostBack
        OnNewFile  ' Postback when adding a completely new file
        Always     ' Always postback on Rich Text editor customer control if save viewstate is true
    End Enum
    Public Enum ThumbnailCtrlView
        MainSelection = 0
        AttachedFiles = 1
        LinkFiles = 2
    End Enum
    ''' <summary>
    ''' No explicit values are given, so the order of declaration sets the numbers: Existing = 0,
    ''' NewFile = 1, FlagForDeletion = 2. Inserting or reordering members changes the numbers passed
    ''' on to modKBCore as a filter.
    ''' </summary>
    Public Enum TempFileFlag
        Existing      ' Ignored (existing file)
        NewFile       ' New file added
        FlagForDeletion ' Flagged for deletion
        Normal = NewFile ' Filter: the files that are not flagged for deletion
        AllNugget = NewFile Or FlagForDeletion ' Filter: every file of the slot
    End Enum

    ''' <summary>
    ''' Bits of tblKBTempNuggetFiles.Flag: a new file flagged for deletion is a spare row that an upload may reuse.
    ''' </summary>
    Public Enum NuggetFileFlag
        IsDeleted = TempFileFlag.FlagForDeletion
        IsSpare = TempFileFlag.NewFile Or TempFileFlag.FlagForDeletion
    End Enum
    ''' <summary>
    ''' Numbered by declaration order: OnInfoIDChange = 0, Always = 1. Reordering the members
    ''' changes those numbers.
    ''' </summary>
    Public Enum PostBack         ' For ThumbnailSelector Ctrl to indicate when should the ctrl cause postback
        OnInfoIDChange          ' The InfoID was changed from the ctrl
        Always                  ' Always postback
    End Enum

    Public Enum PostUploadAction
        PromptUser = 0
        CloseWindow = 1
        LeaveOpen = 2
    End Enum

    ''' <summary>
    ''' This is a separate type from CatFlag, and its member is spelled NonTransferrable, where
    ''' CatFlag uses NonTransferable. The numbers differ too: 1 here, 16 in CatFlag, so one cannot
    ''' be passed or compared in place of the other.
    ''' </summary>
    Public Enum NuggetCatFlag
        None = 0
        NonTransferrable = 1
    End Enum

    ''' <summary>
    ''' Each value is a separate bit, so several can share one number. For example, Hidden Or
    ''' PreviewEnabled = 10, and a single flag is tested with (value And CatFlag.Hidden) &lt;&gt; 0.
    ''' The value 1 is not assigned in this enum.
    ''' </summary>
    Public Enum CatFlag
        None = 0
        Hidden = 2
        ForceShow = 4
        PreviewEnabled = 8
        NonTransferable = 16
    End Enum

    ''' <summary>
    ''' These are consecutive numbers, not bit flags. Edit Or EditApproval gives 3, which is
    ''' EditApproval itself, so permissions cannot be combined into one value. That is why CanAccess
    ''' and CanAccessTemp take alternative permissions as separate arguments.
    ''' </summary>
    Public Enum SecPermission
        SecurityAll = 1
        Edit = 2
        EditApproval = 3
        EditSubscription = 4
        View = 5
        Upload = 6
    End Enum

    ''' <summary>
    ''' None is 0, so a SubscriptionFlag variable that was never assigned reads as None.
    ''' </summary>
    Public Enum SubscriptionFlag
        None = 0
        Include = 1
        Exclude = 2
    End Enum

    ''' <summary>
    ''' None is 0, so a SubscriptionType variable that was never assigned reads as None.
    ''' </summary>
    Public Enum SubscriptionType
        None = 0
        Group = 1
        Individual = 2
    End Enum

    ''' <summary>
    ''' NewInfoNugget is 0, which is also the value of a NuggetProtocol variable that was never
    ''' assigned. Auto = 3 is the last member.
    ''' </summary>
    Public Enum NuggetProtocol
        NewInfoNugget = 0
        NewVersion = 1
        Edit = 2
        Auto = 3
        SaveModifications = Auto
        CheckOut_with_initial_Ver_no = Edit
        CheckOutLast_and_specify_a_new_Ver_no = NewVersion
    End Enum

    ''' <summary>
    ''' Numbered by declaration order, so Ignore = 0. Ignore is also the default of
    ''' UpdNuggetApprovalCnt's CheckCountAgainstApprovalList.
    ''' </summary>
    Public Enum NuggetErr
        Ignore
        WarnOnly
        Abort
    End Enum

    ''' <summary>
    ''' A fixed Date constant for 1 January 1900. It is not the default of an unassigned Date, which
    ''' is 1 January 0001, so the two are not interchangeable.
    ''' </summary>
    Public Const NullDate As Date = #1/1/1900#
    ''' <summary>
    ''' This runs once, when the module is first used, and the value is then shared by every request
    ''' in the application. CShort throws OverflowException if the default InfoID is outside -32768
    ''' to 32767 (40000, for example). Thrown from a module initialiser, that surfaces as a
    ''' TypeInitializationException, and after that every KBAPI member fails, not just this field.
    ''' </summary>
    Public DefaultInfoID As Short = CShort(modKBCore.GetDefaultInfoID())


#Region "Nugget Related"
    ''' <summary>
    ''' Updates a particular nugget master record
    ''' </summary>
    ''' <param name="InfoID">The InfoID to update</param>
    ''' <param name="Title">The title of the nugget (to update to)</param>
    ''' <param name="Keywords">The keywords (to update to)</param>
    ''' <param name="Summary">The summary (to update to)</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function UpdateNugget(ByVal InfoID As Integer, ByVal Title As String, ByVal Keywords As String, ByVal Summary As String, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.UpdateNugget(InfoID, Title, Keywords, Summary, ErrMsg)
    End Function

    ''' <summary>
    ''' Updates the approval count of a particular nugget version
    ''' </summary>
    ''' <param name="InfoID">The InfoID to access</param>
    ''' <param name="ApprovalCnt">The approval count (i.e. required approval count) (to update to)</param>
    ''' <param name="CheckCountAgainstApprovalList">Optional. Determines whether to check count against approval list and what to do about it</param>
    ''' <param name="Version">Optional. The version to update (default latest version if not given)</param>
    ''' <param name="ErrMsg">Optional. Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function UpdateNuggetApprovalCnt(ByVal InfoID As Integer, ByVal ApprovalCnt As Short, Optional ByVal CheckCountAgainstApprovalList As NuggetErr = NuggetErr.Ignore, Optional Version As String = "", Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.UpdateNuggetApprovalCnt(InfoID, ApprovalCnt, CheckCountAgainstApprovalList, Version, ErrMsg)
    End Function

    ''' <summary>
    ''' Pulls out the version with the latest ToDate among all live versions and updates that (latest ToDate) version number as the latest version number (on the master table)
    ''' </summary>
    ''' <param name="InfoID">The InfoID to check and update with</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function RefreshNuggetLatestVer(ByVal InfoID As Integer, Optional ByRef ErrMsg As String = "") As String
        Return modKBCore.RefreshNuggetLatestVer(InfoID, ErrMsg)
    End Function

    ''' <summary>
    ''' Deletes a particular nugget
    ''' </summary>
    ''' <param name="InfoID">InfoID of nugget to delete</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function DeleteNugget(ByVal InfoID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.DeleteNugget(InfoID, ErrMsg)
    End Function

    ''' <summary>
    ''' Gets the main info of the nugget
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to get</param>
    ''' <param name="Title">Output</param>
    ''' <param name="Keywords">Output</param>
    ''' <param name="Summary">Output</param>
    ''' <param name="LatestVer">Output</param>
    ''' <param name="RequiredApprovalCount">Output</param>
    ''' <param name="BasedOnTemplateID">Optional. Output. Returns the Template InfoID (if any) that this nugget is based on</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function GetNugget(ByVal InfoID As Integer,
                       ByRef Title As String,
                       ByRef Keywords As String,
                       ByRef Summary As String,
                       ByRef LatestVer As String,
                       ByRef RequiredApprovalCount As Short,
                       Optional ByRef BasedOnTemplateID As String = "",
                       Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.GetNugget(InfoID, Title, Keywords, Summary, LatestVer, RequiredApprovalCount, BasedOnTemplateID, ErrMsg)
    End Function

    ''' <summary>
    ''' Clone a nugget given its InfoID
    ''' </summary>
    ''' <param name="CloneFromInfoID">The InfoID of the nugget to clone from</param>
    ''' <param name="InfoID">The generated InfoID</param>
    ''' <param name="Version">The initial version created</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if nugget cloned successfully</returns>
    Function CloneNugget(ByVal CloneFromInfoID As Integer, ByRef InfoID As Integer, ByRef Version As String, ByRef ErrMsg As String) As Boolean
        Return modKBCore.CloneNugget(CloneFromInfoID, InfoID, Version, ErrMsg)
    End Function

    ' Create a new nugget based on a user-created Template nugget InfoID
    Function CreateNuggetFromTemplate(ByVal TemplateNuggetInfoID As Integer, ByRef ErrMsg As String) As Integer
        ' The template is read from its latest live version, so only the template's live content
        ' is the basis of the checkout.
        Dim ver As String = modKBCore.GetLatestLiveVersion(TemplateNuggetInfoID)
        ' NewInfoNugget with -1 asks for a freshly generated InfoID rather than a new version of
        ' the template, and Nothing leaves the version to modKBCore. The number returned is the
        ' checkout's TempID, zero or negative on failure, not an InfoID.
        Return modKBCore.CheckOutNugget(TemplateNuggetInfoID, ver _
                              , NuggetProtocol.NewInfoNugget, -1, Nothing, ErrMsg)
    End Function
#Region "Nugget Version Related"
    ''' <summary>
    ''' Updates/changes the effective date from..to of a particular nugget version's record
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to change</param>
    ''' <param name="Version">The Version of the nugget to change</param>
    ''' <param name="FromDate">The start date to change to</param>
    ''' <param name="ToDate">The expiry date to change to</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function UpdNuggetVersion(ByVal InfoID As Integer, ByVal Version As String, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.UpdNuggetVersion(InfoID, Version, FromDate, ToDate, ErrMsg)
    End Function

    ''' <summary>
    ''' Updates/changes the status of a particular nugget version's record
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to change</param>
    ''' <param name="Version">The Version of the nugget to change</param>
    ''' <param name="Status">The status to change to</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function UpdNuggetVersionStatus(ByVal InfoID As Integer, ByVal Version As String, ByVal Status As String, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.UpdNuggetVersionStatus(InfoID, Version, Status, ErrMsg)
    End Function

    ''' <summary>
    ''' Get Info for a particular nugget version
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to interrogate</param>
    ''' <param name="Version">The Version to check</param>
    ''' <param name="Status">Output</param>
    ''' <param name="CreatedBy">Output</param>
    ''' <param name="CreatedOn">Output</param>
    ''' <param name="PostedBy">Output</param>
    ''' <param name="PostedOn">Output</param>
    ''' <param name="EffectiveDateFrom">Output</param>
    ''' <param name="EffectiveDateTo">Output</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if nugget version exists (i.e. no error). False otherwise.</returns>
    Function GetNuggetVersion(ByVal InfoID As Integer, ByVal Version As String,
                              ByRef Status As String, ByRef CreatedBy As Integer, ByRef CreatedOn As Date,
                              ByRef PostedBy As Integer, ByRef PostedOn As Date,
                              ByRef EffectiveDateFrom As Date, ByRef EffectiveDateTo As Date,
                              Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.GetNuggetVersion(InfoID, Version, Status, CreatedBy, CreatedOn, PostedBy, PostedOn, EffectiveDateFrom, EffectiveDateTo, ErrMsg)
    End Function

    ''' <summary>
    ''' Deletes a particular nugget version and all its related records
    ''' </summary>
    ''' <param name="InfoID">The InfoID to change</param>
    ''' <param name="Version">The version to delete</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function DelNuggetVersion(ByVal InfoID As Integer, ByVal Version As String, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.DelNuggetVersion(InfoID, Version, ErrMsg)
    End Function

    ''' <summary>
    ''' Count the number of versions
    ''' </summary>
    ''' <param name="InfoID">The InfoID to check</param>
    ''' <returns>Version count</returns>
    Function CountVersions(ByVal InfoID As Integer) As Integer
        Return modKBCore.CountVersions(InfoID)
    End Function

    ''' <summary>
    ''' Gets the latest version for a specified nugget
    ''' </summary>
    ''' <param name="InfoID">The nugget InfoID to get its latest version</param>
    ''' <returns>The version number as a string (e.g. "2.1")</returns>
    Function GetLatestVersion(ByVal InfoID As Integer) As String
        Return modKBCore.GetLatestVersion(InfoID)
    End Function
#End Region

#Region "Nugget Files Related"
    ''' <summary>
    ''' Adds a new file upload entry record (filename only)
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to add the file entry to</param>
    ''' <param name="Version">The Version of the nugget to add the file entry to</param>
    ''' <param name="Filename">The Filename of the file to add</param>
    ''' <param name="TempPath">The temporary path of the physical file on the server. For uploading by Telerik RadUpload object, the file is supposed to be uploaded by it when this function is called. The physical file will be copied to the repository based on the FileID created.</param>
    ''' <param name="Details">Optional. The details to apply to the file record. Will be a null (i.e. no details) if nothing given</param>
    ''' <param name="PageOrder">Optional. The page order to apply to the file record. Will be -1 (i.e. not applicable) if nothing given</param>
    ''' <param name="PageName">Optional. The page name to apply to the file record. Will be a null (i.e. no page name) if nothing given</param>
    ''' <param name="FileType">Optional. The file type (for file records that are page files only!) to apply to the file record. Will be a -1 (i.e. not applicable) if nothing given</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>Positive never-recycled unique file ID of the file if successfully added. Otherwise -1 means error or invalid ID</returns>
    Function AddNuggetFile(ByVal InfoID As Integer, ByVal Version As String, ByVal Filename As String, ByVal TempPath As String, Optional ByVal Details As String = Nothing, Optional ByVal PageOrder As Integer = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Integer = -1, Optional ByRef ErrMsg As String = "") As Integer
        ' CShort narrows the Integer arguments to Short. A PageOrder or FileType outside -32768 to
        ' 32767 (40000, for example) throws OverflowException here, before modKBCore is called, so
        ' no record is written. The -1 defaults pass through unchanged.
        Return modKBCore.AddNuggetFile(InfoID, Version, Filename, TempPath, Details, CShort(PageOrder), PageName, CShort(FileType), ErrMsg)
    End Function

    ''' <summary>
    ''' Update specific missing file details (i.e. page name/order etc) to a particular file upload record if any
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to update</param>
    ''' <param name="Version">The Version of the nugget to update</param>
    ''' <param name="FileID">The FileID identifier of the file record</param>
    ''' <param name="Details">The description to update to</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Public Function UpdNuggetFileDetails(ByVal InfoID As Integer, ByVal Version As String, ByVal FileID As Integer, ByVal Details As String, Optional ByRef ErrMsg As String = "") As Boolean
        ' The -1, Nothing and -1 are the same "not given" values that AddNuggetFile defaults to.
        ' This overload therefore sends only Details as a real value.
        Return modKBCore.UpdNuggetFileDetails(InfoID, Version, FileID, Details, -1, Nothing, -1, ErrMsg)
    End Function ' UpdNuggetFileDetails

    ''' <summary>
    ''' Update missing file details (page order/name/ftype and description) to a particular file upload record if any (else the description only will be updated if pro details inputted)
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to update</param>
    ''' <param name="Version">The Version of the nugget to update</param>
    ''' <param name="FileID">The FileID identifier of the file record</param>
    ''' <param name="Details">The description to update to</param>
    ''' <param name="PageOrder">The page order to update to</param>
    ''' <param name="PageName">The page name to update to</param>
    ''' <param name="FileType">The file type to update to</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Public Function UpdNuggetFileDetails(ByVal InfoID As Integer, ByVal Version As String, ByVal FileID As Integer, ByVal Details As String, ByVal PageOrder As Short, ByVal PageName As String, ByVal FileType As Short, ByRef ErrMsg As String) As Boolean
        Return modKBCore.UpdNuggetFileDetails(InfoID, Version, FileID, Details, PageOrder, PageName, FileType, ErrMsg)
    End Function ' UpdNuggetFileDetails

    ''' <summary>
    ''' Delete a particular file
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the file to delete</param>
    ''' <param name="Version">The Version of the nugget to delete the file</param>
    ''' <param name="FileID">The FileID to delete</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function DelNuggetFile(ByVal InfoID As Integer, ByVal Version As String, ByVal FileID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.DelNuggetFile(InfoID, Version, FileID, ErrMsg)
    End Function

    ''' <summary>
    ''' Delete a particular file
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the file to delete</param>
    ''' <param name="FileID">The FileID to delete</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function DelNuggetFile(ByVal InfoID As Integer, ByVal FileID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        ' The version comes from GetLatestVersion at the moment of the call. Other members here
        ' use GetLatestLiveVersion or GetRelevantVer instead, so this overload acts on whatever
        ' version GetLatestVersion returns.
        Dim CurrVer As String = modKBCore.GetLatestVersion(InfoID)
        Return modKBCore.DelNuggetFile(InfoID, CurrVer, FileID, ErrMsg)
    End Function

    ''' <summary>
    ''' Deletes all files for the given version of the nugget
    ''' </summary>
    ''' <param name="InfoID">The Infoid to work with</param>
    ''' <param name="Version">The version to work with</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function DelAllVerFiles(ByVal InfoID As Integer, ByVal Version As String, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.DelAllVerFiles(InfoID, Version, ErrMsg)
    End Function

    ''' <summary>
    ''' Get a complete list of files uploaded for a particular nugget version
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the file to get all its uploaded files info</param>
    ''' <param name="Version">The Version of the nugget to return file records for</param>
    ''' <param name="dt">Output</param>
    ''' <param name="IncludeSupportingFiles">Whether to return all files (including supporting files which page order is zero)</param>
    ''' <param name="FilterByExtensions">Set as a CSV string list of file extensions to be included only in the output (without leading periods). Empty or omitted string if files of all extensions to be returned.</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>Number of files returned. Empty error message if successful</returns>
    Function GetNuggetFilesDT(ByVal InfoID As Integer, ByVal Version As String, ByRef dt As DataTable, ByVal IncludeSupportingFiles As Boolean, Optional FilterByExtensions As String = "", Optional ByRef ErrMsg As String = "") As Integer
        Return modKBCore.GetNuggetFilesDT(InfoID, Version, dt, IncludeSupportingFiles, FilterByExtensions, ErrMsg)
    End Function ' GetNuggetFilesDT

    ''' <summary>
    ''' Get a complete list of files uploaded for a particular nugget version
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the file to get all its uploaded files info</param>
    ''' <param name="Version">The Version of the nugget to return file records for</param>
    ''' <param name="dt">Output</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>Number of files returned. Empty error message if successful</returns>
    Function GetNuggetFilesDT(ByVal InfoID As Integer, ByVal Version As String, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
        ' False excludes supporting files (page order zero), and "" applies no extension filter.
        Return modKBCore.GetNuggetFilesDT(InfoID, Version, dt, False, "", ErrMsg)
    End Function ' GetNuggetFilesDT

    ''' <summary>
    ''' Get a complete list of files uploaded for the LATEST version of a particular nugget
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to get the latest upload files info</param>
    ''' <param name="dt">Output</param>
    ''' <param name="IncludeSupportingFiles">Whether to return all files (including supporting files which page order is zero)</param>
    ''' <param name="FilterByExtensions">Set as a CSV string list of file extensions to be included only in the output (without leading periods). Empty or omitted string if files of all extensions to be returned.</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>Number of files returned. Empty error message if successful</returns>
    Function GetNuggetFilesDT(ByVal InfoID As Integer, ByRef dt As DataTable, ByVal IncludeSupportingFiles As Boolean, Optional FilterByExtensions As String = "", Optional ByRef ErrMsg As String = "") As Integer
        ' Resolves the version with GetLatestVersion, the same lookup as the DelNuggetFile
        ' overload that takes no Version.
        Dim CurrVer As String = modKBCore.GetLatestVersion(InfoID)
        Return modKBCore.GetNuggetFilesDT(InfoID, CurrVer, dt, IncludeSupportingFiles, FilterByExtensions, ErrMsg)
    End Function ' GetNuggetFilesDT

    ''' <summary>
    ''' Get a complete list of files uploaded for the LATEST version of a particular nugget
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to get the latest upload files info</param>
    ''' <param name="dt">Output</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>Number of files returned. Empty error message if successful</returns>
    Function GetNuggetFilesDT(ByVal InfoID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
        ' Same lookup as the overload above, with the defaults False and "": page files only, all
        ' extensions.
        Dim CurrVer As String = modKBCore.GetLatestVersion(InfoID)
        Return modKBCore.GetNuggetFilesDT(InfoID, CurrVer, dt, False, "", ErrMsg)
    End Function ' GetNuggetFilesDT

    ''' <summary>
    ''' Get information on a particular file
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the file to interrogate</param>
    ''' <param name="Version">The Version of the nugget to get the file record from</param>
    ''' <param name="FileID">The file ID of the file record to interrogate (also serves as a filename)</param>
    ''' <param name="dt">Output</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>Number of rows returned (not more than 1)</returns>
    Function GetNuggetFileDT(ByVal InfoID As Integer, ByVal Version As String, ByVal FileID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
        Return modKBCore.GetNuggetFileDT(InfoID, Version, FileID, dt, ErrMsg)
    End Function ' GetNuggetFileDT

    ''' <summary>
    ''' Get information on a particular file
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the file to interrogate</param>
    ''' <param name="FileID">The file ID of the file record to interrogate (also serves as a filename)</param>
    ''' <param name="dt">Output</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>Number of rows returned (not more than 1)</returns>
    Function GetNuggetFileDT(ByVal InfoID As Integer, ByVal FileID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
        ' Resolves the version with GetLatestVersion at the moment of the call.
        Dim CurrVer As String = modKBCore.GetLatestVersion(InfoID)
        Return modKBCore.GetNuggetFileDT(InfoID, CurrVer, FileID, dt, ErrMsg)
    End Function ' GetNuggetFileDT

    ' Gets a complete list of files uploaded for a particular nugget version. This function is a duplicate one of the earlier version to implement the new security table.
    Function GetNuggetFilesDT2(ByVal InfoID As Integer, ByVal Version As String, ByRef dt As DataTable, ByVal IncludeSupportingFiles As Boolean, Optional FilterByExtensions As String = "", Optional ByRef ErrMsg As String = "") As Integer
        Return modKBCore.GetNuggetFilesDT2(InfoID, Version, dt, IncludeSupportingFiles, FilterByExtensions, ErrMsg)
    End Function ' GetNuggetFilesDT2

    ' Gets a complete list of files uploaded for a particular nugget version. This function is a duplicate one of the earlier version to implement the new security table.
    Function GetNuggetFilesDT2(ByVal InfoID As Integer, ByVal Version As String, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
        ' False excludes supporting files, and "" applies no extension filter, as in the matching
        ' GetNuggetFilesDT overload.
        Return modKBCore.GetNuggetFilesDT2(InfoID, Version, dt, False, "", ErrMsg)
    End Function ' GetNuggetFilesDT2

    ' Gets a complete list of files uploaded for the LATEST version of a particular nugget. This function is a duplicate one of the earlier version to implement the new security table.
    Function GetNuggetFilesDT2(ByVal InfoID As Integer, ByRef dt As DataTable, ByVal IncludeSupportingFiles As Boolean, Optional FilterByExtensions As String = "", Optional ByRef ErrMsg As String = "") As Integer
        ' Resolves the version with GetLatestVersion, as the matching GetNuggetFilesDT overload
        ' does.
        Dim CurrVer As String = modKBCore.GetLatestVersion(InfoID)
        Return modKBCore.GetNuggetFilesDT2(InfoID, CurrVer, dt, IncludeSupportingFiles, FilterByExtensions, ErrMsg)
    End Function ' GetNuggetFilesDT2

    ' Gets a complete list of files uploaded for the LATEST version of a particular nugget. This function is a duplicate one of the earlier version to implement the new security table.
    Function GetNuggetFilesDT2(ByVal InfoID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
        ' Resolves the version with GetLatestVersion and uses the defaults False and "".
        Dim CurrVer As String = modKBCore.GetLatestVersion(InfoID)
        Return modKBCore.GetNuggetFilesDT2(InfoID, CurrVer, dt, False, "", ErrMsg)
    End Function ' GetNuggetFilesDT2

    ' Gets a complete list of files uploaded for a particular nugget version. This function is a duplicate one of the earlier version to implement the new security table.
    Function GetNuggetFileDT2(ByVal InfoID As Integer, ByVal Version As String, ByVal FileID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
        Return modKBCore.GetNuggetFileDT(InfoID, Version, FileID, dt, ErrMsg)
    End Function ' GetNuggetFileDT2

    ' Gets a complete list of files uploaded for the LATEST version of a particular nugget. This function is a duplicate one of the earlier version to implement the new security table.
    Function GetNuggetFileDT2(ByVal InfoID As Integer, ByVal FileID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
        ' Resolves the version with GetLatestVersion at the moment of the call.
        Dim CurrVer As String = modKBCore.GetLatestVersion(InfoID)
        Return modKBCore.GetNuggetFileDT(InfoID, CurrVer, FileID, dt, ErrMsg)
    End Function ' GetNuggetFileDT2

    ''' <summary>
    ''' Updates a particular file's filename record and rename the physical file for standardization purposes
    ''' </summary>
    ''' <param name="FileID">The FileID of the file to be updated</param>
    ''' <param name="Filename">The actual filename to update to</param>
    ''' <returns>True if successfully updated. False otherwise.</returns>
    Function UpdKBFileName(FileID As Integer, Filename As String) As Boolean
        Return modFileMgmt.UpdKBFileName(FileID, Filename)
    End Function ' UpdKBFileName

    ''' <summary>
    ''' Get a complete list of files uploaded for a particular latest nugget version with a partial filename pattern
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the files to get</param>
    ''' <param name="Version">The Version of the nugget to return file records for</param>
    ''' <param name="dt">Output</param>
    ''' <param name="FilterByFilenamePattern">Partial filename pattern to be searched for in filename (case insensitive). All files will be returned if not provided. The LIKE '%<FilterByFilenamePattern>%' syntax applies here.</param>
    ''' <param name="IncludeSupportingFiles">Whether to return all files (including supporting files which page order is zero)</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>Number of files of the filter results returned. Empty error message if successful</returns>
    Function GetNuggetFilesWithFilenamePatternDT(ByVal InfoID As Integer, ByVal Version As String, ByRef dt As DataTable, ByVal FilterByFilenamePattern As String, Optional ByVal IncludeSupportingFiles As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
        Return modKBCore.GetNuggetFilesWithFilenamePatternDT(InfoID, Version, dt, FilterByFilenamePattern, IncludeSupportingFiles, ErrMsg)
    End Function ' GetNuggetFilesWithFilenamePatternDT

    ''' <summary>
    ''' Gets a complete list of page files for a particular nugget version whose PageOrder=1  (should be only one per version, if any) with only the required fields: FileID and PageName.
    ''' Alternatively, set numPageFiles to 1 if supplied a values.
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the page files to get</param>
    ''' <param name="Version">The Version of the nugget to return the first page file record for</param>
    ''' <param name="dt">Output</param>
    Function GetNuggetDefaultPage(ByVal InfoID As Integer, ByVal Version As String, ByRef dt As DataTable) As Boolean
        Return modKBCore.GetNuggetDefaultPage(InfoID, Version, dt)
    End Function ' GetNuggetDefaultPage

    ''' <summary>
    ''' Search for files based on just the partial filename pattern. Also optionally filter the search by comma-delimited extension(s).
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to search in</param>
    ''' <param name="FilterByFilenamePattern">The partial filename to look for. All files will be returned if not provided. The LIKE '%<FilterByFilenamePattern>%' syntax applies here.</param>
    ''' <param name="FilterByExtensions">Set as a CSV string list of file extensions to be included only in the search results (without leading periods). Empty or omitted string if files of all extensions to be returned.</param>
    ''' <param name="Delimiter">The delimiter to use to look for the file extensions (def to comma). Makes no difference if FilterByExtensions omitted.</param>
    ''' <param name="ErrMsg">Optional. Output. Any error message will be put here. Empty error message if successful.</param>
    ''' <returns>Number of files of the filter results returned. Empty error message if successful.</returns>
    Function SearchForFileInNugget(ByVal InfoID As Integer, ByVal FilterByFilenamePattern As String, Optional FilterByExtensions As String = "", Optional ByVal Delimiter As String = ",", Optional ByRef ErrMsg As String = "") As Integer
        Return modKBCore.SearchForFileInNugget(InfoID, FilterByFilenamePattern, FilterByExtensions, Delimiter, ErrMsg)
    End Function ' SearchForFileInNugget

    ''' <summary>
    ''' Search for a specific file (by name) in a nugget 
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to search in</param>
    ''' <param name="LookForFilename">The EXACT (WITH extension) filename to look for</param>
    ''' <param name="ErrMsg">Optional. Output. Any error message will be put here. Empty error message if successful.</param>
    ''' <returns>The found or added FileID. &lt;= 0 if not found/added/error</returns>
    Function SearchForSpecificFilenameInNugget(ByVal InfoID As Integer, ByVal LookForFilename As String, Optional ByRef ErrMsg As String = "") As Integer
        Return modKBCore.SearchForSpecificFilenameInNugget(InfoID, LookForFilename, ErrMsg)
    End Function ' SearchForSpecificFilenameInNugget

    ''' <summary>
    ''' Retrieve the actual filename for a particular file given its FileID
    ''' </summary>
    ''' <param name="FileID">The FileID of the file to obtain its actual filename</param>
    ''' <returns>Filename of the file. Empty string if error has occured. For use with KBAPI.DownloadFile or KBApi.Upload (ONLY IF a direct overwrite is wanted since both already handles auto new file IDs, and uniquified filename creation)</returns>
    Function GetActualKBFilename(ByVal FileID As Integer) As String
        ' Any runtime error in the rest of this function jumps to ErrHndlr instead of propagating
        ' to the caller.
        On Error GoTo ErrHndlr

        Dim strSQL As String = ""
        ' TOP 1 keeps the query to a single row, so the scalar read takes one filename even if
        ' several rows carry the same FileID.
        strSQL = "SELECT TOP 1 FileName FROM tblKBUploadFiles WHERE FileID = " & NZInt(FileID)

        ' This Return must stay above the ErrHndlr label. Without it, execution would fall through
        ' into the handler and log an error on every successful lookup.
        Return NZStr(ExecSQLScalar(strSQL))

' Reached only after a runtime error. After logging, the function ends without a Return, so the
' caller gets Nothing. In VB, Nothing = "" is True, so a caller that checks for an empty string
' still sees the failure.
ErrHndlr:
        ModuleLog("KBAPI.GetActualKBFilename: " & Err().Number & "|" & Err().Description, SeverityLvl.ErrorNotify)
    End Function ' GetActualKBFilename
#End Region

#Region "Nugget Fields Related"
    ' These functions are for use when a main info nugget's version precise table should be used to store user-defined data fields.
    ' So these are the functions to use if and only if the new templating system's no longer being used anymore (i.e. discontinued).
    ' Else use the temp nugget's user-defined data field functions instead and tweak them.

    ''' <summary>
    ''' Adds a new user-defined field-data pair for a nugget version
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to add to</param>
    ''' <param name="Version">The Version of the nugget to add to</param>
    ''' <param name="FieldName">The name of the field</param>
    ''' <param name="FieldData">The data to be paired to the field</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function AddNuggetData(ByVal InfoID As Integer, ByVal Version As String, ByVal FieldName As String, ByVal FieldData As String, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.AddNuggetData(InfoID, Version, FieldName, FieldData, ErrMsg)
    End Function ' AddNuggetData

    ''' <summary>
    ''' Updates the new user-defined data for a particular existing user-defined field
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to update to</param>
    ''' <param name="Version">The Version of the nugget to update to</param>
    ''' <param name="FieldName">The name of the field</param>
    ''' <param name="FieldData">The new data for the field to update to</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function UpdNuggetData(ByVal InfoID As Integer, ByVal Version As String, ByVal FieldName As String, ByVal FieldData As String, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.UpdNuggetData(InfoID, Version, FieldName, FieldData, ErrMsg)
    End Function ' UpdNuggetData

    ''' <summary>
    ''' Deletes a particular nugget version's user-defined data field
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to delete from</param>
    ''' <param name="Version">The Version of the nugget to delete from</param>
    ''' <param name="FieldName">The user-defined field name to delete</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function DelNuggetData(ByVal InfoID As Integer, ByVal Version As String, ByVal FieldName As String, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.DelNuggetData(InfoID, Version, FieldName, ErrMsg)
    End Function ' DelNuggetData

    ''' <summary>
    ''' Gets a particular field's data for a particular user-defined new field
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to interrogate</param>
    ''' <param name="Version">The Version of the nugget to interrogate</param>
    ''' <param name="FieldName">The name of the field to obtain its data</param>
    ''' <param name="FieldData">Output</param>
    ''' <param name="FieldType">Output</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function GetNuggetDataField(ByVal InfoID As Integer, ByVal Version As String, ByVal FieldName As String, ByRef FieldData As String, ByRef FieldType As Integer, ByRef ErrMsg As String) As Boolean
        Return modKBCore.GetNuggetDataField(InfoID, Version, FieldName, FieldData, FieldType, ErrMsg)
    End Function ' GetNuggetDataField

    ''' <summary>
    ''' Gets all the user-defined data fields for a particular nugget version
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to interrogate</param>
    ''' <param name="Version">The Version of the nugget to interrogate</param>
    ''' <param name="dt">Output</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>The number of fields returned</returns>
    Function GetNuggetDataDT(ByVal InfoID As Integer, ByVal Version As String, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
        Return modKBCore.GetNuggetDataDT(InfoID, Version, dt, ErrMsg)
    End Function ' GetNuggetDataDT
#End Region

#Region "Nugget Approval Related"
    ''' <summary>
    ''' Register to the system that the chosen approver has approved the nugget version with comments
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to approve</param>
    ''' <param name="Version">The Version of the nugget to approve</param>
    ''' <param name="Remarks">Remarks (paired with the approver's ThingID)</param>
    ''' <param name="GoneLive">An optional Boolean output (def to false). True if the nugget version gone live</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function ApproveNugget(ByVal InfoID As Integer, ByVal Version As String, ByVal Remarks As String, Optional ByRef GoneLive As Boolean = False, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.ApproveNugget(InfoID, Version, Remarks, GoneLive, ErrMsg)
    End Function ' ApproveNugget

    ''' <summary>
    ''' Register to the system that the chosen approver (which is auto generated based on current ThingID profile) has disapproved a nugget version with comments
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to disapprove</param>
    ''' <param name="Version">The Version of the nugget to disapprove</param>
    ''' <param name="Remarks">Remarks (paired with the approver's ThingID). MAKE SURE IT'S NOT NULL, ELSE ERROR!</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function DisapproveNugget(ByVal InfoID As Integer, ByVal Version As String, ByVal Remarks As String, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.DisapproveNugget(InfoID, Version, Remarks, ErrMsg)
    End Function ' DisapproveNugget

    ''' <summary>
    ''' Check if the everyone has approved the nugget version
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to check</param>
    ''' <param name="Version">The Version of the nugget to check</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if everyone has approved the nugget</returns>
    Function CanGoLive(ByVal InfoID As Integer, ByVal Version As String, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.CanGoLive(InfoID, Version, ErrMsg)
    End Function

    ''' <summary>
    ''' Add the specified approver for the given nugget version
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget for the approver</param>
    ''' <param name="Version">The Version of the nugget for the approver</param>
    ''' <param name="ApprovalBy">The ThingID to be added as a required approver of the nugget</param>
    ''' <param name="Mandatory">The mandatoryness of the approver (negative, zero, positive for special, mandatory and optional respectively)</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function AddNuggetApprovalBy(ByVal InfoID As Integer, ByVal Version As String, ByVal ApprovalBy As Integer, ByVal Mandatory As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.AddNuggetApprovalBy(InfoID, Version, ApprovalBy, Mandatory, ErrMsg)
    End Function ' AddNuggetApprovalBy

    ''' <summary>
    ''' Checks if a particular approver's already in the list of approvers for the specified nugget version
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to check</param>
    ''' <param name="Version">The Version of the nugget to check</param>
    ''' <param name="ApprovalBy">The ThingID to check</param>
    ''' <returns>True if is in the list</returns>
    Function ChkNuggetApprovalBy(ByVal InfoID As Integer, ByVal Version As String, ByVal ApprovalBy As Integer) As Boolean
        Return modKBCore.ChkNuggetApprovalBy(InfoID, Version, ApprovalBy)
    End Function ' ChkNuggetApprovalBy

    ''' <summary>
    ''' Update the specified approver's mandatoryness
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget for the approver</param>
    ''' <param name="Version">The Version of the nugget for the approver</param>
    ''' <param name="ApprovalBy">The ThingID to be updated in the nugget's approver list</param>
    ''' <param name="Mandatory">The mandatoryness of the approver (negative, zero, positive for special, mandatory and optional respectively)</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function UpdNuggetApprovalBy(ByVal InfoID As Integer, ByVal Version As String, ByVal ApprovalBy As Integer, ByVal Mandatory As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.UpdNuggetApprovalBy(InfoID, Version, ApprovalBy, Mandatory, ErrMsg)
    End Function ' UpdNuggetApprovalBy

    ''' <summary>
    ''' Remove the specified approver for the given nugget version
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget for the approver</param>
    ''' <param name="Version">The Version of the nugget for the approver</param>
    ''' <param name="ApprovalBy">The ThingID to be removed from the nugget's approver list</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function DelNuggetApprovalBy(ByVal InfoID As Integer, ByVal Version As String, ByVal ApprovalBy As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.DelNuggetApprovalBy(InfoID, Version, ApprovalBy, ErrMsg)
    End Function ' DelNuggetApprovalBy

    ''' <summary>
    ''' Reset the approvals for a particular nugget version
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to reset</param>
    ''' <param name="Version">The Version of the nugget to reset</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function ResetNuggetApprovals(ByVal InfoID As Integer, ByVal Version As String, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.ResetNuggetApprovals(InfoID, Version, ErrMsg)
    End Function ' ResetNuggetApprovals

    ''' <summary>
    ''' Gets the table of approval given nugget infoid and its version it belongs to
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to check</param>
    ''' <param name="Version">The version of the nugget to check</param>
    ''' <param name="dt">Output</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>The number of approval records returned as output</returns>
    Function GetNuggetApprovalDT(ByVal InfoID As Integer, ByVal Version As String, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
        Return modKBCore.GetNuggetApprovalDT(InfoID, Version, dt, ErrMsg)
    End Function ' GetNuggetApprovalDT

    ''' <summary>
    ''' Get the count of the current number of approvals have been made by the given ThingID currently for a particular nugget version
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to check</param>
    ''' <param name="Version">The Version of the nugget to check</param>
    ''' <returns>Approval count as Short</returns>
    Function ApprovalCount(ByVal InfoID As Integer, ByVal Version As String) As Short
        Return modKBCore.ApprovalCount(InfoID, Version)
    End Function ' ApprovalCount

#End Region

#Region "Nugget Security Related"
    ''' <summary>
    ''' Gets the target of a particular security permission of a particular nugget
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to check</param>
    ''' <param name="Permission">The permission type to check</param>
    ''' <returns>"-1" if no target for specific permission for that nugget (e.g. tblThings, tblCat)</returns>
    Function GetNuggetSecurity(ByVal InfoID As Integer, ByVal Permission As SecPermission) As String
        Return modKBCore.GetNuggetSecurity(InfoID, Permission)
    End Function

    ''' <summary>
    ''' Updates the permission of a particular nugget
    ''' </summary>
    ''' <param name="InfoID">The InfoID to access</param>
    ''' <param name="Permission">The permission to update. IGnore "All" (1) null = 2/3, "All" = 4, "Submit" = 5</param>
    ''' <param name="Target">The Target string to indicate to change to: For approval: General Source String for getting approval names (e.g. ThingIDs or AppRoles)</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function UpdNuggetSecurity(ByVal InfoID As Integer, ByVal Permission As SecPermission, ByVal Target As String, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.UpdNuggetSecurity(InfoID, Permission, Target, ErrMsg)
    End Function ' UpdNuggetSecurity

    ''' <summary>
    ''' Check if the current user has the administrator access for KB
    ''' </summary>
    ''' <returns>True if is KB admin!</returns>
    Function IsNuggetAdmin() As Boolean
        Return modKBCore.IsNuggetAdmin()
    End Function ' IsNuggetAdmin

    ''' <summary>
    ''' Checks (using several security related tables) if there's any sort of access to the info
    ''' </summary>
    ''' <param name="InfoID">The nugget version recordID to check</param>
    ''' <param name="Version">The nugget version recordID version</param>
    ''' <param name="ErrMsg">Output</param>
    ''' <returns>True if the current user can edit the a nugget version. False otherwise (e.g. outdated, etc)</returns>
    Function CanEditNuggetVer(ByVal InfoID As Integer, ByVal Version As String, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.CanEditNuggetVer(InfoID, Version, ErrMsg)
    End Function  ' CanEditNuggetVer

    ''' <summary>
    ''' Checks (using the new security tables) if the current user has access for a particular permission to the info nugget (uses live version)
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to check</param>
    ''' <param name="Permission">The permission to check for</param>
    ''' <returns>True if has the correct access rights</returns>
    Function CanAccess(ByVal InfoID As Integer, ByVal Permission As SecPermission) As Boolean
        Return modKBCore.CanAccess(InfoID, Permission)
    End Function

    ''' <summary>
    ''' Checks (using the new security tables) if the current user has access for either of the two permissions (if any) to the info nugget (uses live version)
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to check</param>
    ''' <param name="Permission">The permission to check for (1st one)</param>
    ''' <param name="Permission2">The permission to check for (2nd one)</param>
    ''' <returns>True if has the correct access rights for either</returns>
    Function CanAccess(ByVal InfoID As Integer, ByVal Permission As SecPermission, ByVal Permission2 As SecPermission) As Boolean
        Return modKBCore.CanAccess(InfoID, Permission, Permission2)
    End Function

    ''' <summary>
    ''' Checks (using the new security tables) if the current user has access for either of the three permissions (if any) to the info nugget (uses live version)
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to check</param>
    ''' <param name="Permission">The permission to check for (1st one)</param>
    ''' <param name="Permission2">The permission to check for (2nd one)</param>
    ''' <param name="Permission3">The permission to check for (3rd one)</param>
    ''' <returns>True if has the correct access rights for either (1st one)</returns>
    Function CanAccess(ByVal InfoID As Integer, ByVal Permission As SecPermission, ByVal Permission2 As SecPermission, ByVal Permission3 As SecPermission) As Boolean
        Return modKBCore.CanAccess(InfoID, Permission, Permission2, Permission3)
    End Function

#End Region

#Region "Category Related"
    ''' <summary>
    ''' Searches the KB category tree for the list of category IDs from a given creation category/parent category/child category up or down the treeview
    ''' </summary>
    ''' <param name="dt">A DataTable object to put the search result in</param>
    ''' <param name="StartingCatID">The CatID of the category to start from</param>
    ''' <param name="DepthUpwards">An optional Int16 (Short) depth value of the depth of items to return. If this is positive, this will be used to determine the depth level upwards (-1/unspecified for no limits). If this is negative, this will be used to determine the depth level downwards (and all substructures will be returned regardless). If it's zero, only the root level (starting ID) will be returned.</param>
    ''' <param name="StopAtCatID">You can optionally specify a path stop condition to force-stop at the given CatID (i.e. to not search any higher for paths from the given ID)</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful / false if error/no results</returns>
    Function GetCategoryPath(ByRef dt As DataTable, ByVal StartingCatID As Integer, Optional ByVal DepthUpwards As Short = -1, Optional ByVal StopAtCatID As Integer = -1, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.GetCategoryPath(dt, StartingCatID, DepthUpwards, StopAtCatID, ErrMsg)
    End Function ' GetCategoryPath

    ''' <summary>
    ''' Generates the standard KB Panel code in XML format given the root ID (no longer relying entirely on user permission)
    ''' </summary>
    ''' <param name="RootCatID">The root category ID to start enumeration from (only nuggets with subscriptions to the parent name will be output as categories)</param>
    ''' <param name="ClientCallFuncName">The client name function to call to open popup (written by end user)</param>
    ''' <param name="GroupHeaderWidth">The width in pixels for the header portion of each group (set to zero or less if no header is required)</param>
    ''' <param name="Empty">Output that will be set to true if no panel entry can be made</param>
    ''' <returns>The XML String to generate the KB bar</returns>
    Function GenKBPanelXMLFromCatID(Optional ByVal RootCatID As Integer = -1, Optional ByVal ClientCallFuncName As String = "", Optional ByVal GroupHeaderWidth As Short = 164, Optional ByRef Empty As Boolean = False) As String
        ' The arguments are reordered for GenKBPanelU. RootCatID goes fifth, after Empty, and the
        ' leading True and trailing Nothing are fixed rather than exposed to callers.
        Return KBPanelU.GenKBPanelU(True, ClientCallFuncName, GroupHeaderWidth, Empty, RootCatID, Nothing)
    End Function

    ''' <summary>
    ''' Get a complete list of nuggets that directly belong to a particular category that the user has general access
    ''' </summary>
    ''' <param name="CategoryID">The CategoryID of the category to check directly belonging nuggets</param>
    ''' <param name="dt">Output</param>
    ''' <param name="ErrMsg">Optional. Output. Any error message will be put here. Empty error message if successful.</param>
    ''' <returns>Number of files of the filter results returned. Empty error message if successful.</returns>
    Function GetNuggetsInCategory(ByVal CategoryID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
        Return modKBCore.GetNuggetsInCategory(CategoryID, dt, ErrMsg)
    End Function ' GetNuggetsInCategory

#End Region

#Region "Data Fields Related"
    ''' <summary>
    ''' Adds a new user-defined field to the KB
    ''' </summary>
    ''' <param name="FieldName">The name of the field to add</param>
    ''' <param name="FieldType">The field's data type</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function AddFieldName(ByVal FieldName As String, ByVal FieldType As Short, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.AddFieldName(FieldName, FieldType, ErrMsg)
    End Function

    ''' <summary>
    ''' Gets particular user-defined fields
    ''' </summary>
    ''' <param name="FieldName">The name of the field to check</param>
    ''' <returns>True if exists already (or no fields at all)</returns>
    Function ChkFieldNameExists(ByVal FieldName As String) As Boolean
        Return modKBCore.ChkFieldNameExists(FieldName)
    End Function

#End Region

#End Region

#Region "File Related"

    ''' <summary>
    ''' Obtain a readable string description of the actual file type given a constant code
    ''' </summary>
    ''' <param name="FileType">The file type constant</param>
    ''' <returns>Actual description depending on the code</returns>
    Function GetFileTypeDesc(ByVal FileType As Short) As String
        Return modKBCore.GetFileTypeDesc(FileType)
    End Function

    ''' <summary>
    ''' Downloads a particular FileID from the KB
    ''' </summary>
    ''' <param name="FileID">The FileID of the file to download</param>
    ''' <param name="mbView">Optional, whether to force a view of file (always on for excel/doc/pptx type files)</param>
    ''' <param name="ErrMsg">Optional Output. Error info will be put here if any error occurs. Empty string if successful.</param>
    Sub DownloadFile(ByVal FileID As Integer, Optional mbView As Boolean = False, Optional ByRef ErrMsg As String = "")
        ' The Boolean result of modKBCore.DownloadFile is dropped here, so a caller can only
        ' detect failure through ErrMsg. ServeFile returns the same result instead of dropping it.
        modKBCore.DownloadFile(FileID, mbView, ErrMsg)
    End Sub

    ''' <summary>
    ''' Uploads a file and creates a new upload file record using the Telerik RadUpload control and save the physical files to the repository for a given InfoID and version
    ''' </summary>
    ''' <param name="fileUploaderCtrl">The Telerik RadUpload control handle that has been uploaded already</param>
    ''' <param name="InfoID">The nugget InfoID the upload is for</param>
    ''' <param name="Version">The version the upload is for</param>
    ''' <param name="Details">Specific details about the particular file upload to be associated to the file record</param>
    ''' <param name="PageOrder">Optional. The particular page order to be associated to the file record. If not provided, the default -1 value will be used.</param>
    ''' <param name="PageName">Optional. The particular page name to be associated to the file record. If not provided, the default "null" value will be used.</param>
    ''' <param name="FileType">Optional. The particular FileType to be associated to the file record. If not provided, the default -1 value will be used.</param>
    ''' <param name="ErrMsgs">Optional Output. Error info will be put here if any error occurs. Empty string if successful.</param>
    ''' <returns>Number greater than zero is the new file upload file id if successful. Zero or negative otherwise</returns>
    Function UploadFile(ByVal fileUploaderCtrl As RadUpload, ByVal InfoID As Integer, ByVal Version As String, ByVal Details As String, Optional PageOrder As Integer = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Integer = -1, Optional ByRef ErrMsgs As String = "") As Integer
        ' Write details to db, then copy phy file to direct repository location.
        Return modKBCore.UploadNuggetFile(fileUploaderCtrl, InfoID, Version, Details, PageOrder, PageName, FileType, ErrMsgs)
    End Function

    ''' <summary>
    ''' Uploads a file and creates a new upload file record, then calls the necessary API function to put the file in the correct location in the repository folder for a given InfoID and version
    ''' </summary>
    ''' <param name="FilePath">The physical file path to move to the repository using the file writing API</param>
    ''' <param name="InfoID">The nugget InfoID the upload is for</param>
    ''' <param name="Version">The version the upload is for</param>
    ''' <param name="Details">Specific details about the particular file upload to be associated to the file record</param>
    ''' <param name="PageOrder">Optional. The particular page order to be associated to the file record. If not provided, the default -1 value will be used.</param>
    ''' <param name="PageName">Optional. The particular page name to be associated to the file record. If not provided, the default "null" value will be used.</param>
    ''' <param name="FileType">Optional. The particular FileType to be associated to the file record. If not provided, the default -1 value will be used.</param>
    ''' <param name="ErrMsgs">Optional Output. Error info will be put here if any error occurs. Empty string if successful.</param>
    ''' <returns>Number greater than zero is the new file upload file id if successful. Zero or negative otherwise</returns>
    Function UploadFile(ByVal FilePath As String, ByVal InfoID As Integer, ByVal Version As String, ByVal Details As String, Optional PageOrder As Integer = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Integer = -1, Optional ByRef ErrMsgs As String = "") As Integer
        ' Write details to db, then call file API with path to move it to the correct place in repository.
        Return modKBCore.UploadNuggetFile(FilePath, InfoID, Version, Details, PageOrder, PageName, FileType, ErrMsgs)
    End Function

    ''' <summary>
    ''' Downloads and streams a particular file from the repository (i.e. rewrites the response header) given the actual file id
    ''' </summary>
    ''' <param name="FileID">The FileID of the file to download</param>
    ''' <param name="ErrMsg">Optional Output. Error info will be put here if any error occurs. Empty string if successful.</param>
    ''' <returns>True if successful. False otherwise</returns>
    Function ServeFile(ByVal FileID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        ' True always forces the view mode here, whatever the file type. With DownloadFile, the
        ' caller chooses.
        Return modKBCore.DownloadFile(FileID, True, ErrMsg) ' Use the API to just determine the correct path and write its content to the response header
    End Function

    ''' <summary>
    ''' Get the server file path of a particular file record in the repository for the latest version (ONLY IF permission is given based on current user)
    ''' </summary>
    ''' <param name="FileID">The FileID of the file to be checked for access rights and its core details to be obtained if has the right to access</param>
    ''' <param name="FileName">Optional Output. The received full local physical file path of the file record from the repository (server)</param>
    ''' <param name="FilePath">Optional Output. The received full local physical file path of the file record from the repository (server)</param>
    ''' <param name="ErrMsg">Optional Output. Error info will be put here if any error occurs. Empty string if successful.</param>
    ''' <returns>True if current user has the right to access the file (even if the physical file path is missing, this is optional). False if no access or not found.</returns>
    Function CanAccessFile(ByVal FileID As Integer, Optional ByRef FileName As String = "", Optional ByRef FilePath As String = "", Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.CanAccessFile(FileID, FileName, FilePath, "", ErrMsg)
    End Function

    ''' <summary>
    ''' Gets the HTML as string of a file given ID from an htm/html file in repository for information display
    ''' </summary>
    ''' <param name="FileID">The file ID to get its content</param>
    ''' <param name="HTML">Output. The converted HTML as string</param>
    ''' <param name="strError">Any error info will be put here</param>
    ''' <returns>True if successfully converted</returns>
    Function GetFileHTML(ByVal FileID As Integer, ByRef HTML As String, Optional ByRef strError As String = Nothing) As Boolean
        Return modKBCore.GetFileHTML(FileID, HTML, strError)
    End Function

    ''' <summary>
    ''' Gets the HTML as string of a file given Name and InfoID from an htm/html file in repository for information display
    ''' </summary>
    ''' <param name="Filename">Actual filename of the file to get its content</param>
    ''' <param name="InfoID">The file ID to get its content. Will auto detect the latest live version to get from (if in a temp version, only live version files will be read)</param>
    ''' <param name="HTML">Output. The converted HTML as string</param>
    ''' <param name="strError">Any error info will be put here</param>
    ''' <returns>True if successfully converted</returns>
    Function GetFileHTML(ByVal Filename As String, ByVal InfoID As Integer, ByRef HTML As String, ByRef strError As String) As Boolean
        ' The version is resolved on every call by GetRelevantVer with True, so the caller never
        ' supplies one.
        Return modKBCore.GetFileHTML(Filename, InfoID, modKBCore.GetRelevantVer(InfoID, True), HTML, strError)
    End Function

    ''' <summary>
    ''' Gets the default view of the nugget instantly (i.e. if has an attachment at all, the HTML if it's HTM, else empty if it's a binary file - Suitable for infotipping
    ''' </summary>
    ''' <param name="InfoID">The InfoID of the nugget to get its default view for (based on latest LIVE version)</param>
    ''' <param name="ParseHTML">Optional. Indicates whether to parse further by converting MS Office extracted HTML to BC HTML standard.</param>
    ''' <param name="ErrMsg">Optional. The Error message is put here if an error occured.</param>
    ''' <returns>HTML (not available if binary file or error!)</returns>
    Function GetNuggetDefaultViewHTML(ByVal InfoID As Integer, Optional ByVal ParseHTML As Boolean = False, Optional ByRef ErrMsg As String = "") As String
        Return modKBCore.GetNuggetDefaultViewHTML(InfoID, ParseHTML, ErrMsg)
    End Function

#End Region

#Region "Direct File Handling"
    ' This part is set aside to handle direct data (file) push into the repository with minimal initial info
    ' To use this, all you need is just the filename. Everything else will be done automatically
    Function DirectInsertFileID(ByVal Filename As String, ByVal TempNuggetID As Integer) As Integer
        ' Returns the FileID that AppendBytesToFile and CloseDirectInsertFileID then take, so this
        ' call has to come first. Only a filename and a TempNuggetID are needed to start.
        Return modFileMgmt.DirectInsertFileID(Filename, TempNuggetID)
    End Function ' DirectInsertFileID

    Function AppendBytesToFile(ByVal FileID As Integer, ByVal Bytes() As Byte) As Boolean
        ' Takes the FileID returned by DirectInsertFileID. It is called once for each block of
        ' bytes, between the insert and the close.
        Return modFileMgmt.AppendBytesToFile(FileID, Bytes)
    End Function ' AppendBytesToFile

    Function CloseDirectInsertFileID(ByVal FileID As Integer, ByVal Hash As String) As Boolean
        ' Takes the same FileID together with a Hash string, and comes after the last
        ' AppendBytesToFile for that FileID.
        Return modFileMgmt.CloseDirectInsertFileID(FileID, Hash)
    End Function ' CloseDirectInsertFileID


#End Region

#Region "Quick Add Related - DISCONTINUED as of 13th Feb 2007"
    ''' <summary>
    ''' Gets the data of all quick add tables of a particular nugget (as a reference only as their structures may be altered)
    ''' </summary>
    ''' <param name="InfoID">The nugget infoID to get its data</param>
    ''' <param name="dt">Output</param>
    ''' <param name="ReturnOnlyLiveVer">Optional parameter that sets whether to return only the latest live version if exists</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>Version count, 0 for non existent, -1 for error</returns>
    Function GetQuickAddFieldsData(ByVal InfoID As Integer, ByRef dt As DataTable, Optional ByVal ReturnOnlyLiveVer As Boolean = False, Optional ByRef ErrMsg As String = "") As Short
        Return modKBCore.GetQuickAddFieldsData(InfoID, dt, ReturnOnlyLiveVer, ErrMsg)
    End Function

#End Region

#Region "Template & Checkout Related"
    ''' <summary>
    ''' Obtains a Template Temp Nugget InfoID given the Template Name
    ''' </summary>
    ''' <param name="TemplateName">The unique name of the template (i.e. the title value of the nugget)</param>
    ''' <returns>A positive valid infoid if successful, -1 on failure</returns>
    Function GetNuggetTemplateInfoID(ByVal TemplateName As String) As Integer
        Return modKBCore.GetNuggetTemplateInfoID(TemplateName)
    End Function

    ''' <summary>
    ''' Creates a brand new kb info nugget with only a new branded infoid number with no data created in the infonugget table yet
    ''' </summary>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>New valid Infoid if successful, 0 (vbNullString) if failed</returns>
    Function CreateInfoNugget(ByRef ErrMsg As String) As Integer
        Return modKBCore.CreateInfoNugget(ErrMsg)
    End Function ' CreateInfoNugget

    ' Create a brand new version of an existing info nugget given InfoID with a new version number (even though it may already exists) and no new data.
    Function CreateInfoNuggetVersion(ByVal InfoID As Integer, ByVal NewVersion As String, ByRef [ErrMsg] As String) As Boolean
        Return modKBCore.CreateInfoNuggetVersion(InfoID, NewVersion, [ErrMsg])
    End Function

    ''' <summary>
    ''' Check out a nugget to edit
    ''' </summary>
    ''' <param name="InfoID">The InfoID to checkout</param>
    ''' <param name="Version">The Version to checkout</param>
    ''' <param name="CheckOutFor">The new checkout protocol - One of the NuggetProtocol enumerators</param>
    ''' <param name="DesignatedInfoID">Optional. The designated/recommend InfoID generated to checkout for (used for any actions e.g. clone/version). Leave it as -1 if auto generation is expected</param>
    ''' <param name="DesignatedVersion">Optional. The designated/recommend Version generated to checkout for (used for any actions e.g. clone/version). Ignored (suggested latest ver) if not given</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>TempID number if successful. Zero or negative otherwise</returns>
    Function CheckOutNugget(ByVal InfoID As Integer, ByVal Version As String, ByVal CheckOutFor As NuggetProtocol, Optional ByVal DesignatedInfoID As Integer = -1, Optional ByVal DesignatedVersion As String = Nothing, Optional ByRef ErrMsg As String = "") As Integer
        Return modKBCore.CheckOutNugget(InfoID, Version, CheckOutFor, DesignatedInfoID, DesignatedVersion, ErrMsg)
    End Function

    ''' <summary>
    ''' Checks in a fully prepared nugget version - essentially freezing and validating the temp nugget already created and preparing to be used as a main live version (or overwrite an existing main version)
    ''' </summary>
    ''' <param name="TempID">The TempID of the checked out temp nugget to check back in</param>
    ''' <param name="CheckInFor">The status of the temp nugget decides whether it's a new version/new information infonugget/editing old info nugget</param>
    ''' <param name="DesignatedInfoID">Optional. The passed on InfoID (implemented after an approved temp nugget check-ins will it get a new designated InfoID passed on from DB from a new info nugget). Ignore this parameter if it's a proper infonugget to be checked out/updated.</param>
    ''' <param name="DesignatedVersion">Optional. The smartly generated version passed on from a newly checked in temp nugget (a new version from an existing nugget after being approved). Ignore this parameter if it's a proper infonugget to be checked out/updated.</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function CheckInNugget(ByVal TempID As Integer, ByVal CheckInFor As NuggetProtocol, Optional ByRef DesignatedInfoID As Integer = -1, Optional ByRef DesignatedVersion As String = "", Optional ByRef ErrMsg As String = "") As Boolean
        ' DesignatedInfoID and DesignatedVersion are ByRef here, though they are ByVal in
        ' CheckOutNugget. Any value modKBCore assigns to them therefore comes back in the caller's
        ' variables.
        Return modKBCore.CheckInNugget(TempID, CheckInFor, DesignatedInfoID, DesignatedVersion, ErrMsg)
    End Function

    ''' <summary>
    ''' Discards a checked out temp nugget's saved changes
    ''' </summary>
    ''' <param name="TempID">The TempID of the temp nugget to discard</param>
    ''' <returns>True if successful</returns>
    Function DiscardNuggetChanges(ByVal TempID As Integer) As Boolean
        Return modKBCore.DiscardNuggetChanges(TempID)
    End Function

#End Region

#Region "Temp Nugget Information Updating and Handling"
    ''' <summary>
    ''' Retrieves the main basic info of a temp nugget
    ''' </summary>
    ''' <param name="TempID">The TempID of the temp nugget to get its basic info</param>
    ''' <param name="dt">Output</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful. False otherwise</returns>
    Function GetTempNuggetMainInfo(ByVal TempID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.GetTempNuggetMainInfo(TempID, dt, ErrMsg)
    End Function

    ''' <summary>
    ''' Values used when an argument is omitted: Nothing for the text fields, -1 for the approval
    ''' count, and #12:00:00 AM# (Date.MinValue) for both dates. Each of these leaves its field
    ''' unchanged.
    ''' </summary>
    Function UpdTempNuggetMainInfo(ByVal TempID As Integer, Optional ByVal Title As String = Nothing, Optional ByVal Keywords As String = Nothing, Optional ByVal Summary As String = Nothing, Optional ByVal ReqdApprovalCnt As Integer = -1, Optional ByVal Status As String = Nothing, Optional ByVal EffectDateFrom As Date = #12:00:00 AM#, Optional ByVal EffectDateTo As Date = #12:00:00 AM#, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.UpdTempNuggetMainInfo(TempID, Title, Keywords, Summary, ReqdApprovalCnt, Status, EffectDateFrom, EffectDateTo, ErrMsg)
    End Function
#End Region

#Region "Temp Nugget Files Related"
    ''' <summary>
    ''' Get a complete list of files uploaded for a particular temp nugget version
    ''' </summary>
    ''' <param name="TempID">The TempID of the nugget to get all its uploaded files info</param>
    ''' <param name="dt">Output</param>
    ''' <param name="IncludeSupportingFiles">Whether to return all files (including supporting files which page order is zero)</param>
    ''' <param name="FilterByExtensions">Set as a CSV string list of file extensions to be included only in the output (without leading periods). Empty or omitted string if files of all extensions to be returned.</param>
    ''' <param name="FilterByFlag">Optional. Returns files with the specified file status as set by the TempFileFlag flag ENUM. This defaults to the "new file" flag.</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>Number of files returned. Empty error message if successful</returns>
    Function GetTempNuggetFilesInfo(ByVal TempID As Integer, ByRef dt As DataTable, Optional ByVal IncludeSupportingFiles As Boolean = False, Optional ByVal FilterByExtensions As String = "", Optional ByVal FilterByFlag As TempFileFlag = TempFileFlag.NewFile, Optional ByRef ErrMsg As String = "") As Integer
        Return modKBCore.GetTempNuggetFilesInfo(TempID, dt, IncludeSupportingFiles, FilterByExtensions, FilterByFlag, ErrMsg)
    End Function

    ''' <summary>
    ''' Adds a new file upload entry record (filename only)
    ''' </summary>
    ''' <param name="TempID">The TempID of the nugget to add the file entry to</param>
    ''' <param name="Filename">The Filename of the file to add</param>
    ''' <param name="TempPath">The temporary path of the physical file on the server. For uploading by Telerik RadUpload object, the file is supposed to be uploaded by it when this function is called. The physical file will be copied to the repository based on the FileID created.</param>
    ''' <param name="Details">Optional. The details to apply to the file record. Will be a null (i.e. no details) if nothing given</param>
    ''' <param name="PageOrder">Optional. The page order to apply to the file record. Will be -1 (i.e. not applicable) if nothing given</param>
    ''' <param name="PageName">Optional. The page name to apply to the file record. Will be a null (i.e. no page name) if nothing given</param>
    ''' <param name="FileType">Optional. The file type (for file records that are page files only!) to apply to the file record. Will be a -1 (i.e. not applicable) if nothing given</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>Positive never-recycled unique file ID of the file if successfully added. Otherwise -1 means error or invalid ID</returns>
    Function AddTempNuggetFile(ByVal TempID As Integer, ByVal Filename As String, ByVal TempPath As String, Optional ByVal Details As String = Nothing, Optional ByVal PageOrder As Short = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Short = -1, Optional ByRef ErrMsg As String = "") As Integer
        ' PageOrder and FileType are Short here and are passed straight through, so unlike
        ' AddNuggetFile no narrowing conversion can throw.
        Return modKBCore.AddTempNuggetFile(TempID, Filename, TempPath, Details, PageOrder, PageName, FileType, ErrMsg)
    End Function

    ''' <summary>
    ''' Flag a particular file for deletion (never delete the record straight away, in case it's a rollback!)
    ''' </summary>
    ''' <param name="TempID">The TempID of the file to delete</param>
    ''' <param name="FileID">The FileID of the file record to unflag for deletion</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successfully unflagged. False otherwise.</returns>
    Function DelTempNuggetFile(ByVal TempID As Integer, ByVal FileID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.DelTempNuggetFile(TempID, FileID, ErrMsg)
    End Function

    ''' <summary>
    ''' Flag a particular file for deletion and replace that with a new file (default will not add the new file instead if it doesn't exist if an active flagged file not found to be deleted)
    ''' </summary>
    ''' <param name="TempID">The TempID of the file to delete</param>
    ''' <param name="FileID">The FileID of the file record to unflag for deletion and replace with the new file if it's available</param>
    ''' <param name="Filename">The Filename of the file to add</param>
    ''' <param name="TempPath">The temporary path of the physical file on the server. For uploading by Telerik RadUpload object, the file is supposed to be uploaded by it when this function is called. The physical file will be copied to the repository based on the FileID created.</param>
    ''' <param name="Details">Optional. The details to apply to the file record. Will be a null (i.e. no details) if nothing given</param>
    ''' <param name="PageOrder">Optional. The page order to apply to the file record. Will be -1 (i.e. not applicable) if nothing given</param>
    ''' <param name="PageName">Optional. The page name to apply to the file record. Will be a null (i.e. no page name) if nothing given</param>
    ''' <param name="FileType">Optional. The file type (for file records that are page files only!) to apply to the file record. Will be a -1 (i.e. not applicable) if nothing given</param>
    ''' <param name="AddIfNotExist">Optional. Determines whether to add a new file even if there's no previously flagged/fileid supplied to be deleted (and if one's not found then)</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>-1 if error has occured. -2 if file is not added since it cannot be found and flagged deleted successfully (if set to create if no flag deletions found). >0 (i.e. same number as FileID) if file is successfully added and flagged, unflag if unsuccessful. 0 means it doesn't meet the condition to be flagged deleted successfully, but can be added.</returns>
    Function ReplaceTempNuggetFile(ByVal TempID As Integer, ByVal FileID As Integer, ByVal Filename As String, ByVal TempPath As String, Optional ByVal Details As String = Nothing, Optional ByVal PageOrder As Short = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Short = -1, Optional ByVal AddIfNotExist As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
        Return modKBCore.ReplaceTempNuggetFile(TempID, FileID, Filename, TempPath, Details, PageOrder, PageName, FileType, AddIfNotExist, ErrMsg)
    End Function

    ''' <summary>
    ''' Updates specific（original file) file properties for a temp nugget 'file' particular info - only file details/pageorder/page name/ftype are updatable
    ''' </summary>
    ''' <param name="TempID">The TempID of the file to update</param>
    ''' <param name="FileID">The FileID of the file record</param>
    ''' <param name="Details">The description to update to</param>
    ''' <param name="PageOrder">The page order to update to</param>
    ''' <param name="PageName">The page name to update to</param>
    ''' <param name="FileType">The file type to update to</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful. False if error/doesn't exist</returns>
    Function UpdTempNuggetFile(ByVal TempID As Integer, ByVal FileID As Integer, Optional ByVal Details As String = Nothing, Optional ByVal PageOrder As Short = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Short = -1, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.UpdTempNuggetFile(TempID, FileID, Details, PageOrder, PageName, FileType, ErrMsg)
    End Function

    ''' <summary>
    ''' Gets a complete list of page files for a particular temp nugget version whose PageOrder=1 and the page name based on temp nugget's default page (tblTempNuggets.TempDefaultPage) (Should be only one per version but in the future more complex logic may determine the page to return)
    ''' </summary>
    ''' <param name="TempID">The TempID of the nugget to return the first page file record for</param>
    ''' <param name="dt">Output</param>
    Function GetTempNuggetDefaultPage(ByVal TempID As Integer, ByRef dt As DataTable) As Boolean
        Dim strSQL As String = "SELECT TOP 1 FileID, PageName FROM tblKBTempNuggetFiles WHERE FileType = 0 AND PageOrder = 1 AND TempID = " & TempID
        Return modKBCore.GetTempNuggetDefaultPage(TempID, dt)
    End Function

    ''' <summary>
    ''' Set default page and versionable default page to that selected particular file.
    ''' </summary>
    ''' <param name="TempID">The TempID of the file to update</param>
    ''' <param name="FileID">The FileID of the file record to set the default page to</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful.</returns>
    Function SetTempNuggetDefaultPage(ByVal TempID As Integer, ByVal FileID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.SetTempNuggetDefaultPage(TempID, FileID, ErrMsg)
    End Function
#End Region

#Region "Temp Nugget Data Fields Related"

    ''' <summary>
    ''' Adds a new user-defined field-data pair for a temp nugget
    ''' </summary>
    ''' <param name="TempID">The TempID of the nugget to add to</param>
    ''' <param name="FieldName">The name of the field</param>
    ''' <param name="FieldData">The data to be paired to the field</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function AddTempNuggetData(ByVal TempID As Integer, ByVal FieldName As String, ByVal FieldData As String, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.AddTempNuggetData(TempID, FieldName, FieldData, ErrMsg)
    End Function

    ''' <summary>
    ''' Updates the new user-defined data for a particular existing user-defined field
    ''' </summary>
    ''' <param name="TempID">The TempID of the nugget to update to</param>
    ''' <param name="FieldName">The name of the field</param>
    ''' <param name="FieldData">The new data for the field to update to</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function UpdTempNuggetData(ByVal TempID As Integer, ByVal FieldName As String, ByVal FieldData As String, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.UpdTempNuggetData(TempID, FieldName, FieldData, ErrMsg)
    End Function

    ''' <summary>
    ''' Deletes a particular nugget version's user-defined data field
    ''' </summary>
    ''' <param name="TempID">The TempID of the nugget to delete from</param>
    ''' <param name="FieldName">The user-defined field name to delete</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function DelTempNuggetData(ByVal TempID As Integer, ByVal FieldName As String, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.DelTempNuggetData(TempID, FieldName, ErrMsg)
    End Function

    ''' <summary>
    ''' Gets a particular field's data for a particular user-defined new field
    ''' </summary>
    ''' <param name="TempID">The TempID of the nugget to interrogate</param>
    ''' <param name="FieldName">The name of the field to obtain its data</param>
    ''' <param name="FieldData">Output</param>
    ''' <param name="FieldType">Output</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function GetTempNuggetDataField(ByVal TempID As Integer, ByVal FieldName As String, ByRef FieldData As String, ByRef FieldType As Integer, ByRef ErrMsg As String) As Boolean
        Return modKBCore.GetTempNuggetDataField(TempID, FieldName, FieldData, FieldType, ErrMsg)
    End Function

    ''' <summary>
    ''' Gets all the user-defined data fields for a particular temp nugget version
    ''' </summary>
    ''' <param name="TempID">The TempID of the nugget to interrogate</param>
    ''' <param name="dt">Output</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>The number of fields returned</returns>
    Function GetTempNuggetDataDT(ByVal TempID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
        Return modKBCore.GetTempNuggetDataDT(TempID, dt, ErrMsg)
    End Function
#End Region

#Region "Temp Nugget Categories Related"
    ''' <summary>
    ''' These category members are keyed by TempID, the checked-out draft, not by InfoID.
    ''' </summary>
    Function AddTempNuggetToCategory(ByVal TempID As Integer, ByVal CategoryID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.AddTempNuggetToCategory(TempID, CategoryID, ErrMsg)
    End Function

    ''' <summary>
    ''' Flag is a NuggetCatFlag (None, or NonTransferrable = 1), not the CatFlag bits used on
    ''' categories themselves.
    ''' </summary>
    Function UpdTempNuggetCategory(ByVal TempID As Integer, ByVal CategoryID As Integer, ByVal Flag As NuggetCatFlag, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.UpdTempNuggetCategory(TempID, CategoryID, Flag, ErrMsg)
    End Function

    Function DelTempNuggetFromCategory(ByVal TempID As Integer, ByVal CategoryID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.DelTempNuggetFromCategory(TempID, CategoryID, ErrMsg)
    End Function

    Function GetTempNuggetCategories(ByVal TempID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
        Return modKBCore.GetTempNuggetCategories(TempID, dt, ErrMsg)
    End Function

    Function IsTempNuggetInCategory(ByVal TempID As Integer, ByVal CategoryID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.IsTempNuggetInCategory(TempID, CategoryID, ErrMsg)
    End Function

    ''' <summary>
    ''' Returns the number of categories the temp nugget/version is a member of. If it currently is a member of a category with a NCFLag.NonTransferrable flag, it will remain to be the only parent. If it's a member of at least two different categories, it will be at root level.
    ''' </summary>
    ''' <param name="TempID">The TempID of the category to check</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>A Particular category ID within the temp if successful. 0 if no categories exist at all. -1 if error or the temp nugget is a member of more than one categories (i.e. categories &gt; 1)</returns>
    Function EnsureTempNuggetIsCategorised(ByVal TempID As Integer, Optional ByRef ErrMsg As String = "") As Short
        Return modKBCore.EnsureTempNuggetIsCategorised(TempID, ErrMsg)
    End Function
#End Region

#Region "Temp Nugget Approval Related"
    ''' <summary>
    ''' Add the specified approver for the given nugget version
    ''' </summary>
    ''' <param name="TempID">The TempID of the nugget for the approver</param>
    ''' <param name="ApprovalBy">The ApprovalBy ThingID to be added as a required approver of the nugget</param>
    ''' <param name="Mandatory">The mandatoryness of the approver (negative, zero, positive for special, mandatory and optional respectively)</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function AddTempNuggetApprovalBy(ByVal TempID As Integer, ByVal ApprovalBy As Integer, ByVal Mandatory As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.AddTempNuggetApprovalBy(TempID, ApprovalBy, Mandatory, ErrMsg)
    End Function 'AddTempNuggetApprovalBy

    ''' <summary>
    ''' Checks if a particular approver's already in the list of approvers for the specified nugget version
    ''' </summary>
    ''' <param name="TempID">The TempID of the nugget to check</param>
    ''' <param name="ApprovalBy">The ApprovalBy ThingID to check</param>
    ''' <returns>True if is in the list</returns>
    Function ChkTempNuggetApprovalBy(ByVal TempID As Integer, ByVal ApprovalBy As Integer) As Boolean
        Return modKBCore.ChkTempNuggetApprovalBy(TempID, ApprovalBy)
    End Function 'ChkTempNuggetApprovalBy

    ''' <summary>
    ''' Update the specified approver's mandatoryness
    ''' </summary>
    ''' <param name="TempID">The TempID of the nugget for the approver</param>
    ''' <param name="ApprovalBy">The ApprovalBy ThingID to be updated in the nugget's approver list</param>
    ''' <param name="Mandatory">The mandatoryness of the approver (negative, zero, positive for special, mandatory and optional respectively)</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function UpdTempNuggetApprovalBy(ByVal TempID As Integer, ByVal ApprovalBy As Integer, ByVal Mandatory As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.UpdTempNuggetApprovalBy(TempID, ApprovalBy, Mandatory, ErrMsg)
    End Function 'UpdTempNuggetApprovalBy

    ''' <summary>
    ''' Remove the specified approver for the given nugget version
    ''' </summary>
    ''' <param name="TempID">The InfoID of the nugget for the approver</param>
    ''' <param name="ApprovalBy">The ApprovalBy ThingID to be removed from the nugget's approver list</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function DelTempNuggetApprovalBy(ByVal TempID As Integer, ByVal ApprovalBy As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.DelTempNuggetApprovalBy(TempID, ApprovalBy, ErrMsg)
    End Function 'DelTempNuggetApprovalBy

    ''' <summary>
    ''' Gets the table of approval given nugget infoid and its version it belongs to
    ''' </summary>
    ''' <param name="TempID">The TempID of the temp approvers to return the table of</param>
    ''' <param name="dt">Output</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>The number of approval records returned as output</returns>
    Function GetTempNuggetApprovalDT(ByVal TempID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
        Return modKBCore.GetTempNuggetApprovalDT(TempID, dt, ErrMsg)
    End Function 'GetTempNuggetApprovalDT

    ''' <summary>
    ''' Get the count of the current number of approvals have been made by the given ThingID currently for a particular nugget version
    ''' </summary>
    ''' <param name="TempID">The TempID worth of a nugget to check</param>
    ''' <returns>Approval count as Short</returns>
    Function TempApprovalCount(ByVal TempID As Integer) As Short
        Return modKBCore.TempApprovalCount(TempID)
    End Function 'ApprovalCount

#End Region

#Region "Subscription Related"

    ''' <summary>
    ''' For a server-generated form to check for subscription: Checks the Subscription flag for a particular rule/batch in tblKBSubscriptions table
    ''' </summary>
    ''' <param name="TempID">The TempID to check </param>
    ''' <param name="ScopeID">The Scope ID of the entry to find</param>
    ''' <param name="ScopeType">The Scope type of the entry to find (GRP = Group, IND = Individual)</param>
    ''' <param name="Flag">Output</param>
    ''' <returns>true if found/no errors occured</returns>
    Function HasTempSubscriptionEntry(ByVal TempID As Integer, ByVal ScopeID As String, ByVal ScopeType As String, ByRef Flag As SubscriptionFlag) As Boolean
        Return modKBCore.HasTempSubscriptionEntry(TempID, ScopeID, ScopeType, Flag)
    End Function

    ''' <summary>
    ''' Set a certain flag in the subscription table for a particular scope ID and type
    ''' </summary>
    ''' <param name="TempID">The TempID to set </param>
    ''' <param name="ScopeID">The Scope ID of the entry to change</param>
    ''' <param name="Type">The scope type (Grp or Ind)</param>
    ''' <param name="Flag">The new Subscription flag</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successfully updated</returns>
    Function SetTempSubscriptionFlag(ByVal TempID As Integer, ByVal ScopeID As String, ByVal Type As SubscriptionType, ByVal Flag As SubscriptionFlag, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.SetTempSubscriptionFlag(TempID, ScopeID, Type, Flag, ErrMsg)
    End Function

    ''' <summary>
    ''' Gets the subscription batches of a particular type for a particular nugget
    ''' </summary>
    ''' <param name="TempID">The TempID worth of nugget to check</param>
    ''' <param name="Type">The type to check one of the SubscriptionType - Group or Individual</param>
    ''' <param name="dt">Output</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>no. of records returned: >0 src ok, 0 empty, -1 has error</returns>
    Function GetTempSubscriptions(ByVal TempID As Integer, ByVal Type As SubscriptionType, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
        Return modKBCore.GetTempSubscriptions(TempID, Type, dt, ErrMsg)
    End Function

    ''' <summary>
    ''' Creates a new subscription rule entry for a particular nugget
    ''' </summary>
    ''' <param name="TempID">The TempID of the nugget to setup</param>
    ''' <param name="ScopeID">The ScopeID to attach the entry to</param>
    ''' <param name="Type">The ScopeType Subscription type of the new entry</param>
    ''' <param name="Flag">The Scope status of the entry (Inclusion or Exclusion)</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successfully created</returns>
    Function CreateTempSubscription(ByVal TempID As Integer, ByVal ScopeID As String, ByVal Type As SubscriptionType, ByVal Flag As SubscriptionFlag, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.CreateTempSubscription(TempID, ScopeID, Type, Flag, ErrMsg)
    End Function

    ''' <summary>
    ''' Removes a particular type of scope ID from the list of a nugget's subscription entries.
    ''' </summary>
    ''' <param name="TempID">The TempID of the nugget to change</param>
    ''' <param name="ScopeID">The ScopeID of the entry to remove</param>
    ''' <param name="Type">The entry type to remove</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>Number of rules changed (positive) or error (-1)</returns>
    Function RemoveTempSubscription(ByVal TempID As Integer, ByVal ScopeID As String, ByVal Type As SubscriptionType, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.RemoveTempSubscription(TempID, ScopeID, Type, ErrMsg)
    End Function

#End Region

#Region "Temp Nugget Security Related"
    ''' <summary>
    ''' Gets the target of a particular security permission of a particular nugget
    ''' </summary>
    ''' <param name="TempID">The TempID of the nugget to check</param>
    ''' <param name="Permission">The permission type to check</param>
    ''' <returns>Does not replace group names as it expects to edit it. Also for temp usage so if "-1" returned (i.e. no target for specific permission for that nugget (e.g. tblThings, tblCat) only a blank string will be returned instead for temps usage only)</returns>
    Function GetTempNuggetSecurity(ByVal TempID As Integer, ByVal Permission As SecPermission) As String
        Return modKBCore.GetTempNuggetSecurity(TempID, Permission)
    End Function

    ''' <summary>
    ''' Updates the permission of a particular temp nugget
    ''' </summary>
    ''' <param name="TempID">The TempID to access</param>
    ''' <param name="Permission">The permission to update. IGnore "All" (1) null = 2/3, "All" = 4, "Submit" = 5</param>
    ''' <param name="Target">The Target string to indicate to change to: For approval: General Source String for getting approval names (e.g. ThingIDs or AppRoles)</param>
    ''' <param name="ErrMsg">Error info will be put here if any error occurs</param>
    ''' <returns>True if successful</returns>
    Function UpdTempNuggetSecurity(ByVal TempID As Integer, ByVal Permission As SecPermission, ByVal Target As String, Optional ByRef ErrMsg As String = "") As Boolean
        Return modKBCore.UpdTempNuggetSecurity(TempID, Permission, Target, ErrMsg)
    End Function

    ''' <summary>
    ''' Checks (using the new security tables) if the current user has access for a particular permission to the particular temp nugget Id's version
    ''' </summary>
    ''' <param name="TempID">The TempID of the nugget to check</param>
    ''' <param name="Permission">The permission to check for</param>
    ''' <returns>True if has the correct access rights</returns>
    Function CanAccessTemp(ByVal TempID As Integer, ByVal Permission As SecPermission) As Boolean
        Return modKBCore.CanAccessTemp(TempID, Permission)
    End Function

    ''' <summary>
    ''' Checks (using the new security tables) if the current user has access for either of the two permissions (if any) to the particular temp nugget Id's version
    ''' </summary>
    ''' <param name="TempID">The TempID of the nugget to check</param>
    ''' <param name="Permission">The permission to check for (1st one)</param>
    ''' <param name="Permission2">The permission to check for (2nd one)</param>
    ''' <returns>True if has the correct access rights for either</returns>
    Function CanAccessTemp(ByVal TempID As Integer, ByVal Permission As SecPermission, ByVal Permission2 As SecPermission) As Boolean
        Return modKBCore.CanAccessTemp(TempID, Permission, Permission2)
    End Function

    ''' <summary>
    ''' Checks (using the new security tables) if the current user has access for either of the three permissions (if any) to the particular temp nugget Id's version
    ''' </summary>
    ''' <param name="TempID">The TempID of the nugget to check</param>
    ''' <param name="Permission">The permission to check for (1st one)</param>
    ''' <param name="Permission2">The permission to check for (2nd one)</param>
    ''' <param name="Permission3">The permission to check for (3rd one)</param>
    ''' <returns>True if has the correct access rights for either (1st one)</returns>
    Function CanAccessTemp(ByVal TempID As Integer, ByVal Permission As SecPermission, ByVal Permission2 As SecPermission, ByVal Permission3 As SecPermission) As Boolean
        Return modKBCore.CanAccessTemp(TempID, Permission, Permission2, Permission3)
    End Function

#End Region

#Region "Dashboard Related"
    Function GenDraftsStats() As String
        Return modKBCore.GenDraftsStats()
    End Function

    Function GenPendingStats() As String
        Return modKBCore.GenPendingStats()
    End Function

    Function GenReviewStats() As String
        Return modKBCore.GenReviewStats()
    End Function

    Function GenTemplateStats() As String
        Return modKBCore.GenTemplateStats()
    End Function

#End Region

End Module
End Namespace
