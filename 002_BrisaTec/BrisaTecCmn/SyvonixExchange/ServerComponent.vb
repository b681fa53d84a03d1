Namespace SyvonixExchange

    ''' <summary>A service of a server: the BrisaTec server (AVS), the tasks manager (AVT) or the manager (AVM).</summary>
    <Serializable()> Public Class ServerComponent
        Public Property Port As Integer
        Public Property Timeout As Integer
        Public Property LoadingMode As eComponentLoadingMode
    End Class

End Namespace
