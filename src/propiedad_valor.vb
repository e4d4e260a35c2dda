Public Class propiedad_valor
End Class
