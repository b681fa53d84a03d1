Namespace SyvonixCommon

    Public Interface ILicense
        ''' <summary>
        ''' Classifies the licence as an eLicenceState: eNotValid, eDemo or eValid.
        ''' </summary>
        Function GetState() As eLicenceState
        Function GenerateLicenceKey() As String
        ReadOnly Property CompanyName As String
        ReadOnly Property Duration As Integer
        ReadOnly Property RemainDays As Integer
        ReadOnly Property MaxUsers As Integer
        ReadOnly Property MaxSimultaneousUsers As Integer
        ReadOnly Property MaxSurveys As Integer
        ReadOnly Property MaxServers As Integer
        ReadOnly Property MaxLiveServers As Integer
        ReadOnly Property DateCreation As Date
        ReadOnly Property DateExpiration As Date
        ''' <summary>
        ''' Looked up by an eLicenceInfo entry; the value is typed Object, so callers convert it
        ''' themselves.
        ''' </summary>
        Default ReadOnly Property Item(ByVal info As eLicenceInfo) As Object
        ReadOnly Property LastException As Exception
        ''' <summary>
        ''' On False, LastException is where the reason is read, as LicenseFactory's implementation
        ''' does.
        ''' </summary>
        Function Save() As Boolean
    End Interface

End Namespace
