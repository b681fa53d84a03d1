Imports System.Security.Cryptography

Namespace SyvonixSecurity

    ''' <summary>Password quality: the lesser of the kinds of characters used (lower case, upper case, digits, others) and a grade of length (under 6, 8, 10 characters, or more).</summary>
    Public Class PasswordPolicy

        Public Enum eQualityLevel
            e_None = 0
            e_Lowest = 1
            e_Low = 2
            e_Medium = 3
            e_High = 4
        End Enum

        Private Shared ReadOnly Kinds() As String = {"abcdefghijkmnopqrstuvwxyz", "ABCDEFGHJKLMNPQRSTUVWXYZ", "23456789", "!#$%&*+-=?@_"}

        Public Shared Function GetQualityLevel(ByVal password As String) As eQualityLevel
            password = password & ""
            If password = "" Then Return eQualityLevel.e_None
            Dim kindsUsed As Integer = {"[a-z]", "[A-Z]", "[0-9]", "[^a-zA-Z0-9]"}.Count(Function(p) Text.RegularExpressions.Regex.IsMatch(password, p))
            Dim lengthGrade As Integer = If(password.Length < 6, 1, If(password.Length < 8, 2, If(password.Length < 10, 3, 4)))
            Return CType(Math.Min(kindsUsed, lengthGrade), eQualityLevel)
        End Function

        ''' <summary>A random password of the highest quality.</summary>
        Public Shared Function Generate() As String
            Dim bytes(11) As Byte
            Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
                rng.GetBytes(bytes)
            End Using
            Return New String(bytes.Select(Function(b, i) Kinds(i Mod 4)(b Mod Kinds(i Mod 4).Length)).ToArray())
        End Function

    End Class

End Namespace
