' Exposes the linked Forma_pago's nombre, and importe passed through its Moneda's Cotizar, as
' read-only values.
Partial Public Class pago_detalle

    ReadOnly Property vFormaPago() As String
        Get
            Return Forma_pago.nombre
        End Get
    End Property
    ReadOnly Property vImportePeso() As Decimal
        Get
            Return Forma_pago.Moneda.Cotizar(importe)
        End Get
    End Property
End Class
