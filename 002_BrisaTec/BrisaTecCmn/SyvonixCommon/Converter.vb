Imports System.Globalization

Namespace SyvonixCommon

    Public Class Converter

        ''' <summary>The integer that value holds (rounded; True is 1), 0 when it holds none.</summary>
        Public Shared Function ToInt(ByVal value As Object) As Integer
            If TypeOf value Is Boolean Then Return If(CBool(value), 1, 0)
            Return CInt(Math.Round(ToDouble(value)))
        End Function

        ''' <summary>The number that value holds, 0 when it holds none.</summary>
        Public Shared Function ToDouble(ByVal value As Object) As Double
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return 0
            Dim result As Double
            If Double.TryParse(value.ToString().Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, result) Then Return result
            Return 0
        End Function

        ''' <summary>The text encoded for HTML or an XML attribute.</summary>
        Public Shared Function HTMLEncode(ByVal value As String) As String
            Return Web.HttpUtility.HtmlEncode(value & "")
        End Function

        ''' <summary>"1", "-1", "true" are True; "0", "false", "" and Nothing are False; anything else throws.</summary>
        Public Shared Function ToBoolean(ByVal value As Object) As Boolean
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return False
            Dim text As String = value.ToString().Trim()
            If text = "" Then Return False
            Dim number As Double
            If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then Return number <> 0
            Return Boolean.Parse(text)
        End Function

    End Class

End Namespace
