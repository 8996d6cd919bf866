Option Strict Off
Option Explicit On

Partial Public Class ProjectSearch
End Class
