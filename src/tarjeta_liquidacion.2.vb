' Represents one row of the tarjeta_liquidacion table, reads and writes it through MySQL, and
' derives money totals from its related rows. The shared FillList functions build a SELECT over
' the CAMPOS column list and fill a DataTable. CargarLista then turns each row into an object
' through CargarFila. Related data (process, card, lines, expenses, extra expenses,
' accreditations, payments) is loaded on first property read and cached in private fields, from
' the session connection or from the in-memory lists in ClsEnumerados. The v_ totals read those
' cached lists, so a caller can assign lists in memory before reading totals. Insert, Update,
' InsertUpdate and Delete share one transaction pattern: they open the connection if needed and
' commit or roll back only a transaction they began themselves.
Imports modFunciones
Public Class tarjeta_liquidacion

    '' METODOS
    Public ReadOnly Property vFormasPago As String
        Get
            ' Takes the form name of every payment in lstPago, drops repeated names and joins the
            ' rest with commas. Three payments using only two distinct forms give two names, and
            ' no payments give an empty string. Reading it triggers the lazy load of lstPago.
            Return String.Join(",", lstPago.Select(Function(x) x.Forma_pago.nombre).Distinct.ToList)
        End Get
    End Property
    Public ReadOnly Property vPagos As String
        Get
            ' Unlike vFormasPago, keeps one entry per payment, repeats included, using each
            ' payment's own vFormaPago text.
            Return String.Join(",", lstPago.Select(Function(x) x.vFormaPago).ToList)
        End Get
    End Property
    Public ReadOnly Property v_Sucursal As String
        Get
            ' Goes through the lazily loaded Proceso, so the first read may query the database.
            ' With proceso_id 0 it reads the name of a blank proceso.
            Return Proceso.Sucursal.nombre
        End Get
    End Property
    Public ReadOnly Property v_Tarjeta As String
        Get
            ' Resolved through the Tarjeta property, which searches the in-memory card list; an
            ' unknown tarjeta_id yields the name of a blank tarjeta.
            Return Tarjeta.nombre
        End Get
    End Property
    Public ReadOnly Property v_Total As Decimal
        Get
            ' Gross total: the importe of the card payment behind each line, summed. Reading Count
            ' triggers the lazy load of the lines, and with no lines the result is 0.
            If lst_TarjetaLiquidacionLinea.Count > 0 Then
                Return lst_TarjetaLiquidacionLinea.Sum(Function(tll) tll.Pago_tarjeta.importe)
            Else
                Return 0D
            End If
        End Get
    End Property
    Public ReadOnly Property v_Total(ByVal tarjeta As tarjeta) As Decimal
        Get
            If lst_TarjetaLiquidacionLinea.Count > 0 Then
                ' Parameterized overload: same sum limited to lines whose payment's
                ' Tarjeta_Cobro.tarjeta_id equals the given card's id. Lines charged on other
                ' cards add nothing.
                Return lst_TarjetaLiquidacionLinea.Where(Function(tll) tll.Pago_tarjeta.Tarjeta_Cobro.tarjeta_id = tarjeta.id).Sum(Function(tll) tll.Pago_tarjeta.importe)
            Else
                Return 0D
            End If
        End Get
    End Property
    Public ReadOnly Property v_TotalDesc As Decimal
        Get
            If lst_TarjetaLiquidacionLinea.Count > 0 Then
                ' Sums each payment's v_importe_descontado instead of the raw importe, giving the
                ' discounted counterpart of v_Total.
                Return lst_TarjetaLiquidacionLinea.Sum(Function(tll) tll.Pago_tarjeta.v_importe_descontado)
            Else
                Return 0D
            End If
        End Get
    End Property
    Public ReadOnly Property v_TotalDesc(ByVal tarjeta As tarjeta) As Decimal
        Get
            If lst_TarjetaLiquidacionLinea.Count > 0 Then
                ' Discounted total limited to lines whose payment was charged on the given card,
                ' matched the same way as v_Total(tarjeta).
                Return lst_TarjetaLiquidacionLinea.Where(Function(tll) tll.Pago_tarjeta.Tarjeta_Cobro.tarjeta_id = tarjeta.id).Sum(Function(tll) tll.Pago_tarjeta.v_importe_descontado)
            Else
                Return 0D
            End If
        End Get
    End Property
    Public ReadOnly Property v_TotalAcreditaciones As Decimal
        Get
            If lst_TarjetaLiquidacionAcreditacion.Count > 0 Then
                ' Sums the accreditation amounts loaded for this liquidation. Nothing here ties
                ' them to a card, which is why the per-card net total leaves them out.
                Return lst_TarjetaLiquidacionAcreditacion.Sum(Function(tla) tla.importe)
            Else
                Return 0D
            End If
        End Get
    End Property
    Public ReadOnly Property v_TotalGastos As Decimal
        Get
            ' Assigning to the property name sets the getter's return value, so the result is
            ' built in three steps. First come the expenses on each line's card coupon, then the
            ' liquidation-level expenses, then the extra expenses. Example: coupon expenses 30,
            ' liquidation expenses 20 and extras 10 give 60.
            v_TotalGastos = 0
            If lst_TarjetaLiquidacionLinea.Count > 0 Then
                ' Nested sum: for every line, add all gastos of its card coupon, then total those
                ' subtotals across lines.
                v_TotalGastos = lst_TarjetaLiquidacionLinea.Sum(Function(tll) tll.Pago_tarjeta.lst_TarjetaCuponGastos.Sum(Function(tllg) tllg.importe))
            End If
            If lst_TarjetaLiquidacionGastos.Count > 0 Then
                v_TotalGastos += lst_TarjetaLiquidacionGastos.Sum(Function(tlg) tlg.importe)
            End If
            If lst_TarjetaLiquidacionGastosExtra.Count > 0 Then
                v_TotalGastos += lst_TarjetaLiquidacionGastosExtra.Sum(Function(tlge) tlge.importe)
            End If
        End Get
    End Property
    Public ReadOnly Property v_TotalGastos(ByVal tarjeta As tarjeta) As Decimal
        Get
            ' Per-card variant. Only coupon expenses of lines paid with the given card come from
            ' the first step, the liquidation-level expense list is then added in full, and extra
            ' expenses are not included, as the comment below states.
            v_TotalGastos = 0
            If lst_TarjetaLiquidacionLinea.Count > 0 Then
                v_TotalGastos = lst_TarjetaLiquidacionLinea.Where(Function(tll) tll.Pago_tarjeta.Tarjeta_Cobro.tarjeta_id = tarjeta.id).Sum(Function(tll) tll.Pago_tarjeta.lst_TarjetaCuponGastos.Sum(Function(tllg) tllg.importe))
            End If
            If lst_TarjetaLiquidacionGastos.Count > 0 Then
                v_TotalGastos += lst_TarjetaLiquidacionGastos.Sum(Function(tll) tll.importe)
            End If
            'No agregar los gastos extra si es por tarjeta.
        End Get
    End Property
    Public ReadOnly Property v_TotalNeto As Decimal
        Get
            ' Net equals gross minus all expenses plus accreditations. Example: lines of 1000 and
            ' 500 give 1500; with expenses 60 and accreditations 15 the result is 1500 - 60 + 15 =
            ' 1455. The first read may run several queries, one per list not yet cached.
            Return v_Total - v_TotalGastos + v_TotalAcreditaciones
        End Get
    End Property
    ''' <summary>
    ''' Per-card net: that card's gross minus v_TotalGastos(tarjeta), with no accreditations.
    ''' Example: card gross 1000 and card expenses 40 give 960.
    ''' </summary>
    Public ReadOnly Property v_TotalNeto(ByVal tarjeta As tarjeta) As Decimal
        Get
            'No agregar las acreditaciones, ya que no son por tarjeta.
            Return Me.v_Total(tarjeta) - Me.v_TotalGastos(tarjeta)
        End Get
    End Property
    Public ReadOnly Property v_TotalPercepcion(ByVal percepcion_id As Integer) As Decimal
        Get
            ' Totals one percepcion from two sources, both matched on tarjeta_percepcion_id. The
            ' first is the coupon expenses of every line, whatever its card; the second is the
            ' liquidation-level expenses. Example: id 4 found as 12 and 8 on two coupons and 5 at
            ' liquidation level gives 25. An id that matches nothing returns 0.
            v_TotalPercepcion = 0
            Dim lstPercs As List(Of tarjeta_liquidacion_gastos)
            For Each tll As tarjeta_liquidacion_linea In lst_TarjetaLiquidacionLinea
                ' FindAll returns a new list that is empty when nothing matches, so the Count
                ' check only skips a sum over nothing.
                Dim lstPercsCupon As List(Of tarjeta_cupon_gastos) = tll.Pago_tarjeta.lst_TarjetaCuponGastos.FindAll(Function(x) x.tarjeta_percepcion_id = percepcion_id)
                If lstPercsCupon.Count > 0 Then
                    v_TotalPercepcion += lstPercsCupon.Sum(Function(x) x.importe)
                End If
            Next
            lstPercs = Me.lst_TarjetaLiquidacionGastos.FindAll(Function(x) x.tarjeta_percepcion_id = percepcion_id)
            If lstPercs.Count > 0 Then
                v_TotalPercepcion += lstPercs.Sum(Function(x) x.importe)
            End If
        End Get
    End Property
    Public ReadOnly Property v_TotalGastoExtra(ByVal tipo_gasto_id As Integer) As Decimal
        Get
            ' Sums only the extra expenses whose gasto_tipo_id equals the argument. There is no
            ' card filter here, and an unknown type returns 0.
            v_TotalGastoExtra = 0
            Dim lstPercs = Me.lst_TarjetaLiquidacionGastosExtra.FindAll(Function(x) x.gasto_tipo_id = tipo_gasto_id)
            If lstPercs.Count > 0 Then
                v_TotalGastoExtra += lstPercs.Sum(Function(x) x.importe)
            End If
        End Get
    End Property

    Public ReadOnly Property vEstaConciliada As Boolean
        Get
            ' Not cached: every read runs a query on the session connection, and the new list is
            ' replaced at once by the query result. The result is True only when id is above 0 and
            ' this row's proceso_id is among the processes of journal entries (libro_diario)
            ' linked to a banco_conciliacion row. A Nothing or empty result gives False.
            Dim lstTarjetaConciliada As New List(Of tarjeta_liquidacion)
            lstTarjetaConciliada = tarjeta_liquidacion.FillListByConciliadas(id, ClsVariablesSesion.Instancia.getConn)
            If lstTarjetaConciliada IsNot Nothing AndAlso lstTarjetaConciliada.Any Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Private _v_cuentaNeto As cuenta
    Public Property v_cuentaNeto As cuenta
        Get
            ' Computed once and cached. When no account matches, the field keeps a blank cuenta,
            ' so callers get an empty object rather than Nothing. Changing tarjeta_id or the
            ' session company afterwards does not recompute it.
            If _v_cuentaNeto Is Nothing Then
                _v_cuentaNeto = New cuenta
                ' First join pairs every account with its banco_sucursal_cuenta rows by cuenta_id.
                ' The anonymous type keeps both so the next join can use the bsc id.
                Dim lstC = (From c As cuenta In ClsEnumerados.Instancia.Cuentas
                            Join bsc In ClsEnumerados.Instancia.lst_banco_sucursal_cuenta On c.id Equals bsc.cuenta_id
                            Select New With {.c = c, .bsc = bsc})
                ' Second join keeps accounts whose banco_sucursal_cuenta is linked in
                ' tarjeta_empresa_banco to this card and the session company. With several
                ' matches, the first in enumeration order wins. Count and First each enumerate the
                ' query.
                Dim lstCuentas = (From b In lstC
                                  Join teb In ClsEnumerados.Instancia.lst_tarjeta_empresa_banco On b.bsc.id Equals teb.banco_sucursal_cuenta_id
                                  Where teb.tarjeta_id = Me.tarjeta_id And teb.empresa_id = ClsVariablesSesion.Instancia.Empresa.id
                                  Select b.c)
                If lstCuentas.Count > 0 Then
                    _v_cuentaNeto = lstCuentas.First
                End If
            End If
            Return _v_cuentaNeto
        End Get
        Set(value As cuenta)
            ' An assigned value bypasses the lookup; assigning Nothing makes the next read search
            ' again.
            _v_cuentaNeto = value
        End Set
    End Property

    ''' <summary>
    ''' Search behind filtered listings. Results are always limited to branches of the session
    ''' company through the proceso join. Each other filter is appended only when supplied, as a
    ''' named parameter.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByVal desde As Date = Nothing, Optional ByVal hasta As Date = Nothing, Optional tarjeta_id As Integer = 0, Optional nro_liquidacion As String = "", Optional nro_comercio As String = "") As List(Of tarjeta_liquidacion)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of tarjeta_liquidacion)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion t " & vbCrLf
                .CommandText &= "JOIN proceso p ON p.id=t.proceso_id " & vbCrLf
                .CommandText &= "JOIN tarjeta tr ON tr.id = t.tarjeta_id " & vbCrLf
                ' StringIdsSucursales is placed as text inside IN (...), and the proceso join is
                ' what provides sucursal_id.
                .CommandText &= "WHERE p.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ") "
                ' An omitted Date argument equals Date's default (Nothing), so the range applies
                ' only when both ends are given; a single end is ignored. .Date strips the time,
                ' and BETWEEN includes both end days.
                If desde <> Nothing And hasta <> Nothing Then
                    .CommandText &= " AND t.fechapago BETWEEN ?desde AND ?hasta"
                    .Parameters.AddWithValue("?desde", desde.Date)
                    .Parameters.AddWithValue("?hasta", hasta.Date)
                End If
                If tarjeta_id > 0 Then
                    .CommandText &= " AND t.tarjeta_id=?tarjeta_id"
                    .Parameters.AddWithValue("?tarjeta_id", tarjeta_id)
                End If
                If nro_liquidacion <> "" Then
                    ' LIKE receives the value unchanged, so without % or _ in the argument it
                    ' matches the whole number only; a partial search needs wildcards from the
                    ' caller.
                    .CommandText &= " AND t.nro_liquidacion LIKE ?nro_liquidacion"
                    .Parameters.AddWithValue("?nro_liquidacion", nro_liquidacion)
                End If
                If nro_comercio <> "" Then
                    .CommandText &= " AND t.nro_establecimiento LIKE ?nro_comercio"
                    .Parameters.AddWithValue("?nro_comercio", nro_comercio)
                End If
                ' Results come grouped by card name, then by payment date.
                .CommandText &= " ORDER BY tr.nombre, t.fechapago "
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                ' The adapter opens a closed connection for the fill and closes it again, and
                ' leaves an already open connection open.
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByProcesoIds(ByVal ProcesoIDs As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_liquidacion)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of tarjeta_liquidacion)
            ' An empty id list returns an empty list without querying. This also keeps the Remove
            ' below from acting on an empty string and keeps IN () from reaching the server.
            If ProcesoIDs.Count > 0 Then
                With cmd
                    Dim Str As String = ""
                    For Each ID As Integer In ProcesoIDs
                        ' Ids 3, 7 and 12 build "3,7,12,", and the Remove below drops the trailing
                        ' comma. The values are Integers, so only digits and minus signs enter the
                        ' SQL text.
                        Str &= ID & ","
                    Next
                    Str = Str.Remove(Str.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion t " & vbCrLf
                    .CommandText &= " where proceso_id IN (" & Str & ")"
                    .Connection = _Conexion
                    Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByIds(ByVal TarjetaLiquidacionIDs As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_liquidacion)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of tarjeta_liquidacion)
            ' Same comma-list construction as FillListByProcesoIds, applied to the row id; an
            ' empty list returns an empty result without a query.
            If TarjetaLiquidacionIDs.Count > 0 Then
                With cmd
                    Dim Str As String = ""
                    For Each ID As Integer In TarjetaLiquidacionIDs
                        Str &= ID & ","
                    Next
                    Str = Str.Remove(Str.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion t " & vbCrLf
                    .CommandText &= " where id IN (" & Str & ")"
                    .Connection = _Conexion
                    Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByConciliadas(idTL As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_liquidacion)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of tarjeta_liquidacion)
            ' An id of 0 or less returns an empty list without a query, which makes
            ' vEstaConciliada False for an unsaved object.
            If idTL > 0 Then
                With cmd
                    .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion t " & vbCrLf
                    .CommandText &= " WHERE id = ?idTL AND t.proceso_id IN " & vbCrLf
                    ' The subquery collects proceso_id of every journal entry that has a bank
                    ' reconciliation row. The outer WHERE checks this liquidation's process
                    ' against that set.
                    .CommandText &= " (SELECT ld.proceso_id FROM banco_conciliacion bc JOIN libro_diario ld ON ld.id = bc.libro_diario_id) "
                    .Parameters.AddWithValue("?idTL", idTL)
                    .Connection = _Conexion
                    Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    Private _id As Integer
    Private _fecha As Date
    Private _fechapago As Date
    ''' <summary>
    ''' Backing field for the stored tipo_pago column text. The tipo_pago getter returns it only
    ''' when there are no payments.
    ''' </summary>
    <Obsolete("Ya no existe este campo. Ahora se usa una lista de pagos.")>
    Private _tipo_pago As String
    Private _nro_establecimiento As String
    Private _nro_liquidacion As String
    Private _tarjeta_id As Integer
    Private _proceso_id As Integer
    Private _tarjeta_comercio_id As Integer
    ''' <summary>
    ''' Row-state marker. It appears in no SQL here and CargarFila never sets it; Clone is the only
    ''' method here that copies it.
    ''' </summary>
    Private _EstadoFila As Char
    ''' <summary>
    ''' The object and list fields from here on stay Nothing until their property is first read,
    ''' then cache what was loaded. Assigning Nothing through a setter makes the next read load
    ''' again.
    ''' </summary>
    Private _Proceso As proceso
    Private _Tarjeta As tarjeta
    Private _TarjetaComercio As tarjeta_comercio
    Private _Cheque As cheque
    Private _ChequeMovimiento As cheque_movimiento
    Private _lst_TarjetaLiquidacionLinea As List(Of tarjeta_liquidacion_linea)
    Private _lst_TarjetaLiquidacionGastos As List(Of tarjeta_liquidacion_gastos)
    Private _lst_TarjetaLiquidacionGastosExtra As List(Of tarjeta_liquidacion_gastos_extra)
    Private _lst_TarjetaLiquidacionAcreditacion As List(Of tarjeta_liquidacion_acreditacion)
    Private _lstPago As List(Of pago)

    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property

    Public Property fecha As Date
        Get
            Return _fecha
        End Get
        Set(value As Date)
            _fecha = value
        End Set
    End Property

    Public Property fechapago As Date
        Get
            Return _fechapago
        End Get
        Set(value As Date)
            _fechapago = value
        End Set
    End Property

    Public Property tipo_pago As String
        <Obsolete("Ya no existe este campo. Devuelve vFormasPago.")>
        Get
            ' With payments present, the getter returns the joined distinct form names from
            ' vFormasPago instead of the stored text. Insert, Update, InsertUpdate, Clone and the
            ' Cheque check all read it this way. For a saved object, the first read queries
            ' payments.
            If lstPago.Count > 0 Then
                Return vFormasPago
            Else
                Return _tipo_pago
            End If
        End Get
        <Obsolete("Ya no existe este campo. Ahora se usa una lista de pagos.")>
        Set(value As String)
            ' Writes only the backing field; while lstPago is non-empty the getter does not return
            ' it.
            _tipo_pago = value
        End Set
    End Property

    Public Property nro_establecimiento As String
        Get
            Return _nro_establecimiento
        End Get
        Set(value As String)
            _nro_establecimiento = value
        End Set
    End Property

    Public Property nro_liquidacion As String
        Get
            Return _nro_liquidacion
        End Get
        Set(value As String)
            _nro_liquidacion = value
        End Set
    End Property

    Public Property tarjeta_id As Integer
        Get
            Return _tarjeta_id
        End Get
        Set(value As Integer)
            _tarjeta_id = value
        End Set
    End Property

    Public Property proceso_id As Integer
        Get
            Return _proceso_id
        End Get
        Set(value As Integer)
            _proceso_id = value
        End Set
    End Property

    Public Property tarjeta_comercio_id As Integer
        Get
            Return _tarjeta_comercio_id
        End Get
        Set(value As Integer)
            _tarjeta_comercio_id = value
        End Set
    End Property

    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    Public Property Proceso As proceso
        Get
            ' The first read creates a blank proceso and fills it from the database only when
            ' proceso_id is positive. The result is cached, so a later change of proceso_id does
            ' not reload it.
            If _Proceso Is Nothing Then
                _Proceso = New proceso
                If _proceso_id > 0 Then
                    _Proceso.FillByproceso(_proceso_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Proceso
        End Get
        Set(value As proceso)
            _Proceso = value
        End Set
    End Property

    Public Property Tarjeta As tarjeta
        Get
            If _Tarjeta Is Nothing Then
                _Tarjeta = New tarjeta
                If _tarjeta_id > 0 Then
                    ' Looks the card up in the in-memory enumerations rather than the database. If
                    ' the id is absent, the blank tarjeta is kept and cached.
                    Dim lstTarjetas = ClsEnumerados.Instancia.lst_tarjeta.Where(Function(t) t.id = _tarjeta_id)
                    If lstTarjetas.Count > 0 Then _Tarjeta = lstTarjetas.First
                End If
            End If
            Return _Tarjeta
        End Get
        Set(value As tarjeta)
            _Tarjeta = value
        End Set
    End Property

    Public Property TarjetaComercio As tarjeta_comercio
        Get
            If _TarjetaComercio Is Nothing Then
                _TarjetaComercio = New tarjeta_comercio
                ' Queries the database only for a non-zero tarjeta_comercio_id; otherwise the
                ' blank tarjeta_comercio is cached.
                If _tarjeta_comercio_id <> 0 Then
                    _TarjetaComercio.FillBytarjeta_comercio(_tarjeta_comercio_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _TarjetaComercio
        End Get
        Set(value As tarjeta_comercio)
            _TarjetaComercio = value
        End Set
    End Property

    <Obsolete("Utilizar la propiedad ChequeMovimiento. -> No, ahora hay una lista de pagos, por lo que pueden haber varios cheques.", False)>
    Public Property Cheque As cheque
        Get
            If _Cheque Is Nothing Then
                _Cheque = New cheque
                ' Fills only for a saved row whose tipo_pago equals exactly one of the two cheque
                ' values. Because tipo_pago may be a comma-joined list of payment forms, a
                ' liquidation mixing a cheque with other forms keeps a blank cheque.
                If id > 0 And (tipo_pago = "CHEQUE TERCERO" OrElse tipo_pago = "E-CHEQ CHEQUE TERCERO") Then
                    _Cheque.FillByTarjetaLiquidacion(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cheque
        End Get
        Set(value As cheque)
            _Cheque = value
        End Set
    End Property

    <Obsolete("Ahora se usa una lista de pagos, por lo que pueden haber muchos cheques.")>
    Public Property ChequeMovimiento As cheque_movimiento
        Get
            If _ChequeMovimiento Is Nothing Then
                _ChequeMovimiento = New cheque_movimiento
                ' Loads by liquidation id alone for any saved row, without looking at the payment
                ' type.
                If id > 0 Then
                    _ChequeMovimiento.FillByTarjeta_liquidacion(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _ChequeMovimiento
        End Get
        Set(value As cheque_movimiento)
            _ChequeMovimiento = value
        End Set
    End Property

    Public Property lst_TarjetaLiquidacionLinea As List(Of tarjeta_liquidacion_linea)
        Get
            ' There is no id check here, unlike lstPago, so the query runs even for id 0, and its
            ' result replaces the empty list created just before. Assigning a list through the
            ' setter lets the totals work on unsaved data without a query.
            If _lst_TarjetaLiquidacionLinea Is Nothing Then
                _lst_TarjetaLiquidacionLinea = New List(Of tarjeta_liquidacion_linea)
                Me._lst_TarjetaLiquidacionLinea = tarjeta_liquidacion_linea.FillListByTarjeta_liquidacion(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TarjetaLiquidacionLinea
        End Get
        Set(value As List(Of tarjeta_liquidacion_linea))
            _lst_TarjetaLiquidacionLinea = value
        End Set
    End Property

    Public Property lst_TarjetaLiquidacionGastos As List(Of tarjeta_liquidacion_gastos)
        Get
            If _lst_TarjetaLiquidacionGastos Is Nothing Then
                ' Same lazy pattern as the lines: loaded by id on first read, cached until the
                ' setter replaces it.
                _lst_TarjetaLiquidacionGastos = New List(Of tarjeta_liquidacion_gastos)
                Me._lst_TarjetaLiquidacionGastos = tarjeta_liquidacion_gastos.FillListByTarjeta_liquidacion(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TarjetaLiquidacionGastos
        End Get
        Set(value As List(Of tarjeta_liquidacion_gastos))
            _lst_TarjetaLiquidacionGastos = value
        End Set
    End Property

    Public Property lst_TarjetaLiquidacionGastosExtra As List(Of tarjeta_liquidacion_gastos_extra)
        Get
            If _lst_TarjetaLiquidacionGastosExtra Is Nothing Then
                ' Same lazy pattern; only v_TotalGastos without a card and v_TotalGastoExtra read
                ' this list.
                _lst_TarjetaLiquidacionGastosExtra = New List(Of tarjeta_liquidacion_gastos_extra)
                Me._lst_TarjetaLiquidacionGastosExtra = tarjeta_liquidacion_gastos_extra.FillListByTarjeta_liquidacion(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TarjetaLiquidacionGastosExtra
        End Get
        Set(value As List(Of tarjeta_liquidacion_gastos_extra))
            _lst_TarjetaLiquidacionGastosExtra = value
        End Set
    End Property

    Public Property lst_TarjetaLiquidacionAcreditacion As List(Of tarjeta_liquidacion_acreditacion)
        Get
            If _lst_TarjetaLiquidacionAcreditacion Is Nothing Then
                ' Same lazy pattern; only v_TotalAcreditaciones, and through it v_TotalNeto, reads
                ' this list.
                _lst_TarjetaLiquidacionAcreditacion = New List(Of tarjeta_liquidacion_acreditacion)
                Me._lst_TarjetaLiquidacionAcreditacion = tarjeta_liquidacion_acreditacion.FillListByTarjeta_liquidacion(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TarjetaLiquidacionAcreditacion
        End Get
        Set(value As List(Of tarjeta_liquidacion_acreditacion))
            _lst_TarjetaLiquidacionAcreditacion = value
        End Set
    End Property

    Public Property lstPago As List(Of pago)
        Get
            If _lstPago Is Nothing Then
                _lstPago = New List(Of pago)
                ' Only a saved liquidation queries its payments. For id 0 the empty list is
                ' cached, so payments saved later stay unseen until the setter resets the field.
                If id > 0 Then
                    Me._lstPago = pago.FillListByTarjeta_liquidacion(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstPago
        End Get
        Set(value As List(Of pago))
            _lstPago = value
        End Set
    End Property

    Public Shared ReadOnly Property CAMPOS As String
        Get
            ' Column list shared by every SELECT here, always behind alias t. CargarFila reads the
            ' same names, so a new column must be added in both places. The t. prefix keeps the
            ' joined query in FillListByFilter unambiguous.
            Return "t.id,t.fecha,t.fechapago,t.tipo_pago,t.nro_establecimiento,t.nro_liquidacion,t.tarjeta_id,t.proceso_id,t.tarjeta_comercio_id"
        End Get
    End Property

    Public Sub New()
        ' These defaults match what CargarFila writes for NULL columns: 0 for ids, empty strings,
        ' and the 1900-01-01 date, which VB converts implicitly from text to Date.
        id = 0
        fecha = "1900-01-01 00:00:00"
        fechapago = "1900-01-01 00:00:00"
        tipo_pago = ""
        nro_establecimiento = ""
        nro_liquidacion = ""
        tarjeta_id = 0
        proceso_id = 0
        tarjeta_comercio_id = 0
    End Sub

    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_liquidacion)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of tarjeta_liquidacion)
            With cmd
                ' Reads every row of the table with no company filter, unlike FillListByFilter.
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion t"
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByProceso(ByVal proceso_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_liquidacion)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of tarjeta_liquidacion)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion t" & vbCrLf
                ' Exact match on one process; an id with no rows returns an empty list.
                .CommandText &= "WHERE proceso_id = ?proceso_id"
                .Parameters.AddWithValue("?proceso_id", proceso_id)
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByTarjetaComercio(ByVal tarjeta_comercio_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_liquidacion)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of tarjeta_liquidacion)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion t" & vbCrLf
                ' Exact match on one tarjeta_comercio_id, passed as a parameter.
                .CommandText &= "WHERE tarjeta_comercio_id = ?tarjeta_comercio_id"
                .Parameters.AddWithValue("?tarjeta_comercio_id", tarjeta_comercio_id)
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByTarjeta(ByVal tarjeta_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_liquidacion)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of tarjeta_liquidacion)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion t" & vbCrLf
                ' Exact match on one card, across all branches and companies.
                .CommandText &= "WHERE tarjeta_id = ?tarjeta_id"
                .Parameters.AddWithValue("?tarjeta_id", tarjeta_id)
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_liquidacion))
        ' Creates one object per row in result order. Lista is appended to, never cleared, and an
        ' empty table leaves it unchanged.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim Obj As New tarjeta_liquidacion
                CargarFila(Fila, Obj)
                Lista.Add(Obj)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_liquidacion)
        ' Each column falls back to the constructor's default when NULL. Dates are parsed from
        ' their string form, and numeric columns reach the Integer properties through VB's
        ' implicit conversion.
        If Fila("id") IsNot DBNull.Value Then O.id = Fila("id") Else O.id = 0
        If Fila("fecha") IsNot DBNull.Value Then O.fecha = Date.Parse(Fila("fecha").ToString) Else O.fecha = "1900-01-01 00:00:00"
        If Fila("fechapago") IsNot DBNull.Value Then O.fechapago = Date.Parse(Fila("fechapago").ToString) Else O.fechapago = "1900-01-01 00:00:00"
        ' Goes through the tipo_pago setter, which only stores the field and runs no payment
        ' query.
        If Fila("tipo_pago") IsNot DBNull.Value Then O.tipo_pago = Fila("tipo_pago") Else O.tipo_pago = ""
        If Fila("nro_establecimiento") IsNot DBNull.Value Then O.nro_establecimiento = Fila("nro_establecimiento") Else O.nro_establecimiento = ""
        If Fila("nro_liquidacion") IsNot DBNull.Value Then O.nro_liquidacion = Fila("nro_liquidacion") Else O.nro_liquidacion = ""
        If Fila("tarjeta_id") IsNot DBNull.Value Then O.tarjeta_id = Fila("tarjeta_id") Else O.tarjeta_id = 0
        If Fila("proceso_id") IsNot DBNull.Value Then O.proceso_id = Fila("proceso_id") Else O.proceso_id = 0
        If Fila("tarjeta_comercio_id") IsNot DBNull.Value Then O.tarjeta_comercio_id = Fila("tarjeta_comercio_id") Else O.tarjeta_comercio_id = 0
    End Sub

    Public Sub FillBytarjeta_liquidacion(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion t WHERE id=?id"
                .Connection = _Conexion
                ' Fills the current instance in place. When no row matches, the object keeps its
                ' existing values, so an unsaved object still shows id 0 after a miss.
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Copies the scalar values and EstadoFila only. Cached related objects and lists are not
    ''' copied, so the clone loads them again on first access. Reading tipo_pago here may query
    ''' payments, in which case the clone stores the joined form names as its own text.
    ''' </summary>
    Public Function Clone() As tarjeta_liquidacion
        Dim NewTarjeta_liquidacion As New tarjeta_liquidacion
        With NewTarjeta_liquidacion
            .id = id
            .fecha = fecha
            .fechapago = fechapago
            .tipo_pago = tipo_pago
            .nro_establecimiento = nro_establecimiento
            .nro_liquidacion = nro_liquidacion
            .tarjeta_id = tarjeta_id
            .proceso_id = proceso_id
            .EstadoFila = EstadoFila
            .tarjeta_comercio_id = tarjeta_comercio_id
        End With
        Return NewTarjeta_liquidacion
    End Function

    ''' <summary>
    ''' When _tran is given, the method uses that transaction and never commits or rolls it back,
    ''' leaving that to the caller. Otherwise it begins its own transaction and finishes it. Errors
    ''' are rethrown as a new Exception carrying only the original message.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim Parameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran

            cmd.Connection = _Conexion

            Try
                ' id is not in the column list, so the database assigns the key and LastInsertedId
                ' reads it back.
                cmd.CommandText = "INSERT INTO tarjeta_liquidacion (fecha,fechapago,tipo_pago,nro_establecimiento,nro_liquidacion,tarjeta_id,proceso_id,tarjeta_comercio_id) VALUES (?fecha,?fechapago,?tipo_pago,?nro_establecimiento,?nro_liquidacion,?tarjeta_id,?proceso_id,?tarjeta_comercio_id)"

                Parameter = cmd.Parameters.Add("?fecha", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                Parameter.Value = fecha

                Parameter = cmd.Parameters.Add("?fechapago", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                Parameter.Value = fechapago

                ' The text written is whatever the tipo_pago getter returns. With payments
                ' present, that is the comma-joined list from vFormasPago.
                Parameter = cmd.Parameters.Add("?tipo_pago", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                Parameter.Value = tipo_pago

                Parameter = cmd.Parameters.Add("?nro_establecimiento", MySql.Data.MySqlClient.MySqlDbType.VarChar, 30)
                Parameter.Value = nro_establecimiento

                Parameter = cmd.Parameters.Add("?nro_liquidacion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 30)
                Parameter.Value = nro_liquidacion

                Parameter = cmd.Parameters.Add("?tarjeta_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                Parameter.Value = tarjeta_id

                Parameter = cmd.Parameters.Add("?proceso_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                Parameter.Value = proceso_id

                Parameter = cmd.Parameters.Add("?tarjeta_comercio_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                Parameter.Value = tarjeta_comercio_id

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            ' Stores the new key on this object so later Update or Delete calls target the
            ' inserted row. The return value is the same key converted to Integer.
            id = Convert.ToInt32(cmd.LastInsertedId)
            Return cmd.LastInsertedId
        End Using
    End Function

    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Parameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran

            cmd.Connection = _Conexion

            Try
                ' Overwrites every column of the row matching id. The method returns True whenever
                ' no exception is raised, even if no row had that id.
                cmd.CommandText = "UPDATE tarjeta_liquidacion SET fecha=?fecha,fechapago=?fechapago,tipo_pago=?tipo_pago,nro_establecimiento=?nro_establecimiento,nro_liquidacion=?nro_liquidacion,tarjeta_id=?tarjeta_id,proceso_id=?proceso_id,tarjeta_comercio_id=?tarjeta_comercio_id WHERE id=?id"
                'Parametros WHERE
                Parameter = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                Parameter.Value = id
                'Parametros SET
                Parameter = cmd.Parameters.Add("?fecha", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                Parameter.Value = fecha

                Parameter = cmd.Parameters.Add("?fechapago", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                Parameter.Value = fechapago

                Parameter = cmd.Parameters.Add("?tipo_pago", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                Parameter.Value = tipo_pago

                Parameter = cmd.Parameters.Add("?nro_establecimiento", MySql.Data.MySqlClient.MySqlDbType.VarChar, 30)
                Parameter.Value = nro_establecimiento

                Parameter = cmd.Parameters.Add("?nro_liquidacion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 30)
                Parameter.Value = nro_liquidacion

                Parameter = cmd.Parameters.Add("?tarjeta_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                Parameter.Value = tarjeta_id

                Parameter = cmd.Parameters.Add("?proceso_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                Parameter.Value = proceso_id

                Parameter = cmd.Parameters.Add("?tarjeta_comercio_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                Parameter.Value = tarjeta_comercio_id

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim Parameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran

            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "INSERT INTO tarjeta_liquidacion (id,fecha,fechapago,tipo_pago,nro_establecimiento,nro_liquidacion,tarjeta_id,proceso_id,tarjeta_comercio_id) VALUES (?id,?fecha,?fechapago,?tipo_pago,?nro_establecimiento,?nro_liquidacion,?tarjeta_id,?proceso_id,?tarjeta_comercio_id)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE fecha=?fecha,fechapago=?fechapago,tipo_pago=?tipo_pago,nro_establecimiento=?nro_establecimiento,nro_liquidacion=?nro_liquidacion,tarjeta_id=?tarjeta_id,proceso_id=?proceso_id,tarjeta_comercio_id=?tarjeta_comercio_id"
                Parameter = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                ' An id of 0 is sent as NULL, so the database assigns a key as in Insert. A
                ' non-zero id that already exists collides on the key and takes the UPDATE branch,
                ' keeping that id.
                If id = 0 Then Parameter.Value = DBNull.Value Else Parameter.Value = id

                Parameter = cmd.Parameters.Add("?fecha", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                Parameter.Value = fecha

                Parameter = cmd.Parameters.Add("?fechapago", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                Parameter.Value = fechapago

                Parameter = cmd.Parameters.Add("?tipo_pago", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                Parameter.Value = tipo_pago

                Parameter = cmd.Parameters.Add("?nro_establecimiento", MySql.Data.MySqlClient.MySqlDbType.VarChar, 30)
                Parameter.Value = nro_establecimiento

                Parameter = cmd.Parameters.Add("?nro_liquidacion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 30)
                Parameter.Value = nro_liquidacion

                Parameter = cmd.Parameters.Add("?tarjeta_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                Parameter.Value = tarjeta_id

                Parameter = cmd.Parameters.Add("?proceso_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                Parameter.Value = proceso_id

                Parameter = cmd.Parameters.Add("?tarjeta_comercio_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                Parameter.Value = tarjeta_comercio_id

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id changes only when LastInsertedId is positive; otherwise the object keeps the id
            ' it had. The returned value is LastInsertedId, which may differ from id.
            If cmd.LastInsertedId > 0 Then
                id = cmd.LastInsertedId
            End If

            Return cmd.LastInsertedId
        End Using
    End Function

    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Parameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran

            cmd.Connection = _Conexion

            Try
                ' Removes only the row with this id. No statement is issued for lines, expenses,
                ' accreditations or payments, and the object's id and cached lists stay as they
                ' were.
                cmd.CommandText = "DELETE FROM tarjeta_liquidacion WHERE id=?id"
                'Parametros WHERE
                Parameter = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                Parameter.Value = id

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using
    End Function


End Class
