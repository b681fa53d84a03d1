Option Strict On
Option Explicit On

Partial Public Class DefineVariableByCrossQuestions
End Class
