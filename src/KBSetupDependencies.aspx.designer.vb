Option Strict On
Option Explicit On


Partial Public Class KBSetupDependencies

    '''<summary>
    '''Form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''litGStyleSearchExcludeListPattern control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litGStyleSearchExcludeListPattern As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litGStyleSearchExcludeCharPattern control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litGStyleSearchExcludeCharPattern As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litTelerik control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litTelerik As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''btnResync control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnResync As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''litKB_FileRootDir control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litKB_FileRootDir As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litKB_FileTempDir control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litKB_FileTempDir As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litThumbsOnUpload control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litThumbsOnUpload As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litThumbsWidth control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litThumbsWidth As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litThumbsHeight control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litThumbsHeight As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litiCtcAppID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litiCtcAppID As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litiCtcAppName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litiCtcAppName As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''LinkButton3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LinkButton3 As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lbnFilePaths control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbnFilePaths As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lbnExtModTemplates control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbnExtModTemplates As Global.System.Web.UI.WebControls.LinkButton
End Class
