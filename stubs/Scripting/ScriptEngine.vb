' Stands in for the maker's script engine: compiles the forms that ScriptToolBar offers (keywords AND, OR, NOT of
' AV_ScriptKeyWords; comparisons = <> < > <= >= of question shortcuts, "wave" and numbers, "1;3" meaning any of;
' + - * / and parentheses) and evaluates them on the interviews of the survey data file.
Imports SyvonixSurvey
Imports SyvonixSurvey.Data

Namespace SyvonixScripting

    Public Class ScriptException
        Inherits Exception
        Public ReadOnly Property Start As Integer
        Public ReadOnly Property Length As Integer

        Public Sub New(ByVal message As String, ByVal start As Integer, ByVal length As Integer)
            MyBase.New(message)
            Me.Start = start
            Me.Length = length
        End Sub
    End Class

    Public Interface IScriptCompiler
        ReadOnly Property Result As Integer
        ReadOnly Property LastException As ScriptException
        Function Compile(ByVal script As String) As Boolean
    End Interface

    ''' <summary>A script made into a function of an interview (its fields as in SurveyDataFile.Interviews).</summary>
    Public Class ScriptEngine
        Implements IScriptCompiler

        Private ReadOnly _data As SurveyDataFile
        Private _text As String
        Private _tokens As List(Of KeyValuePair(Of Integer, String))
        Private _pos As Integer

        Public Sub New(ByVal data As SurveyDataFile)
            _data = data
        End Sub

        Public Property Result As Integer Implements IScriptCompiler.Result
        Public Property LastException As ScriptException Implements IScriptCompiler.LastException

        ''' <summary>Whether the script compiles; Result is then the number of interviews it selects.</summary>
        Public Function Compile(ByVal script As String) As Boolean Implements IScriptCompiler.Compile
            Try
                Dim f As Func(Of String(), Object) = Parse(script)
                Result = _data.Interviews.Where(Function(i) IsTrue(f(i))).Count()
                LastException = Nothing
                Return True
            Catch ex As ScriptException
                LastException = ex
                Return False
            End Try
        End Function

        Public Shared Function IsTrue(ByVal value As Object) As Boolean
            If TypeOf value Is Boolean Then Return CBool(value)
            If TypeOf value Is Double Then Return CDbl(value) <> 0
            If TypeOf value Is List(Of Double) Then Return DirectCast(value, List(Of Double)).Count > 0
            Return value IsNot Nothing AndAlso CStr(value) <> ""
        End Function

        ''' <summary>The function of the script; a ScriptException tells where it fails.</summary>
        Public Function Parse(ByVal script As String) As Func(Of String(), Object)
            _text = If(script, "")
            _tokens = New List(Of KeyValuePair(Of Integer, String))
            For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(_text, "\s+|\d+(\.\d+)?(;\d+(\.\d+)?)*|[A-Za-z_][\w\.]*|""[^""]*""|<>|<=|>=|[=<>+\-*/()]|.")
                If m.Value.Trim() <> "" Then _tokens.Add(New KeyValuePair(Of Integer, String)(m.Index, m.Value))
            Next
            If _tokens.Count = 0 Then Throw New ScriptException("The script is empty", 0, 0)
            _pos = 0
            Dim f As Func(Of String(), Object) = ParseOr()
            If _pos < _tokens.Count Then Fail("Unexpected '" & Peek() & "'")
            Return f
        End Function

        Private Function Peek() As String
            Return If(_pos < _tokens.Count, _tokens(_pos).Value, "")
        End Function

        Private Function Accept(ByVal ParamArray words() As String) As String
            Dim t As String = Peek()
            If words.Any(Function(w) String.Equals(w, t, StringComparison.OrdinalIgnoreCase)) Then
                _pos += 1
                Return t.ToUpperInvariant()
            End If
            Return Nothing
        End Function

        Private Sub Fail(ByVal message As String)
            If _pos >= _tokens.Count Then Throw New ScriptException(message & " at the end of the script", _text.Length, 1)
            Throw New ScriptException(message, _tokens(_pos).Key, _tokens(_pos).Value.Length)
        End Sub

        Private Function ParseOr() As Func(Of String(), Object)
            Dim f As Func(Of String(), Object) = ParseAnd()
            While Accept("OR") IsNot Nothing
                Dim a = f, b = ParseAnd()
                f = Function(i) IsTrue(a(i)) OrElse IsTrue(b(i))
            End While
            Return f
        End Function

        Private Function ParseAnd() As Func(Of String(), Object)
            Dim f As Func(Of String(), Object) = ParseNot()
            While Accept("AND") IsNot Nothing
                Dim a = f, b = ParseNot()
                f = Function(i) IsTrue(a(i)) AndAlso IsTrue(b(i))
            End While
            Return f
        End Function

        Private Function ParseNot() As Func(Of String(), Object)
            If Accept("NOT") IsNot Nothing Then
                Dim a = ParseNot()
                Return Function(i) Not IsTrue(a(i))
            End If
            Dim f As Func(Of String(), Object) = ParseSum()
            Dim op As String = Accept("=", "<>", "<", ">", "<=", ">=")
            If op Is Nothing Then Return f
            Dim b = ParseSum()
            Return Function(i) Compare(f(i), op, b(i))
        End Function

        Private Shared Function Compare(ByVal a As Object, ByVal op As String, ByVal b As Object) As Boolean
            Dim left As IEnumerable(Of Object) = If(TypeOf a Is List(Of Double), DirectCast(a, List(Of Double)).Cast(Of Object)(), {a})
            Dim right As IEnumerable(Of Object) = If(TypeOf b Is List(Of Double), DirectCast(b, List(Of Double)).Cast(Of Object)(), {b})
            If op = "<>" Then Return Not Compare(a, "=", b)
            Return left.Any(Function(x) right.Any(Function(y)
                                                      If x Is Nothing OrElse y Is Nothing Then Return False
                                                      Dim c As Integer = If(TypeOf x Is Double AndAlso TypeOf y Is Double, CDbl(x).CompareTo(CDbl(y)), String.Compare(CStr(x), CStr(y), StringComparison.OrdinalIgnoreCase))
                                                      Return If(op = "=", c = 0, If(op = "<", c < 0, If(op = ">", c > 0, If(op = "<=", c <= 0, c >= 0))))
                                                  End Function))
        End Function

        Private Function ParseSum() As Func(Of String(), Object)
            Dim f As Func(Of String(), Object) = ParseTerm()
            Dim op As String = Accept("+", "-")
            While op IsNot Nothing
                Dim a = f, b = ParseTerm(), o = op
                f = Function(i) Arith(a(i), o, b(i))
                op = Accept("+", "-")
            End While
            Return f
        End Function

        Private Function ParseTerm() As Func(Of String(), Object)
            Dim f As Func(Of String(), Object) = ParseFactor()
            Dim op As String = Accept("*", "/")
            While op IsNot Nothing
                Dim a = f, b = ParseFactor(), o = op
                f = Function(i) Arith(a(i), o, b(i))
                op = Accept("*", "/")
            End While
            Return f
        End Function

        Private Shared Function Arith(ByVal a As Object, ByVal op As String, ByVal b As Object) As Object
            If Not TypeOf a Is Double OrElse Not TypeOf b Is Double Then Return Nothing
            Select Case op
                Case "+" : Return CDbl(a) + CDbl(b)
                Case "-" : Return CDbl(a) - CDbl(b)
                Case "*" : Return CDbl(a) * CDbl(b)
                Case Else : Return If(CDbl(b) = 0, Nothing, CObj(CDbl(a) / CDbl(b)))
            End Select
        End Function

        Private Function ParseFactor() As Func(Of String(), Object)
            If Accept("(") IsNot Nothing Then
                Dim f = ParseOr()
                If Accept(")") Is Nothing Then Fail("')' expected")
                Return f
            End If
            If Accept("-") IsNot Nothing Then
                Dim a = ParseFactor()
                Return Function(i) Arith(0.0, "-", a(i))
            End If
            Dim t As String = Peek()
            If t = "" Then Fail("A value is expected")
            Dim c As Char = t(0)
            If Char.IsDigit(c) Then
                _pos += 1
                Dim values As New List(Of Double)(t.Split(";"c).Select(Function(v) Double.Parse(v, Globalization.CultureInfo.InvariantCulture)))
                If values.Count = 1 Then Return Function(i) values(0)
                Return Function(i) values
            End If
            If c = """"c Then
                _pos += 1
                Return Function(i) t.Trim(""""c)
            End If
            If Char.IsLetter(c) OrElse c = "_"c Then
                If t.Equals("wave", StringComparison.OrdinalIgnoreCase) Then
                    _pos += 1
                    Return Function(i) Value(i(0), "single")
                End If
                Dim index As Integer = _data.Questions.FindIndex(Function(q) q.Shortcut.Equals(t, StringComparison.OrdinalIgnoreCase))
                If index >= 0 Then
                    _pos += 1
                    Dim type As String = _data.Questions(index).Type
                    Return Function(i) Value(If(index + 1 < i.Length, i(index + 1), ""), type)
                End If
                Fail("Unknown question '" & t & "'")
            End If
            Fail("Unexpected '" & t & "'")
            Return Nothing
        End Function

        ''' <summary>A field as a number, a list of numbers (multiple), a text (open) or Nothing (no answer).</summary>
        Private Shared Function Value(ByVal field As String, ByVal type As String) As Object
            If field = "" Then Return Nothing
            If type = "open" Then Return field
            If type = "multiple" Then Return New List(Of Double)(field.Split(";"c).Select(Function(v) Val(v)))
            Return Val(field)
        End Function
    End Class

    Public Class ScriptCompilerFactory
        ''' <summary>Compiles a filter script on the survey's interviews.</summary>
        Public Shared Function GetDefaultSyvonixScriptCompiler(ByVal surveyId As Integer) As IScriptCompiler
            Return New ScriptEngine(SurveyData(surveyId))
        End Function

        ''' <summary>Compiles the script of a calculated response on the current survey's interviews.</summary>
        Public Shared Function GetCalculatedResponseCompiler(ByVal questionId As Integer) As IScriptCompiler
            Return New ScriptEngine(SurveyData(SyvonixCommon.AppContext.GetSurvey().Id))
        End Function

        Friend Shared Function SurveyData(ByVal surveyId As Integer) As SurveyDataFile
            Dim survey As Survey = TryCast(SurveyFactory.GetSurvey(surveyId), Survey)
            Return If(If(survey Is Nothing, Nothing, survey.Data()), New SurveyDataFile())
        End Function
    End Class

End Namespace
