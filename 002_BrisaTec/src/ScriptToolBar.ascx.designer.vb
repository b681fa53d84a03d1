Option Strict On
Option Explicit On


Partial Public Class ScriptToolBar
End Class
