Option Strict On
Option Explicit On


Namespace ASP
Partial Public Class CrossTab_aspx

    '''<summary>
    '''CrossTab control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected CrossTab As Global.System.Web.UI.HtmlControls.HtmlForm
End Class
End Namespace
