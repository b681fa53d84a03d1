Namespace SyvonixCommon

    ''' <summary>The licence. No licence key exists here: the licence is not valid and allows nothing.</summary>
    Public Class LicenseFactory

        Private Class License
            Implements ILicense
            Public Function GetState() As eLicenceState Implements ILicense.GetState
                Return eLicenceState.eNotValid
            End Function
            Public ReadOnly Property MaxUsers As Integer Implements ILicense.MaxUsers
                Get
                    Return 0
                End Get
            End Property
        End Class

        Public Shared Function GetLicense() As ILicense
            Return New License()
        End Function

    End Class

End Namespace
