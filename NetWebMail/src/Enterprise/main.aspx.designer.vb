Option Strict On
Option Explicit On

Namespace Enterprise
Partial Public Class main
End Class
End Namespace
