Imports MySql.Data.MySqlClient

''' <summary>
''' A payment of an invoice or receipt, in a way of paying.
''' </summary>
Public Class pago

    Public Property id As Integer
    Public Property importe As Decimal
    Public Property forma_pago_id As Integer
    Public Property factura_id As Integer
    Public Property recibo_id As Integer
    Public Property proceso_id As Integer
    Public Property tarjeta_liquidacion_id As Integer
    Public Property cotizacion As Decimal

    Private Shared ReadOnly Property tabla As String
        Get
            Return "pago"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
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
    ''' Every row of the table, or the rows that the WHERE clause (with its parameters) selects.
    ''' </summary>
    Private Shared Function Listar(ByRef _Conexion As MySqlConnection, donde As String, ParamArray parametros() As MySqlParameter) As List(Of pago)
        Return dbTABLAS.Listar(Of pago)(tabla, donde, _Conexion, parametros)
    End Function

    ''' <summary>Loads the row with this key; with no such row the object keeps its values.</summary>
    Public Sub FillBypago(Id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = Listar(_Conexion, prefijo & ".id=?id", New MySqlParameter("?id", Id))
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub

    ''' <summary>The key that the table generates is stored in id.</summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    Private _Forma_pago As forma_pago
    ''' <summary>Loaded on first read through the session connection; an empty forma_pago while forma_pago_id is 0.</summary>
    Public Property Forma_pago As forma_pago
        Get
            If _Forma_pago Is Nothing Then
                _Forma_pago = New forma_pago
                If forma_pago_id > 0 Then _Forma_pago.FillByforma_pago(forma_pago_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Forma_pago
        End Get
        Set(value As forma_pago)
            _Forma_pago = value
        End Set
    End Property

    Private _Proceso As proceso
    ''' <summary>Loaded on first read through the session connection; an empty proceso while proceso_id is 0.</summary>
    Public Property Proceso As proceso
        Get
            If _Proceso Is Nothing Then
                _Proceso = New proceso
                If proceso_id > 0 Then _Proceso.FillByproceso(proceso_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Proceso
        End Get
        Set(value As proceso)
            _Proceso = value
        End Set
    End Property

    Public ReadOnly Property NombreFormaPago As String
        Get
            Return Forma_pago.nombre
        End Get
    End Property
    Public ReadOnly Property vFormaPago As String
        Get
            Return Forma_pago.nombre
        End Get
    End Property
    ''' <summary>The amount in the base currency.</summary>
    Public ReadOnly Property vImportePeso As Decimal
        Get
            Return If(cotizacion <> 0, importe * cotizacion, Forma_pago.Moneda.Cotizar(importe))
        End Get
    End Property
    Public ReadOnly Property v_total As Decimal
        Get
            Return importe
        End Get
    End Property

    Private _Factura As factura
    ''' <summary>Loaded on first read through the session connection; an empty factura while factura_id is 0.</summary>
    Public Property Factura As factura
        Get
            If _Factura Is Nothing Then
                _Factura = New factura
                If factura_id > 0 Then _Factura.FillByfactura(factura_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Factura
        End Get
        Set(value As factura)
            _Factura = value
        End Set
    End Property

    Private _Recibo As recibo
    ''' <summary>Loaded on first read through the session connection; an empty recibo while recibo_id is 0.</summary>
    Public Property Recibo As recibo
        Get
            If _Recibo Is Nothing Then
                _Recibo = New recibo
                If recibo_id > 0 Then _Recibo.FillByrecibo(recibo_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Recibo
        End Get
        Set(value As recibo)
            _Recibo = value
        End Set
    End Property

    Private _PagoTarjeta As pago_tarjeta
    ''' <summary>The card details of the payment, loaded on first read through the session connection.</summary>
    Public Property PagoTarjeta As pago_tarjeta
        Get
            If _PagoTarjeta Is Nothing Then
                _PagoTarjeta = New pago_tarjeta
                If id > 0 Then _PagoTarjeta.FillByPago(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _PagoTarjeta
        End Get
        Set(value As pago_tarjeta)
            _PagoTarjeta = value
        End Set
    End Property

    Private _ChequeMovimiento As cheque_movimiento
    ''' <summary>The cheque movement of the payment, loaded on first read through the session connection.</summary>
    Public Property ChequeMovimiento As cheque_movimiento
        Get
            If _ChequeMovimiento Is Nothing Then
                _ChequeMovimiento = New cheque_movimiento
                If id > 0 Then _ChequeMovimiento.FillByPago(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _ChequeMovimiento
        End Get
        Set(value As cheque_movimiento)
            _ChequeMovimiento = value
        End Set
    End Property

    ''' <summary>The invoice's or else the receipt's type and number; "" with neither.</summary>
    Public ReadOnly Property vNroComprobante As String
        Get
            If factura_id > 0 Then Return Factura.v_PrefijoTipoNro
            If recibo_id > 0 Then Return Recibo.v_PrefijoTipoNro
            Return ""
        End Get
    End Property
    ''' <summary>The customer of the invoice or else of the receipt; an empty cliente with neither.</summary>
    Public ReadOnly Property vCliente As cliente
        Get
            If factura_id > 0 Then Return Factura.Cliente
            If recibo_id > 0 Then Return Recibo.Cliente
            Return New cliente
        End Get
    End Property

    ''' <summary>Loads the invoices of the payments of the list in one query and hands each its own.</summary>
    Public Shared Sub CargarRelaciones(ByRef lstPagos As List(Of pago))
        Dim lstFacturas = factura.FillListByIds(lstPagos.Where(Function(p) p.factura_id > 0).Select(Function(p) p.factura_id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
        For Each p In lstPagos
            Dim f = lstFacturas.Find(Function(x) x.id = p.factura_id)
            If f IsNot Nothing Then p.Factura = f
        Next
    End Sub

    ''' <summary>The rows whose id is in the list; an empty list asks nothing.</summary>
    Public Shared Function FillListByIds(ids As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of pago)
        If ids Is Nothing OrElse ids.Count = 0 Then Return New List(Of pago)
        Return Listar(_Conexion, prefijo & ".id IN (" & String.Join(",", ids.Select(Function(x, i) "?id" & i)) & ")",
                      ids.Select(Function(x, i) New MySqlParameter("?id" & i, x)).ToArray())
    End Function

    Public Shared Function FillListByFactura(factura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago)
        Return Listar(_Conexion, prefijo & ".factura_id=?factura_id", New MySqlParameter("?factura_id", factura_id))
    End Function

    Public Shared Function FillListByTarjeta_liquidacion(tarjeta_liquidacion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago)
        Return Listar(_Conexion, prefijo & ".tarjeta_liquidacion_id=?tarjeta_liquidacion_id", New MySqlParameter("?tarjeta_liquidacion_id", tarjeta_liquidacion_id))
    End Function

End Class
