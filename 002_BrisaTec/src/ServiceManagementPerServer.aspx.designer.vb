Option Strict On
Option Explicit On


Partial Public Class ServiceManagementPerServer
End Class
