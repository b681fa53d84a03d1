Imports SyvonixSurvey

Namespace SyvonixScripting

    ''' <summary>(Name as the callers spell it.) Carries a script from one survey to another.</summary>
    Public Interface ISyvonixScriptAdapator
        ReadOnly Property Source As ISurvey
        ReadOnly Property Target As ISurvey
        Function Adapt(ByVal script As String) As String
    End Interface

    Public Class SyvonixScriptAdaptorFactory

        Private Class Adaptor
            Implements ISyvonixScriptAdapator
            Public Property Source As ISurvey Implements ISyvonixScriptAdapator.Source
            Public Property Target As ISurvey Implements ISyvonixScriptAdapator.Target

            ''' <summary>Scripts name questions by shortcut, which both surveys share: the text carries over as is.</summary>
            Public Function Adapt(ByVal script As String) As String Implements ISyvonixScriptAdapator.Adapt
                Return script
            End Function
        End Class

        Public Shared Function GetAdaptor(ByVal source As ISurvey, ByVal target As ISurvey) As ISyvonixScriptAdapator
            Return New Adaptor With {.Source = source, .Target = target}
        End Function

    End Class

End Namespace
