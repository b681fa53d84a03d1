Option Strict On
Option Explicit On


Partial Public Class CalculatedResponseScript

    '''<summary>
    '''ScriptToolBar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ScriptToolBar As Global.BrisaTec.ScriptToolBar
End Class
