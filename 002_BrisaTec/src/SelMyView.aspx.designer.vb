Partial Public Class SelMyView

End Class
