Option Strict On
Option Explicit On


Partial Public Class CommonDialogAsynch

    '''<summary>
    '''Contrôle frmAsynch.
    '''</summary>
    '''<remarks>
    '''Champ généré automatiquement.
    '''Pour modifier, déplacez la déclaration de champ du fichier de concepteur dans le fichier code-behind.
    '''</remarks>
    Protected WithEvents frmAsynch As Global.System.Web.UI.HtmlControls.HtmlForm
End Class
