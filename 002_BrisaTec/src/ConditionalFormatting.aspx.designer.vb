Option Strict On
Option Explicit On


Partial Public Class ConditionalFormatting

End Class
