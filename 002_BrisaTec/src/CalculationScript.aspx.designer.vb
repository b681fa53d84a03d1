Option Strict On
Option Explicit On


Partial Public Class CalculationScript

End Class
