Option Strict On
Option Explicit On


Partial Public Class CalculationScriptAsynch

End Class
