''' <summary>
''' One general state that an air equipment may be in (npJsonListasEquiposAire.lstEstadoGeneralEquipo).
''' </summary>
Public Class npJsonEstadoGeneralEquipo
End Class
