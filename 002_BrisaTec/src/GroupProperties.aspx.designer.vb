Partial Public Class GroupProperties

    '''<summary>
    '''MyForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MyForm As Global.System.Web.UI.HtmlControls.HtmlForm
End Class
