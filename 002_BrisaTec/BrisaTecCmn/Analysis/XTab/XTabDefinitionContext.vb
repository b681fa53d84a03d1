Namespace Analysis.XTab

    ''' <summary>Where definitions are saved: survey, owner and save level.</summary>
    Public Interface IXTabDefinitionContext
        ReadOnly Property SurveyId As Integer
        ReadOnly Property UserId As Integer
        ReadOnly Property ApplyTo As Integer
    End Interface

    Partial Public Class XTabFactory
        ''' <summary>
        ''' A plain holder whose values the factory sets once through an object initializer; callers
        ''' see them only through the read-only interface.
        ''' </summary>
        Private Class DefinitionContext
            Implements IXTabDefinitionContext
            Public Property SurveyId As Integer Implements IXTabDefinitionContext.SurveyId
            Public Property UserId As Integer Implements IXTabDefinitionContext.UserId
            Public Property ApplyTo As Integer Implements IXTabDefinitionContext.ApplyTo
        End Class

        ''' <summary>
        ''' Stores the three values as given, with no checks.
        ''' </summary>
        Public Shared Function GetDefinitionContext(ByVal surveyId As Integer, ByVal userId As Integer, ByVal applyTo As Integer) As IXTabDefinitionContext
            Return New DefinitionContext With {.SurveyId = surveyId, .UserId = userId, .ApplyTo = applyTo}
        End Function
    End Class

End Namespace
