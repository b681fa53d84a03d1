Imports SyvonixCommon
Imports SyvonixDAL

Namespace SyvonixExchange

    ''' <summary>The servers of the farm (AV_Servers). Type 0 is a live server, 1 a test server;
    ''' ServerReferenceId 0 is a root, else the root that the server mirrors.</summary>
    Public Class ServerFactory

        ''' <summary>
        ''' The column list that the Server constructor reads by name; a column added here must also
        ''' be read in New(dr) and written in Save, or it is loaded but never stored, or stored but
        ''' never loaded.
        ''' </summary>
        Private Const SELECT_SERVERS As String = "SELECT ServerId,ServerName,Description,IPAddress,Type,BrisaTecWebSiteMode,DisableSurveyBrowsing,ServerReferenceId,AVSPort,AVSTimeout,AVSLoadingMode,AVTPort,AVTLoadingMode,AVMPort FROM AV_Servers"

        ''' <summary>
        ''' One AV_Servers row held in memory and handed out only as IServer; callers change it
        ''' through the interface properties and the three component objects, then call Save to
        ''' write it back.
        ''' </summary>
        <Serializable()> Private Class Server
            Implements IServer

            Private _id As Integer
            Private _name As String
            Private _lastException As Exception
            ''' <summary>
            ''' The three components are created once with the server and never replaced, so a
            ''' caller that holds BrisaTecServer and changes its Port changes this server, and Save
            ''' then writes that port.
            ''' </summary>
            Private ReadOnly _avs As New ServerComponent(), _avt As New ServerComponent(), _avm As New ServerComponent()

            Public Property Description As String Implements IServer.Description
            Public Property IPAddress As String Implements IServer.IPAddress
            Public Property Type As Integer Implements IServer.Type
            Public Property BrisaTecWebSiteMode As eBrisaTecWebSiteMode Implements IServer.BrisaTecWebSiteMode
            Public Property DisableSurveyBrowsing As Boolean Implements IServer.DisableSurveyBrowsing
            Public Property ServerReferenceId As Integer Implements IServer.ServerReferenceId

            ''' <summary>
            ''' Expects a reader already positioned on a row by Read; it reads columns by name and
            ''' neither advances nor closes the reader. Text columns are concatenated with "" to
            ''' turn them into strings.
            ''' </summary>
            Public Sub New(ByVal dr As IDataReader)
                ' ServerId goes through CInt, which throws on a null value, while the other
                ' numeric columns go through Converter.
                _id = CInt(dr("ServerId"))
                _name = dr("ServerName") & ""
                Description = dr("Description") & ""
                IPAddress = dr("IPAddress") & ""
                Type = Converter.ToInt(dr("Type"))
                BrisaTecWebSiteMode = CType(Converter.ToInt(dr("BrisaTecWebSiteMode")), eBrisaTecWebSiteMode)
                DisableSurveyBrowsing = Converter.ToBoolean(dr("DisableSurveyBrowsing"))
                ServerReferenceId = Converter.ToInt(dr("ServerReferenceId"))
                _avs.Port = Converter.ToInt(dr("AVSPort"))
                _avs.Timeout = Converter.ToInt(dr("AVSTimeout"))
                _avs.LoadingMode = CType(Converter.ToInt(dr("AVSLoadingMode")), eComponentLoadingMode)
                _avt.Port = Converter.ToInt(dr("AVTPort"))
                _avt.LoadingMode = CType(Converter.ToInt(dr("AVTLoadingMode")), eComponentLoadingMode)
                ' The tasks manager gets no timeout and the manager only a port, since
                ' SELECT_SERVERS has no such columns; those component fields keep their default 0.
                _avm.Port = Converter.ToInt(dr("AVMPort"))
            End Sub

            Public ReadOnly Property Id As Integer Implements IServer.Id
                Get
                    Return _id
                End Get
            End Property

            Public ReadOnly Property Name As String Implements IServer.Name
                Get
                    Return _name
                End Get
            End Property

            Public ReadOnly Property BrisaTecServer As ServerComponent Implements IServer.BrisaTecServer
                Get
                    Return _avs
                End Get
            End Property

            Public ReadOnly Property AVTasksManager As ServerComponent Implements IServer.AVTasksManager
                Get
                    Return _avt
                End Get
            End Property

            Public ReadOnly Property BrisaTecManager As ServerComponent Implements IServer.BrisaTecManager
                Get
                    Return _avm
                End Get
            End Property

            Public ReadOnly Property LastException As Exception Implements IServer.LastException
                Get
                    Return _lastException
                End Get
            End Property

            ''' <summary>The surveys (not in the recycle bin) that this server analyses.</summary>
            Public Function GetSurveysCount() As Integer Implements IServer.GetSurveysCount
                Dim dr As IDataReader = QueryFactory.GetQuery().GetReader("SELECT COUNT(*) FROM AV_Surveys WHERE ServerId=? AND isDeleted=0", _id)
                ' A failed query (Nothing) and an empty result both read as 0 surveys, so a caller
                ' cannot tell an error from a server with no surveys.
                If dr Is Nothing OrElse Not dr.Read() Then Return 0
                Return Converter.ToInt(dr(0))
            End Function

            ''' <summary>Stores the server; for this machine's server the ports also go into the
            ''' settings (Port_AVS, Port_AvTasksManager) that the services listen on.</summary>
            Public Function Save() As Boolean Implements IServer.Save
                Dim q As Query = QueryFactory.GetQuery()
                ' Writes every column except ServerId and ServerName, so the name stays as loaded.
                ' DisableSurveyBrowsing goes in as -1 for True and 0 for False, the same 0 that
                ' GetServersForSurveyBrowsing filters on.
                If Not q.Execute("UPDATE AV_Servers SET Description=?,IPAddress=?,Type=?,BrisaTecWebSiteMode=?,DisableSurveyBrowsing=?,ServerReferenceId=?,AVSPort=?,AVSTimeout=?,AVSLoadingMode=?,AVTPort=?,AVTLoadingMode=?,AVMPort=? WHERE ServerId=?",
                        Description, IPAddress, Type, CInt(BrisaTecWebSiteMode), If(DisableSurveyBrowsing, -1, 0), ServerReferenceId, _avs.Port, _avs.Timeout, CInt(_avs.LoadingMode), _avt.Port, CInt(_avt.LoadingMode), _avm.Port, _id) Then
                    ' On failure the reason is kept in LastException and the local settings below
                    ' are not written.
                    _lastException = q.LastException
                    Return False
                End If
                ' Only the server whose name equals this machine's name writes its AVS and tasks
                ' manager ports into the local settings; the manager's port is stored in the row
                ' only.
                If _name = MachineInfo.GetName() Then
                    Dim settings As AppSettings = AppSettings.GetInstance()
                    ' The keys are built from the enum names, giving "Port_AVS" and
                    ' "Port_AvTasksManager".
                    settings.SetValue("Port_" & eRemoteService.AVS.ToString(), _avs.Port.ToString())
                    settings.SetValue("Port_" & eRemoteService.AvTasksManager.ToString(), _avt.Port.ToString())
                    settings.Save()
                End If
                Return True
            End Function
        End Class

        ''' <summary>
        ''' The shared reader behind every public lookup: where is appended to the select as given,
        ''' with its own leading space, and values fill its ? markers in order. Rows come back
        ''' sorted by ServerId, and a query that fails gives an empty list rather than an error.
        ''' </summary>
        Private Shared Function GetServers(ByVal where As String, ByVal ParamArray values() As Object) As List(Of IServer)
            Dim list As New List(Of IServer)
            Dim dr As IDataReader = QueryFactory.GetQuery().GetReader(SELECT_SERVERS & where & " ORDER BY ServerId", values)
            If dr Is Nothing Then Return list
            While dr.Read()
                list.Add(New Server(dr))
            End While
            dr.Close()
            Return list
        End Function

        Public Shared Function GetServer(ByVal id As Integer) As IServer
            ' No matching row gives Nothing.
            Return GetServers(" WHERE ServerId=?", id).FirstOrDefault()
        End Function

        ''' <summary>The server of this machine. The shipped row "localhost" is this machine until it bears its name.</summary>
        Public Shared Function GetCurrentServer() As IServer
            Dim name As String = MachineInfo.GetName()
            ' When no row bears this machine's name, the row named 'localhost' is renamed to it,
            ' so the first call on a new machine claims that row and later calls find it by name.
            ' With no such row either, the result is Nothing.
            If GetServers(" WHERE ServerName=?", name).Count = 0 Then QueryFactory.GetQuery().Execute("UPDATE AV_Servers SET ServerName=? WHERE ServerName='localhost'", name)
            ' Read again after the rename so the returned server carries the new name.
            Return GetServers(" WHERE ServerName=?", name).FirstOrDefault()
        End Function

        Public Shared Function GetServerCollection() As List(Of IServer)
            Return GetServers("")
        End Function

        Public Shared Function GetRootServerCollection() As List(Of IServer)
            ' Roots only; a mirror has ServerReferenceId set to its root's id.
            Return GetServers(" WHERE ServerReferenceId=0")
        End Function

        '''<summary>The servers whose survey files may be browsed.</summary>
        Public Shared Function GetServersForSurveyBrowsing() As IServerCollection
            ' Wrapped in ServerCollection because callers receive IServerCollection, not a List.
            Return New ServerCollection(GetServers(" WHERE DisableSurveyBrowsing=0"))
        End Function

        ''' <summary>
        ''' A List that also exposes Count and Item through IServerCollection; those members are
        ''' private, so they are reached only through the interface, and both forward to the list
        ''' itself.
        ''' </summary>
        Private Class ServerCollection
            Inherits List(Of IServer)
            Implements IServerCollection
            Public Sub New(ByVal servers As IEnumerable(Of IServer))
                MyBase.New(servers)
            End Sub
            Private ReadOnly Property CountOf As Integer Implements IServerCollection.Count
                Get
                    Return Count
                End Get
            End Property
            Private ReadOnly Property ItemOf(ByVal index As Integer) As IServer Implements IServerCollection.Item
                Get
                    Return Me(index)
                End Get
            End Property
        End Class

        Public Shared Function GetServerCount() As Integer
            ' Loads every row just to count them.
            Return GetServers("").Count
        End Function

        Public Shared Function GetLiveServerCount() As Integer
            ' Type 0 marks a live server, per the class summary.
            Return GetServers(" WHERE Type=0").Count
        End Function

    End Class

End Namespace
