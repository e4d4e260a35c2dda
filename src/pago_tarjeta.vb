' Represents one card payment coupon row of the pago_tarjeta table and derives its amounts, status
' and collection date. Static and instance Fill methods build SQL, fill a DataTable and pass each
' row to CargarFila, which leaves column mapping to dbTABLAS; Insert, Update, InsertUpdate and
' Delete also delegate to dbTABLAS. Related records (payment, batch, bank, promotion, plan,
' expenses, movements) load lazily on first read through the session connection and stay cached
' until their setter replaces them. Movement-based checks such as vEnCarteraCaja, v_EnSucursal and
' vUltimoMovimiento treat the movement with the latest fechahora as the current state.
Imports modFunciones
Imports MySql.Data.MySqlClient
Public Class pago_tarjeta

    ''' <summary>
    ''' Holds the key/value extras for this coupon. New creates it with a reference back to this
    ''' instance, so every Adicionales wrapper below depends on the constructor having run.
    ''' </summary>
    Private _adicional As adicional
    ''' <summary>
    ''' Backing field of the obsolete v_Promocion. It is separate from _Tarjeta_Promocion, and
    ''' nothing here keeps the two in step.
    ''' </summary>
    Private _v_Promocion As tarjeta_promocion
    ''' <summary>
    ''' Caches filled lazily by the CHILD properties. Nothing means not loaded yet, and a loaded
    ''' value is not refreshed when the matching id field changes later.
    ''' </summary>
    Private _Pago As pago
    Private _lote_ As lote
    Private _Tarjeta_Cobro As tarjeta_cobro
    Private _Tarjeta_Banco As tarjeta_banco
    Private _Tarjeta_Promocion As tarjeta_promocion
    Private _Pago_Tarjeta As pago_tarjeta

    ''' <summary>
    ''' Lazily loaded child lists. Each getter queries once on first access and then returns the
    ''' same list instance, so changes made to that list last until the setter replaces it.
    ''' </summary>
    Private _lst_TarjetaCuponGastos As List(Of tarjeta_cupon_gastos)
    Private _lst_TarjetaLiquidacionLinea As List(Of tarjeta_liquidacion_linea)
    Private _lst_TransferenciaLinea As List(Of transferencia_linea)
    Private _lst_MovimientoComprobante As List(Of movimiento_comprobante)

#Region "Adicionales"

    Public Function getAdicional(ByVal nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
    Public Function getAdicionales(ByVal nombreAdicional As String) As List(Of String)
        Return _adicional.getAdicionales(nombreAdicional)
    End Function
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores() As String)
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Function hasAdicional(nombreAdicional As String, unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function
    Public Function vLstNombresAdicionales() As List(Of String)
        Return _adicional.vLstNombresAdicionales
    End Function
    ''' <summary>
    ''' Key under which the posnet id is stored among the extras. It is shared, so callers can read
    ''' or write that extra without an instance.
    ''' </summary>
    Public Shared ReadOnly Property vNombreAdicPosnetId As String
        Get
            Return "posnet_id"
        End Get
    End Property
    Public ReadOnly Property vAdicPosnetId As Integer
        Get
            ' Any stored value that is not numeric yields 0: a stored "abc" gives 0, while "17"
            ' gives 17.
            Dim posnet_id As String = getAdicional(vNombreAdicPosnetId)
            If IsNumeric(posnet_id) Then
                Return CInt(posnet_id)
            End If
            Return 0
        End Get
    End Property
#End Region
    Public ReadOnly Property vConciliado As Boolean
        Get
            ' The invoice link is checked first, so a payment with both factura_id and recibo_id
            ' reports the invoice's conciliado flag. A payment with neither reports False.
            If Pago.factura_id > 0 Then
                Return Pago.Factura.conciliado
            ElseIf Pago.recibo_id > 0 Then
                Return Pago.Recibo.conciliado
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property vUltimoMovimiento As movimiento_comprobante
        Get
            ' The movement with the latest fechahora is the current one. OrderBy is stable, so on
            ' equal timestamps the movement later in the list wins. An empty list returns a new
            ' blank movement rather than Nothing, so callers can read its members without a null
            ' check.
            If lst_MovimientoComprobante.Count > 0 Then
                Return lst_MovimientoComprobante.OrderBy(Function(x) x.fechahora).Last
            End If
            Return New movimiento_comprobante
        End Get
    End Property
    ''' <summary>
    ''' Controla que el estado actual del cupón este en la caja que se ingresa.
    ''' Solo si el efecto del estado es 'INGRESO' podria estar en la caja
    ''' siempre teniendo en cuenta que el ultimo estado sea el que este vigente.
    ''' </summary>
    ''' <param name="caja_id">Indica el ID de la caja</param>
    ''' <returns>Un valor indicando si el cupón esta en la caja</returns>
    Public ReadOnly Property vEnCarteraCaja(ByVal caja_id As Integer) As Boolean
        Get
            Dim result As Boolean
            If lst_MovimientoComprobante.Any Then
                ' Only the latest movement counts. A coupon that entered this cash box and then
                ' moved on with a non-INGRESO effect is reported as not in the box.
                Dim ultEstado = lst_MovimientoComprobante.OrderBy(Function(x) x.fechahora).Last
                result = ultEstado.Movimiento_estado.efecto = "INGRESO" AndAlso _
                    caja_id = ultEstado.CajaOperacion.caja_id
            Else
                result = False
            End If
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Obtiene un valor que indica si el cupón esta en la sucursal de la sesión,
    ''' por referencia del estado al final de la lista.
    ''' </summary>
    ''' <returns>Un valor que indica si el cupón esta en la sucursal de la sesión</returns>
    Public ReadOnly Property v_EnSucursal As Boolean
        Get
            Dim result As Boolean
            If lst_PagoTarjetaMovimiento.Count > 0 Then
                Dim ultEstado As movimiento_comprobante
                ' Applies the same latest-movement rule as vEnCarteraCaja, but compares against
                ' the session branch instead of a cash box. It reads through the obsolete alias,
                ' which returns lst_MovimientoComprobante.
                ultEstado = lst_PagoTarjetaMovimiento.OrderBy(Function(x) x.fechahora).Last
                result = ultEstado.Movimiento_estado.efecto = "INGRESO" And  _
                    ultEstado.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id
            Else
                result = False
            End If
            Return result
        End Get
    End Property
    Public ReadOnly Property v_controlado As Boolean
        Get
            ' 1900-01-01 at midnight is the not-controlled marker for the controlado date. Any
            ' other value counts as controlled.
            If (controlado = CDate("1900-01-01 00:00:00")) Then
                Return False
            End If
            Return True
        End Get
    End Property
    Public ReadOnly Property importe As Decimal
        Get
            ' The amount is always read from the linked pago, which loads lazily on first access.
            Return Pago.v_total
        End Get
    End Property
    Public ReadOnly Property v_importe_descontado As Decimal
        Get
            Dim result As Decimal
            ' Deducts the merchant percentage unless that deduction exceeds tope_cliente; in that
            ' case only the cap is deducted, and a cap of 0 means no cap. Example: importe 1000,
            ' porcentaje_comercio 3 and tope 20 give a deduction of 30, which exceeds 20, so the
            ' result is 980. With tope 0 the result is 970.00. Only the percentage branch is
            ' rounded to two decimals.
            If (importe * porcentaje_comercio / 100) <= tope_cliente Or tope_cliente = 0 Then
                result = Math.Round(importe * (100 - porcentaje_comercio) / 100, 2)
            Else
                result = importe - tope_cliente
            End If
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Obtiene un valor que representa el importe neto del pago con gastos de cupon.
    ''' </summary>
    ''' <returns>Un decimal que expresa un importe</returns>
    Public ReadOnly Property v_importe_neto As Decimal
        Get
            Dim result As Decimal = importe
            ' Subtracts every expense line attached to the coupon. With id 0 the list is empty and
            ' the result equals importe.
            result -= lst_TarjetaCuponGastos.Sum(Function(x) x.importe)
            Return result
        End Get
    End Property
    Public ReadOnly Property FechadeCobro As Date
        Get
            Dim fechaBase As Date
            ' Once the batch is closed, its close date is the base. 1900-01-01 marks an open
            ' batch, and then the coupon's own fecha is used instead.
            If Lote_.fecha_cierre <> CDate("1900-01-01") Then
                fechaBase = Lote_.fecha_cierre
            Else
                fechaBase = fecha
            End If
            Dim Cobro As New tarjeta_cobro
            ' Plans come from the cached ClsEnumerados list, not the database. When several
            ' entries match, the one with the lowest cuota is used.
            Dim Q = (From t In ClsEnumerados.Instancia.lst_tarjeta_cobro
                     Where t.id = tarjeta_cobro_id Order By t.cuota)
            If Q IsNot Nothing AndAlso Q.Any Then
                Cobro = Q.First
                ' Each tipo combines up to three steps: jump to the next dia_cierre, add pago_dias
                ' (calendar days, or business days through feriado), then jump to the next
                ' dia_cobro. Example for FECHA CIERRE: a base on day 15 with dia_cierre 10 and
                ' dia_cobro 5 moves to day 10 of the next month, then to day 5 of the month after
                ' that.
                Select Case Cobro.tipo
                    Case "DIAS"
                        Return fechaBase.AddDays(Cobro.pago_dias)
                    Case "DIAS HABILES"
                        Return feriado.IncrementarDiasHabiles(fechaBase, Cobro.pago_dias)
                    Case "FECHA CIERRE"
                        Return GetProxFecha(GetProxFecha(fechaBase, Cobro.dia_cierre), Cobro.dia_cobro)
                    Case "DIAS Y FECHA CIERRE"
                        Return GetProxFecha(GetProxFecha(fechaBase, Cobro.dia_cierre).AddDays(Cobro.pago_dias), Cobro.dia_cobro)
                    Case "DIAS HABILES Y FECHA CIERRE"
                        Return GetProxFecha(feriado.IncrementarDiasHabiles(GetProxFecha(fechaBase, Cobro.dia_cierre), Cobro.pago_dias), Cobro.dia_cobro)
                End Select
            End If
            ' A missing plan or an unrecognised tipo returns the 1900-01-01 marker instead of
            ' throwing.
            Return CDate("1900-01-01")
        End Get
    End Property
    ''' <summary>
    ''' Returns day dia of the same month if it has not passed yet, otherwise day dia of the
    ''' following month; a dia equal to f.Day stays in the same month. The time part is dropped.
    ''' DateSerial rolls an out-of-range day forward, so dia 31 in a 30-day month lands on the first
    ''' day of the next month.
    ''' </summary>
    Private Function GetProxFecha(ByVal f As Date, ByVal dia As Integer) As Date
        If f.Day <= dia Then
            Return DateSerial(f.Year, f.Month, dia)
        Else
            f = f.AddMonths(1)
            Return DateSerial(f.Year, f.Month, dia)
        End If
    End Function
    Public ReadOnly Property v_TarjetaNombre As String
        Get
            ' Name and type come from the plan's Tarjeta. A plan without tarjeta_id, including the
            ' empty plan, yields an empty string and never touches Tarjeta.
            If Tarjeta_Cobro.tarjeta_id > 0 Then
                Return Tarjeta_Cobro.Tarjeta.nombre
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property v_TarjetaTipo As String
        Get
            If Tarjeta_Cobro.tarjeta_id > 0 Then
                Return Tarjeta_Cobro.Tarjeta.tipo
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property v_fecha As Date
        Get
            ' Drops the time part by converting to the current culture's short date string and
            ' parsing it back.
            Return CDate(fecha.ToShortDateString)
        End Get
    End Property
    Public ReadOnly Property v_plan As String
        Get
            ' Checks the id first, so an unset plan returns an empty string without searching the
            ' cached plan list.
            If tarjeta_cobro_id > 0 Then
                Return Tarjeta_Cobro.plan
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property v_cuponLote As String
        Get
            ' Formats as lote/cupon: lote 12 and cupon 345 give "12/345". Cupon 0 gives an empty
            ' string.
            If Me.cupon > 0 Then
                Return Me.lote & "/" & Me.cupon
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property v_comprobante As String
        Get
            ' The invoice prefix FC wins over the receipt prefix RE when both ids are set. Without
            ' pago_id the result is an empty string and the payment is never loaded.
            If pago_id > 0 Then
                If Pago.factura_id > 0 Then
                    Return "FC " & Pago.Factura.nro_factura
                ElseIf Pago.recibo_id > 0 Then
                    Return "RE " & Pago.Recibo.nro_recibo
                End If
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property v_porcentajes As String
        Get
            ' Lists only positive values, in the order merchant, bank, card, cap. For example,
            ' porcentaje_comercio 3 and tope_cliente 50 with the others at 0 give "C: 3% Tope:
            ' $50".
            Dim msg As String = ""
            If porcentaje_comercio > 0 Then
                msg += "C: " & porcentaje_comercio.ToString & "% "
            End If
            If porcentaje_banco > 0 Then
                msg += "B: " & porcentaje_banco.ToString & "% "
            End If
            If porcentaje_tarjeta > 0 Then
                msg += "T: " & porcentaje_tarjeta.ToString & "% "
            End If
            If tope_cliente > 0 Then
                msg += "Tope: $" & tope_cliente.ToString
            End If
            Return msg
        End Get
    End Property
    <Obsolete("Utilizar Tarjeta_Promocion")>
    Public Property v_Promocion As tarjeta_promocion
        Get
            ' Never returns Nothing: a blank promotion is created on first read. This value does
            ' not depend on Tarjeta_Promocion or tarjeta_promocion_id.
            If _v_Promocion Is Nothing Then
                _v_Promocion = New tarjeta_promocion
            End If
            Return _v_Promocion
        End Get
        Set(ByVal value As tarjeta_promocion)
            _v_Promocion = value
        End Set
    End Property

    Public Property v_descripcionLog As String

    Public Property v_cuentaIdOriginal As Integer


#Region "FillBy"

    Public Sub FillByPago(pago_id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comando As New MySqlCommand
            ' Loads the first row found for the payment into this instance; if there is no row,
            ' the instance keeps its current values. The query has no ORDER BY, so when one
            ' payment has several coupons, which one loads is not fixed.
            Comando.CommandText = "SELECT " & CAMPOS & " FROM pago_tarjeta p WHERE pago_id=?pago_id"
            Comando.Connection = _Conexion
            Comando.Parameters.AddWithValue("pago_id", pago_id)
            Dim da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
        End Using
    End Sub
    ''' <summary>
    ''' Obtiene una lista de registros filtrado por los parametros
    ''' </summary>
    ''' <param name="_Conexion">Conexion que se utilizara para la consulta</param>
    ''' <param name="desde">Fecha desde donde se filtrara la ultima fecha y hora del movimiento</param>
    ''' <param name="hasta">Fecha hasta donde se filtrara la ultima fecha y hora del movimiento</param>
    ''' <param name="tarjeta_id">Indica el ID del padre de la tarjeta</param>
    ''' <param name="tarjeta_comercio_id">Indica el ID del tarjeta comercio</param>
    ''' <param name="IncluirPadresTarjetas">Valor indicando si se incluiran los pagos con tarjetas hijo cuando tarjetaId no sea cero</param>
    ''' <param name="soloNoConciliados">Filtra por los pagos de tarjeta que no esten conciliados</param>
    ''' <param name="NoTransferidos">Filtra por no estar transferidos</param>
    ''' <param name="soloControlados">Filtra por los pagos de tarjeta que esten controlados</param>
    ''' <param name="soloNoAnulados">Filtra los pagos de tarjeta no anulados</param>
    Public Shared Function FillListByParameters(ByRef _Conexion As MySqlConnection,
                                                ByVal desde As Date, ByVal hasta As Date,
                                                Optional ByVal tarjeta_id As Integer = 0,
                                                Optional ByVal tarjeta_comercio_id As Integer = 0,
                                                Optional ByVal IncluirPadresTarjetas As Boolean = False,
                                                Optional ByVal soloNoConciliados As Boolean = False,
                                                Optional ByVal NoTransferidos As Boolean = False,
                                                Optional ByVal soloControlados As Boolean = False,
                                                Optional ByVal soloNoAnulados As Boolean = False,
                                                Optional ByVal caja_id As Integer = 0,
                                                Optional ByVal filtrarPorHoraMov As Boolean = False
                                                ) As List(Of pago_tarjeta)
        ' Builds the query in a fixed order: all JOINs first, then WHERE, then the AND filters.
        ' Each optional join must come before the WHERE clause that follows it.
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of pago_tarjeta)
            With Comando

                ' Inner-joins each coupon to its single latest movement (subquery ordered by
                ' fechahora DESC LIMIT 1) and requires that movement to be in the session branch.
                ' Coupons with no movements, or last moved in another branch, never appear.
                .CommandText = String.Concat("SELECT ", pago_tarjeta.CAMPOS, vbCr & " FROM pago_tarjeta p" &
                                             vbCr & " JOIN movimiento_comprobante ultMov ON ultMov.pago_tarjeta_id=p.id AND ultMov.id=(SELECT id FROM movimiento_comprobante WHERE pago_tarjeta_id=p.id " &
                                             " ORDER BY fechahora DESC LIMIT 1) AND  ultMov.sucursal_id=?sucursal_id " & vbCr &
                                             " JOIN movimiento_estado me ON me.id=ultMov.movimiento_estado_id" & vbCr)

                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)

                If tarjeta_comercio_id <> 0 Then
                    ' Restricts the result to coupons whose batch came from a posnet linked to the
                    ' given tarjeta_comercio_id.
                    .CommandText &= "JOIN lote l ON l.id=p.lote_id AND l.posnet_id IN (SELECT posnet_id FROM tarjeta_comercio_posnet WHERE tarjeta_comercio_id=?tarjeta_comercio_id) " & vbCr
                    .Parameters.AddWithValue("?tarjeta_comercio_id", tarjeta_comercio_id)
                End If

                ' Pairs each coupon with any row that points back to it through pago_tarjeta_id.
                ' The matching condition is added after WHERE further down.
                If soloNoAnulados Then .CommandText &= " LEFT JOIN pago_tarjeta ptAnul ON ptAnul.pago_tarjeta_id=p.id" & vbCr

                If caja_id > 0 Then

                    ' Filters on the cash box of the latest movement only; earlier movements are
                    ' ignored.
                    .CommandText &= " JOIN caja_operacion co ON co.id=ultMov.caja_operacion_id AND co.caja_id=?caja_id" & vbCr
                    .Parameters.AddWithValue("?caja_id", caja_id)
                End If

                If tarjeta_id <> 0 Then
                    .CommandText &= "JOIN tarjeta_cobro c ON c.id=p.tarjeta_cobro_id " & vbCr
                    ' With IncluirPadresTarjetas, a card matches directly or through its padre_id,
                    ' so passing a parent id also returns the coupons of its child cards.
                    If IncluirPadresTarjetas Then
                        .CommandText &= "JOIN tarjeta t ON t.id=c.tarjeta_id " & vbCr
                        .CommandText &= " WHERE (t.padre_id=?tarjeta_id OR c.tarjeta_id = ?tarjeta_id) "
                    Else
                        .CommandText &= " WHERE c.tarjeta_id = ?tarjeta_id "
                    End If
                    .Parameters.AddWithValue("?tarjeta_id", tarjeta_id)
                Else
                    ' Always-true condition so that every later filter can start with AND, whether
                    ' or not a card filter was added.
                    .CommandText &= " WHERE 1=1"
                End If

                ' Excludes rows that point to another coupon and rows that another coupon points
                ' to.
                If soloNoAnulados Then .CommandText &= " AND ISNULL(p.pago_tarjeta_id) AND ISNULL(ptAnul.id)"

                If filtrarPorHoraMov Then
                    ' In this mode both bounds are optional and compared as full date-times
                    ' against the latest movement. A bound equal to Nothing, or to the value
                    ' dbCOLUMNS.getDefaultValue gives for Date, adds no condition.
                    If desde <> Nothing AndAlso desde <> dbCOLUMNS.getDefaultValue(desde.GetType) Then
                        .CommandText &= " AND ultMov.fechahora >= ?desde "
                        .Parameters.AddWithValue("?desde", desde)
                    End If
                    If hasta <> Nothing AndAlso hasta <> dbCOLUMNS.getDefaultValue(hasta.GetType) Then
                        .CommandText &= " AND ultMov.fechahora <= ?hasta"
                        .Parameters.AddWithValue("?hasta", hasta)
                    End If
                Else
                    ' Otherwise both bounds always apply to the coupon date, with times stripped
                    ' and both ends inclusive.
                    .CommandText &= " AND DATE(p.fecha) BETWEEN ?desde AND ?hasta"
                    .Parameters.AddWithValue("?desde", desde.Date)
                    .Parameters.AddWithValue("?hasta", hasta.Date)
                End If

                If soloNoConciliados Then .CommandText &= " AND NOT p.conciliado"

                ' Keeps coupons whose latest movement state has the effect INGRESO.
                If NoTransferidos Then .CommandText &= " AND me.efecto='INGRESO'"

                If soloControlados Then .CommandText &= " AND NOT ISNULL(p.controlado)"

                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByIds(ByVal PagoTarjetaIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of pago_tarjeta)
        ' An empty id list returns Nothing rather than an empty list, so callers must check for
        ' Nothing. Ids are joined with commas and the trailing comma is removed: {3, 7} becomes
        ' "3,7," and then "3,7". The Count check ensures there is a comma to remove.
        If PagoTarjetaIds.Count > 0 Then
            Using Comando As New MySqlCommand
                Dim Lista As New List(Of pago_tarjeta)
                With Comando
                    Dim ids As String = ""
                    For Each PagoTarjeta In PagoTarjetaIds
                        ids &= PagoTarjeta & ","
                    Next
                    ids = ids.Remove(ids.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM pago_tarjeta p" & vbCrLf
                    .CommandText &= "WHERE id IN (" & ids & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(Comando)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
                Return Lista
            End Using
        End If
        Return Nothing
    End Function

    Public Shared Function FillListByPagoIds(ByVal PagoIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of pago_tarjeta)
        ' Follows the same contract as FillListByIds but matches on pago_id, so one payment can
        ' yield several coupons.
        If PagoIds.Count > 0 Then
            Using Comando As New MySqlCommand
                Dim Lista As New List(Of pago_tarjeta)
                With Comando
                    Dim ids As String = ""
                    For Each PagoId In PagoIds
                        ids &= PagoId & ","
                    Next
                    ids = ids.Remove(ids.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM pago_tarjeta p" & vbCrLf
                    .CommandText &= "WHERE pago_id IN (" & ids & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(Comando)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
                Return Lista
            End Using
        End If
        Return Nothing
    End Function

    Public Sub FillByCupon(ByVal loteId As Integer, ByVal nroCupon As Integer, ByRef _conexion As MySqlConnection)
        Using comando As New MySqlCommand
            ' A batch and coupon number pair selects at most one row. No match leaves this
            ' instance unchanged.
            comando.CommandText = "SELECT " & CAMPOS & " FROM pago_tarjeta p WHERE p.lote_id = ?loteId AND p.cupon = ?nroCupon LIMIT 1"
            comando.Connection = _conexion
            With comando
                .Parameters.AddWithValue("?loteId", loteId)
                .Parameters.AddWithValue("?nroCupon", nroCupon)
            End With
            Dim da As New MySqlDataAdapter(comando)
            Dim dt As New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                CargarFila(dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Although this is an instance method, it builds a new list and does not read or change this
    ''' instance.
    ''' </summary>
    Public Function FillListByLoteId(ByRef _Conexion As MySqlConnection, ByVal lote_id As Integer) As List(Of pago_tarjeta)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of pago_tarjeta)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM pago_tarjeta p" & vbCrLf
                .CommandText &= " WHERE p.lote_id=?lote_id"
                .Parameters.AddWithValue("?lote_id", lote_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Counts the coupons that use the plan, on the session connection rather than one passed in.
    ''' The function has no declared return type, so it returns the ExecuteScalar value as Object.
    ''' </summary>
    Public Shared Function CantidadPagosPlan(ByVal tarjetaCobroId As Integer)
        Using Comando As New MySqlCommand
            With Comando
                .CommandText = "SELECT COUNT(*) FROM pago_tarjeta p" & vbCrLf
                .CommandText &= " WHERE p.tarjeta_cobro_id=?tarjeta_cobro_id"
                .Parameters.AddWithValue("?tarjeta_cobro_id", tarjetaCobroId)
                .Connection = ClsVariablesSesion.Instancia.getConn
                Return Comando.ExecuteScalar()
            End With
        End Using
    End Function

    Public Sub FillPagoTarjetaByCobroID(ByVal TarjetaCobroID As Integer, ByRef _Conexion As MySqlConnection)
        Using Comando As New MySqlCommand
            ' ORDER BY RAND() LIMIT 1 loads one arbitrary coupon of the plan into this instance,
            ' so repeated calls may load different rows.
            Comando.CommandText = "SELECT " & CAMPOS & " FROM pago_tarjeta p WHERE tarjeta_cobro_id=?tarjeta_cobro_id ORDER BY RAND() LIMIT 1"
            Comando.Connection = _Conexion
            Comando.Parameters.AddWithValue("tarjeta_cobro_id", TarjetaCobroID)
            Dim da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
        End Using
    End Sub
#End Region

#Region "PK y Fields"
    Public Property id As Integer
    Public Property cupon As Integer
    Public Property lote As Integer
    Public Property cuotas As Integer
    Public Property conciliado As Boolean
    Public Property fecha As Date
    Public Property vencimiento As Date
    ''' <summary>
    ''' Date of the control check. v_controlado reads 1900-01-01 as not controlled.
    ''' </summary>
    Public Property controlado As Date
    Public Property porcentaje_comercio As Decimal
    Public Property porcentaje_banco As Decimal
    Public Property porcentaje_tarjeta As Decimal
    Public Property tope_cliente As Decimal
    Public Property adicionales As String
    Public Property pago_id As Integer
    Public Property lote_id As Integer
    Public Property tarjeta_cobro_id As Integer
    Public Property tarjeta_banco_id As Integer
    Public Property tarjeta_promocion_id As Integer

    ''' <summary>
    ''' Links this row to another pago_tarjeta row. FillListByParameters with soloNoAnulados drops
    ''' both rows of such a link.
    ''' </summary>
    Public Property pago_tarjeta_id As Integer

    Public Property EstadoFila As Char

#End Region

#Region "CHILD"

    Public Property Pago As pago
        Get
            ' Loads on first read: the record is fetched through the session connection only when
            ' pago_id is positive; otherwise an empty pago is cached. Changing pago_id afterwards
            ' does not reload it, but assigning Nothing through the setter makes the next read
            ' load again.
            If _Pago Is Nothing Then
                _Pago = New pago
                If pago_id > 0 Then _Pago.FillBypago(pago_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Pago
        End Get
        Set(ByVal value As pago)
            _Pago = value
        End Set
    End Property

    Public Property Lote_ As lote
        Get
            ' Uses the same lazy pattern as Pago, keyed on lote_id. FechadeCobro relies on an
            ' unloaded or open batch carrying the 1900-01-01 close date.
            If _lote_ Is Nothing Then
                _lote_ = New lote
                If lote_id > 0 Then _lote_.FillBylote(lote_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lote_
        End Get
        Set(ByVal value As lote)
            _lote_ = value
        End Set
    End Property

    Public Property Tarjeta_Banco As tarjeta_banco
        Get
            ' Uses the same lazy pattern, keyed on tarjeta_banco_id.
            If _Tarjeta_Banco Is Nothing Then
                _Tarjeta_Banco = New tarjeta_banco
                If tarjeta_banco_id > 0 Then _Tarjeta_Banco.FillBytarjeta_banco(tarjeta_banco_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Tarjeta_Banco
        End Get
        Set(ByVal value As tarjeta_banco)
            _Tarjeta_Banco = value
        End Set
    End Property

    Public Property Tarjeta_Promocion As tarjeta_promocion
        Get
            ' Uses the same lazy pattern, keyed on tarjeta_promocion_id. It is independent of the
            ' obsolete v_Promocion.
            If _Tarjeta_Promocion Is Nothing Then
                _Tarjeta_Promocion = New tarjeta_promocion
                If tarjeta_promocion_id > 0 Then _Tarjeta_Promocion.FillBytarjeta_promocion(tarjeta_promocion_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Tarjeta_Promocion
        End Get
        Set(ByVal value As tarjeta_promocion)
            _Tarjeta_Promocion = value
        End Set
    End Property

    Public Property Pago_Tarjeta As pago_tarjeta
        Get
            If _Pago_Tarjeta Is Nothing Then
                _Pago_Tarjeta = New pago_tarjeta
                ' Reads the backing field of pago_tarjeta_id and loads the linked coupon through
                ' FillBypago_tarjeta into a new instance.
                If _pago_tarjeta_id > 0 Then _Pago_Tarjeta.FillBypago_tarjeta(_pago_tarjeta_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Pago_Tarjeta
        End Get
        Set(ByVal value As pago_tarjeta)
            _Pago_Tarjeta = value
        End Set
    End Property

    Public Property lst_TarjetaCuponGastos As List(Of tarjeta_cupon_gastos)
        Get
            If _lst_TarjetaCuponGastos Is Nothing Then
                _lst_TarjetaCuponGastos = New List(Of tarjeta_cupon_gastos)
                ' An unsaved coupon (id 0) gets an empty list without a query. A saved one gets
                ' the list loaded for its id instead.
                If id > 0 Then _lst_TarjetaCuponGastos = tarjeta_cupon_gastos.FillListByPagoTarjeta(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TarjetaCuponGastos
        End Get
        Set(ByVal value As List(Of tarjeta_cupon_gastos))
            _lst_TarjetaCuponGastos = value
        End Set
    End Property

    Public Property lst_TarjetaLiquidacionLinea As List(Of tarjeta_liquidacion_linea)
        Get
            If _lst_TarjetaLiquidacionLinea Is Nothing Then
                ' Unlike lst_TarjetaCuponGastos, this getter and the movement and transfer getters
                ' query even when id is 0.
                _lst_TarjetaLiquidacionLinea = tarjeta_liquidacion_linea.FillListByPago_tarjeta(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TarjetaLiquidacionLinea
        End Get
        Set(ByVal value As List(Of tarjeta_liquidacion_linea))
            _lst_TarjetaLiquidacionLinea = value
        End Set
    End Property

    Public Property lst_TransferenciaLinea As List(Of transferencia_linea)
        Get
            If _lst_TransferenciaLinea Is Nothing Then
                _lst_TransferenciaLinea = transferencia_linea.FillListByPago_tarjeta(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TransferenciaLinea
        End Get
        Set(ByVal value As List(Of transferencia_linea))
            _lst_TransferenciaLinea = value
        End Set
    End Property
    Public Property Tarjeta_Cobro As tarjeta_cobro
        Get
            If _Tarjeta_Cobro Is Nothing Then
                _Tarjeta_Cobro = New tarjeta_cobro
                ' An id of 0, or one the cached plan list has no entry for, keeps an empty
                ' tarjeta_cobro.
                If tarjeta_cobro_id > 0 Then _Tarjeta_Cobro = If((From tc In ClsEnumerados.Instancia.lst_tarjeta_cobro
                                                               Where tc.id = tarjeta_cobro_id).FirstOrDefault, _Tarjeta_Cobro)
            End If
            Return _Tarjeta_Cobro
        End Get
        Set(ByVal value As tarjeta_cobro)
            _Tarjeta_Cobro = value
        End Set
    End Property
    Public Property lst_MovimientoComprobante As List(Of movimiento_comprobante)
        Get
            If _lst_MovimientoComprobante Is Nothing Then
                _lst_MovimientoComprobante = movimiento_comprobante.FillListByPago_tarjeta(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_MovimientoComprobante
        End Get
        Set(ByVal value As List(Of movimiento_comprobante))
            _lst_MovimientoComprobante = value
        End Set
    End Property
    <Obsolete("Utilizar lst_MovimientoComprobante")>
    Public Property lst_PagoTarjetaMovimiento As List(Of movimiento_comprobante)
        Get
            ' Alias that shares the same cache, so reading or assigning either name affects both.
            Return lst_MovimientoComprobante
        End Get
        Set(value As List(Of movimiento_comprobante))
            lst_MovimientoComprobante = value
        End Set
    End Property

#End Region

#Region "Generado"

    ''' <summary>
    ''' Table name passed to every dbTABLAS call. The metadata properties below all derive from it.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "pago_tarjeta"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
    ''' <summary>
    ''' Column list produced by dbTABLAS for this table and inserted into every SELECT in this
    ''' class.
    ''' </summary>
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' Creates the adicional helper before dbTABLAS.Nuevo runs on this instance, so it already
        ' exists during that call.
        _adicional = New adicional(Me)
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Shared Function FillListByLote(ByVal LoteId As Integer, ByVal _Conexion As MySqlConnection) As List(Of pago_tarjeta)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of pago_tarjeta)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE lote_id=?lote_id"
                .Parameters.AddWithValue("?lote_id", LoteId)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of pago_tarjeta)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of pago_tarjeta)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Creates one new instance per row, in row order. An empty table leaves Lista untouched.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of pago_tarjeta))
        If Dt.Rows.Count > 0 Then
            For Each row As DataRow In Dt.Rows
                Dim O As New pago_tarjeta
                CargarFila(row, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As pago_tarjeta)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    Public Sub FillBypago_tarjeta(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comando As New MySqlCommand
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub

    Public Function Clone() As pago_tarjeta
        ' The copy goes into a fresh instance, which gets its own adicional helper from New;
        ' dbTABLAS.Clone then fills it from this one.
        Dim _Clon As New pago_tarjeta
        dbTABLAS.Clone(Me, tabla, _Clon)
        Return _Clon
    End Function

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' Stores the value returned by dbTABLAS.Insert as the new id and returns it.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim i = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' Only a positive result overwrites id, so a non-positive return keeps the current id.
        If i > 0 Then id = i
        Return id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
#End Region

End Class
