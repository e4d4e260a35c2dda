Public Class trabajo
End Class
