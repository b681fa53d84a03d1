Namespace SyvonixCommon

    ''' <summary>The licence. No licence key exists here: the licence is not valid and allows nothing.</summary>
    Public Class LicenseFactory

        Private Class License
            Implements ILicense
            Public Function GetState() As eLicenceState Implements ILicense.GetState
                Return eLicenceState.eNotValid
            End Function
            Public ReadOnly Property MaxSurveys As Integer Implements ILicense.MaxSurveys
        End Class

        Public Shared Function GetLicense() As ILicense
            Return New License()
        End Function

    End Class

End Namespace
