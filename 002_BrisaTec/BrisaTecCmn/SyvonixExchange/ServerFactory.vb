Imports SyvonixDAL

Namespace SyvonixExchange

    Public Enum eComponentLoadingMode
        eLoadingMode_Load = 0
        eLoadingMode_NotLoad = 1
        eLoadingMode_Obsolete = 2
        eGraphicFile = 3
        eFtp = 4
    End Enum

    ''' <summary>A program of a server (its analysis server): how it is loaded.</summary>
    Public Class ServerComponent
        Public Property LoadingMode As eComponentLoadingMode
    End Class

    Public Interface IServer
        ReadOnly Property Id As Integer
        ReadOnly Property Name As String
        ReadOnly Property BrisaTecServer As ServerComponent
        Function GetSurveysCount() As Integer
    End Interface

    ''' <summary>The servers of AV_Servers.</summary>
    Public Class ServerFactory

        Private Class Server
            Implements IServer
            Public Property Id As Integer Implements IServer.Id
            Public Property Name As String Implements IServer.Name
            Public ReadOnly Property BrisaTecServer As New ServerComponent() Implements IServer.BrisaTecServer

            ''' <summary>The surveys (not in the recycle bin) that this server analyses.</summary>
            Public Function GetSurveysCount() As Integer Implements IServer.GetSurveysCount
                Return SyvonixSurvey.SurveyFactory.GetCollection().Where(Function(s) s.ServerId = Id).Count()
            End Function
        End Class

        ''' <summary>The servers that mirror no other (ServerReferenceId 0).</summary>
        Public Shared Function GetRootServerCollection() As IEnumerable(Of IServer)
            Dim list As New List(Of IServer)
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT ServerId, ServerName, AVSLoadingMode FROM AV_Servers WHERE ServerReferenceId=0 ORDER BY ServerName")
            If reader Is Nothing Then Return list
            While reader.Read()
                Dim item As New Server With {.Id = CInt(reader(0)), .Name = reader(1) & ""}
                item.BrisaTecServer.LoadingMode = CType(SyvonixCommon.Converter.ToInt(reader(2)), eComponentLoadingMode)
                list.Add(item)
            End While
            reader.Close()
            Return list
        End Function

    End Class

    Public Interface ICCAServer
        ReadOnly Property Id As Integer
        ReadOnly Property Name As String
    End Interface

    ''' <summary>Call-centre servers: none is known here.</summary>
    Public Class CCAServerFactory
        Public Shared Function GetCollection() As IEnumerable(Of ICCAServer)
            Return New List(Of ICCAServer)
        End Function
    End Class

End Namespace
