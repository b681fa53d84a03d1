Partial Public Class About

    '''<summary>
    '''rptVersion control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rptVersion As Global.System.Web.UI.WebControls.Repeater
End Class
