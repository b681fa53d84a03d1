Partial Public Class AMainSelection
End Class
