''' <summary>
''' Turns template and view-template error codes into user-facing message text, optionally prefixed
''' with an LI tag so several messages can be joined into an HTML list. GetArryEl fetches optional
''' message arguments from an array without bounds errors when the array is missing or too short.
''' </summary>
Module modKBErrs

    ''' <summary>
    ''' Only CategoryAlreadyExists reads Args, and only element 0; a code with no matching case
    ''' yields an empty message.
    ''' </summary>
    Public Function GetTemplateErrMsg(ByVal Err As TemplateErrs, Optional ByVal Args() As String = Nothing, Optional ByVal PrefixLIHTMLTag As Boolean = True) As String
        Dim strErr As String = ""

        Select Case Err
            Case TemplateErrs.NoAccess
                strErr = "Templates can only be managed by Folio Administrators. Please check with your administrator for support."
            Case TemplateErrs.DoesNotExist
                strErr = "Unable to find the specified template. It may have been deleted or did not exist."
            Case TemplateErrs.AlreadyExists
                strErr = "TemplateID already exists. Please use another TemplateID and try again."
            Case TemplateErrs.CreationNameBlank
                strErr = "TemplateID cannot be blank. Please specify a TemplateID and try again."
            Case TemplateErrs.CreationNameTooLong
                strErr = "TemplateID is too long. Please specify a shorter TemplateID (<=20 characters) and try again."
            Case TemplateErrs.CategoryAlreadyExists
                ' When Args is Nothing or empty, the category name comes out blank instead of
                ' raising an error.
                strErr = "This Template is already in the category '" & modKBErrs.GetArryEl(Args, 0) & "'"
            Case TemplateErrs.CategoryAddFail
                strErr = "Unable to add Template into this category. Please check with your administrator for support."
            Case TemplateErrs.CategoryRemFail
                strErr = "Unable to remove Template from this category. Please check with your administrator for support."
            Case TemplateErrs.CategoryUpdFail
                strErr = "Unable to update Template category. Please check with your administrator for support."
            Case TemplateErrs.ApprovalAlreadyExists
                strErr = "This person is already in the approving persons list for this template."
            Case TemplateErrs.ApprovalAddFail
                strErr = "Unable to add person to approving list. Please check with your administrator for support."
            Case TemplateErrs.ApprovalRemFail
                strErr = "Unable to remove person from approving list. Please check with your administrator for support."
            Case TemplateErrs.ApprovalUpdFail
                strErr = "Unable to update approving list. Please check with your administrator for support."
        End Select

        ' The prefix is added even to an empty message, so an unmatched code with the default flag
        ' returns just "<LI>".
        If PrefixLIHTMLTag Then strErr = "<LI>" & strErr
        Return strErr
    End Function

    ''' <summary>
    ''' Works like GetTemplateErrMsg for the five ViewTemplateErrs codes, but takes no arguments
    ''' because none of its messages has a placeholder.
    ''' </summary>
    Public Function GetViewTemplateErrMsg(ByVal Err As ViewTemplateErrs, Optional ByVal PrefixLIHTMLTag As Boolean = True) As String
        Dim strErr As String = ""

        Select Case Err
            Case ViewTemplateErrs.NoAccess
                strErr = "View Templates can only be managed by Folio Administrators. Please check with your administrator for support."
            Case ViewTemplateErrs.DoesNotExist
                strErr = "Unable to find the specified View Template. It may have been deleted or did not exist."
            Case ViewTemplateErrs.AlreadyExists
                strErr = "View Template ID already exists. Please use another View Template ID and try again."
            Case ViewTemplateErrs.CreationNameBlank
                strErr = "View Template ID cannot be blank. Please specify a View Template ID and try again."
            Case ViewTemplateErrs.CreationNameTooLong
                strErr = "View Template ID is too long. Please specify a shorter View Template ID (<=20 characters) and try again."
        End Select

        If PrefixLIHTMLTag Then strErr = "<LI>" & strErr
        Return strErr
    End Function

    ''' <summary>
    ''' Helper function so that we don't get an "index out of bounds" error, 
    ''' it'll gracefully return a zero-length string
    ''' very useful when trying to get values from split (stored in a string array)
    ''' </summary>
    ''' <param name="SourceArray">Source array</param>
    ''' <param name="index">Index you want to retrieve|check against (zero-based)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetArryEl(ByVal SourceArray As Object, ByVal index As Integer) As String
        ' Nothing is not an array, so a missing Args array returns "".
        If Not IsArray(SourceArray) Then Return ""
        ' Only the upper bound is checked; index must be zero or more, since a negative index
        ' still reaches the element access below.
        If CType(SourceArray, Array).Length <= index Then Return ""
        ' The element is returned as a String, so non-string elements are converted on return.
        Return CType(SourceArray, Array)(index)
    End Function

#Region " Enumerations "
    ''' <summary>
    ''' The values are implicit and count from 0 in declaration order, so NoAccess is 0 and
    ''' ApprovalUpdFail is 12; inserting a member shifts the numbers of every member after it.
    ''' </summary>
    Public Enum TemplateErrs
        NoAccess
        AlreadyExists
        DoesNotExist
        CreationNameBlank
        CreationNameTooLong
        CategoryAlreadyExists
        CategoryAddFail
        CategoryRemFail
        CategoryUpdFail
        ApprovalAlreadyExists
        ApprovalAddFail
        ApprovalRemFail
        ApprovalUpdFail
    End Enum

    ''' <summary>
    ''' Shares the first five names and numbers (0 to 4) with TemplateErrs, but it is a separate
    ''' type, so it has its own message function.
    ''' </summary>
    Public Enum ViewTemplateErrs
        NoAccess
        AlreadyExists
        DoesNotExist
        CreationNameBlank
        CreationNameTooLong
    End Enum
#End Region

End Module
