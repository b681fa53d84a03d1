Namespace SyvonixCommon

    ''' <summary>The licence. No licence key exists here: the licence is not valid, allows nothing,
    ''' and every uploaded licence is refused.</summary>
    Public Class LicenseFactory

        Private Shared ReadOnly _license As New License()

        Private Class License
            Implements ILicense

            Public LastError As Exception = New Exception("No valid licence is installed.")

            Public Function GetState() As eLicenceState Implements ILicense.GetState
                Return eLicenceState.eNotValid
            End Function

            ''' <summary>Writes this server's licence request (its machine name and the count of servers) for the licence's
            ''' maker and gives its path. It is no key: nothing here accepts it.</summary>
            Public Function GenerateLicenceKey() As String Implements ILicense.GenerateLicenceKey
                Dim path As String = AppContext.GetTempDirectory() & "LicenceRequest.xml"
                Using w As Xml.XmlWriter = Xml.XmlWriter.Create(path)
                    w.WriteStartElement("LicenceRequest")
                    w.WriteElementString("MachineName", MachineInfo.GetName())
                    w.WriteElementString("ServerCount", CStr(SyvonixExchange.ServerFactory.GetServerCount()))
                    w.WriteEndElement()
                End Using
                Return path
            End Function

            Public ReadOnly Property CompanyName As String Implements ILicense.CompanyName
                Get
                    Return ""
                End Get
            End Property

            Public ReadOnly Property Duration As Integer Implements ILicense.Duration, ILicense.RemainDays, ILicense.MaxUsers,
                ILicense.MaxSimultaneousUsers, ILicense.MaxSurveys, ILicense.MaxServers, ILicense.MaxLiveServers
                Get
                    Return 0
                End Get
            End Property

            Public ReadOnly Property DateCreation As Date Implements ILicense.DateCreation, ILicense.DateExpiration
                Get
                    Return Date.Today
                End Get
            End Property

            Default Public ReadOnly Property Item(ByVal info As eLicenceInfo) As Object Implements ILicense.Item
                Get
                    Return False
                End Get
            End Property

            Public ReadOnly Property LastException As Exception Implements ILicense.LastException
                Get
                    Return LastError
                End Get
            End Property

            Public Function Save() As Boolean Implements ILicense.Save
                Return False
            End Function
        End Class

        Public Shared Function GetLicense() As ILicense
            Return _license
        End Function

        ''' <summary>Refuses the licence file (.avlic or .zip): none can be valid here.</summary>
        Public Shared Sub UpdateLicense(ByVal path As String)
            _license.LastError = New Exception("The licence " & IO.Path.GetFileName(path.Replace("\", "/")) & " is not valid for this server.")
        End Sub

    End Class

End Namespace
