''' <summary>
''' A point on the map, in decimal degrees. It maps no table: an access (acceso) or a node (nodo)
''' holds one that its caller assigns, and a delivery note builds one from its destination branch.
''' </summary>
Public Class punto
    Public Property latitud As Decimal
    Public Property longitud As Decimal

    Public Sub New()
        latitud = 0
        longitud = 0
    End Sub

    Public Sub New(ByVal latitud As Decimal, ByVal longitud As Decimal)
        Me.latitud = latitud
        Me.longitud = longitud
    End Sub
End Class
