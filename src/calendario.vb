Public Class calendario
End Class
