Option Strict On
Option Explicit On


Partial Public Class UserPasswordControl
End Class
