''' <summary>
''' A line of a receipt (recibo). An invoice line declares a list of them that nothing fills or
''' reads yet, so the class holds no members.
''' </summary>
Public Class recibo_linea
End Class
