Public Class receta
End Class
