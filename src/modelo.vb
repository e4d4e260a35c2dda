Public Class modelo
End Class
