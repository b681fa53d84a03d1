Option Strict On
Option Explicit On


Partial Public Class UserSelection
End Class
