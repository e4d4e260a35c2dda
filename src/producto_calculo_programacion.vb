Imports MySql.Data.MySqlClient
Imports modFunciones

''' <summary>
''' A scheduled price component of a product, with the columns of producto_calculo; its grid text is
''' that of producto_calculo.
''' </summary>
Public Class producto_calculo_programacion
    Public Property id As Integer
    Public Property producto_id As Integer
    Public Property tipo_producto_calculo_id As Integer
    Public Property proveedor_id As Integer
    Public Property empresa_id As Integer
    Public Property moneda_id As Integer
    Public Property lista_precio_id As Integer
    Public Property importe As Decimal
    Public Property texto As String
    Public Property EstadoFila As Char
    ''' <summary>
    ''' The component as a producto_calculo row (not saved).
    ''' </summary>
    Public ReadOnly Property vProductoCalculo As producto_calculo
        Get
            ' A new object is built on every read. id and EstadoFila are not copied, so it carries
            ' the component's values without being tied to a stored row, and edits to it do not
            ' reach this row.
            Return New producto_calculo With {.producto_id = producto_id, .tipo_producto_calculo_id = tipo_producto_calculo_id, .proveedor_id = proveedor_id,
                                              .empresa_id = empresa_id, .moneda_id = moneda_id, .lista_precio_id = lista_precio_id, .importe = importe, .texto = texto}
        End Get
    End Property

    Private Shared ReadOnly Property tabla As String
        Get
            Return "producto_calculo_programacion"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    ''' <summary>
    ''' The column list comes from dbTABLAS for this table, so it follows the table's columns rather
    ''' than the properties above.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Returns every scheduled component of the product, or an empty list when there are none. Rows
    ''' travel Consultar, then CargarLista, then CargarFila.
    ''' </summary>
    Public Shared Function FillListByProducto(ByVal producto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of producto_calculo_programacion)
        Dim Lista As New List(Of producto_calculo_programacion)
        ' The id is bound as ?producto_id, so the filter text stays fixed whatever value is
        ' passed.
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
    ''' Appends one new object per row in the DataTable's row order and does not clear Lista first,
    ''' so a list that already has items keeps them.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of producto_calculo_programacion))
        For Each Fila As DataRow In Dt.Rows
            Dim O As New producto_calculo_programacion
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    ''' <summary>
    ''' Column-to-property copying is left to dbTABLAS.CargarFila by table name.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As producto_calculo_programacion)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' lst must not be Nothing, since Select is called on it directly. Each entry is turned into a
    ''' producto_calculo through vProductoCalculo and the optional arguments pass through unchanged,
    ''' so the text is built by producto_calculo.getStrProductoCalculoSubtotal.
    ''' </summary>
    Public Shared Function getStrProductoCalculoProgramacionSubtotal(ByVal lst As List(Of producto_calculo_programacion), ByVal idProv As Integer, ByVal cantidad As Integer, Optional ByVal strTipoCalculo As String = "", Optional ByVal listaPrecioId As Integer = 0, Optional ByVal mostrarListaPrecios As Boolean = False) As String
        Return producto_calculo.getStrProductoCalculoSubtotal(lst.Select(Function(x) x.vProductoCalculo).ToList, idProv, cantidad, strTipoCalculo, listaPrecioId, mostrarListaPrecios)
    End Function
End Class
