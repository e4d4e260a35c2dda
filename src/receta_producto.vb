Imports MySql.Data.MySqlClient
Imports modFunciones

''' <summary>
''' An ingredient of a recipe: cantidad of producto_id in the recipe of the product receta_id.
''' The adicional es_referencia marks the reference ingredient.
''' </summary>
Public Class receta_producto
    ''' <summary>
    ''' id identifies the line itself; receta_id and producto_id tie it to the recipe's product and
    ''' to the ingredient.
    ''' </summary>
    Public Property id As Integer
    Public Property receta_id As Integer
    Public Property producto_id As Integer
    Public Property cantidad As Decimal
    Public Property adicionales As String
    Public Property EstadoFila As Char
    ''' <summary>
    ''' Built with this instance; getAdicional passes the name to it and returns its text unchanged.
    ''' </summary>
    Private _adicional As New adicional(Me)
    Public Function getAdicional(ByVal nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
    Public ReadOnly Property vNombreAdicEsReferencia As String
        Get
            Return "es_referencia"
        End Get
    End Property
    ''' <summary>
    ''' True only when the es_referencia adicional is exactly the text "1"; any other returned text,
    ''' "0" or "true" among them, gives False.
    ''' </summary>
    Public ReadOnly Property vEsReferenciaAdic As Boolean
        Get
            Return getAdicional(vNombreAdicEsReferencia) = "1"
        End Get
    End Property
    Private _Producto As producto
    ''' <summary>
    ''' Loaded on first read and kept in _Producto: an empty producto, filled through the session
    ''' connection only when producto_id is above 0. Changing producto_id afterwards does not reload
    ''' it. vProductoDescripcion and receta's cost and flour filters read it, so their first read of
    ''' each ingredient loads its product.
    ''' </summary>
    Public Property Producto As producto
        Get
            If _Producto Is Nothing Then
                _Producto = New producto
                If producto_id > 0 Then _Producto.FillByproducto(producto_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Producto
        End Get
        Set(value As producto)
            _Producto = value
        End Set
    End Property
    Public ReadOnly Property vProductoDescripcion As String
        Get
            Return Producto.descripcion
        End Get
    End Property

    Private Shared ReadOnly Property tabla As String
        Get
            Return "receta_producto"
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
    ''' receta_id holds the product id of the recipe, as receta.lstRecetaProducto passes its
    ''' producto_id here.
    ''' </summary>
    Public Shared Function FillListByReceta(ByVal receta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of receta_producto)
        Dim Lista As New List(Of receta_producto)
        CargarLista(Consultar("receta_id=?receta_id", _Conexion, New MySqlParameter("?receta_id", receta_id)), Lista)
        Return Lista
    End Function
    ''' <summary>
    ''' The opposite direction: every recipe line where this product is the ingredient, that is, the
    ''' recipes that use it.
    ''' </summary>
    Public Shared Function FillListByProducto(ByVal producto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of receta_producto)
        Dim Lista As New List(Of receta_producto)
        CargarLista(Consultar("producto_id=?producto_id", _Conexion, New MySqlParameter("?producto_id", producto_id)), Lista)
        Return Lista
    End Function
    ''' <summary>
    ''' The filter goes after WHERE (none when empty); its values come as parameters.
    ''' </summary>
    Private Shared Function Consultar(ByVal filtro As String, ByRef _Conexion As MySqlConnection, ParamArray parametros() As MySqlParameter) As DataTable
        Return dbTABLAS.Consultar(tabla, filtro, _Conexion, parametros)
    End Function
    ''' <summary>
    ''' Appends one instance per row, in row order, without clearing the list.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of receta_producto))
        For Each Fila As DataRow In Dt.Rows
            Dim O As New receta_producto
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As receta_producto)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
End Class
