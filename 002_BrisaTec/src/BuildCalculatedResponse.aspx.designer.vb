Option Strict On
Option Explicit On


Partial Public Class BuildCalculatedResponse

    '''<summary>
    '''VBaselineVariable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents VBaselineVariable As Global.BrisaTec.VBaseline
End Class
