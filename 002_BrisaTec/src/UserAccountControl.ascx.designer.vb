Option Strict On
Option Explicit On


Partial Public Class UserAccountControl
End Class
