''' <summary>A tab header: its title, whether it is the first (selected) tab and whether it shows.</summary>
Public Class FlatTab
    Inherits System.Web.UI.UserControl

    Public tabTitle As String = String.Empty
    Public isFirst As Boolean = False
    Public IsVisible As Boolean = True

End Class
