''' <summary>
''' Plain data holder for a fiscal printer model's id, modelo and marca, set through the properties
''' or the three-argument constructor.
''' </summary>
Public Class modelo_imp_fiscal

    Public Property id As Integer
    Public Property modelo As String
    Public Property marca As String

    Public Sub New()

    End Sub

    Public Sub New(id As Integer, modelo As String, marca As String)
        Me.id = id
        Me.modelo = modelo
        Me.marca = marca
    End Sub

End Class
