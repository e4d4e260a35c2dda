' Adds read-only display properties and extra queries to pago_cuenta. Most v-prefixed properties
' reach through the lazily loaded Pago, Banco_sucursal_cuenta and movement list, so reading them
' can run queries on the session connection. Comprobante-related values prefer the pago's factura
' over its recibo. Custody checks depend on the latest movimiento_comprobante, chosen in memory by
' vUltimoMovimiento or in SQL by FillListByTransfARendir.
Imports MySql.Data.MySqlClient
Imports modFunciones.FuncUtiles

Partial Public Class pago_cuenta
    ''' <summary>
    ''' An explicit recipient supplier id, which has no table column in the Extended part. Zero
    ''' makes npProveedorDestinatario fall back to the payment order's supplier.
    ''' </summary>
    Private Property _npProveedorDestinatario_id As Integer
    Public Property npProveedorDestinatario_id As Integer
        Get
            Return _npProveedorDestinatario_id
        End Get
        Set(value As Integer)
            _npProveedorDestinatario_id = value
        End Set
    End Property
    Private Property _npProveedorDestinatario As proveedor
    Public Property npProveedorDestinatario As proveedor
        Get
            ' Lookup order is the explicit id first, then OrdenPago.Proveedor when orden_pago_id
            ' is positive. If neither applies, an empty proveedor is cached. The result is cached,
            ' so setting the id afterwards has no effect until the property is set to Nothing.
            If _npProveedorDestinatario Is Nothing Then
                _npProveedorDestinatario = New proveedor
                If npProveedorDestinatario_id > 0 Then
                    With ClsVariablesSesion.Instancia
                        _npProveedorDestinatario.FillByproveedor(npProveedorDestinatario_id, .getConn)
                    End With
                Else
                    If orden_pago_id > 0 Then
                        _npProveedorDestinatario = OrdenPago.Proveedor
                    End If
                End If
            End If
            Return _npProveedorDestinatario
        End Get
        Set(value As proveedor)
            _npProveedorDestinatario = value
        End Set
    End Property

    Public ReadOnly Property vNroReferencia As String
        Get
            Return nro_referencia
        End Get
    End Property
    ''' <summary>
    ''' Drops the time and pads day and month to two digits, followed by a four-digit year.
    ''' </summary>
    Public ReadOnly Property vFecha As String
        Get
            Return Format(fechahora, "dd/MM/yyyy")
        End Get
    End Property
    Public ReadOnly Property vNroDescCuenta As String
        Get
            ' Reading this can trigger the lazy Banco_sucursal_cuenta load and, through it, the
            ' account lookup.
            Return Banco_sucursal_cuenta.Cuenta.v_IdDescripcion
        End Get
    End Property
    Public ReadOnly Property vNroComprobante As String
        Get
            ' The factura takes precedence over the recibo. With factura_id 4 and recibo_id 9, the
            ' factura's number is returned. When neither id is positive, the result is an empty
            ' string.
            If Pago.factura_id > 0 Then
                Return Pago.Factura.v_PrefijoTipoNro
            ElseIf Pago.recibo_id > 0 Then
                Return Pago.Recibo.v_PrefijoTipoNro
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property vImporte As Decimal
        Get
            Return Pago.v_total
        End Get
    End Property
    ''' <summary>
    ''' Uses the same factura-first order. A pago with neither id reports not reconciled.
    ''' </summary>
    Public ReadOnly Property vConciliado As Boolean
        Get
            If Pago.factura_id > 0 Then
                Return Pago.Factura.conciliado
            ElseIf Pago.recibo_id > 0 Then
                Return Pago.Recibo.conciliado
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property vNombreUsuario As String
        Get
            If Pago.factura_id > 0 Then
                Return Pago.Factura.Usuario.ApeyNom
            ElseIf Pago.recibo_id > 0 Then
                Return Pago.Recibo.Usuario.ApeyNom
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property vNombreUsuarioProceso As String
        Get
            Return Pago.Proceso.Usuario.ApeyNom
        End Get
    End Property
    ''' <summary>
    ''' Unlike the sibling properties, this never checks recibo_id. Any pago without a positive
    ''' factura_id goes to Pago.Recibo.
    ''' </summary>
    Public ReadOnly Property vUsuario As usuario
        Get
            If Pago.factura_id > 0 Then
                Return Pago.Factura.Usuario
            Else
                Return Pago.Recibo.Usuario
            End If
        End Get
    End Property
    Public ReadOnly Property vNombreCliente As String
        Get
            If Pago.factura_id > 0 Then
                Return Pago.Factura.Cliente.vAyN
            ElseIf Pago.recibo_id > 0 Then
                Return Pago.Recibo.Cliente.vAyN
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property vEnCarteraCaja(caja_id As Integer) As Boolean
        Get
            ' Each mention of vUltimoMovimiento sorts the cached list again. An id of 0 is the
            ' marker for "no movements", since the getter then returns a new empty
            ' movimiento_comprobante.
            If vUltimoMovimiento.id > 0 Then
                With vUltimoMovimiento
                    ' The payment counts as held by the given box only when its latest movement
                    ' has effect INGRESO and was made by that box.
                    Return (.Movimiento_estado.efecto = "INGRESO" AndAlso caja_id = .CajaOperacion.caja_id)
                End With
            End If

            Return False
        End Get
    End Property
    Public ReadOnly Property vEnCarteraSucursal As Boolean
        Get
            If vUltimoMovimiento.id > 0 Then
                With vUltimoMovimiento
                    ' Compares against the branch of the current session, not a caller-supplied
                    ' one.
                    Return (.Movimiento_estado.efecto = "INGRESO" AndAlso ClsVariablesSesion.Instancia.Sucursal.id = .sucursal_id)
                End With
            End If

            Return False
        End Get
    End Property

    Public ReadOnly Property vUltimoMovimiento As movimiento_comprobante
        Get
            If (lstMovimientoComprobante.Count > 0) Then
                ' OrderBy is stable, so among equal timestamps the one later in list order wins.
                ' For example, with movements A at 10:00, B at 12:00 and C at 12:00 listed in that
                ' order, C is returned.
                Return lstMovimientoComprobante.OrderBy(Function(x) x.fechahora).Last
            Else
                Return New movimiento_comprobante
            End If
        End Get
    End Property

    Public Overloads Shared Function FillListByPagoIds(ByVal PagoIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of pago_cuenta)
        Using oCmd As New MySqlCommand
            Dim Lista As New List(Of pago_cuenta)
            ' An empty id list returns an empty list without querying. Ids {3,7,9} become IN
            ' (3,7,9), built from integers joined by commas.
            If PagoIds.Count > 0 Then
                Dim pagoStr As String = String.Join(",", PagoIds)
                With oCmd
                    .CommandText = "SELECT " & CAMPOS & " FROM pago_cuenta p 
 WHERE pago_id IN (" & pagoStr & ")"
                    .Connection = _Conexion
                    Dim Adap As New MySqlDataAdapter(oCmd)
                    Dim Dt As New DataTable
                    Adap.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    Public Overloads Shared Function FillListByTransfARendir(ByRef _Conexion As MySqlConnection, lstFormaPagoIds As List(Of Integer), Optional NoTransferidos As Boolean = False, Optional bancoSucCtaId As Integer = 0, Optional desde As Date? = Nothing, Optional hasta As Date? = Nothing) As List(Of pago_cuenta)
        Using oCmd As New MySqlCommand
            Dim Lista As New List(Of pago_cuenta)
            ' An empty lstFormaPagoIds returns an empty list without touching the database.
            If lstFormaPagoIds.Any Then
                Dim pagoStr As String = String.Join(",", lstFormaPagoIds)
                With oCmd
                    ' The LEFT JOIN subquery picks each row's latest movement at the session
                    ' branch by fechahora. The following inner JOIN on movimiento_estado then
                    ' drops rows with no movement there, because a NULL state id never matches.
                    .CommandText = "SELECT " & CAMPOS & " FROM pago_cuenta p
 JOIN pago p1 ON p1.id = p.pago_id 
 LEFT JOIN movimiento_comprobante ultMov ON ultMov.pago_cuenta_id=p.id AND ultMov.id=(SELECT id FROM movimiento_comprobante WHERE pago_cuenta_id=p.id AND sucursal_id=?sucursal_id ORDER BY fechahora DESC LIMIT 1)
 JOIN movimiento_estado me ON me.id=ultMov.movimiento_estado_id
"
                    ' ?sucursal_id is used only inside the correlated subquery, yet it is still
                    ' required even when no optional filters apply.
                    .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)

                    ' WHERE must be appended before any of the optional AND clauses below, which
                    ' rely on it.
                    .CommandText &= " WHERE p1.forma_pago_id IN (" & pagoStr & ")"

                    ' Keeps only rows whose latest movement at the session branch has effect
                    ' INGRESO.
                    If NoTransferidos Then
                        .CommandText &= " AND me.efecto='INGRESO'"
                    End If
                    ' Zero, the default, means no account filter.
                    If bancoSucCtaId > 0 Then
                        .CommandText &= " AND p.banco_sucursal_cuenta_id = ?bancoSucursalCuentaID"
                        .Parameters.AddWithValue("?bancoSucursalCuentaID", bancoSucCtaId)
                    End If
                    ' Both bounds are inclusive, and each value passes through a FuncUtiles helper
                    ' before being bound. A missing bound leaves that side open.
                    If desde IsNot Nothing Then
                        .CommandText &= " AND p.fechahora >= ?desde"
                        .Parameters.AddWithValue("?desde", FechaHoraDesdeInicio(desde))
                    End If
                    If hasta IsNot Nothing Then
                        .CommandText &= " AND p.fechahora <= ?hasta"
                        .Parameters.AddWithValue("?hasta", FechaHoraHastaFin(hasta))
                    End If

                    .Connection = _Conexion
                    Dim Adap As New MySqlDataAdapter(oCmd)
                    Dim Dt As New DataTable
                    Adap.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function
End Class
