Option Strict On
Option Explicit On

Partial Public Class MainProfile

End Class
