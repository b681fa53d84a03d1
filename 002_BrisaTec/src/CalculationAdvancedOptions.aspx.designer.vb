Option Strict On
Option Explicit On


Partial Public Class CalculationAdvancedOptions

End Class
