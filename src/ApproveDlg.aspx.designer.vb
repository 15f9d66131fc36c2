Option Strict On
Option Explicit On

Partial Public Class ApproveDlg

    '''<summary>
    '''Form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''divSubApprvlInfo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divSubApprvlInfo As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''litNuggetDesc control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litNuggetDesc As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''divApprvDecision control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divApprvDecision As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''rdoApprvlDecision control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rdoApprvlDecision As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''txtApprvlDecisionRemarks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtApprvlDecisionRemarks As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lbtnSetApprvlDecision control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbtnSetApprvlDecision As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lblStatusBar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblStatusBar As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''dgApprovalInfo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dgApprovalInfo As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''litApprvlInfoStats control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litApprvlInfoStats As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblErrMsgs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblErrMsgs As Global.System.Web.UI.WebControls.Label
End Class
