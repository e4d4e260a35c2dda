Imports MySql.Data.MySqlClient
Imports modFunciones

''' <summary>
''' A stock item tied to a workshop order: the customer's own item (tipo CLIENTE) or a part used on it
''' (tipo FORNITURA), with the quote line and promotion it came from. The adicional orden_relacionada
''' names another order it came from.
''' </summary>
Public Class orden_producto_stk
    Public Property id As Integer
    Public Property orden_id As Integer
    Public Property producto_stk_id As Integer
    Public Property tipo As String
    Public Property descripcion As String
    Public Property presupuesto_linea_id As Integer
    Public Property promocion_linea_id As Integer
    Public Property bonificacion As Decimal
    Public Property precio_pactado As Decimal
    Public Property anulado As Date
    Public Property adicionales As String
    Public Property EstadoFila As Char
    ''' <summary>
    ''' Built around this instance as a field initializer, so it exists before the constructor body
    ''' runs; getAdicional only delegates the lookup by name to it.
    ''' </summary>
    Private _adicional As New adicional(Me)
    Public Function getAdicional(ByVal nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
    ''' <summary>
    ''' The name under which OrdenRelacionada looks up the related order's id among the adicionales.
    ''' </summary>
    Public Shared ReadOnly Property vNombreAdicOrdenRelacionada As String
        Get
            Return "orden_relacionada"
        End Get
    End Property
    Private _Producto_stk As producto_stk
    Public Property Producto_stk As producto_stk
        Get
            ' On first read an empty producto_stk is created and filled only when producto_stk_id
            ' is above 0. The setter lets CargarRelaciones put in a preloaded object, so no query
            ' runs here.
            If _Producto_stk Is Nothing Then
                _Producto_stk = New producto_stk
                If producto_stk_id > 0 Then _Producto_stk.FillByproducto_stk(producto_stk_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Producto_stk
        End Get
        Set(value As producto_stk)
            _Producto_stk = value
        End Set
    End Property
    Public ReadOnly Property Producto As producto
        Get
            ' Goes through Producto_stk, so reading it can first trigger the stock item's own load
            ' through the session connection.
            Return Producto_stk.Producto
        End Get
    End Property
    Private _PromocionLinea As promocion_linea
    Public Property PromocionLinea As promocion_linea
        Get
            If _PromocionLinea Is Nothing Then
                ' Searches the in-memory list from ClsEnumerados and runs no query. An id with no
                ' match caches an empty promocion_linea, and a later change to promocion_linea_id
                ' does not refresh it.
                _PromocionLinea = ClsEnumerados.Instancia.lstPromocionLinea.Find(Function(x) x.id = promocion_linea_id)
                If _PromocionLinea Is Nothing Then _PromocionLinea = New promocion_linea
            End If
            Return _PromocionLinea
        End Get
        Set(value As promocion_linea)
            _PromocionLinea = value
        End Set
    End Property
    Public ReadOnly Property vSubTotal As Decimal
        Get
            ' No floor at zero: with precio_pactado 100 and bonificacion 15 this gives 85, and
            ' with a bonificacion of 120 it gives -20.
            Return precio_pactado - bonificacion
        End Get
    End Property
    ''' <summary>
    ''' Empty without a promotion; else e.g. "descripcion (10.00%): $15.00", as on orden_fornitura.
    ''' </summary>
    Public ReadOnly Property vPromocionImp As String
        Get
            Dim ret As String = ""
            With PromocionLinea
                ' Only promotions with a positive id produce text; the empty placeholder from
                ' PromocionLinea has none.
                If .id > 0 Then
                    ret = .descripcion
                    ' The percentage part is added only for tipo "PORCENTAJE", with descuento
                    ' formatted to two decimals.
                    If .tipo = "PORCENTAJE" Then ret &= " (" & String.Format("{0:N2}", .descuento) & "%)"
                    ' The amount shown is this row's stored bonificacion in the current culture's
                    ' currency format, not a value worked out from descuento.
                    ret &= ": " & String.Format("{0:c}", bonificacion)
                End If
            End With
            Return ret
        End Get
    End Property
    Public ReadOnly Property v_ProdCodBar As String
        Get
            Return Producto.cod_bar
        End Get
    End Property
    Public ReadOnly Property v_ProdDescripcion As String
        Get
            Return Producto.descripcion
        End Get
    End Property
    Public ReadOnly Property v_ProdCodDescripcion As String
        Get
            ' Joins the product code and description with " - "; both go through Producto, so the
            ' first read may load the stock item and its product.
            Return v_ProdCodBar & " - " & v_ProdDescripcion
        End Get
    End Property
    Public ReadOnly Property v_ProdMarca As String
        Get
            Return Producto.v_Marca
        End Get
    End Property
    Private _Orden As orden
    Public Property Orden As orden
        Get
            If _Orden Is Nothing Then
                _Orden = New orden
                ' Loaded on first read only when orden_id is above 0; otherwise the empty orden is
                ' kept.
                If orden_id > 0 Then _Orden.FillByorden(orden_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Orden
        End Get
        Set(value As orden)
            _Orden = value
        End Set
    End Property
    Private _OrdenRelacionada As orden
    Public ReadOnly Property OrdenRelacionada As orden
        Get
            If _OrdenRelacionada Is Nothing Then
                _OrdenRelacionada = New orden
                ' Loads only when the adicional reads as numeric: "12" fills order 12, while a
                ' missing or non-numeric value leaves the empty orden. Having no setter, it is
                ' cached for the object's life.
                If IsNumeric(getAdicional(vNombreAdicOrdenRelacionada)) Then _OrdenRelacionada.FillByorden(CInt(getAdicional(vNombreAdicOrdenRelacionada)), ClsVariablesSesion.Instancia.getConn)
            End If
            Return _OrdenRelacionada
        End Get
    End Property

    Private Shared ReadOnly Property tabla As String
        Get
            Return "orden_producto_stk"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            ' Unlike the older classes here, which take tabla.Substring(0, 1), this asks dbTABLAS
            ' for the prefix.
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

    Public Shared Function FillListByOrden(ByVal orden_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_producto_stk)
        Dim Lista As New List(Of orden_producto_stk)
        ' The id is bound as the named parameter ?orden_id, and the rows are turned into objects
        ' by CargarLista.
        CargarLista(Consultar("orden_id=?orden_id", _Conexion, New MySqlParameter("?orden_id", orden_id)), Lista)
        Return Lista
    End Function
    Public Shared Function FillListByProducto_stk(ByVal producto_stk_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_producto_stk)
        Dim Lista As New List(Of orden_producto_stk)
        CargarLista(Consultar("producto_stk_id=?producto_stk_id", _Conexion, New MySqlParameter("?producto_stk_id", producto_stk_id)), Lista)
        Return Lista
    End Function
    Public Shared Function FillListByOrdenIds(ByVal lstIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_producto_stk)
        Dim Lista As New List(Of orden_producto_stk)
        ' A Nothing or empty list runs no query and returns an empty list. Otherwise all ids go as
        ' one comma-joined string: for ids 3, 7 and 9, FIND_IN_SET matches rows whose orden_id is
        ' 3, 7 or 9.
        If lstIds IsNot Nothing AndAlso lstIds.Any Then CargarLista(Consultar("FIND_IN_SET(orden_id,?ids)", _Conexion, New MySqlParameter("?ids", String.Join(",", lstIds))), Lista)
        Return Lista
    End Function
    Public Shared Function FillListByPresupuestoLineaIds(ByVal lstIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_producto_stk)
        Dim Lista As New List(Of orden_producto_stk)
        ' Same single-parameter FIND_IN_SET form, applied to presupuesto_linea_id.
        If lstIds IsNot Nothing AndAlso lstIds.Any Then CargarLista(Consultar("FIND_IN_SET(presupuesto_linea_id,?ids)", _Conexion, New MySqlParameter("?ids", String.Join(",", lstIds))), Lista)
        Return Lista
    End Function
    ''' <summary>
    ''' The filter goes after WHERE (none when empty); its values come as parameters.
    ''' </summary>
    Private Shared Function Consultar(ByVal filtro As String, ByRef _Conexion As MySqlConnection, ParamArray parametros() As MySqlParameter) As DataTable
        Return dbTABLAS.Consultar(tabla, filtro, _Conexion, parametros)
    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of orden_producto_stk))
        ' Each row gets a fresh instance, which its constructor prepares before CargarFila
        ' overwrites it from the row. Results are appended, so items already in the list stay.
        For Each Fila As DataRow In Dt.Rows
            Dim O As New orden_producto_stk
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As orden_producto_stk)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Loads the stock items of all these lines, and their products, in two queries.
    ''' </summary>
    Public Shared Sub CargarRelaciones(ByVal lst As List(Of orden_producto_stk))
        ' Distinct ids mean each stock item is read once; the products are then read for the stock
        ' items actually found.
        Dim lstProdStk As List(Of producto_stk) = producto_stk.FillListByIds(lst.Select(Function(x) x.producto_stk_id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
        Dim lstProd As List(Of producto) = producto.FillListByIds(lstProdStk.Select(Function(x) x.producto_id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
        For Each ops In lst
            ' Items sharing a producto_stk_id receive the same instance. Items whose stock item
            ' was not found keep their lazy getter and load on first read.
            Dim ps As producto_stk = lstProdStk.Find(Function(x) x.id = ops.producto_stk_id)
            If ps IsNot Nothing Then
                ps.Producto = lstProd.Find(Function(x) x.id = ps.producto_id)
                ops.Producto_stk = ps
            End If
        Next
    End Sub
End Class
