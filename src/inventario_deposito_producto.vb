Imports MySql.Data.MySqlClient
Imports modFunciones

''' <summary>
''' A line of the inventory of a depot: the count (fisico), loaded at fecha_carga, against the system's
''' stock (sistema) of a product, or of a workshop order sitting in the depot (orden_id).
''' </summary>
Public Class inventario_deposito_producto
    Public Property id As Integer
    Public Property inventario_id As Integer
    Public Property deposito_id As Integer
    Public Property producto_id As Integer
    Public Property orden_id As Integer
    Public Property fisico As Integer
    Public Property sistema As Integer
    Public Property fecha_carga As Date
    Public Property EstadoFila As Char
    ''' <summary>
    ''' Loaded on first read and then cached, so later reads return the same object even if
    ''' inventario_id or deposito_id change afterwards.
    ''' </summary>
    Private _InventarioDeposito As inventario_deposito
    Public Property InventarioDeposito As inventario_deposito
        Get
            If _InventarioDeposito Is Nothing Then
                _InventarioDeposito = New inventario_deposito
                ' And evaluates both sides. Both ids must be above zero, otherwise the empty
                ' instance is kept and cached.
                If inventario_id > 0 And deposito_id > 0 Then _InventarioDeposito.FillByinventario_deposito(inventario_id, deposito_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _InventarioDeposito
        End Get
        Set(value As inventario_deposito)
            _InventarioDeposito = value
        End Set
    End Property
    Private _lst_InventarioDiferencia As List(Of inventario_diferencia)
    Public Property lst_InventarioDiferencia As List(Of inventario_diferencia)
        Get
            If _lst_InventarioDiferencia Is Nothing Then
                _lst_InventarioDiferencia = New List(Of inventario_diferencia)
                ' The single id is wrapped in a one-item list so the batch loader can serve a
                ' single line. A line with id 0 caches an empty list.
                If id > 0 Then _lst_InventarioDiferencia = inventario_diferencia.FillListByInventarioDepositoProductoIds(New List(Of Integer) From {id}, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_InventarioDiferencia
        End Get
        Set(value As List(Of inventario_diferencia))
            _lst_InventarioDiferencia = value
        End Set
    End Property
    Private _Producto As producto
    Public Property Producto As producto
        Get
            ' A line with no product, such as one with only orden_id, gets an empty producto
            ' rather than Nothing, so v_Producto can still read its fields.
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
    Private _Orden As orden
    Public Property Orden As orden
        Get
            If _Orden Is Nothing Then
                _Orden = New orden
                If orden_id > 0 Then _Orden.FillByorden(orden_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Orden
        End Get
        Set(value As orden)
            _Orden = value
        End Set
    End Property
    ''' <summary>
    ''' Reading this property may query the database the first time, because it goes through
    ''' Producto.
    ''' </summary>
    Public ReadOnly Property v_Producto As String
        Get
            Return Producto.cod_bar & " - " & Producto.descripcion
        End Get
    End Property
    ''' <summary>
    ''' Like v_Producto, reading this may first load Orden from the session's connection when
    ''' orden_id is positive.
    ''' </summary>
    Public ReadOnly Property vOrdenNroProdCli As String
        Get
            Return Orden.vNroOrdenCliente & " - " & Orden.vProductoClienteStr
        End Get
    End Property

    Private Shared ReadOnly Property tabla As String
        Get
            Return "inventario_deposito_producto"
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
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of inventario_deposito_producto))
        For Each Fila As DataRow In Dt.Rows
            Dim O As New inventario_deposito_producto
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As inventario_deposito_producto)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillByinventario_deposito_producto(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        ' The id is bound as ?id. When no row matches, this object keeps its current values.
        Dim Dt As DataTable = Consultar("id=?id", _Conexion, New MySqlParameter("?id", Id))
        If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
    End Sub
    Public Shared Function FillListByInventarioDeposito(ByVal inventario_id As Integer, ByVal deposito_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of inventario_deposito_producto)
        Dim Lista As New List(Of inventario_deposito_producto)
        CargarLista(Consultar("inventario_id=?inventario_id AND deposito_id=?deposito_id", _Conexion, New MySqlParameter("?inventario_id", inventario_id), New MySqlParameter("?deposito_id", deposito_id)), Lista)
        Return Lista
    End Function
    ''' <summary>
    ''' The lines of all these depot inventories in one query.
    ''' </summary>
    Public Shared Function FillListByInventarioDepositoIds(ByVal lstInventarioDeposito As List(Of inventario_deposito), ByRef _Conexion As MySqlConnection) As List(Of inventario_deposito_producto)
        Dim Lista As New List(Of inventario_deposito_producto)
        ' A null or empty list returns an empty list before any query is built.
        If lstInventarioDeposito Is Nothing OrElse Not lstInventarioDeposito.Any Then Return Lista
        ' Each pair is matched as an "inventario_id-deposito_id" string. Depot inventories (5,2)
        ' and (5,3) become "5-2,5-3", and each row's CONCAT is looked up in that one parameter.
        CargarLista(Consultar("FIND_IN_SET(CONCAT(inventario_id,'-',deposito_id),?ids)", _Conexion, New MySqlParameter("?ids", String.Join(",", lstInventarioDeposito.Select(Function(x) x.inventario_id & "-" & x.deposito_id)))), Lista)
        Return Lista
    End Function
    ''' <summary>
    ''' The product's last counted line (the last control of its stock), or an empty line.
    ''' </summary>
    Public Shared Function FillUltimoByProducto(ByVal producto_id As Integer, ByRef _Conexion As MySqlConnection) As inventario_deposito_producto
        Dim Lista As New List(Of inventario_deposito_producto)
        ' ORDER BY and LIMIT travel in the filter text, so at most the row with the newest
        ' fecha_carga comes back.
        CargarLista(Consultar("producto_id=?producto_id ORDER BY fecha_carga DESC LIMIT 1", _Conexion, New MySqlParameter("?producto_id", producto_id)), Lista)
        ' If turns a missing row into a new empty line, so this method never returns Nothing.
        Return If(Lista.FirstOrDefault, New inventario_deposito_producto)
    End Function
End Class
