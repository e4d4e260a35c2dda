''' <summary>
''' A kind of product property (NUMERO, TEXTO, SELECCION, MULTIPLE), listed by ClsEnumerados.Propiedad_Tipo.
''' </summary>
Public Class PropiedadTipo
    Public Property Nombre As String = ""
End Class
