Option Strict On
Option Explicit On

Namespace Enterprise
Partial Public Class logoff
End Class
End Namespace
