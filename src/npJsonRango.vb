''' <summary>
''' One range that an air equipment may be given (npJsonListasEquiposAire.lstRango).
''' </summary>
Public Class npJsonRango
End Class
