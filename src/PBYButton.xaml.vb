Namespace DrasaRix
Partial Public Class PBYButton

End Class
End Namespace
