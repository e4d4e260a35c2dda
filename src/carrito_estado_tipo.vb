Imports MySql.Data.MySqlClient

''' <summary>
''' State a web-shop cart can take; efecto (PAGADO, FACTURADO...) is what the state means.
''' </summary>
Public Class carrito_estado_tipo
    Public Property id As Integer
    Public Property nombre As String
    Public Property efecto As String

    Private Shared ReadOnly Property tabla As String
        Get
            Return "carrito_estado_tipo"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The alias is the first letter of the table name, "c" for "carrito_estado_tipo".
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of carrito_estado_tipo)
        ' Every state, with no filter or ORDER BY; the Using disposes the command once Leer
        ' returns.
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo, _Conexion)
            Return Leer(cmd)
        End Using
    End Function

    Private Shared Function Leer(cmd As MySqlCommand) As List(Of carrito_estado_tipo)
        ' Row mapping is left to dbTABLAS.Leer, keyed by the table name.
        Return dbTABLAS.Leer(Of carrito_estado_tipo)(tabla, cmd)
    End Function

End Class
