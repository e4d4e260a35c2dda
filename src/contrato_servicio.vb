''' <summary>
''' The contract service that an access (acceso) belongs to through contrato_servicio_id. acceso
''' only creates an empty one and never loads it, so no column is mapped here.
''' </summary>
Public Class contrato_servicio
End Class
