Imports MySql.Data.MySqlClient
Imports modFunciones

''' <summary>
''' A component of the price of a product for a company: its type (COSTO BRUTO, BONIF1..4, IVA,
''' SUNTUARIO, UTILIDAD, FLETE, COSTO FINANCIERO, PRECIO VENTA, MAYORISTA, CODIGO...) says whether importe
''' is an amount or a percentage, or whether texto holds a code. A row may be for one supplier
''' (proveedor_id, 0 for none), a price list (lista_precio_id, 0 for all) and a currency, and may hold a
''' cost quoted at a date (cotizado_a_fecha). producto.ObtenerCalculo builds the price from these rows.
''' </summary>
Public Class producto_calculo
    Public Property id As Integer
    Public Property producto_id As Integer
    Public Property tipo_producto_calculo_id As Integer
    Public Property proveedor_id As Integer
    Public Property empresa_id As Integer
    Public Property moneda_id As Integer
    Public Property lista_precio_id As Integer
    Public Property importe As Decimal
    Public Property texto As String
    Public Property fechahora As Date
    Public Property EstadoFila As Char
    ''' <summary>
    ''' The quote date; no date (NULL, which loads as 1900-01-01) is Nothing, as ObtenerCalculo compares it.
    ''' </summary>
    Private _cotizado_a_fecha As Date
    Public Property cotizado_a_fecha As Date
        Get
            Return _cotizado_a_fecha
        End Get
        Set(value As Date)
            If value = dbCOLUMNS.getDefaultValue(GetType(Date)) Then value = Nothing
            _cotizado_a_fecha = value
        End Set
    End Property
    Private _Tipo_producto_calculo As tipo_producto_calculo
    Public Property Tipo_producto_calculo As tipo_producto_calculo
        Get
            If _Tipo_producto_calculo Is Nothing Then
                _Tipo_producto_calculo = ClsEnumerados.Instancia.lstTipoProductoCalculo.Find(Function(x) x.id = tipo_producto_calculo_id)
                If _Tipo_producto_calculo Is Nothing Then
                    ' A type added after the list was loaded is read from the database.
                    _Tipo_producto_calculo = New tipo_producto_calculo
                    If tipo_producto_calculo_id > 0 Then _Tipo_producto_calculo.FillBytipo_producto_calculo(tipo_producto_calculo_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Tipo_producto_calculo
        End Get
        Set(value As tipo_producto_calculo)
            _Tipo_producto_calculo = value
        End Set
    End Property
    Private _Proveedor As proveedor
    Public Property Proveedor As proveedor
        Get
            If _Proveedor Is Nothing Then
                _Proveedor = ClsEnumerados.Instancia.lst_Proveedor.Find(Function(x) x.id = proveedor_id)
                If _Proveedor Is Nothing Then _Proveedor = New proveedor
            End If
            Return _Proveedor
        End Get
        Set(value As proveedor)
            _Proveedor = value
        End Set
    End Property
    Private _Moneda As moneda
    Public Property Moneda As moneda
        Get
            If _Moneda Is Nothing Then
                _Moneda = ClsEnumerados.Instancia.lst_Moneda.Find(Function(x) x.id = moneda_id)
                If _Moneda Is Nothing Then _Moneda = New moneda
            End If
            Return _Moneda
        End Get
        Set(value As moneda)
            _Moneda = value
        End Set
    End Property
    ''' <summary>
    ''' The row's type sets the price of the product (see tipo_producto_calculo.vDefinePrecio).
    ''' </summary>
    Public ReadOnly Property define_precio As Boolean
        Get
            Return Tipo_producto_calculo.vDefinePrecio
        End Get
    End Property
    ''' <summary>
    ''' The value as shown: a percentage with %, an amount with $ times cantidad, or the text.
    ''' </summary>
    Public ReadOnly Property vValor(Optional ByVal cantidad As Integer = 1) As String
        Get
            Select Case Tipo_producto_calculo.formacalculo
                Case tipo_producto_calculo.FORMA_CALCULO_PORCENTAJE
                    Return importe & tipo_producto_calculo.SIMBOLO_PORCENTAJE
                Case tipo_producto_calculo.FORMA_CALCULO_TEXTO
                    Return texto
                Case Else
                    Return tipo_producto_calculo.SIMBOLO_PESOS & Math.Round(importe * cantidad, 2)
            End Select
        End Get
    End Property

    Private Shared ReadOnly Property tabla As String
        Get
            Return "producto_calculo"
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

    Public Shared Function FillListByTipo_producto_calculo(ByVal tipo_producto_calculo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of producto_calculo)
        Dim Lista As New List(Of producto_calculo)
        CargarLista(Consultar("tipo_producto_calculo_id=?tipo_producto_calculo_id", _Conexion, New MySqlParameter("?tipo_producto_calculo_id", tipo_producto_calculo_id)), Lista)
        Return Lista
    End Function
    Public Shared Function FillListByProducto(ByVal producto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of producto_calculo)
        Dim Lista As New List(Of producto_calculo)
        CargarLista(Consultar("producto_id=?producto_id", _Conexion, New MySqlParameter("?producto_id", producto_id)), Lista)
        Return Lista
    End Function
    ''' <summary>
    ''' The filter goes after WHERE (none when empty); its values come as parameters.
    ''' </summary>
    Private Shared Function Consultar(ByVal filtro As String, ByRef _Conexion As MySqlConnection, ParamArray parametros() As MySqlParameter) As DataTable
        Return dbTABLAS.Consultar(tabla, filtro, _Conexion, parametros)
    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of producto_calculo))
        For Each Fila As DataRow In Dt.Rows
            Dim O As New producto_calculo
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As producto_calculo)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' The rows of a product for the session's company; a listaPrecioId above 0 keeps the rows of that
    ''' list and those for all lists (0).
    ''' </summary>
    Public Shared Function FillListByProductoEmpresaSesion(ByVal producto_id As Integer, ByRef _Conexion As MySqlConnection, ByVal listaPrecioId As Integer) As List(Of producto_calculo)
        Dim Lista As New List(Of producto_calculo)
        Dim filtro As String = "producto_id=?producto_id AND empresa_id=?empresa_id"
        If listaPrecioId > 0 Then filtro &= " AND IFNULL(lista_precio_id,0) IN (0,?lista_precio_id)"
        CargarLista(Consultar(filtro, _Conexion, New MySqlParameter("?producto_id", producto_id), New MySqlParameter("?empresa_id", ClsVariablesSesion.Instancia.Empresa.id), New MySqlParameter("?lista_precio_id", listaPrecioId)), Lista)
        Return Lista
    End Function
    ''' <summary>
    ''' The rows of these products, of every company. Each other argument, when given, keeps only the
    ''' rows of that supplier, price list, currency, quote date or type.
    ''' </summary>
    Public Shared Function FillListByProductoIds(ByVal lstIds As List(Of Integer), ByRef _Conexion As MySqlConnection, ByVal proveedorId As Integer, ByVal listaPrecioId As Integer, ByVal Moneda As moneda, ByVal cotizadoAFecha As Date, ByVal Tipo As tipo_producto_calculo) As List(Of producto_calculo)
        Dim Lista As New List(Of producto_calculo)
        If lstIds Is Nothing OrElse Not lstIds.Any Then Return Lista
        Dim filtro As String = "FIND_IN_SET(producto_id,?ids)"
        If proveedorId > 0 Then filtro &= " AND proveedor_id=?proveedor_id"
        If listaPrecioId > 0 Then filtro &= " AND lista_precio_id=?lista_precio_id"
        If Moneda IsNot Nothing Then filtro &= " AND moneda_id=?moneda_id"
        If cotizadoAFecha <> Date.MinValue Then filtro &= " AND cotizado_a_fecha=?cotizado_a_fecha"
        If Tipo IsNot Nothing Then filtro &= " AND tipo_producto_calculo_id=?tipo_producto_calculo_id"
        CargarLista(Consultar(filtro, _Conexion, New MySqlParameter("?ids", String.Join(",", lstIds)), New MySqlParameter("?proveedor_id", proveedorId),
                              New MySqlParameter("?lista_precio_id", listaPrecioId), New MySqlParameter("?moneda_id", If(Moneda Is Nothing, 0, Moneda.id)),
                              New MySqlParameter("?cotizado_a_fecha", cotizadoAFecha), New MySqlParameter("?tipo_producto_calculo_id", If(Tipo Is Nothing, 0, Tipo.id))), Lista)
        Return Lista
    End Function
    ''' <summary>
    ''' The session company's rows of supplier idProv, of type strTipoCalculo when given, in the order of
    ''' their types; rows of type Texto only with incluirTexto.
    ''' </summary>
    Public Shared Function getLstProductoCalculo(ByVal lst As List(Of producto_calculo), ByVal idProv As Integer, ByVal incluirTexto As Boolean, Optional ByVal strTipoCalculo As String = "") As List(Of producto_calculo)
        Return lst.FindAll(Function(x) x.empresa_id = ClsVariablesSesion.Instancia.Empresa.id AndAlso x.proveedor_id = idProv AndAlso
                                       (strTipoCalculo = "" OrElse x.Tipo_producto_calculo.tipo = strTipoCalculo) AndAlso
                                       (incluirTexto OrElse x.Tipo_producto_calculo.formacalculo <> tipo_producto_calculo.FORMA_CALCULO_TEXTO)).OrderBy(Function(x) x.Tipo_producto_calculo.orden).ToList
    End Function
    ''' <summary>
    ''' The rows of getLstProductoCalculo (texts included) as "TIPO: value" joined by " | ", amounts
    ''' times cantidad; a listaPrecioId above 0 keeps that list's rows and those for all lists, and
    ''' mostrarListaPrecios adds the list of each row.
    ''' </summary>
    Public Shared Function getStrProductoCalculoSubtotal(ByVal lst As List(Of producto_calculo), ByVal idProv As Integer, ByVal cantidad As Integer, Optional ByVal strTipoCalculo As String = "", Optional ByVal listaPrecioId As Integer = 0, Optional ByVal mostrarListaPrecios As Boolean = False) As String
        Dim filas = getLstProductoCalculo(lst, idProv, True, strTipoCalculo).FindAll(Function(x) listaPrecioId = 0 OrElse x.lista_precio_id = 0 OrElse x.lista_precio_id = listaPrecioId)
        Return String.Join(" | ", filas.Select(Function(x) x.Tipo_producto_calculo.tipo & ": " & x.vValor(cantidad) & If(mostrarListaPrecios AndAlso x.lista_precio_id > 0, " (L" & x.lista_precio_id & ")", "")))
    End Function
End Class
