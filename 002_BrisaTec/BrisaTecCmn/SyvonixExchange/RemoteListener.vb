Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports SyvonixCommon

Namespace SyvonixExchange

    ''' <summary>Listens on 127.0.0.1 at the port of the setting "Port_&lt;service&gt;" and raises OnReceipt for
    ''' each line "command&lt;TAB&gt;key=value..." that RemoteFactory's sender writes.</summary>
    Friend Class RemoteListener
        Implements IRemoteListener

        Private ReadOnly _service As eRemoteService

        Public Event OnReceipt As ReceptionEventHandler Implements IRemoteListener.OnReceipt

        Public Sub New(ByVal service As eRemoteService)
            _service = service
        End Sub

        Public Sub Start() Implements IRemoteListener.Start
            Dim listener As New TcpListener(IPAddress.Loopback, Converter.ToInt(AppSettings.GetInstance().GetValue("Port_" & _service.ToString())))
            listener.Start()
            ' The accept loop runs for the life of the process on a background thread, which does
            ' not keep the process alive. Each connection is handled on the thread pool, so
            ' OnReceipt handlers may run concurrently.
            Dim t As New Thread(Sub()
                                    While True
                                        Dim client As TcpClient = listener.AcceptTcpClient()
                                        ThreadPool.QueueUserWorkItem(Sub(o) Receive(client))
                                    End While
                                End Sub)
            t.IsBackground = True
            t.Start()
        End Sub

        Private Sub Receive(ByVal client As TcpClient)
            Try
                Using reader As New StreamReader(client.GetStream())
                    ' A connection may carry several lines; each is raised separately until the
                    ' sender closes its side.
                    Dim line As String = reader.ReadLine()
                    While line IsNot Nothing
                        Dim parameters As New HashList()
                        Dim message As String = Parse(line, parameters)
                        ' A line with an empty command, such as a blank line, raises nothing.
                        If message <> "" Then RaiseEvent OnReceipt(New SocketObject(client), message, parameters)
                        line = reader.ReadLine()
                    End While
                End Using
            Catch ex As IOException
            Finally
                ' Runs whether reading ended normally or through an exception, so every accepted
                ' connection is closed.
                client.Close()
            End Try
        End Sub

        ''' <summary>The command of a line; its "key=value" parts go into parameters.</summary>
        Friend Shared Function Parse(ByVal line As String, ByVal parameters As HashList) As String
            ' TrimEnd drops trailing carriage returns. For example, "Stop<TAB>Id=5<TAB>x<TAB>=7"
            ' gives the command "Stop" and Id=5; "x" has no '=' and "=7" has it at position 0, so
            ' both are skipped.
            Dim parts As String() = line.TrimEnd(ChrW(13)).Split(ControlChars.Tab)
            For Each part As String In parts.Skip(1)
                Dim i As Integer = part.IndexOf("="c)
                ' Splits at the first '=', so "a=b=c" gives key "a" and value "b=c".
                If i > 0 Then parameters(part.Substring(0, i)) = part.Substring(i + 1)
            Next
            ' Split always returns at least one element, so parts(0) exists even for an empty
            ' line.
            Return parts(0)
        End Function

    End Class

End Namespace
