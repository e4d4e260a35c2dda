Imports MySql.Data.MySqlClient
Imports modFunciones

''' <summary>
''' The recipe of a product, keyed by the product: its ingredients are the receta_producto rows
''' whose receta_id is this producto_id.
''' </summary>
Public Class receta
    Public Property producto_id As Integer
    Public Property EstadoFila As Char
    Private _lstRecetaProducto As List(Of receta_producto)
    Public Property lstRecetaProducto As List(Of receta_producto)
        Get
            If _lstRecetaProducto Is Nothing Then
                _lstRecetaProducto = New List(Of receta_producto)
                If producto_id > 0 Then _lstRecetaProducto = receta_producto.FillListByReceta(producto_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstRecetaProducto
        End Get
        Set(value As List(Of receta_producto))
            _lstRecetaProducto = value
        End Set
    End Property
    ''' <summary>
    ''' The cost of the recipe: each ingredient's quantity times its own recipe or gross cost.
    ''' </summary>
    Public ReadOnly Property vCostoTotal As Decimal
        Get
            Return lstRecetaProducto.Sum(Function(x) x.cantidad * x.Producto.vCostoRecetaOBruto())
        End Get
    End Property
    ''' <summary>
    ''' The ingredients that are flour, by their product's category.
    ''' </summary>
    Public ReadOnly Property vlstRecetaProductoHarina As List(Of receta_producto)
        Get
            Return lstRecetaProducto.FindAll(Function(x) x.Producto.Rubro.descripcion.ToUpper.Contains("HARINA"))
        End Get
    End Property

    Private Shared ReadOnly Property tabla As String
        Get
            Return "receta"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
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

    ''' <summary>
    ''' The filter goes after WHERE (none when empty); its values come as parameters.
    ''' </summary>
    Private Shared Function Consultar(ByVal filtro As String, ByRef _Conexion As MySqlConnection, ParamArray parametros() As MySqlParameter) As DataTable
        Return dbTABLAS.Consultar(tabla, filtro, _Conexion, parametros)
    End Function
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As receta)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillByreceta(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Dim Dt As DataTable = Consultar("producto_id=?id", _Conexion, New MySqlParameter("?id", Id))
        If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
    End Sub
End Class
