' Represents one row of the pago_tarjeta table (a card payment): its columns are properties, its
' related records load lazily on first read, and many read-only properties derive state, amounts,
' dates and display text from them. Every Fill method builds a SELECT over CAMPOS, fills a
' DataTable and hands rows to CargarFila. CargarFila fills either the current instance or, through
' CargarLista, new ones. Lazy properties load through the session connection, not the connection
' passed to a Fill method, so derived values need ids set and that connection usable. Insert,
' Update, InsertUpdate, Delete and Clone go through dbTABLAS, keyed by the table name.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class pago_tarjeta


#Region "Fields"

    ''' <summary>
    ''' The helper is built with this instance. The Adicional methods below only forward to it, so
    ''' their results on unknown names or values come from adicional.
    ''' </summary>
    Dim _adicional As New adicional(Me)

#Region "Adicional"
    Function getAdicional(nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
    Function getAdicionales(nombreAdicional As String) As Generic.List(Of String)
        Return _adicional.getAdicionales(nombreAdicional)
    End Function
    Sub setAdicional(nombreAdicional As String, valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Sub setAdicional(nombreAdicional As String, valores() As String)
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Function hasAdicional(nombreAdicional As String, unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function
    Function vLstNombresAdicionales() As Generic.List(Of String)
        Return _adicional.vLstNombresAdicionales
    End Function
#End Region
#End Region


#Region "Nombres Adicionales"
    ''' <summary>
    ''' Shared key under which the posnet id is stored as adicional data, so callers can read or
    ''' write it without an instance.
    ''' </summary>
    Public Shared ReadOnly Property vNombreAdicPosnetId As String
        Get
            Return "posnet_id"
        End Get
    End Property
#End Region

#Region "Verificar Estados"
    ''' <summary>
    ''' Text under the posnet_id key becomes an Integer only when IsNumeric accepts it. For example
    ''' "12" gives 12, while a missing or non-numeric value gives 0. A numeric text outside Integer
    ''' range makes CInt throw instead.
    ''' </summary>
    Public ReadOnly Property vAdicPosnetId As Integer
        Get
            Dim posnetId As String = getAdicional(vNombreAdicPosnetId)
            If IsNumeric(posnetId) Then
                Return CInt(posnetId)
            End If
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Reflects the linked payment's invoice or receipt, not this row's own conciliado column. The
    ''' invoice wins when both ids are set, and neither gives False. Reading Pago here may trigger
    ''' its lazy load.
    ''' </summary>
    Public ReadOnly Property vConciliado As Boolean
        Get

            If Pago.factura_id > 0 Then
                Return Pago.Factura.conciliado
            End If
            If Pago.recibo_id > 0 Then
                Return Pago.Recibo.conciliado
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' OrderBy is stable, so among movements with equal fechahora the one listed last is taken. An
    ''' empty list yields a new blank movimiento_comprobante rather than Nothing.
    ''' </summary>
    Public ReadOnly Property vUltimoMovimiento As movimiento_comprobante
        Get
            If lst_MovimientoComprobante.Count > 0 Then
                Return lst_MovimientoComprobante.OrderBy(Function(x) x.fechahora).Last
            Else
                Return New movimiento_comprobante
            End If
        End Get
    End Property

    ''' <summary>
    ''' True only when the newest movement is an INGRESO and its caja operation belongs to caja_id.
    ''' AndAlso skips reading CajaOperacion when the effect differs, and no movements gives False.
    ''' </summary>
    Public ReadOnly Property vEnCarteraCaja(caja_id As Integer) As Boolean
        Get
            If lst_MovimientoComprobante.Any Then
                Dim _Ult As movimiento_comprobante = lst_MovimientoComprobante.OrderBy(Function(x) x.fechahora).Last
                Return (_Ult.Movimiento_estado.efecto = "INGRESO" AndAlso caja_id = _Ult.CajaOperacion.caja_id)
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same latest-movement rule, but checked against the session's current branch. Because And
    ''' does not short-circuit, sucursal_id is compared even when the effect is not INGRESO.
    ''' </summary>
    Public ReadOnly Property v_EnSucursal() As Boolean
        Get
            If lst_PagoTarjetaMovimiento.Count > 0 Then
                Dim _Ult As movimiento_comprobante = lst_PagoTarjetaMovimiento.OrderBy(Function(x) x.fechahora).Last
                Return (_Ult.Movimiento_estado.efecto = "INGRESO" And _Ult.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id)
            Else
                Return False
            End If
        End Get
    End Property


    ''' <summary>
    ''' Only a controlado of exactly 1900-01-01 midnight counts as not controlled. Any other value,
    ''' including Date's default, reads as controlled.
    ''' </summary>
    Public ReadOnly Property v_controlado() As Boolean
        Get
            If controlado = CDate("1900-01-01 00:00:00") Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

#End Region

#Region "Importes"
    ''' <summary>
    ''' The amount comes from the linked payment's total, not from a column of this row, so it needs
    ''' pago_id set for Pago to load.
    ''' </summary>
    Public ReadOnly Property importe() As Decimal
        Get
            Return Pago.v_total
        End Get
    End Property

    Public ReadOnly Property v_importe_descontado As Decimal
        Get
            'deberia calcular el importe teniendo en cuenta que hay un tope
            Dim importeDescontadoBruto As Decimal = importe * porcentaje_comercio / 100
            ' With importe 1000 and porcentaje_comercio 3, the gross discount is 30. With
            ' tope_cliente 0 or 50 the result is Round(1000*97/100, 2) = 970. With tope_cliente
            ' 20, 30 exceeds the cap, so the result is 1000-20 = 980, and this capped branch is
            ' not rounded.
            Return If(importeDescontadoBruto <= tope_cliente Or tope_cliente = 0,
            Math.Round((importe * (100 - porcentaje_comercio) / 100), 2),
            importe - tope_cliente)
        End Get
    End Property

    ''' <summary>
    ''' Subtracts only the recorded coupon expenses, not the percentages. For example importe 1000
    ''' with expenses 12.5 and 7.5 gives 980, and no expenses leaves importe unchanged.
    ''' </summary>
    Public ReadOnly Property v_importe_neto As Decimal
        Get
            Dim _neto As Decimal = importe
            _neto -= lst_TarjetaCuponGastos.Sum(Function(x) x.importe)
            Return _neto
        End Get
    End Property
#End Region

#Region "Fechas"
    Public ReadOnly Property FechadeCobro As Date
        Get
            'Ya sea si no viene Iva o y si no Viene Lote, la fecha de referencia para saber el día de cierre es Lote_.fecha_cierre
            Dim f As Date

            ' The batch closing date is the base when it is set (differs from the 1900-01-01
            ' marker); otherwise the payment date is used. Reading Lote_ may load the batch.
            If Lote_.fecha_cierre <> CDate("1900-01-01 00:00:00") Then
                f = Lote_.fecha_cierre
            Else
                f = fecha
            End If

            'Tomamos el primer plan de la tarjeta y ignoramos el resto.
            'Cuando se realiza un cobro con un pago de tarjeta, en el ajuste de cobro con cuenta no debiéramos tener la
            'posibilidad de agregar varios tarjeta_cobro de la misma tarjeta, nos guiaremos por estas dos reglas:
            '1 - Solamente se podrá agregar cargos a pagos de tarjeta de una misma forma de pago
            '2 - Las cuentas no siempre son defindas como monedas "1"

            Dim _tarjetaCobro As New tarjeta_cobro
            ' The plan is looked up in the cached ClsEnumerados list, not the database. If several
            ' cached entries share the id, ordering by cuota makes the lowest cuota win.
            Dim _tarjetas_cobros = From t In ClsEnumerados.Instancia.lst_tarjeta_cobro
                        Where t.id = tarjeta_cobro_id
            Dim _q = _tarjetas_cobros.OrderBy(Function(t) t.cuota)
            If _q.Any() Then
                _tarjetaCobro = _q.First()

                ' Any tipo other than these five falls through to the 1900-01-01 result. For FECHA
                ' CIERRE with base day 20, dia_cierre 25 and dia_cobro 5: closing is day 25 of the
                ' same month. Since 25 > 5, collection lands on day 5 of the following month.
                Select Case _tarjetaCobro.tipo
                    Case "DIAS"
                        Return f.AddDays(_tarjetaCobro.pago_dias)
                    Case "DIAS HABILES"
                        Return feriado.IncrementarDiasHabiles(f, _tarjetaCobro.pago_dias)
                    Case "FECHA CIERRE"
                        Return GetProxFecha(GetProxFecha(f, _tarjetaCobro.dia_cierre), _tarjetaCobro.dia_cobro)
                    Case "DIAS Y FECHA CIERRE"
                        ' Adds pago_dias after the closing date before seeking the next collection
                        ' day. With closing on day 25, pago_dias 10 and dia_cobro 5, day 25 plus
                        ' 10 days falls early in the next month. Whether that day is past 5
                        ' decides the month.
                        Return GetProxFecha(GetProxFecha(f, _tarjetaCobro.dia_cierre).AddDays(_tarjetaCobro.pago_dias), _tarjetaCobro.dia_cobro)
                    Case "DIAS HABILES Y FECHA CIERRE"
                        ' Same as the previous case, but the days after closing are counted with
                        ' feriado.IncrementarDiasHabiles instead of calendar days.
                        Return GetProxFecha(feriado.IncrementarDiasHabiles(GetProxFecha(f, _tarjetaCobro.dia_cierre), _tarjetaCobro.pago_dias), _tarjetaCobro.dia_cobro)
                End Select
            End If
            ' Shared "no date" marker for a missing plan or unmatched tipo. Callers compare
            ' against 1900-01-01 rather than Nothing.
            Return CDate("1900-01-01 00:00:00")
        End Get
    End Property

    ''' <summary>
    ''' Returns day dia of f's month when f has not passed it (f.Day = dia returns that same day),
    ''' otherwise day dia of the next month. DateSerial returns midnight, so f's time is dropped. A
    ''' dia beyond the month's length rolls into the following month; for example dia 31 in a 30-day
    ''' month gives day 1 after it.
    ''' </summary>
    Private Function GetProxFecha(f As Date, dia As Integer) As Date
        If f.Day <= dia Then
            Return DateSerial(f.Year, f.Month, dia)
        Else
            f = f.AddMonths(1)
            Return DateSerial(f.Year, f.Month, dia)
        End If
    End Function
#End Region

#Region "Otros"
    Public ReadOnly Property v_TarjetaNombre() As String
        Get
            ' Checks the plan's tarjeta_id rather than this row's ids. A plan id absent from the
            ' cache leaves the empty tarjeta_cobro, which yields "".
            If Tarjeta_Cobro.tarjeta_id > 0 Then
                Return Tarjeta_Cobro.Tarjeta.nombre
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property v_TarjetaTipo() As String
        Get
            If Tarjeta_Cobro.tarjeta_id > 0 Then
                Return Tarjeta_Cobro.Tarjeta.tipo
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property v_fecha() As Date
        Get
            ' The round trip through ToShortDateString and back to Date drops the time part. Both
            ' conversions use the current culture.
            Return fecha.ToShortDateString
        End Get
    End Property

    Public ReadOnly Property v_plan() As String
        Get
            ' Tests this row's plan id, not the lookup result. An id missing from the cache
            ' returns the plan text of an empty tarjeta_cobro.
            If Me.tarjeta_cobro_id > 0 Then
                Return Tarjeta_Cobro.plan
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property v_cuponLote As String
        Get
            ' Uses the lote number column, not lote_id. For example lote 12 with cupon 345 gives
            ' "12/345", and a cupon of 0 or less gives "".
            If cupon > 0 Then
                Return lote & "/" & cupon
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property v_comprobante As String
        Get
            ' Prefixes FC for an invoice number or RE for a receipt number, with the invoice
            ' taking precedence. A missing pago_id, or a payment with neither, gives "".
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

    ''' <summary>
    ''' Only positive values appear, each followed by a space except the cap. For example comercio
    ''' 3, banco 0, tarjeta 1.5 and tope 200 give "C: 3% T: 1.5% Tope: $200". Decimal.ToString keeps
    ''' the stored scale and the current culture's separator.
    ''' </summary>
    Public ReadOnly Property v_porcentajes As String
        Get
            Dim _LinaPorcentajes As String = ""
            If porcentaje_comercio > 0 Then
                _LinaPorcentajes &= "C: " & porcentaje_comercio.ToString & "% "
            End If
            If porcentaje_banco > 0 Then
                _LinaPorcentajes &= "B: " & porcentaje_banco.ToString & "% "
            End If
            If porcentaje_tarjeta > 0 Then
                _LinaPorcentajes &= "T: " & porcentaje_tarjeta.ToString & "% "
            End If
            If tope_cliente > 0 Then
                _LinaPorcentajes &= "Tope: $" & tope_cliente.ToString
            End If
            Return _LinaPorcentajes

        End Get
    End Property

    <Obsolete("Utilizar Tarjeta_Promocion")>
    Public Property v_Promocion As tarjeta_promocion
        Get
            ' This getter never reads tarjeta_promocion_id or the database. First access creates a
            ' blank tarjeta_promocion, whereas Tarjeta_Promocion loads by id.
            If _v_Promocion Is Nothing Then
                _v_Promocion = New tarjeta_promocion
            End If
            Return _v_Promocion
        End Get
        Set(value As tarjeta_promocion)
            _v_Promocion = value
        End Set
    End Property
    Private _v_Promocion As tarjeta_promocion

    Public Property v_descripcionLog As String

    Public Property v_cuentaIdOriginal As Integer

#End Region


#Region "Metodos Fill y Listar"

    ''' <summary>
    ''' If several rows share pago_id, the missing ORDER BY lets the server decide which is loaded.
    ''' No match leaves this instance's values untouched.
    ''' </summary>
    Public Sub FillByPago(pago_id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_tarjeta p WHERE pago_id=?pago_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("pago_id", pago_id)
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Returns card payments whose newest movement is in the session's branch, narrowed by the
    ''' optional filters. Each filter adds its own JOIN before the WHERE or its own AND condition
    ''' after it, so JOIN fragments must stay ahead of the WHERE that is opened further down.
    ''' </summary>
    Public Shared Function FillListByParameters(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, _
                        Optional tarjeta_id As Integer = 0, Optional tarjeta_comercio_id As Integer = 0,
                        Optional IncluirPadresTarjetas As Boolean = False, Optional soloNoConciliados As Boolean = False,
                        Optional NoTransferidos As Boolean = False, Optional soloControlados As Boolean = False,
                        Optional soloNoAnulados As Boolean = False, Optional caja_id As Integer = 0, Optional filtrarPorHoraMov As Boolean = False) As List(Of pago_tarjeta)

        Using Cmd As New MySqlCommand

            Dim Lista As New Generic.List(Of pago_tarjeta)

            With Cmd
                ' The correlated subquery picks one newest movement id per payment, leaving ties
                ' on fechahora to the server. The inner join drops payments with no movement at
                ' all.
                .CommandText = "SELECT " & CAMPOS & vbCrLf &
                    " FROM pago_tarjeta p" & vbCrLf &
                    " JOIN movimiento_comprobante ultMov ON ultMov.pago_tarjeta_id=p.id AND ultMov.id=(SELECT id FROM movimiento_comprobante WHERE pago_tarjeta_id=p.id " &
                    " ORDER BY fechahora DESC LIMIT 1) AND  ultMov.sucursal_id=?sucursal_id " & vbCrLf &
                    " JOIN movimiento_estado me ON me.id=ultMov.movimiento_estado_id" & vbCrLf
                ' The branch restriction always applies, taken from the session rather than a
                ' parameter.
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)

                'filtro comercio
                If tarjeta_comercio_id <> 0 Then
                    ' Keeps payments whose batch's posnet is linked to the given comercio.
                    ' Payments without a batch drop out through the inner join.
                    .CommandText &= "JOIN lote l ON l.id=p.lote_id AND l.posnet_id IN (SELECT posnet_id FROM tarjeta_comercio_posnet WHERE tarjeta_comercio_id=?tarjeta_comercio_id) " & vbCrLf
                    .Parameters.AddWithValue("?tarjeta_comercio_id", tarjeta_comercio_id)
                End If

                'filtro idAnulado
                If soloNoAnulados Then
                    ' Finds any row that references this one through pago_tarjeta_id. It only
                    ' works together with the ISNULL(ptAnul.id) condition added after the WHERE,
                    ' which also keeps this join from duplicating rows.
                    .CommandText &= " LEFT JOIN pago_tarjeta ptAnul ON ptAnul.pago_tarjeta_id=p.id" & vbCrLf
                End If

                'filtro la caja por el ultimo movimiento
                If caja_id > 0 Then
                    ' Filters on the caja of the newest movement only, not on any earlier caja the
                    ' payment passed through.
                    .CommandText &= " JOIN caja_operacion co ON co.id=ultMov.caja_operacion_id AND co.caja_id=?caja_id" & vbCrLf
                    .Parameters.AddWithValue("?caja_id", caja_id)
                End If

                ' The WHERE clause is opened here. With IncluirPadresTarjetas, cards whose
                ' padre_id equals tarjeta_id also match, one level deep.
                If tarjeta_id <> 0 Then
                    .CommandText &= "JOIN tarjeta_cobro c ON c.id=p.tarjeta_cobro_id " & vbCrLf
                    If IncluirPadresTarjetas Then
                        .CommandText &= "JOIN tarjeta t ON t.id=c.tarjeta_id " & vbCrLf
                        .CommandText &= " WHERE (t.padre_id=?tarjeta_id OR c.tarjeta_id = ?tarjeta_id) "
                    Else
                        .CommandText &= " WHERE c.tarjeta_id = ?tarjeta_id"
                    End If
                    .Parameters.AddWithValue("?tarjeta_id", tarjeta_id)
                Else
                    ' Opens the WHERE so every later fragment can start with AND whichever branch
                    ' ran.
                    .CommandText &= " WHERE 1=1"
                End If

                If soloNoAnulados Then
                    ' Excludes rows that point to another payment and rows that another payment
                    ' points to.
                    .CommandText &= " AND ISNULL(p.pago_tarjeta_id) AND ISNULL(ptAnul.id)"
                End If

                If filtrarPorHoraMov Then
                    ' Each bound is skipped independently when it is Date's default or the value
                    ' dbCOLUMNS reports as default. Full timestamps are compared, so time of day
                    ' matters here.
                    If desde <> Nothing AndAlso desde <> dbCOLUMNS.getDefaultValue(desde.GetType) Then
                        .CommandText &= " AND ultMov.fechahora >= ?desde "
                        .Parameters.AddWithValue("?desde", desde)
                    End If
                    If hasta <> Nothing AndAlso hasta <> dbCOLUMNS.getDefaultValue(hasta.GetType) Then
                        .CommandText &= " AND ultMov.fechahora <= ?hasta"
                        .Parameters.AddWithValue("?hasta", hasta)
                    End If
                Else
                    'filtro las fechas
                    .CommandText &= " AND DATE(p.fecha) BETWEEN ?desde AND ?hasta"
                    ' Unlike the movement branch, both bounds are always applied and compared by
                    ' day, inclusive at both ends. The times of desde and hasta are stripped
                    ' before binding.
                    .Parameters.AddWithValue("?desde", desde.Date)
                    .Parameters.AddWithValue("?hasta", hasta.Date)
                End If

                'solo No conciliados
                If soloNoConciliados Then
                    ' Uses this row's own conciliado column, not the invoice or receipt state read
                    ' by vConciliado.
                    .CommandText &= " AND NOT p.conciliado"
                End If

                'solo No transferidos
                If NoTransferidos Then
                    ' SQL form of the newest-movement INGRESO test used in memory by
                    ' vEnCarteraCaja and v_EnSucursal.
                    .CommandText &= " AND me.efecto='INGRESO'"
                End If

                'solo controlados
                If soloControlados Then
                    ' Treats a non-NULL controlado as controlled, whereas v_controlado tests in
                    ' memory against the 1900-01-01 marker.
                    .CommandText &= " AND NOT ISNULL(p.controlado)"
                End If
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                ' Each row becomes a new instance. Their related objects and lists load later, one
                ' query per instance on first access.
                CargarLista(Dt, Lista)
                Return Lista
            End With

        End Using
    End Function

    ''' <summary>
    ''' An empty list returns Nothing, not an empty list, and a Nothing argument fails on Count. For
    ''' ids [4, 9] the text becomes "4,9". Duplicates come back once, and result order does not
    ''' follow the input.
    ''' </summary>
    Public Shared Function FillListByIds(PagoTarjetaIds As Generic.List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of pago_tarjeta)
        If PagoTarjetaIds.Count > 0 Then
            Using Cmd As New MySqlCommand
                Dim Lista As New Generic.List(Of pago_tarjeta)
                With Cmd
                    Dim vin As String = ""
                    For Each idn As Integer In PagoTarjetaIds
                        vin &= idn & ","
                    Next
                    ' Drops the trailing comma. Count > 0 guarantees at least "n," so the index is
                    ' in range.
                    vin = vin.Remove(vin.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM pago_tarjeta p" & vbCrLf
                    .CommandText &= "WHERE id IN (" & vin & ")"
                    .Connection = _Conexion
                    Dim Da As New MySqlDataAdapter(Cmd)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    CargarLista(Dt, Lista)
                    Return Lista
                End With
            End Using
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Same construction as FillListByIds but on pago_id, so a payment with several card rows
    ''' returns all of them. An empty list returns Nothing.
    ''' </summary>
    Public Shared Function FillListByPagoIds(PagoIds As Generic.List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of pago_tarjeta)
        If PagoIds.Count > 0 Then
            Using Cmd As New MySqlCommand
                Dim Lista As New Generic.List(Of pago_tarjeta)
                With Cmd
                    Dim vin As String = ""
                    For Each idn As Integer In PagoIds
                        vin &= idn & ","
                    Next
                    vin = vin.Remove(vin.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM pago_tarjeta p" & vbCrLf
                    .CommandText &= "WHERE pago_id IN (" & vin & ")"
                    .Connection = _Conexion
                    Dim Da As New MySqlDataAdapter(Cmd)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    CargarLista(Dt, Lista)
                    Return Lista
                End With
            End Using
        Else
            Return Nothing
        End If

    End Function

    Public Sub FillByCupon(loteId As Integer, nroCupon As Integer, ByRef _conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                ' Matches on the lote_id foreign key, not the printed lote number. No match leaves
                ' the instance unchanged.
                .CommandText = "SELECT " & CAMPOS & " FROM pago_tarjeta p WHERE p.lote_id = ?loteId AND p.cupon = ?nroCupon LIMIT 1"
                .Connection = _conexion
                .Parameters.AddWithValue("?loteId", loteId)
                .Parameters.AddWithValue("?nroCupon", nroCupon)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' An instance method that reads no instance state; it returns new instances and does not fill
    ''' this one.
    ''' </summary>
    Public Function FillListByLoteId(ByRef _Conexion As MySqlConnection, lote_id As Integer) As List(Of pago_tarjeta)
        Using Cmd As New MySqlCommand
            Dim Lista As New Generic.List(Of pago_tarjeta)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_tarjeta p" & vbCrLf &
                                " WHERE p.lote_id=?lote_id"
                .Parameters.AddWithValue("?lote_id", lote_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End With
        End Using
    End Function

    'esta funcion simplemente cuenta la cantidad de pagos de tarjetas q hay asociados a un plan.
    Public Shared Function CantidadPagosPlan(tarjetaCobroId As Integer)
        ' Runs on the session connection. ExecuteScalar needs it open, unlike
        ' MySqlDataAdapter.Fill, which opens a closed connection itself. With no declared return
        ' type the COUNT comes back as Object.
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT COUNT(*) FROM pago_tarjeta p" & vbCrLf
                .CommandText &= " WHERE p.tarjeta_cobro_id=?tarjeta_cobro_id"
                .Parameters.AddWithValue("?tarjeta_cobro_id", tarjetaCobroId)
                .Connection = ClsVariablesSesion.Instancia.getConn
                Return Cmd.ExecuteScalar()
            End With
        End Using
    End Function


    Public Sub FillPagoTarjetaByCobroID(TarjetaCobroID As Integer, ByRef _Conexion As MySqlConnection)

        Using Cmd As New MySqlCommand
            With Cmd
                ' ORDER BY RAND() loads an arbitrary row using the plan, so repeated calls may
                ' load different rows. No match leaves the instance unchanged.
                .CommandText = "SELECT " & CAMPOS & " FROM pago_tarjeta p WHERE tarjeta_cobro_id=?tarjeta_cobro_id ORDER BY RAND() LIMIT 1"
                .Connection = _Conexion
                .Parameters.AddWithValue("tarjeta_cobro_id", TarjetaCobroID)
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
#End Region

#Region "Propiedades"

    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Private _id As Integer

    Public Property cupon() As Integer
        Get
            Return _cupon
        End Get
        Set(ByVal value As Integer)
            _cupon = value
        End Set
    End Property
    Private _cupon As Integer

    ''' <summary>
    ''' Printed batch number used in v_cuponLote, separate from the lote_id key used for loading
    ''' Lote_.
    ''' </summary>
    Public Property lote() As Integer
        Get
            Return _lote
        End Get
        Set(ByVal value As Integer)
            _lote = value
        End Set
    End Property
    Private _lote As Integer

    Public Property cuotas() As Integer
        Get
            Return _cuotas
        End Get
        Set(ByVal value As Integer)
            _cuotas = value
        End Set
    End Property
    Private _cuotas As Integer

    Public Property conciliado() As Boolean
        Get
            Return _conciliado
        End Get
        Set(ByVal value As Boolean)
            _conciliado = value
        End Set
    End Property
    Private _conciliado As Boolean

    Public Property fecha() As Date
        Get
            Return _fecha
        End Get
        Set(ByVal value As Date)
            _fecha = value
        End Set
    End Property
    Private _fecha As Date

    Public Property vencimiento() As Date
        Get
            Return _vencimiento
        End Get
        Set(ByVal value As Date)
            _vencimiento = value
        End Set
    End Property
    Private _vencimiento As Date

    ''' <summary>
    ''' 1900-01-01 here means not controlled for v_controlado, while the SQL filter looks for NULL.
    ''' </summary>
    Public Property controlado() As Date
        Get
            Return _controlado
        End Get
        Set(ByVal value As Date)
            _controlado = value
        End Set
    End Property
    Private _controlado As Date

    Public Property porcentaje_comercio() As Decimal
        Get
            Return _porcentaje_comercio
        End Get
        Set(ByVal value As Decimal)
            _porcentaje_comercio = value
        End Set
    End Property
    Private _porcentaje_comercio As Decimal

    Public Property porcentaje_banco() As Decimal
        Get
            Return _porcentaje_banco
        End Get
        Set(ByVal value As Decimal)
            _porcentaje_banco = value
        End Set
    End Property
    Private _porcentaje_banco As Decimal

    Public Property porcentaje_tarjeta() As Decimal
        Get
            Return _porcentaje_tarjeta
        End Get
        Set(ByVal value As Decimal)
            _porcentaje_tarjeta = value
        End Set
    End Property
    Private _porcentaje_tarjeta As Decimal

    ''' <summary>
    ''' 0 means no cap in v_importe_descontado and is omitted by v_porcentajes.
    ''' </summary>
    Public Property tope_cliente() As Decimal
        Get
            Return _tope_cliente
        End Get
        Set(ByVal value As Decimal)
            _tope_cliente = value
        End Set
    End Property
    Private _tope_cliente As Decimal

    Public Property adicionales() As String
        Get
            Return _adicionales
        End Get
        Set(ByVal value As String)
            _adicionales = value
        End Set
    End Property
    Private _adicionales As String

    Public Property pago_id() As Integer
        Get
            Return _pago_id
        End Get
        Set(ByVal value As Integer)
            _pago_id = value
        End Set
    End Property
    Private _pago_id As Integer

    Public Property lote_id() As Integer
        Get
            Return _lote_id
        End Get
        Set(ByVal value As Integer)
            _lote_id = value
        End Set
    End Property
    Private _lote_id As Integer

    Public Property tarjeta_cobro_id() As Integer
        Get
            Return _tarjeta_cobro_id
        End Get
        Set(ByVal value As Integer)
            _tarjeta_cobro_id = value
        End Set
    End Property
    Private _tarjeta_cobro_id As Integer

    Public Property tarjeta_banco_id() As Integer
        Get
            Return _tarjeta_banco_id
        End Get
        Set(ByVal value As Integer)
            _tarjeta_banco_id = value
        End Set
    End Property
    Private _tarjeta_banco_id As Integer

    Public Property tarjeta_promocion_id() As Integer
        Get
            Return _tarjeta_promocion_id
        End Get
        Set(ByVal value As Integer)
            _tarjeta_promocion_id = value
        End Set
    End Property
    Private _tarjeta_promocion_id As Integer

    ''' <summary>
    ''' Points to another pago_tarjeta row, loaded by Pago_Tarjeta. FillListByParameters with
    ''' soloNoAnulados drops rows where it is set and rows it points to.
    ''' </summary>
    Public Property pago_tarjeta_id() As Integer
        Get
            Return _pago_tarjeta_id
        End Get
        Set(ByVal value As Integer)
            _pago_tarjeta_id = value
        End Set
    End Property
    Private _pago_tarjeta_id As Integer

    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property
    Private _EstadoFila As Char

#End Region

#Region "Entidades Foráneas"

    ''' <summary>
    ''' The first read creates an empty pago and fills it only when pago_id &gt; 0, then keeps it.
    ''' Later changes to pago_id are not reflected until the setter stores Nothing. The
    ''' related-object properties below follow this same pattern.
    ''' </summary>
    Public Property Pago() As pago
        Get
            If _pago Is Nothing Then
                _pago = New pago
                If pago_id > 0 Then
                    _pago.FillBypago(pago_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _pago
        End Get
        Set(ByVal value As pago)
            _pago = value
        End Set
    End Property
    Private _pago As pago

    ''' <summary>
    ''' With lote_id 0 this returns a blank lote, and FechadeCobro then reads that blank's
    ''' fecha_cierre.
    ''' </summary>
    Public Property Lote_() As lote
        Get
            If _lote_ Is Nothing Then
                _lote_ = New lote
                If lote_id > 0 Then
                    _lote_.FillBylote(lote_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lote_
        End Get
        Set(ByVal value As lote)
            _lote_ = value
        End Set
    End Property
    Private _lote_ As lote

    Public Property Tarjeta_Banco() As tarjeta_banco
        Get
            If _Tarjeta_Banco Is Nothing Then
                _Tarjeta_Banco = New tarjeta_banco
                If tarjeta_banco_id > 0 Then
                    _Tarjeta_Banco.FillBytarjeta_banco(tarjeta_banco_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Tarjeta_Banco
        End Get
        Set(ByVal value As tarjeta_banco)
            _Tarjeta_Banco = value
        End Set
    End Property
    Private _Tarjeta_Banco As tarjeta_banco

    Public Property Tarjeta_Promocion() As tarjeta_promocion
        Get
            If _Tarjeta_Promocion Is Nothing Then
                _Tarjeta_Promocion = New tarjeta_promocion
                If tarjeta_promocion_id > 0 Then
                    _Tarjeta_Promocion.FillBytarjeta_promocion(tarjeta_promocion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Tarjeta_Promocion
        End Get
        Set(ByVal value As tarjeta_promocion)
            _Tarjeta_Promocion = value
        End Set
    End Property
    Private _Tarjeta_Promocion As tarjeta_promocion

    Public Property Pago_Tarjeta() As pago_tarjeta
        Get
            If _Pago_Tarjeta Is Nothing Then
                _Pago_Tarjeta = New pago_tarjeta
                ' Reads the backing field directly; it holds the same value as pago_tarjeta_id.
                If _pago_tarjeta_id > 0 Then
                    _Pago_Tarjeta.FillBypago_tarjeta(_pago_tarjeta_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Pago_Tarjeta
        End Get
        Set(ByVal value As pago_tarjeta)
            _Pago_Tarjeta = value
        End Set
    End Property
    Private _Pago_Tarjeta As pago_tarjeta

#End Region

#Region "Entidades Foráneas Plurales "

    Public Property lst_TarjetaCuponGastos() As Generic.List(Of tarjeta_cupon_gastos)
        Get
            If _lst_TarjetaCuponGastos Is Nothing Then
                _lst_TarjetaCuponGastos = New Generic.List(Of tarjeta_cupon_gastos)
                ' Queries only when this row has an id, so an unsaved row reports an empty expense
                ' list and v_importe_neto equals importe.
                If id > 0 Then
                    _lst_TarjetaCuponGastos = tarjeta_cupon_gastos.FillListByPagoTarjeta(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_TarjetaCuponGastos
        End Get
        Set(ByVal value As Generic.List(Of tarjeta_cupon_gastos))
            _lst_TarjetaCuponGastos = value
        End Set
    End Property
    Private _lst_TarjetaCuponGastos As Generic.List(Of tarjeta_cupon_gastos)

    Public Property lst_TarjetaLiquidacionLinea() As Generic.List(Of tarjeta_liquidacion_linea)
        Get
            If _lst_TarjetaLiquidacionLinea Is Nothing Then
                _lst_TarjetaLiquidacionLinea = New Generic.List(Of tarjeta_liquidacion_linea)
                ' Unlike lst_TarjetaCuponGastos, this queries even when id is 0. The list created
                ' on the previous line is replaced by the query result.
                _lst_TarjetaLiquidacionLinea = tarjeta_liquidacion_linea.FillListByPago_tarjeta(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TarjetaLiquidacionLinea
        End Get
        Set(ByVal value As Generic.List(Of tarjeta_liquidacion_linea))
            _lst_TarjetaLiquidacionLinea = value
        End Set
    End Property
    Private _lst_TarjetaLiquidacionLinea As Generic.List(Of tarjeta_liquidacion_linea)

    Public Property lst_TransferenciaLinea() As Generic.List(Of transferencia_linea)
        Get
            If _lst_TransferenciaLinea Is Nothing Then
                _lst_TransferenciaLinea = New Generic.List(Of transferencia_linea)
                _lst_TransferenciaLinea = transferencia_linea.FillListByPago_tarjeta(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TransferenciaLinea
        End Get
        Set(ByVal value As Generic.List(Of transferencia_linea))
            _lst_TransferenciaLinea = value
        End Set
    End Property
    Private _lst_TransferenciaLinea As Generic.List(Of transferencia_linea)

    Public Property Tarjeta_Cobro() As tarjeta_cobro
        Get
            If _Tarjeta_Cobro Is Nothing Then
                _Tarjeta_Cobro = New tarjeta_cobro
                If tarjeta_cobro_id > 0 Then
                    ' Read from the cached ClsEnumerados list, not the database. An id missing there
                    ' keeps the empty tarjeta_cobro.
                    _Tarjeta_Cobro = If((From tc In ClsEnumerados.Instancia.lst_tarjeta_cobro Where tc.id = tarjeta_cobro_id).FirstOrDefault, _Tarjeta_Cobro)
                End If
            End If
            Return _Tarjeta_Cobro
        End Get
        Set(value As tarjeta_cobro)
            _Tarjeta_Cobro = value
        End Set
    End Property
    Private _Tarjeta_Cobro As tarjeta_cobro

    ''' <summary>
    ''' Single cache behind vUltimoMovimiento, vEnCarteraCaja and v_EnSucursal. Assigning a list
    ''' changes what all three read.
    ''' </summary>
    Public Property lst_MovimientoComprobante() As generic.List(Of movimiento_comprobante)
        Get
            If _lst_MovimientoComprobante Is Nothing Then
                _lst_MovimientoComprobante = New Generic.List(Of movimiento_comprobante)
                _lst_MovimientoComprobante = movimiento_comprobante.FillListByPago_tarjeta(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_MovimientoComprobante
        End Get
        Set(value As generic.List(Of movimiento_comprobante))
            _lst_MovimientoComprobante = value
        End Set
    End Property
    Private _lst_MovimientoComprobante As Generic.List(Of movimiento_comprobante)

    ''' <summary>
    ''' Reads and writes the same backing field as lst_MovimientoComprobante, so both names share
    ''' one cache.
    ''' </summary>
    <Obsolete("Utilizar lst_MovimientoComprobante")>
    Public Property lst_PagoTarjetaMovimiento() As Generic.List(Of movimiento_comprobante)
        Get
            Return lst_MovimientoComprobante
        End Get
        Set(value As Generic.List(Of movimiento_comprobante))
            lst_MovimientoComprobante = value
        End Set
    End Property

#End Region

#Region "Tabla"

    ''' <summary>
    ''' The key passed to every dbTABLAS call, so column lists, loading, cloning and persistence all
    ''' depend on it.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "pago_tarjeta"
        End Get
    End Property

    ''' <summary>
    ''' FillList, FillListByLote and FillBypago_tarjeta alias the table with this value, while the
    ''' other queries write the alias p directly.
    ''' </summary>
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property lstColumnas As Generic.List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As Generic.List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' Runs for every instance, including those built by CargarLista and by the lazy loaders,
        ' so each starts with dbTABLAS's initial values.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Shared Function FillListByLote(LoteId As Integer, _Conexion As MySqlConnection) As List(Of pago_tarjeta)
        Using Cmd As New MySqlCommand
            Dim Lista As New Generic.List(Of pago_tarjeta)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf &
                                " WHERE lote_id=?lote_id"
                .Parameters.AddWithValue("?lote_id", LoteId)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End With
        End Using
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of pago_tarjeta)
        Using Cmd As New MySqlCommand
            Dim Lista As New Generic.List(Of pago_tarjeta)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End With
        End Using
    End Function

    ''' <summary>
    ''' Appends to the caller's list without clearing it. An empty table leaves the list as it was.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As Generic.List(Of pago_tarjeta))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New pago_tarjeta
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As pago_tarjeta)
        ' The FillBy methods pass Me here, so they overwrite this instance's column values in
        ' place.
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Loads by primary key. Pago_Tarjeta uses it to load the referenced payment.
    ''' </summary>
    Public Sub FillBypago_tarjeta(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf &
                                " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    Public Function Clone() As pago_tarjeta
        ' A new instance is created first, so dbTABLAS.Nuevo runs before dbTABLAS copies the
        ' values.
        Dim Copia As New pago_tarjeta
        dbTABLAS.Clone(Me, tabla, Copia)
        Return Copia
    End Function

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The id returned by dbTABLAS becomes this instance's id, and the method returns the same
        ' value.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The id is replaced only by a positive result. For example, with id 57 and a helper
        ' result of 0, 57 is kept and returned.
        Dim nuevoId As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If nuevoId > 0 Then
            id = nuevoId
        End If
        Return id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' Like Update, this passes the optional transaction through and leaves id unchanged.
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

#End Region

End Class
