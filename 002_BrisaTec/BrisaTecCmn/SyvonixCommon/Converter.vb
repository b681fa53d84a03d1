Imports System.Globalization

Namespace SyvonixCommon

    Public Class Converter

        ''' <summary>The integer that value holds (rounded), 0 when it holds none.</summary>
        Public Shared Function ToInt(ByVal value As Object) As Integer
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return 0
            Dim result As Double
            If Double.TryParse(value.ToString().Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, result) Then
                Return CInt(Math.Round(result))
            End If
            Return 0
        End Function

    End Class

End Namespace
