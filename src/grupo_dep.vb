Public Class grupo_dep
End Class
