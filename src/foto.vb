Public Class foto
End Class
