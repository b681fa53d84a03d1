Imports System.Net.Sockets
Imports SyvonixCommon

Namespace SyvonixExchange

    ''' <summary>
    ''' Sends a command to a service on 127.0.0.1 as one line: the command, then "key=value" pairs,
    ''' separated by tabs. A service that does not answer misses the command.
    ''' </summary>
    Public Class RemoteFactory

        ''' <summary>
        ''' Sends to one service's port; without a server, or for a service the Select in Port does
        ''' not map, the port comes from the setting Port_&lt;service name&gt;.
        ''' </summary>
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
                ' Fire-and-forget: the line is written and the connection closed without reading.
                Send(Port(Nothing), Line(method, parameters), False)
            End Sub

            Private Shared Function Line(ByVal method As String, ByVal parameters As HashList) As String
                ' Method "Stop" with Id 5 and Mode "x" gives "Stop<TAB>Id=5<TAB>Mode=x", in the
                ' HashList's enumeration order. Keys and values must hold no tabs or line breaks,
                ' since the listener splits on them.
                Return method & String.Concat(parameters.Select(Function(p) vbTab & p.Key & "=" & Convert.ToString(p.Value)))
            End Function

            Public Function CallAndWaitResponse(ByVal method As String, ByVal parameters As HashList) As String Implements IRemoteCall.CallAndWaitResponse
                Return Send(Port(Nothing), Line(method, parameters), True)
            End Function

            Public Function CallAndWaitResponse(ByVal server As IServer, ByVal method As String, ByVal parameters As HashList) As String Implements IRemoteCall.CallAndWaitResponse
                Return Send(Port(server), Line(method, parameters), True)
            End Function

            ''' <summary>Sends the command to the service of that server, at its port in AV_Servers.</summary>
            Public Sub [Call](ByVal server As IServer, ByVal method As String) Implements IRemoteCall.Call
                ' Unlike the other overloads, the method is sent as it is, with no parameters
                ' appended.
                Send(Port(server), method, False)
            End Sub

            ''' <summary>Sends the command and gives the service's answer, "" when it does not answer.</summary>
            Public Function CallAndWaitResponse(ByVal server As IServer, ByVal method As String) As String Implements IRemoteCall.CallAndWaitResponse
                Return Send(Port(server), method, True)
            End Function

            Private Function Port(ByVal server As IServer) As Integer
                If server IsNot Nothing Then
                    Select Case _service
                        Case eRemoteService.AVS
                            Return server.BrisaTecServer.Port
                        Case eRemoteService.AvTasksManager
                            Return server.AVTasksManager.Port
                    End Select
                End If
                ' A setting that converts to 0 makes Send skip the call and return "".
                Return Converter.ToInt(AppSettings.GetInstance().GetValue("Port_" & _service.ToString()))
            End Function

            Private Shared Function Send(ByVal port As Integer, ByVal line As String, ByVal waitResponse As Boolean) As String
                ' Port 0 means no service is configured, so nothing is sent and "" comes back for
                ' both kinds of call.
                If port = 0 Then Return ""
                Try
                    ' Always connects to the local machine, even when a server is given; only its
                    ' port comes from that server.
                    Using client As New TcpClient("127.0.0.1", port), writer As New StreamWriter(client.GetStream())
                        writer.WriteLine(line)
                        writer.Flush()
                        ' Returning inside Using still closes the writer and the connection.
                        If Not waitResponse Then Return ""
                        ' Waits up to 10 seconds between reads. ReadToEnd returns once the service
                        ' closes its side, and a timeout surfaces as an IOException caught below.
                        client.ReceiveTimeout = 10000
                        Return New StreamReader(client.GetStream()).ReadToEnd()
                    End Using
                Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is IOException
                    Return ""
                End Try
            End Function
        End Class

        Public Shared Function GetRemoteCall(ByVal service As eRemoteService) As IRemoteCall
            Return New RemoteCall(service)
        End Function

        Public Shared Function GetRemoteListener(ByVal service As eRemoteService) As IRemoteListener
            Return New RemoteListener(service)
        End Function

    End Class

End Namespace
