Imports System.Globalization

Namespace SyvonixCommon

    Public Class MathUsefull

        ''' <summary>True when value is a number written with digits (sign and decimal point allowed).</summary>
        Public Shared Function IsNumber(ByVal value As String) As Boolean
            If value Is Nothing OrElse value.Trim().Length = 0 Then Return False
            Dim result As Double
            Return Double.TryParse(value.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, result)
        End Function

    End Class

End Namespace
