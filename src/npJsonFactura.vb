Imports Newtonsoft.Json

''' <summary>
''' The data an invoice keeps as JSON in its column json, as npJsonFrecuenciaVisita does for its
''' owner: the ids of the guarantors (entidad) of a contract billed on current account.
''' </summary>
Public Class npJsonFactura
    Public Sub New()
    End Sub
    ''' <summary>Text that is not JSON of this shape leaves the object empty.</summary>
    Public Sub New(json As String)
        If String.IsNullOrWhiteSpace(json) Then Return
        Try
            lstIdGarantesContratoCtaCte = JsonConvert.DeserializeObject(Of npJsonFactura)(json).lstIdGarantesContratoCtaCte
        Catch ex As JsonException
        End Try
    End Sub

    Public Property lstIdGarantesContratoCtaCte As List(Of Integer)
End Class
