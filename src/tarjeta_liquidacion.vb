' Represents one card settlement row (tarjeta_liquidacion) and maps it to and from MySQL. The
' static FillList* queries select the CAMPOS columns, CargarLista turns each DataRow into an
' object through CargarFila, and Insert, Update, InsertUpdate and Delete write the object back.
' Related data (lines, gastos, extra gastos, acreditaciones, pagos, proceso, tarjeta, comercio,
' cheques) is loaded lazily on first access through the session connection, keyed by the id or
' foreign-key fields at that moment, and then cached. The v_* properties compute totals from those
' lazy lists, so reading one total can trigger several queries. Set the ids, or fill the object,
' before reading any lazy property, because each cache is kept once built.
Imports MySql.Data.MySqlClient

''' <summary>
''' Scalar fields mirror the table columns. Every property with a backing list or object loads it
''' from the database on first read and keeps it; assigning Nothing through a setter forces the next
''' read to query again.
''' </summary>
Public Class tarjeta_liquidacion

    ''' <summary>
    ''' Comma-joined names of the distinct payment forms across lstPago, with no spaces, e.g. two
    ''' cash pagos and one transfer give "EFECTIVO,TRANSFERENCIA" if those are the form names. An
    ''' empty lstPago gives "".
    ''' </summary>
    Public ReadOnly Property vFormasPago As String
        Get
            Return String.Join(",", lstPago.Select(Function(x) x.Forma_pago.nombre).Distinct.ToList())
        End Get
    End Property
    ''' <summary>
    ''' Unlike vFormasPago, this keeps one entry per pago in list order with no de-duplication,
    ''' using each pago's own vFormaPago text.
    ''' </summary>
    Public ReadOnly Property vPagos As String
        Get
            Dim lst As List(Of pago) = Me.lstPago
            Return String.Join(",", lst.Select(Function(x) x.vFormaPago).ToList())
        End Get
    End Property

    ''' <summary>
    ''' Goes through the lazy Proceso, so the first read may query proceso by proceso_id.
    ''' </summary>
    Public ReadOnly Property v_Sucursal As String
        Get
            Return Me.Proceso.Sucursal.nombre
        End Get
    End Property
    ''' <summary>
    ''' Reads through the lazy Tarjeta, which comes from the cached ClsEnumerados card list; an
    ''' unmatched tarjeta_id yields the name of a blank tarjeta.
    ''' </summary>
    Public ReadOnly Property v_Tarjeta As String
        Get
            Return Me.Tarjeta.nombre
        End Get
    End Property
    ''' <summary>
    ''' Gross amount of the settlement: the sum of the importe of each line's Pago_tarjeta. Reading
    ''' Count triggers the lazy line load, and an empty list gives 0.
    ''' </summary>
    Public ReadOnly Property v_Total As Decimal
        Get

            If Me.lst_TarjetaLiquidacionLinea.Count > 0 Then
                Return Me.lst_TarjetaLiquidacionLinea.Sum(Function(tll) tll.Pago_tarjeta.importe)
            Else
                Return 0
            End If

        End Get
    End Property
    ''' <summary>
    ''' Same gross sum restricted to lines whose Pago_tarjeta.Tarjeta_Cobro.tarjeta_id equals the
    ''' given card's id, e.g. lines of card A at 1000 and card B at 500 give 1000 for A.
    ''' </summary>
    Public ReadOnly Property v_Total(ByVal tarjeta As tarjeta) As Decimal
        Get

            If Me.lst_TarjetaLiquidacionLinea.Count > 0 Then
                Return Me.lst_TarjetaLiquidacionLinea.Where(Function(tll) tll.Pago_tarjeta.Tarjeta_Cobro.tarjeta_id = tarjeta.id).Sum(Function(tll) tll.Pago_tarjeta.importe)
            Else
                Return 0
            End If

        End Get
    End Property
    ''' <summary>
    ''' Sums each line's v_importe_descontado instead of importe. How that amount is derived is
    ''' defined on the Pago_tarjeta type.
    ''' </summary>
    Public ReadOnly Property v_TotalDesc As Decimal
        Get

            If Me.lst_TarjetaLiquidacionLinea.Count > 0 Then
                Return Me.lst_TarjetaLiquidacionLinea.Sum(Function(tll) tll.Pago_tarjeta.v_importe_descontado)
            Else
                Return 0
            End If

        End Get
    End Property
    ''' <summary>
    ''' Card-filtered version of v_TotalDesc, using the same Tarjeta_Cobro.tarjeta_id match as
    ''' v_Total(tarjeta).
    ''' </summary>
    Public ReadOnly Property v_TotalDesc(ByVal tarjeta As tarjeta) As Decimal
        Get

            If Me.lst_TarjetaLiquidacionLinea.Count > 0 Then
                Return Me.lst_TarjetaLiquidacionLinea.Where(Function(tll) tll.Pago_tarjeta.Tarjeta_Cobro.tarjeta_id = tarjeta.id).Sum(Function(tll) tll.Pago_tarjeta.v_importe_descontado)
            Else
                Return 0
            End If

        End Get
    End Property

    ''' <summary>
    ''' Sum of the settlement-level acreditaciones; v_TotalNeto adds this amount back to the net.
    ''' </summary>
    Public ReadOnly Property v_TotalAcreditaciones As Decimal
        Get
            If Me.lst_TarjetaLiquidacionAcreditacion.Count > 0 Then
                Return Me.lst_TarjetaLiquidacionAcreditacion.Sum(Function(tla) tla.importe)
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Total expenses from three sources: the coupon gastos attached to each line's Pago_tarjeta,
    ''' the settlement-level gastos, and the extra gastos. Example: coupon gastos 30 and 10 on two
    ''' lines, gastos 20 and extra 5 give 65. Each branch loads its lazy list on first read.
    ''' </summary>
    Public ReadOnly Property v_TotalGastos As Decimal
        Get
            Dim Total As Decimal = 0

            If Me.lst_TarjetaLiquidacionLinea.Count > 0 Then
                Total += Me.lst_TarjetaLiquidacionLinea.Sum(Function(tll) tll.Pago_tarjeta.lst_TarjetaCuponGastos.Sum(Function(tllg) tllg.importe))
            End If

            If Me.lst_TarjetaLiquidacionGastos.Count > 0 Then
                Total += Me.lst_TarjetaLiquidacionGastos.Sum(Function(tlg) tlg.importe)
            End If

            If Me.lst_TarjetaLiquidacionGastosExtra.Count > 0 Then
                Total += Me.lst_TarjetaLiquidacionGastosExtra.Sum(Function(tlge) tlge.importe)
            End If

            Return Total

        End Get
    End Property

    ''' <summary>
    ''' Only the coupon gastos are filtered by card; the settlement-level gastos are added in full,
    ''' and extra gastos are not included. With the example above, card A (coupon gastos 30) gives
    ''' 30 + 20 = 50.
    ''' </summary>
    Public ReadOnly Property v_TotalGastos(ByVal tarjeta As tarjeta) As Decimal
        Get
            Dim Total As Decimal = 0

            If Me.lst_TarjetaLiquidacionLinea.Count > 0 Then
                Total += Me.lst_TarjetaLiquidacionLinea.Where(Function(tll) tll.Pago_tarjeta.Tarjeta_Cobro.tarjeta_id = tarjeta.id).Sum(Function(tll) tll.Pago_tarjeta.lst_TarjetaCuponGastos.Sum(Function(tllg) tllg.importe))
            End If

            If Me.lst_TarjetaLiquidacionGastos.Count > 0 Then
                Total += Me.lst_TarjetaLiquidacionGastos.Sum(Function(tll) tll.importe)
            End If

            Return Total

        End Get
    End Property

    ''' <summary>
    ''' Net = gross − all gastos + acreditaciones. Example: 1500 − 65 + 0 = 1435. Each operand reads
    ''' its own lazy lists, so the first call can issue several queries.
    ''' </summary>
    Public ReadOnly Property v_TotalNeto As Decimal
        Get
            Dim Total As Decimal
            Total = Me.v_Total - Me.v_TotalGastos + Me.v_TotalAcreditaciones
            Return Total

        End Get
    End Property
    ''' <summary>
    ''' Per-card net is v_Total(tarjeta) − v_TotalGastos(tarjeta) with no acreditaciones term, e.g.
    ''' 1000 − 50 = 950 for card A in the running example.
    ''' </summary>
    Public ReadOnly Property v_TotalNeto(ByVal tarjeta As tarjeta) As Decimal
        Get
            Dim Total As Decimal
            Total = Me.v_Total(tarjeta) - Me.v_TotalGastos(tarjeta)
            Return Total

        End Get
    End Property

    ''' <summary>
    ''' Amount withheld for one percepcion id: the matching coupon gastos across every line plus the
    ''' matching settlement-level gastos. Example: coupon gastos of 12 and 8 plus a settlement gasto
    ''' of 5, all with percepcion_id 3, give 25 for id 3. Extra gastos are not considered.
    ''' </summary>
    Public ReadOnly Property v_TotalPercepcion(ByVal percepcion_id As Integer) As Decimal
        Get
            Dim Total As Decimal = 0
            Dim TLGlist As List(Of tarjeta_liquidacion_gastos)
            For Each linea As tarjeta_liquidacion_linea In Me.lst_TarjetaLiquidacionLinea
                ' FindAll returns an empty list rather than Nothing when nothing matches, so the
                ' Count check only skips the Sum.
                Dim tcgList As List(Of tarjeta_cupon_gastos) = linea.Pago_tarjeta.lst_TarjetaCuponGastos.FindAll(Function(x) x.tarjeta_percepcion_id = percepcion_id)

                If tcgList.Count > 0 Then
                    Total += tcgList.Sum(Function(x) x.importe)
                End If
            Next
            TLGlist = Me.lst_TarjetaLiquidacionGastos.FindAll(Function(x) x.tarjeta_percepcion_id = percepcion_id)
            If TLGlist.Count > 0 Then
                Total += TLGlist.Sum(Function(x) x.importe)
            End If
            Return Total
        End Get
    End Property

    ''' <summary>
    ''' Sums extra gastos whose gasto_tipo_id matches; an unknown type id gives 0.
    ''' </summary>
    Public ReadOnly Property v_TotalGastoExtra(ByVal tipo_gasto_id As Integer) As Decimal
        Get
            Dim Total As Decimal = 0
            Dim TLGEList As List(Of tarjeta_liquidacion_gastos_extra) = Me.lst_TarjetaLiquidacionGastosExtra.FindAll(Function(x) x.gasto_tipo_id = tipo_gasto_id)
            If TLGEList.Count > 0 Then
                Total += TLGEList.Sum(Function(x) x.importe)
            End If
            Return Total
        End Get
    End Property


    ''' <summary>
    ''' Not cached: every read runs FillListByConciliadas against the session connection. An unsaved
    ''' object (id 0) short-circuits to an empty list and reads as False.
    ''' </summary>
    Public ReadOnly Property vEstaConciliada() As Boolean
        Get
            Dim Lista As New List(Of tarjeta_liquidacion)
            Lista = FillListByConciliadas(Me.id, ClsVariablesSesion.Instancia.getConn)
            If Lista IsNot Nothing AndAlso Lista.Any Then Return True Else Return False
        End Get
    End Property

    ''' <summary>
    ''' Search used for listings. Results are always limited to branches of the session company,
    ''' through proceso.sucursal_id. The inner joins to proceso and tarjeta drop settlements with no
    ''' matching rows there, and results are ordered by card name, then pay date.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, Optional ByVal desde As Date = Nothing, Optional ByVal hasta As Date = Nothing, Optional ByVal tarjeta_id As Integer = Nothing, Optional ByVal nro_liquidacion As String = "", Optional ByVal nro_comercio As String = "") As List(Of tarjeta_liquidacion)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of tarjeta_liquidacion)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion t " & vbCrLf
                .CommandText &= "JOIN proceso p ON p.id=t.proceso_id " & vbCrLf
                .CommandText &= "JOIN tarjeta tr ON tr.id = t.tarjeta_id " & vbCrLf
                ' StringIdsSucursales is spliced in as text, so it must already be a
                ' comma-separated list of numbers or the SQL will not parse.
                .CommandText &= "WHERE p.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ") "
                ' Omitted Date arguments default to Date.MinValue, so the range filter applies
                ' only when both ends are supplied. BETWEEN is inclusive, and .Date drops any time
                ' part.
                If desde <> Nothing And hasta <> Nothing Then
                    .CommandText &= " AND t.fechapago BETWEEN ?desde AND ?hasta"
                    .Parameters.AddWithValue("?desde", desde.Date)
                    .Parameters.AddWithValue("?hasta", hasta.Date)
                End If
                ' The Optional Integer defaults to 0, and only positive ids filter.
                If tarjeta_id > 0 Then
                    .CommandText &= " AND t.tarjeta_id=?tarjeta_id"
                    .Parameters.AddWithValue("?tarjeta_id", tarjeta_id)
                End If
                ' LIKE receives the text unchanged, so without % or _ supplied by the caller it
                ' behaves as an exact match.
                If nro_liquidacion <> "" Then
                    .CommandText &= " AND t.nro_liquidacion LIKE ?nro_liquidacion"
                    .Parameters.AddWithValue("?nro_liquidacion", nro_liquidacion)
                End If
                If nro_comercio <> "" Then
                    .CommandText &= " AND t.nro_establecimiento LIKE ?nro_comercio"
                    .Parameters.AddWithValue("?nro_comercio", nro_comercio)
                End If
                .CommandText &= " ORDER BY tr.nombre, t.fechapago "

                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)

                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            FillListByFilter = Lista
        End Using
    End Function

    ''' <summary>
    ''' An empty id list skips the query and returns an empty list. Otherwise ids are inlined, e.g.
    ''' {3, 7} builds "3,7," and the trailing comma is removed to give "IN (3,7)".
    ''' </summary>
    Public Shared Function FillListByProcesoIds(ByVal ProcesoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of tarjeta_liquidacion)
            If ProcesoIDs.Count > 0 Then
                With cmd
                    Dim strProcesoIDs As String = ""
                    For Each procesoId As Integer In ProcesoIDs
                        strProcesoIDs &= procesoId & ","
                    Next
                    ' Safe only because the Count check guarantees at least one id; with an empty
                    ' string, Remove(-1) would throw.
                    strProcesoIDs = strProcesoIDs.Remove(strProcesoIDs.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion t " & vbCrLf
                    .CommandText &= " where proceso_id IN (" & strProcesoIDs & ")"

                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            FillListByProcesoIds = Lista
        End Using
    End Function

    ''' <summary>
    ''' Same inlined IN-list technique as FillListByProcesoIds, matching on the primary key; ids
    ''' with no row are silently absent from the result.
    ''' </summary>
    Public Shared Function FillListByIds(ByVal TarjetaLiquidacionIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of tarjeta_liquidacion)
            If TarjetaLiquidacionIDs.Count > 0 Then
                With cmd
                    Dim strTarjetaLiquidacionIDs As String = ""
                    For Each tarjetaLiquidacionId As Integer In TarjetaLiquidacionIDs
                        strTarjetaLiquidacionIDs &= tarjetaLiquidacionId & ","
                    Next
                    strTarjetaLiquidacionIDs = strTarjetaLiquidacionIDs.Remove(strTarjetaLiquidacionIDs.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion t " & vbCrLf
                    .CommandText &= " where id IN (" & strTarjetaLiquidacionIDs & ")"

                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            FillListByIds = Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns the settlement with this id only when its proceso_id appears among the libro_diario
    ''' entries referenced by banco_conciliacion. The result therefore has zero or one element, and
    ''' vEstaConciliada treats any element as "reconciled". Non-positive ids return an empty list
    ''' without querying.
    ''' </summary>
    Public Shared Function FillListByConciliadas(ByVal idTL As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of tarjeta_liquidacion)
            If idTL > 0 Then
                cmd.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion t " & vbCrLf
                cmd.CommandText &= " WHERE id = ?idTL " &
                                   "AND t.proceso_id IN " & vbCrLf &
                                   " (SELECT ld.proceso_id FROM banco_conciliacion bc " &
                                   "JOIN libro_diario ld ON ld.id = bc.libro_diario_id) "
                With cmd
                    .Parameters.AddWithValue("?idTL", idTL)
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Cuenta contable para conciliar los datos de la liquidación neta.
    ''' </summary>
    Dim _v_cuentaNeto As cuenta
    Public Property v_cuentaNeto As cuenta
        Get

            ' Lookup runs once. A new empty cuenta is cached first, so if no bank account matches,
            ' that empty cuenta is returned and the search is not repeated.
            If _v_cuentaNeto Is Nothing Then
                _v_cuentaNeto = New cuenta
                ' Joins the cached account catalogue with the branch-bank-account links, then
                ' keeps the accounts linked through tarjeta_empresa_banco to this card and to the
                ' session company.
                Dim cuentas = From c In ClsEnumerados.Instancia.Cuentas
                              Join bsc In ClsEnumerados.Instancia.lst_banco_sucursal_cuenta On c.id Equals bsc.cuenta_id
                              Select c, bsc
                Dim banco_bancarios = From b In cuentas
                                      Join teb In ClsEnumerados.Instancia.lst_tarjeta_empresa_banco On
                                              b.bsc.id Equals teb.banco_sucursal_cuenta_id
                                      Where teb.tarjeta_id = Me.tarjeta_id And
                                              teb.empresa_id = ClsVariablesSesion.Instancia.Empresa.id
                                      Select b.c

                ' With several matches, the first in catalogue order wins.
                If banco_bancarios.Count > 0 Then
                    _v_cuentaNeto = banco_bancarios.First
                End If
            End If
            Return _v_cuentaNeto
        End Get
        Set(value As cuenta)
            _v_cuentaNeto = value
        End Set
    End Property
    Dim _id As Integer = 0
    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property
    ''' <summary>
    ''' Dates use 1900-01-01 as the "unset" value here, in the constructor and in CargarFila, rather
    ''' than Nothing.
    ''' </summary>
    Dim _fecha As Date = CDate("1900-01-01 00:00:00")
    Public Property fecha As Date
        Get
            Return _fecha
        End Get
        Set(ByVal Value As Date)
            _fecha = Value
        End Set
    End Property
    Dim _fechapago As Date = CDate("1900-01-01 00:00:00")
    Public Property fechapago As Date
        Get
            Return _fechapago
        End Get
        Set(ByVal Value As Date)
            _fechapago = Value
        End Set
    End Property
    ''' <summary>
    ''' Kept only for the legacy column. The getter prefers the joined payment forms, and the setter
    ''' still stores the raw column value loaded by CargarFila.
    ''' </summary>
    <Obsolete("Ya no existe este campo. Ahora se usa una lista de pagos.")>
    Dim _tipo_pago As String = ""
    Public Property tipo_pago As String
        <Obsolete("Ya no existe este campo. Devuelve vFormasPago.")>
        Get
            ' Reading this triggers the lazy lstPago load. Once pagos exist, the value returned
            ' (and therefore written by Insert, Update, InsertUpdate and copied by Clone) is the
            ' vFormasPago string, not the stored field.
            If lstPago.Count > 0 Then
                Return Me.vFormasPago
            Else
                Return _tipo_pago
            End If
        End Get
        <Obsolete("Ya no existe este campo. Ahora se usa una lista de pagos.")>
        Set(ByVal Value As String)
            _tipo_pago = Value
        End Set
    End Property
    Dim _nro_establecimiento As String = ""
    Public Property nro_establecimiento As String
        Get
            Return _nro_establecimiento
        End Get
        Set(ByVal Value As String)
            _nro_establecimiento = Value
        End Set
    End Property
    Dim _nro_liquidacion As String = ""
    Public Property nro_liquidacion As String
        Get
            Return _nro_liquidacion
        End Get
        Set(ByVal Value As String)
            _nro_liquidacion = Value
        End Set
    End Property
    Dim _tarjeta_id As Integer = 0
    Public Property tarjeta_id As Integer
        Get
            Return _tarjeta_id
        End Get
        Set(ByVal Value As Integer)
            _tarjeta_id = Value
        End Set
    End Property
    Dim _proceso_id As Integer = 0
    Public Property proceso_id As Integer
        Get
            Return _proceso_id
        End Get
        Set(ByVal Value As Integer)
            _proceso_id = Value
        End Set
    End Property
    Dim _tarjeta_comercio_id As Integer = 0
    Public Property tarjeta_comercio_id As Integer
        Get
            Return _tarjeta_comercio_id
        End Get
        Set(ByVal Value As Integer)
            _tarjeta_comercio_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Row-state marker held only in memory: it is not in CAMPOS or any SQL here, and only Clone
    ''' copies it.
    ''' </summary>
    Dim _EstadoFila As Char
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property
    Dim _Proceso As proceso
    Public Property Proceso As proceso
        Get
            ' A non-positive proceso_id leaves a blank proceso cached, and it is not re-queried if
            ' proceso_id is set later.
            If _Proceso Is Nothing Then
                _Proceso = New proceso()
                If _proceso_id > 0 Then
                    _Proceso.FillByproceso(_proceso_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Proceso
        End Get
        Set(ByVal Value As proceso)
            _Proceso = Value
        End Set
    End Property
    Dim _Tarjeta As tarjeta
    Public Property Tarjeta As tarjeta
        Get
            If _Tarjeta Is Nothing Then
                _Tarjeta = New tarjeta()
                If _tarjeta_id > 0 Then
                    ' Resolved from the in-memory ClsEnumerados card list, not from the database.
                    Dim t = From tar In ClsEnumerados.Instancia.lst_tarjeta
                            Where tar.id = _tarjeta_id
                    If t.Count > 0 Then
                        _Tarjeta = t.First
                    End If
                End If
            End If
            Return _Tarjeta
        End Get
        Set(ByVal Value As tarjeta)
            _Tarjeta = Value
        End Set
    End Property
    Dim _TarjetaComercio As tarjeta_comercio
    Public Property TarjetaComercio As tarjeta_comercio
        Get
            If _TarjetaComercio Is Nothing Then
                _TarjetaComercio = New tarjeta_comercio()
                ' For an Integer, comparing with Nothing compares with 0, so any non-zero id is
                ' loaded.
                If _tarjeta_comercio_id <> Nothing Then
                    _TarjetaComercio.FillBytarjeta_comercio(_tarjeta_comercio_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _TarjetaComercio
        End Get
        Set(ByVal Value As tarjeta_comercio)
            _TarjetaComercio = Value
        End Set
    End Property
    Dim _Cheque As cheque
    <Obsolete("Utilizar la propiedad ChequeMovimiento. -> No, ahora hay una lista de pagos, por lo que pueden haber varios cheques.", False)>
    Public Property Cheque As cheque
        Get
            If _Cheque Is Nothing Then
                _Cheque = New cheque()
                ' Loads only for saved settlements whose tipo_pago reads as one of these two exact
                ' strings. Because tipo_pago prefers vFormasPago, a settlement with several pagos
                ' produces a joined string that matches neither, and this stays blank.
                If Me.id > 0 And (Me.tipo_pago = "CHEQUE TERCERO" OrElse Me.tipo_pago = "E-CHEQ CHEQUE TERCERO") Then
                    _Cheque.FillByTarjetaLiquidacion(Me.id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cheque
        End Get
        Set(ByVal value As cheque)
            _Cheque = value
        End Set
    End Property
    Dim _ChequeMovimiento As cheque_movimiento
    <Obsolete("Ahora se usa una lista de pagos, por lo que pueden haber muchos cheques.")>
    Public Property ChequeMovimiento As cheque_movimiento
        Get
            If _ChequeMovimiento Is Nothing Then
                _ChequeMovimiento = New cheque_movimiento()
                ' Loaded by settlement id regardless of payment form; an unsaved object keeps an
                ' empty cheque_movimiento.
                If Me.id > 0 Then
                    _ChequeMovimiento.FillByTarjeta_liquidacion(Me.id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _ChequeMovimiento
        End Get
        Set(ByVal value As cheque_movimiento)
            _ChequeMovimiento = value
        End Set
    End Property
    Dim _lst_TarjetaLiquidacionLinea As List(Of tarjeta_liquidacion_linea)
    Public Property lst_TarjetaLiquidacionLinea As List(Of tarjeta_liquidacion_linea)
        Get
            If _lst_TarjetaLiquidacionLinea Is Nothing Then
                ' Queried by Me.id at first read, even when id is 0. Setting id later does not
                ' refresh the cached list.
                _lst_TarjetaLiquidacionLinea = tarjeta_liquidacion_linea.FillListByTarjeta_liquidacion(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TarjetaLiquidacionLinea
        End Get
        Set(ByVal Value As List(Of tarjeta_liquidacion_linea))
            _lst_TarjetaLiquidacionLinea = Value
        End Set
    End Property
    Dim _lst_TarjetaLiquidacionGastos As List(Of tarjeta_liquidacion_gastos)
    Public Property lst_TarjetaLiquidacionGastos As List(Of tarjeta_liquidacion_gastos)
        Get
            If _lst_TarjetaLiquidacionGastos Is Nothing Then
                ' Same caching rule as the line list: loaded once by the id current at first read.
                _lst_TarjetaLiquidacionGastos = tarjeta_liquidacion_gastos.FillListByTarjeta_liquidacion(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TarjetaLiquidacionGastos
        End Get
        Set(ByVal Value As List(Of tarjeta_liquidacion_gastos))
            _lst_TarjetaLiquidacionGastos = Value
        End Set
    End Property
    Dim _lst_TarjetaLiquidacionGastosExtra As List(Of tarjeta_liquidacion_gastos_extra)
    Public Property lst_TarjetaLiquidacionGastosExtra As List(Of tarjeta_liquidacion_gastos_extra)
        Get
            If _lst_TarjetaLiquidacionGastosExtra Is Nothing Then
                ' Same caching rule: loaded once by the id current at first read.
                _lst_TarjetaLiquidacionGastosExtra = tarjeta_liquidacion_gastos_extra.FillListByTarjeta_liquidacion(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TarjetaLiquidacionGastosExtra
        End Get
        Set(ByVal Value As List(Of tarjeta_liquidacion_gastos_extra))
            _lst_TarjetaLiquidacionGastosExtra = Value
        End Set
    End Property
    Dim _lst_TarjetaLiquidacionAcreditacion As List(Of tarjeta_liquidacion_acreditacion)
    Public Property lst_TarjetaLiquidacionAcreditacion As List(Of tarjeta_liquidacion_acreditacion)
        Get
            If _lst_TarjetaLiquidacionAcreditacion Is Nothing Then
                ' Same caching rule: loaded once by the id current at first read.
                _lst_TarjetaLiquidacionAcreditacion = tarjeta_liquidacion_acreditacion.FillListByTarjeta_liquidacion(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TarjetaLiquidacionAcreditacion
        End Get
        Set(ByVal Value As List(Of tarjeta_liquidacion_acreditacion))
            _lst_TarjetaLiquidacionAcreditacion = Value
        End Set
    End Property

    Dim _lstPago As List(Of pago)
    Public Property lstPago As List(Of pago)
        Get
            ' Unlike the other lists, an unsaved object gets an empty list without querying. That
            ' empty list is cached, so after Insert assigns an id the pagos are not fetched unless
            ' the list is reset.
            If _lstPago Is Nothing Then
                _lstPago = New List(Of pago)
                If Me.id > 0 Then
                    _lstPago = pago.FillListByTarjeta_liquidacion(Me.id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstPago
        End Get
        Set
            _lstPago = Value
        End Set
    End Property

    ''' <summary>
    ''' Every SELECT here aliases the table as t to use this list, and CargarFila reads exactly
    ''' these column names. A new column must be added here, in CargarFila, in the three write
    ''' statements and in Clone.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "t.id,t.fecha,t.fechapago,t.tipo_pago,t.nro_establecimiento,t.nro_liquidacion,t.tarjeta_id,t.proceso_id,t.tarjeta_comercio_id"
        End Get
    End Property

    ''' <summary>
    ''' Assignments go through the property setters and repeat the field initialisers; none of the
    ''' lazy objects or lists is touched.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.fecha = CDate("1900-01-01 00:00:00")
        Me.fechapago = CDate("1900-01-01 00:00:00")
        Me.tipo_pago = ""
        Me.nro_establecimiento = ""
        Me.nro_liquidacion = ""
        Me.tarjeta_id = 0
        Me.proceso_id = 0
        Me.tarjeta_comercio_id = 0
    End Sub

    ''' <summary>
    ''' Unfiltered: returns every settlement row of every company, with no branch restriction as in
    ''' FillListByFilter.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of tarjeta_liquidacion)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion t"

                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            FillList = Lista
        End Using
    End Function

    ''' <summary>
    ''' Parameterised single-key lookups like this one and the next two return an empty list when
    ''' nothing matches; they never return Nothing.
    ''' </summary>
    Public Shared Function FillListByProceso(ByVal proceso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of tarjeta_liquidacion)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion t" & vbCrLf
                .CommandText &= "WHERE proceso_id = ?proceso_id"
                .Parameters.AddWithValue("?proceso_id", proceso_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            FillListByProceso = Lista
        End Using
    End Function

    Public Shared Function FillListByTarjetaComercio(ByVal tarjeta_comercio_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of tarjeta_liquidacion)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion t" & vbCrLf
                .CommandText &= "WHERE tarjeta_comercio_id = ?tarjeta_comercio_id"
                .Parameters.AddWithValue("?tarjeta_comercio_id", tarjeta_comercio_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            FillListByTarjetaComercio = Lista
        End Using
    End Function

    Public Shared Function FillListByTarjeta(ByVal tarjeta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of tarjeta_liquidacion)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion t" & vbCrLf
                .CommandText &= "WHERE tarjeta_id = ?tarjeta_id"
                .Parameters.AddWithValue("?tarjeta_id", tarjeta_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            FillListByTarjeta = Lista
        End Using
    End Function

    ''' <summary>
    ''' Each row produces a fresh object, so lazy caches are never shared between list elements. An
    ''' empty table leaves Lista unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_liquidacion))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim nuevotarjeta_liquidacion As New tarjeta_liquidacion
                CargarFila(Fila, nuevotarjeta_liquidacion)
                Lista.Add(nuevotarjeta_liquidacion)
            Next
        End If
    End Sub

    ''' <summary>
    ''' DBNull becomes the same defaults the constructor uses. Dates are round-tripped through
    ''' ToString and Date.Parse, which both use the current culture.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_liquidacion)
        If Fila.Item("id") IsNot DBNull.Value Then
            O.id = CInt(Fila.Item("id"))
        Else
            O.id = 0
        End If
        If Fila.Item("fecha") IsNot DBNull.Value Then
            O.fecha = Date.Parse(Fila.Item("fecha").ToString())
        Else
            O.fecha = CDate("1900-01-01 00:00:00")
        End If
        If Fila.Item("fechapago") IsNot DBNull.Value Then
            O.fechapago = Date.Parse(Fila.Item("fechapago").ToString())
        Else
            O.fechapago = CDate("1900-01-01 00:00:00")
        End If
        If Fila.Item("tipo_pago") IsNot DBNull.Value Then
            ' Goes through the tipo_pago setter, which only stores the legacy column value.
            O.tipo_pago = CStr(Fila.Item("tipo_pago"))
        Else
            O.tipo_pago = ""
        End If
        If Fila.Item("nro_establecimiento") IsNot DBNull.Value Then
            O.nro_establecimiento = CStr(Fila.Item("nro_establecimiento"))
        Else
            O.nro_establecimiento = ""
        End If
        If Fila.Item("nro_liquidacion") IsNot DBNull.Value Then
            O.nro_liquidacion = CStr(Fila.Item("nro_liquidacion"))
        Else
            O.nro_liquidacion = ""
        End If
        If Fila.Item("tarjeta_id") IsNot DBNull.Value Then
            O.tarjeta_id = CInt(Fila.Item("tarjeta_id"))
        Else
            O.tarjeta_id = 0
        End If
        If Fila.Item("proceso_id") IsNot DBNull.Value Then
            O.proceso_id = CInt(Fila.Item("proceso_id"))
        Else
            O.proceso_id = 0
        End If
        If Fila.Item("tarjeta_comercio_id") IsNot DBNull.Value Then
            O.tarjeta_comercio_id = CInt(Fila.Item("tarjeta_comercio_id"))
        Else
            ' Nothing assigned to an Integer is 0, so this matches the other id defaults.
            O.tarjeta_comercio_id = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Refills the scalar fields of this instance in place. When no row matches, the object is left
    ''' unchanged. Lazy objects and lists already cached are not cleared, so they may still reflect
    ''' the previous id.
    ''' </summary>
    Public Sub FillBytarjeta_liquidacion(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion t WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)

                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Shallow copy of the scalar fields and EstadoFila only. The clone starts with empty caches
    ''' and reloads related data by id on demand, and it shares no lists with the original.
    ''' </summary>
    Public Function Clone() As tarjeta_liquidacion
        Clone = New tarjeta_liquidacion
        Clone.id = Me.id
        Clone.fecha = Me.fecha
        Clone.fechapago = Me.fechapago
        Clone.tipo_pago = Me.tipo_pago
        Clone.nro_establecimiento = Me.nro_establecimiento
        Clone.nro_liquidacion = Me.nro_liquidacion
        Clone.tarjeta_id = Me.tarjeta_id
        Clone.proceso_id = Me.proceso_id
        Clone.EstadoFila = Me.EstadoFila
        Clone.tarjeta_comercio_id = Me.tarjeta_comercio_id
    End Function

    ''' <summary>
    ''' Opens a closed connection. When no transaction is passed, it opens, commits or rolls back
    ''' its own; a supplied transaction is left for the caller to commit. Errors are rethrown as a
    ''' plain Exception carrying only the message. On success the new auto-increment id is stored in
    ''' id and returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction

        Using cmd As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO tarjeta_liquidacion (fecha,fechapago,tipo_pago,nro_establecimiento,nro_liquidacion,tarjeta_id,proceso_id,tarjeta_comercio_id) VALUES (?fecha,?fechapago,?tipo_pago,?nro_establecimiento,?nro_liquidacion,?tarjeta_id,?proceso_id,?tarjeta_comercio_id)"
                cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0).Value = Me.fecha
                cmd.Parameters.Add("?fechapago", MySqlDbType.Date, 0).Value = Me.fechapago
                ' Reads the tipo_pago getter, so the value sent is vFormasPago whenever lstPago
                ' has entries.
                cmd.Parameters.Add("?tipo_pago", MySqlDbType.Enum, 0).Value = Me.tipo_pago
                cmd.Parameters.Add("?nro_establecimiento", MySqlDbType.VarChar, 30).Value = Me.nro_establecimiento
                cmd.Parameters.Add("?nro_liquidacion", MySqlDbType.VarChar, 30).Value = Me.nro_liquidacion
                cmd.Parameters.Add("?tarjeta_id", MySqlDbType.UInt32, 10).Value = Me.tarjeta_id
                cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10).Value = Me.proceso_id
                cmd.Parameters.Add("?tarjeta_comercio_id", MySqlDbType.UInt24, 5).Value = Me.tarjeta_comercio_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Runs after the Try, so on failure the exception has already propagated and id is
            ' left unchanged.
            Me.id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Same connection and transaction handling as Insert. It matches the row by id, and since
    ''' failures throw, the only value returned is True, even when no row had that id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction

        Using cmd As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE tarjeta_liquidacion SET fecha=?fecha,fechapago=?fechapago,tipo_pago=?tipo_pago,nro_establecimiento=?nro_establecimiento,nro_liquidacion=?nro_liquidacion,tarjeta_id=?tarjeta_id,proceso_id=?proceso_id,tarjeta_comercio_id=?tarjeta_comercio_id WHERE id=?id"
                cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
                cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0).Value = Me.fecha
                cmd.Parameters.Add("?fechapago", MySqlDbType.Date, 0).Value = Me.fechapago
                cmd.Parameters.Add("?tipo_pago", MySqlDbType.Enum, 0).Value = Me.tipo_pago
                cmd.Parameters.Add("?nro_establecimiento", MySqlDbType.VarChar, 30).Value = Me.nro_establecimiento
                cmd.Parameters.Add("?nro_liquidacion", MySqlDbType.VarChar, 30).Value = Me.nro_liquidacion
                cmd.Parameters.Add("?tarjeta_id", MySqlDbType.UInt32, 10).Value = Me.tarjeta_id
                cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10).Value = Me.proceso_id
                cmd.Parameters.Add("?tarjeta_comercio_id", MySqlDbType.UInt24, 5).Value = Me.tarjeta_comercio_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Upsert on the primary key: an id of 0 is sent as NULL so MySQL assigns a new id, while an
    ''' existing id inserts with that key or updates the row in place. Transaction handling matches
    ''' Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction

        Using cmd As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO tarjeta_liquidacion (id,fecha,fechapago,tipo_pago,nro_establecimiento,nro_liquidacion,tarjeta_id,proceso_id,tarjeta_comercio_id) VALUES (?id,?fecha,?fechapago,?tipo_pago,?nro_establecimiento,?nro_liquidacion,?tarjeta_id,?proceso_id,?tarjeta_comercio_id)" & vbCrLf &
                                  " ON DUPLICATE KEY UPDATE fecha=?fecha,fechapago=?fechapago,tipo_pago=?tipo_pago,nro_establecimiento=?nro_establecimiento,nro_liquidacion=?nro_liquidacion,tarjeta_id=?tarjeta_id,proceso_id=?proceso_id,tarjeta_comercio_id=?tarjeta_comercio_id"
                param = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' Comparing an Integer with Nothing tests for 0.
                If Me.id = Nothing Then param.Value = DBNull.Value Else param.Value = Me.id

                param = cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0)
                param.Value = Me.fecha

                param = cmd.Parameters.Add("?fechapago", MySqlDbType.Date, 0)
                param.Value = Me.fechapago

                param = cmd.Parameters.Add("?tipo_pago", MySqlDbType.Enum, 0)
                param.Value = Me.tipo_pago

                param = cmd.Parameters.Add("?nro_establecimiento", MySqlDbType.VarChar, 30)
                param.Value = Me.nro_establecimiento

                param = cmd.Parameters.Add("?nro_liquidacion", MySqlDbType.VarChar, 30)
                param.Value = Me.nro_liquidacion

                param = cmd.Parameters.Add("?tarjeta_id", MySqlDbType.UInt32, 10)
                param.Value = Me.tarjeta_id

                param = cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                param.Value = Me.proceso_id

                param = cmd.Parameters.Add("?tarjeta_comercio_id", MySqlDbType.UInt24, 5)
                param.Value = Me.tarjeta_comercio_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id is replaced only when the provider reports a positive generated id; otherwise the
            ' existing id is kept. The raw value is returned either way, so callers needing the
            ' row id should read id.
            If cmd.LastInsertedId() > 0 Then Me.id = cmd.LastInsertedId

            Return cmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Removes this row by id under the same transaction rules as Insert and returns True on
    ''' success; failures throw. The in-memory object and its caches are left as they were.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction

        Using cmd As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM tarjeta_liquidacion WHERE id=?id"
                cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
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
