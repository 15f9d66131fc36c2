Imports System.Text.RegularExpressions
Imports iKnowledgeBase.Tests.NuggetEditTests

''' <summary>NuggetEdit.aspx phases 4 to 6: approvers, subscriptions and security of a draft.</summary>
Public Class NuggetEditAccessTests

    <Fact>
    Public Sub ApproverAddedInTheDraftIsInTheVersionsListAfterFinish()
        Dim title As String = "NE approver " & Guid.NewGuid().ToString("N")
        ' NewDraft is reached unqualified through the Imports of NuggetEditTests.
        Dim tid As Integer = NewDraft(2, title)
        Dim s As New Site(2)
        ' Loads the edit page so that the postbacks below have a form to post back to.
        s.Get("iKB/InfoNugget/NuggetEdit.aspx?tid=" & tid)
        ' PostBack with Nothing sends no extra fields; the second argument is the event target,
        ' here the approvals phase link.
        s.PostBack(Nothing, "lbtnApprvlSttg")
        s.PostBack(Nothing, "lbtnAddNewApprover")
        ' Site.Fields pairs form names with values: approver 3, with the mandatory box ticked.
        s.PostBack(Site.Fields("pptxtApprvlPerson", "3", "chkMndtry", "on", "btnAddApprvl", "Add"))
        Assert.Contains(">Bob<", s.LastHtml)
        ' The remark is changed directly in the table, so redisplaying the phase must HTML-encode
        ' &, < and >.
        Site.Db("UPDATE tblKBTempNuggetApproval SET Remarks = 'fine & <ok>' WHERE TempID = @p0", tid)
        Assert.Contains("<td>fine &amp; &lt;ok&gt;</td>", s.PostBack(Nothing, "lbtnApprvlSttg"))
        s.PostBack(Nothing, "lbtnFinish")
        Dim iid As Integer = CInt(Site.Db("SELECT InfoID FROM tblKBNuggets WHERE Title = @p0", title))
        ' Finish copies the draft's approver into the folio's first version, v1.00.00, with
        ' Mandatory set from the ticked box.
        Assert.Equal(1, Site.Db("SELECT Mandatory FROM tblKBNuggetApproval WHERE InfoID = @p0 AND Version = 'v1.00.00' AND ApprovalBy = 3", iid))
    End Sub

    <Fact>
    Public Sub ApproverListRefusesAPersonTwiceAndSetsTheRequiredCount()
        Dim tid As Integer = NewDraft(2, "NE approver rules")
        Dim s As New Site(2)
        s.Get("iKB/InfoNugget/NuggetEdit.aspx?tid=" & tid)
        s.PostBack(Nothing, "lbtnApprvlSttg")
        ' Login 3 is added, then 1, then 3 again; only the third attempt is refused.
        For Each who As String In {"3", "1", "3"}
            s.PostBack(Nothing, "lbtnAddNewApprover")
            s.PostBack(Site.Fields("pptxtApprvlPerson", who, "btnAddApprvl", "Add"))
        Next
        Assert.Contains("This person is already in the approving persons list", s.LastHtml)
        s.PostBack(Site.Fields("btnCancelApprvl", "Cancel"))
        ' Two approvers were accepted, so the required count shows 2.
        Assert.Contains("value=""2""", Regex.Match(s.LastHtml, "<input[^>]*txtReqdApprvlCnt[^>]*>").Value)
        ' LinkTarget picks the first row's Delete command, leaving one approver.
        s.PostBack(Nothing, LinkTarget(s, "Delete"))
        s.PostBack(Nothing, "lbtnSave")
        ' After the save, the required count follows the single approver left.
        Assert.Equal(1, Site.Db("SELECT ReqdApprovalCnt FROM tblKBTempNuggets WHERE TempID = @p0", tid))
        Assert.Equal(1L, Site.Db("SELECT COUNT(*) FROM tblKBTempNuggetApproval WHERE TempID = @p0", tid))
    End Sub

    <Fact>
    Public Sub SubscriptionsAddedAndToggledAreStoredWithTheirFlags()
        Dim title As String = "NE subscription " & Guid.NewGuid().ToString("N")
        Dim tid As Integer = NewDraft(2, title)
        Dim s As New Site(2)
        s.Get("iKB/InfoNugget/NuggetEdit.aspx?tid=" & tid)
        s.PostBack(Nothing, "lbtnSubscription")
        s.PostBack(Nothing, "lbtnAddGroupSubscription")
        ' Adds a group subscription for Staff with subscription type 1.
        s.PostBack(Site.Fields("iddlContactGroups", "Staff", "rdolstSubscriptionType", "1", "btnAddSubscription", "Add"))
        s.PostBack(Nothing, "lbtnAddIndivSubscription")
        ' Adds an individual subscription for contact 3.
        s.PostBack(Site.Fields("ictcpContactRole", "3", "rdolstSubscriptionType", "1", "btnAddSubscription", "Add"))
        Assert.Contains(">Bob<", s.LastHtml)
        ' The first Exclude link is toggled; the asserts below show it is the group row: Flag 2
        ' there, and 1 for the individual.
        s.PostBack(Nothing, LinkTarget(s, "Exclude"))
        Assert.Contains("Exclude", s.LastHtml)
        s.PostBack(Nothing, "lbtnFinish")
        Dim iid As Integer = CInt(Site.Db("SELECT InfoID FROM tblKBNuggets WHERE Title = @p0", title))
        Assert.Equal(2, Site.Db("SELECT Flag FROM tblKBSubscriptions WHERE InfoID = @p0 AND ScopeType = 'G' AND ScopeID = 'Staff'", iid))
        Assert.Equal(1, Site.Db("SELECT Flag FROM tblKBSubscriptions WHERE InfoID = @p0 AND ScopeType = 'R' AND ScopeID = '3' AND PersonID = 3", iid))
    End Sub

    <Fact>
    Public Sub SecurityTargetsOfTheDraftDecideWhoMayEditAndAreCheckedIn()
        Dim title As String = "NE security " & Guid.NewGuid().ToString("N")
        Dim tid As Integer = NewDraft(2, title)
        ' Before the security changes, login 3 is not given the main-details phase link.
        Assert.DoesNotContain("id=""lbtnMain""", New Site(3).Get("iKB/InfoNugget/NuggetEdit.aspx?tid=" & tid))
        Dim s As New Site(2)
        s.Get("iKB/InfoNugget/NuggetEdit.aspx?tid=" & tid)
        s.PostBack(Nothing, "lbtnSec")
        ' The edit targets now include login 3's own target as well as the creator's, and the save
        ' is the event target.
        s.PostBack(Site.Fields("tptxtEdit", "c{alice};{bob}", "tptxtView", "{Everyone}"), "lbtnSave")
        Dim html As String = New Site(3).Get("iKB/InfoNugget/NuggetEdit.aspx?tid=" & tid)
        Assert.Contains("id=""lbtnMain""", html)
        Assert.DoesNotMatch("id=""(lbtnApprvlSttg|lbtnSubscription)""", html)   ' bob may edit, not set approvals or subscriptions
        s.PostBack(Nothing, "lbtnFinish")
        Dim iid As Integer = CInt(Site.Db("SELECT InfoID FROM tblKBNuggets WHERE Title = @p0", title))
        ' The edit targets reach the folio exactly as typed.
        Assert.Equal("c{alice};{bob}", Site.Db("SELECT Target FROM tblKBNuggetSecurity WHERE InfoID = @p0 AND Permission = 2", iid))
    End Sub

End Class
