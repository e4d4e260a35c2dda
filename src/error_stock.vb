Public Class error_stock
End Class
