Imports System.Net.Sockets
Imports SyvonixCommon

Namespace SyvonixExchange

    ''' <summary>
    ''' Sends a command to a service on 127.0.0.1 as one line: the command, then "key=value" pairs,
    ''' separated by tabs. A service that does not answer misses the command.
    ''' </summary>
    Public Class RemoteFactory

        Private Class RemoteCall
            Implements IRemoteCall

            Private ReadOnly _service As eRemoteService

            Public Sub New(ByVal service As eRemoteService)
                _service = service
            End Sub

            Public Sub [Call](ByVal method As String) Implements IRemoteCall.Call
                [Call](method, New HashList())
            End Sub

            Public Sub [Call](ByVal method As String, ByVal parameters As HashList) Implements IRemoteCall.Call
                Dim port As Integer = Converter.ToInt(AppSettings.GetInstance().GetValue("Port_" & _service.ToString()))
                If port = 0 Then Return
                Dim line As String = method & String.Concat(parameters.Select(Function(p) vbTab & p.Key & "=" & Convert.ToString(p.Value)))
                Try
                    Using client As New TcpClient("127.0.0.1", port), writer As New StreamWriter(client.GetStream())
                        writer.WriteLine(line)
                    End Using
                Catch ex As SocketException
                End Try
            End Sub
        End Class

        Public Shared Function GetRemoteCall(ByVal service As eRemoteService) As IRemoteCall
            Return New RemoteCall(service)
        End Function

        Public Shared Function GetRemoteListener(ByVal service As eRemoteService) As IRemoteListener
            Return New RemoteListener(service)
        End Function

    End Class

End Namespace
