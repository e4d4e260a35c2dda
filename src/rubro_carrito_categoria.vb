Imports MySql.Data.MySqlClient

''' <summary>
''' Web-shop category under which a product category (rubro) is shown.
''' </summary>
Public Class rubro_carrito_categoria
    Public Property id As Integer
    Public Property rubro_id As Integer
    Public Property carrito_categoria_id As Integer

    Private Shared ReadOnly Property tabla As String
        Get
            Return "rubro_carrito_categoria"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The alias is the table name's first letter, here "r", and it follows the table name,
            ' so the query reads "FROM rubro_carrito_categoria r".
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

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of rubro_carrito_categoria)
        ' There is no WHERE clause, so every row is read. The Return sits inside the Using block,
        ' so the command is disposed only after Leer has built the list.
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo, _Conexion)
            Return Leer(cmd)
        End Using
    End Function

    Private Shared Function Leer(cmd As MySqlCommand) As List(Of rubro_carrito_categoria)
        Return dbTABLAS.Leer(Of rubro_carrito_categoria)(tabla, cmd)
    End Function

End Class
