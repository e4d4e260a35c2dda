''' <summary>
''' An amount in one currency, as the payment order sums its lines per currency.
''' </summary>
Public Class importeXmoneda
    Public Property importe As Decimal
    Public Property moneda As moneda
    Public ReadOnly Property SimbNom As String
        Get
            Return moneda.SimbNom
        End Get
    End Property
End Class
