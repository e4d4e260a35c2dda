' Models one row of the orden_linea table, joining column-backed fields with shared query helpers
' and derived display values. The shared Fill* functions build a SELECT from CAMPOS, run it
' through a MySqlDataAdapter, and turn each row into an instance via CargarLista and CargarFila,
' which hand the column mapping to dbTABLAS. Related objects (Orden, Proveedor, Usuario, the
' sucursales and the child lists) are loaded on first read, either from the database through the
' session connection or from the lists cached in ClsEnumerados, and then kept in private fields.
' Because of that caching, set the foreign-key ids before any related object is read. Insert,
' Update, InsertUpdate and Delete hand persistence to dbTABLAS, with an optional transaction.
Imports MySql.Data.MySqlClient
Imports System.ComponentModel
Imports modFunciones
Public Class orden_linea
    ''' <summary>
    ''' Values stored in the estado column. nuevoNroEnvio and nuevoNroRecepcion spell 'ENVIADA' and
    ''' 'RECIBIDA' as literals in their SQL, and vOrigen and vDestino compare against these
    ''' constants, so the literals and the constants have to stay in step.
    ''' </summary>
    Public Const INGRESADA As String = "INGRESADA"
    Public Const EN_LOGISTICA As String = "EN LOGISTICA"
    Public Const ENVIADA As String = "ENVIADA"
    Public Const RECIBIDA_ESTADO As String = "RECIBIDA"
    Public Const LISTA_PARA_ENTREGA As String = "LISTA PARA ENTREGA"
    Public Const ENTREGADA As String = "ENTREGADA"
    Public Const REINGRESADA As String = "REINGRESADA"

    ''' <summary>
    ''' When the line has extraordinary orders, the cost is the sum of those orders only, not the
    ''' whole orden. For example, a work with vSubTotalCosto 100 plus a material of 30 that belongs
    ''' to "TALLER" gives 130. A material with any other pertenece adds nothing. With no
    ''' extraordinary orders, the cost of the whole orden is used instead, and the taller variant is
    ''' chosen when the orden has a taller.
    ''' </summary>
    Public ReadOnly Property vCostoLinea As Decimal
        Get
            Dim total As Decimal = 0
            ' Reading lst_orden_extraordinaria here can run its lazy query the first time.
            If lst_orden_extraordinaria.Count > 0 Then
                For Each lnea In lst_orden_extraordinaria
                    If lnea.orden_trabajo_id > 0 Then
                        total += lnea.Orden_trabajo.vSubTotalCosto
                    End If
                    ' VB's And evaluates both operands, so Orden_material is read even when
                    ' orden_material_id is 0.
                    If lnea.orden_material_id > 0 And lnea.Orden_material.pertenece = "TALLER" Then
                        total += lnea.Orden_material.v_costo
                    End If
                Next
            Else
                ' v_Taller.id above 0 selects v_costoConTaller. Otherwise the plain v_costoTotal
                ' is used.
                If Orden.v_Taller.id > 0 Then
                    total = Orden.v_costoConTaller
                Else
                    total = Orden.v_costoTotal
                End If
            End If

            Return total
        End Get
    End Property

    Public ReadOnly Property v_costoTotal As Decimal
        Get
            Return Orden.v_costoTotal
        End Get
    End Property

    Public ReadOnly Property v_nro_comprobante_fill As String
        Get
            Return FuncUtiles.CerosAIzq(nro_comprobante, 8, 0, True)
        End Get
    End Property

    ''' <summary>
    ''' These pass-throughs read the lazy Proveedor and Usuario. If proveedor_id or usuario_id is 0,
    ''' or has no match in the cached lists, those getters return a freshly constructed empty
    ''' object, so these values come from its default fields.
    ''' </summary>
    Public ReadOnly Property v_proveedor As String
        Get
            Return Proveedor.v_ProveedorAyN
        End Get
    End Property

    Public ReadOnly Property v_proveedorLegajo As String
        Get
            Return Proveedor.legajo
        End Get
    End Property

    Public ReadOnly Property v_razonsocial As String
        Get
            Return Proveedor.razon_social
        End Get
    End Property

    Public ReadOnly Property vUsuario As String
        Get
            Return Usuario.ApeyNom
        End Get
    End Property

    Public ReadOnly Property v_nro_orden As String
        Get
            Return Orden.nro_orden
        End Get
    End Property

    Public ReadOnly Property v_productos As String
        Get
            Return Orden.v_Productos
        End Get
    End Property

    Public ReadOnly Property v_trabajos As String
        Get
            ' Each extraordinary line adds its work's trabajo plus a space. "A" and "B" give "A B ",
            ' with a trailing space. The value is returned through the property name.
            If lst_orden_extraordinaria.Count > 0 Then
                v_trabajos = ""
                For Each oe In lst_orden_extraordinaria
                    v_trabajos += oe.Orden_trabajo.Trabajo_precio.Trabajo.trabajo + " "
                Next
            Else
                ' Without extraordinary orders, the whole orden's work text is used as it is.
                v_trabajos = Orden.v_trabajos
            End If

        End Get
    End Property

    ''' <summary>
    ''' The client commitment date comes from the orden's fecha_compromiso.
    ''' </summary>
    Public ReadOnly Property v_fecha_compromiso_cliente As Date
        Get
            Return Orden.fecha_compromiso
        End Get
    End Property

    ''' <summary>
    ''' The taller commitment date comes from the orden's fecha_trabajo, not from fecha_compromiso.
    ''' </summary>
    Public ReadOnly Property v_fecha_compromiso_taller As Date
        Get
            Return Orden.fecha_trabajo
        End Get
    End Property
    ''' <summary>
    ''' Queries movements on its own, separate from lstMovimiento, and keeps the last element in the
    ''' order the query returns, without sorting by fechahora. When there are none, an empty
    ''' movimiento is cached, so movements saved afterwards are not seen by this instance.
    ''' </summary>
    <Obsolete("Usar lstMovimiento, ya que la relación es 1 a N, o bien vUltimoMovimiento")>
    Public ReadOnly Property movimiento As movimiento
        Get
            If _movimiento Is Nothing Then
                _movimiento = New movimiento
                ' Passes the connection first and the id second, which is the argument order
                ' movimiento.FillListByOrdenLinea takes.
                Dim movs = modEntities.movimiento.FillListByOrdenLinea(ClsVariablesSesion.Instancia.getConn, Me.id)
                If movs.Count > 0 Then
                    _movimiento = movs.Last
                End If
            End If
            Return _movimiento
        End Get
    End Property
    ''' <summary>
    ''' Picks the movement with the latest fechahora from the cached lstMovimiento. OrderBy is
    ''' stable, so when two movements share a timestamp, the one later in the list wins. With no
    ''' movements, a new empty movimiento is returned each time and is not cached.
    ''' </summary>
    Public ReadOnly Property vUltimoMovimiento As movimiento
        Get
            If lstMovimiento.Count > 0 Then
                Return lstMovimiento.OrderBy(Function(x) x.fechahora).Last
            Else
                Return New movimiento
            End If
        End Get
    End Property
    Private _movimiento As movimiento

    ''' <summary>
    ''' On first read this returns the same list instance as lst_orden_extraordinaria, so items
    ''' added through either property show up in both until the setter assigns a different list.
    ''' </summary>
    Public Property v_lstOrdenExtraordNuevas As List(Of orden_extraordinaria)
        Get
            If Me._v_lstOrdenExtraordNuevas Is Nothing Then
                Me._v_lstOrdenExtraordNuevas = lst_orden_extraordinaria
            End If
            Return Me._v_lstOrdenExtraordNuevas
        End Get
        Set(value As List(Of orden_extraordinaria))
            Me._v_lstOrdenExtraordNuevas = value
        End Set
    End Property
    Private _v_lstOrdenExtraordNuevas As List(Of orden_extraordinaria)


    ''' <summary>
    ''' The sucursal names come from the lazy SucursalOrigen and Sucursal. Each of those falls back
    ''' to an empty sucursal when its id is 0 or has no match.
    ''' </summary>
    Public ReadOnly Property vSucursalOrigen As String
        Get
            Return SucursalOrigen.nombre
        End Get
    End Property

    Public ReadOnly Property vSucursalDestino As String
        Get
            Return Sucursal.nombre
        End Get
    End Property

    Public ReadOnly Property vProveedor As String
        Get
            Return Proveedor.razon_social
        End Get
    End Property

    ''' <summary>
    ''' A received line tied to a proveedor shows the proveedor as its origin. For example, estado
    ''' "RECIBIDA" with proveedor_id 5 returns that proveedor's razon_social. Every other
    ''' combination, including "RECIBIDA" with no proveedor, returns the origin sucursal's name.
    ''' </summary>
    Public ReadOnly Property vOrigen As String
        Get
            If proveedor_id > 0 And estado = orden_linea.RECIBIDA_ESTADO Then
                Return vProveedor
            Else
                Return vSucursalOrigen
            End If
        End Get
    End Property

    ''' <summary>
    ''' The mirror of vOrigen: only an "ENVIADA" line with a proveedor shows the proveedor as its
    ''' destination. Every other line shows the destination sucursal.
    ''' </summary>
    Public ReadOnly Property vDestino As String
        Get
            If proveedor_id > 0 And estado = orden_linea.ENVIADA Then
                Return vProveedor
            Else
                Return vSucursalDestino
            End If
        End Get
    End Property

    ''' <summary>
    ''' Nothing here loads the reception line; callers assign it. When it has not been assigned, a
    ''' blank orden_linea is created and cached, and its id of 0 is what vUsuarioRecepcion,
    ''' vNroRecepcion and vDiasRecepcion read as "no reception".
    ''' </summary>
    Public Property vOrdenLineaRecepcion As orden_linea
        Get
            If Me._vOrdenLineaRecepcion Is Nothing Then
                Me._vOrdenLineaRecepcion = New orden_linea
            End If
            Return Me._vOrdenLineaRecepcion
        End Get
        Set(value As orden_linea)
            Me._vOrdenLineaRecepcion = value
        End Set
    End Property
    Private _vOrdenLineaRecepcion As orden_linea

    Public ReadOnly Property vFechaRecepcion As String
        Get
            ' A fechahora equal to the default value that dbCOLUMNS reports for Date means no
            ' reception date and yields an empty string. Any other value is formatted with the
            ' general "g" pattern, which gives a short date plus a short time. IIf evaluates both
            ' branches before choosing one.
            Return IIf(vOrdenLineaRecepcion.fechahora = dbCOLUMNS.getDefaultValue(vOrdenLineaRecepcion.fechahora.GetType), "", vOrdenLineaRecepcion.fechahora.ToString("g"))
        End Get
    End Property

    Public ReadOnly Property vUsuarioRecepcion As String
        Get
            If vOrdenLineaRecepcion.id = 0 Then
                Return ""
            Else
                Return vOrdenLineaRecepcion.vUsuario
            End If
        End Get
    End Property
    Public ReadOnly Property vNroRecepcion As String
        Get
            If vOrdenLineaRecepcion.id = 0 Then
                Return ""
            Else
                Return vOrdenLineaRecepcion.nro_comprobante
            End If
        End Get
    End Property
    ''' <summary>
    ''' Counts whole days from this line's fechahora up to the reception's fechahora. If no
    ''' reception is set, it counts up to ClsMain.FechaHoy. A line dated ten days before FechaHoy,
    ''' with no reception, returns 10. The result is negative if the end date comes earlier.
    ''' </summary>
    Public ReadOnly Property vDiasRecepcion As Long
        Get
            Dim fechaHoy = ClsMain.FechaHoy
            If vOrdenLineaRecepcion.id > 0 Then
                fechaHoy = vOrdenLineaRecepcion.fechahora
            End If
            Return DateDiff(DateInterval.Day, fechahora, fechaHoy)
        End Get
    End Property

    ''' <summary>
    ''' Both public variants share vCaracteristicaRetraso and differ only in the caracteristica type
    ''' string they pass.
    ''' </summary>
    Public Shared ReadOnly Property vCaracteristicaRetrasoTaller(dias As Integer) As caracteristica
        Get
            Return vCaracteristicaRetraso(dias, "ORDEN RETRASO.TALLER")
        End Get
    End Property
    Public Shared ReadOnly Property vCaracteristicaRetrasoSucursal(dias As Integer) As caracteristica
        Get
            Return vCaracteristicaRetraso(dias, "ORDEN RETRASO.SUCURSAL")
        End Get
    End Property
    ''' <summary>
    ''' Finds the largest recordatorio threshold that dias has reached. For thresholds 3, 7 and 15,
    ''' dias 10 skips 15 and returns the 7 entry. Entries with recordatorio 0 are never chosen. If
    ''' no threshold is reached, for example dias 2, a new empty caracteristica is returned rather
    ''' than Nothing.
    ''' </summary>
    Private Shared ReadOnly Property vCaracteristicaRetraso(dias As Integer, tipoCar As String) As caracteristica
        Get
            Dim lst = caracteristica.getCaracteristicas(tipoCar, False, False, True)
            Dim car = lst.OrderByDescending(Function(x) x.recordatorio).ToList.Find(Function(x) x.recordatorio <> 0 And dias >= x.recordatorio)
            If car IsNot Nothing Then
                Return car
            Else
                Return New caracteristica
            End If
        End Get
    End Property


    ''' <summary>
    ''' Clone copies the row through dbTABLAS. Here the extraordinary orders are then cloned one by
    ''' one into a new list, so editing them on the copy leaves the source list untouched. Reading
    ''' the source list can trigger its lazy query.
    ''' </summary>
    Public Function CloneAll() As orden_linea
        Dim oLinea = Clone()
        oLinea.lst_orden_extraordinaria = lst_orden_extraordinaria.Select(Function(x) x.Clone()).ToList()
        Return oLinea
    End Function

    ''' <summary>
    ''' The next shipment number is the highest nro_comprobante among this sucursal's "ENVIADA"
    ''' lines plus one. For example, a highest value of 41 gives 42.
    ''' </summary>
    Public Shared Function nuevoNroEnvio(sucursalId As Integer, ByRef _Conexion As MySqlConnection) As Integer
        Using cmd As New MySqlCommand
            cmd.CommandText = "SELECT MAX(o.nro_comprobante) + 1 as nuevoNroEnvio " _
                + "FROM orden_linea o " _
                + "WHERE o.estado = 'ENVIADA' AND o.sucursal_id=?sucursalId"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("?sucursalId", sucursalId)
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                Dim dr = dt.Rows(0)
                ' MAX over zero rows yields NULL, which skips this return and falls through to 1.
                If dr("nuevoNroEnvio") IsNot System.DBNull.Value Then
                    Return dr("nuevoNroEnvio")
                End If
            End If
        End Using
        ' The first shipment of a sucursal is numbered 1.
        Return 1
    End Function

    ''' <summary>
    ''' Reception numbers are counted per sucursal over "RECIBIDA" lines, independently of shipment
    ''' numbers. An empty set again starts at 1.
    ''' </summary>
    Public Shared Function nuevoNroRecepcion(sucursalId As Integer, ByRef _Conexion As MySqlConnection) As Integer
        Using cmd As New MySqlCommand
            cmd.CommandText = "SELECT MAX(o.nro_comprobante) + 1 as nuevoNroRecepcion " _
                + "FROM orden_linea o " _
                + "WHERE o.estado = 'RECIBIDA' AND o.sucursal_id=?sucursalId"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("?sucursalId", sucursalId)
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                Dim dr = dt.Rows(0)
                If dr("nuevoNroRecepcion") IsNot System.DBNull.Value Then
                    Return dr("nuevoNroRecepcion")
                End If
            End If
        End Using
        Return 1
    End Function

    ''' <summary>
    ''' Returns lines whose fechahora falls within the two dates, both inclusive, optionally
    ''' narrowed by sucursal, estados and proveedor. Each optional filter is skipped at its default.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection _
                                           , desde As Date, hasta As Date _
                                           , Optional sucursal_id As Integer = 0 _
                                           , Optional lstEstados As List(Of String) = Nothing _
                                           , Optional proveedor_id As Integer = 0) As List(Of orden_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of orden_linea)
            With cmd
                .CommandText = "SELECT " + CAMPOS + " FROM orden_linea o" + vbCrLf
                ' Only the date parts are compared, so any time of day on hasta still falls inside
                ' the range, and times passed in desde and hasta are dropped.
                .CommandText += " WHERE DATE(o.fechahora) BETWEEN ?desde AND ?hasta"
                .Parameters.AddWithValue("?desde", desde.Date)
                .Parameters.AddWithValue("?hasta", hasta.Date)
                ' A line matches a sucursal if it is either the destination or the origin.
                If sucursal_id <> 0 Then
                    .CommandText += " AND (o.sucursal_id=?sucursal_id OR o.sucursal_origen_id=?sucursal_id)"
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                Else
                    ' With no sucursal given, the session company's id list is written straight
                    ' into the SQL text for both columns, so lines whose either end belongs to the
                    ' company are returned.
                    .CommandText += " AND (o.sucursal_id IN (" + ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales + ")" _
                        + " OR o.sucursal_origen_id IN (" + ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales + "))"
                End If
                ' Nothing or an empty list means no state filter. Each state is bound separately as
                ' ?estado0, ?estado1 and so on.
                If lstEstados IsNot Nothing AndAlso lstEstados.Count > 0 Then
                    ' For example, the list "ENVIADA", "RECIBIDA" produces "o.estado IN
                    ' (?estado0,?estado1)".
                    .CommandText += " AND o.estado IN (" + String.Join(",", lstEstados.Select(Function(x, i) "?estado" & i)) + ")"
                    For i = 0 To lstEstados.Count - 1
                        .Parameters.AddWithValue("?estado" & i, lstEstados(i))
                    Next
                End If
                If proveedor_id > 0 Then
                    .CommandText += " AND o.proveedor_id=?proveedor_id"
                    .Parameters.AddWithValue("?proveedor_id", proveedor_id)
                End If
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Finds the lines with a given estado and nro_comprobante inside one sucursal. A sucursal is
    ''' always part of the WHERE clause.
    ''' </summary>
    Public Shared Function FillListByEstadoComprobante(ByRef _Conexion As MySqlConnection _
                                           , estado As String _
                                           , nro_comprobante As String _
                                           , Optional proveedor_id As Integer = 0 _
                                           , Optional sucursal_id As Integer = 0) As List(Of orden_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of orden_linea)
            With cmd
                .CommandText = "SELECT " + CAMPOS + " FROM orden_linea o" + vbCrLf
                ' The ?sucursal_id placeholder is always present, so both branches below must bind
                ' it.
                .CommandText += " WHERE estado=?estado AND nro_comprobante=?nro_comprobante AND sucursal_id=?sucursal_id"
                .Parameters.AddWithValue("?estado", estado)
                .Parameters.AddWithValue("?nro_comprobante", nro_comprobante)
                If proveedor_id > 0 Then
                    .CommandText += " AND proveedor_id=?proveedor_id"
                    .Parameters.AddWithValue("?proveedor_id", proveedor_id)
                End If
                ' When an explicit sucursal is given and proveedor_id is 0, lines with a proveedor
                ' are excluded. When neither is given, the session sucursal is used and no
                ' proveedor condition is added, so lines with and without a proveedor both match.
                If sucursal_id > 0 Then
                    If proveedor_id = 0 Then
                        .CommandText += " AND ISNULL(proveedor_id)"
                    End If
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                Else
                    .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                End If
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' An empty id list returns an empty list without touching the database.
    ''' </summary>
    Public Shared Function FillListByIds(OrdenLineaIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of orden_linea)
            If OrdenLineaIDs.Count > 0 Then
                With cmd
                    Dim strIDsOrdenLinea = ""
                    For Each oLineaId In OrdenLineaIDs
                        strIDsOrdenLinea += oLineaId & ","
                    Next
                    ' Drops the trailing comma: ids 4 and 9 build "4,9," and become "4,9".
                    strIDsOrdenLinea = strIDsOrdenLinea.Remove(strIDsOrdenLinea.Length - 1)
                    .CommandText = "SELECT " + CAMPOS + " FROM orden_linea o " + vbCrLf _
                    + " where o.id IN (" + strIDsOrdenLinea + ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    da.Fill(dt)
                    CargarLista(dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Matches on orden_id rather than id. The loop variable holds orden ids despite its name.
    ''' </summary>
    Public Shared Function FillListByOrdenIds(OrdenIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of orden_linea)
            If OrdenIDs.Count > 0 Then
                With cmd
                    Dim strIDs = ""
                    For Each oLineaId In OrdenIDs
                        strIDs += oLineaId & ","
                    Next
                    strIDs = strIDs.Remove(strIDs.Length - 1)
                    .CommandText = "SELECT " + CAMPOS + " FROM orden_linea o " + vbCrLf _
                    + " where o.orden_id IN (" + strIDs + ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    da.Fill(dt)
                    CargarLista(dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Loads each distinct orden referenced by the lines once, using the session connection rather
    ''' than a passed one, and then lets orden.CargarRelaciones work with those ordenes, the
    ''' proveedor and these lines. An empty input returns an empty list without any query.
    ''' </summary>
    Public Shared Function CargarRelaciones(ByRef lstOL As List(Of orden_linea), Optional Proveedor As proveedor = Nothing) As List(Of orden)
        Dim ordenes As New List(Of orden)
        If lstOL.Count > 0 Then
            ' Distinct keeps an orden shared by several lines from being requested more than once.
            Dim ordenesIds = lstOL.Select(Function(x) x.orden_id).Distinct.ToList
            ordenes = orden.FillListByIds(ordenesIds, ClsVariablesSesion.Instancia.getConn)
            orden.CargarRelaciones(ordenes, Proveedor, lstOL)
        End If
        Return ordenes
    End Function

    ''' <summary>
    ''' Same flow as CargarRelaciones, but each flag is forwarded positionally to
    ''' orden.CargarRelacionesAlgunas, so the argument order there must match. All flags default to
    ''' False.
    ''' </summary>
    Public Shared Function CargarRelacionesAlgunas(ByRef lstOL As List(Of orden_linea),
                Optional ByVal Proveedor As proveedor = Nothing,
                Optional ByVal cargarClienteVeh As Boolean = False,
                Optional ByVal cargarProductos As Boolean = False,
                Optional ByVal cargarPropiedadesProd As Boolean = False,
                Optional ByVal cargarTrabajos As Boolean = False,
                Optional ByVal cargarMateriales As Boolean = False,
                Optional ByVal cargarComunicaciones As Boolean = False,
                Optional ByVal cargarCaracteristicas As Boolean = False,
                Optional ByVal cargarFacturas As Boolean = False) As List(Of orden)
        Dim ordenes As New List(Of orden)
        If lstOL.Count > 0 Then
            Dim ordenesIds = lstOL.Select(Function(x) x.orden_id).Distinct.ToList
            ordenes = orden.FillListByIds(ordenesIds, ClsVariablesSesion.Instancia.getConn)
            orden.CargarRelacionesAlgunas(ordenes, Proveedor, lstOL, cargarClienteVeh, cargarProductos, cargarPropiedadesProd, cargarTrabajos,
                                          cargarMateriales, cargarComunicaciones, cargarCaracteristicas, cargarFacturas)
        End If
        Return ordenes
    End Function

    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property
    Public Property fechahora As Date
        Get
            Return _fechahora
        End Get
        Set(value As Date)
            _fechahora = value
        End Set
    End Property
    Public Property estado As String
        Get
            Return _estado
        End Get
        Set(value As String)
            _estado = value
        End Set
    End Property
    Public Property recibida As Boolean
        Get
            Return _recibida
        End Get
        Set(value As Boolean)
            _recibida = value
        End Set
    End Property
    Public Property nro_comprobante As Integer
        Get
            Return _nro_comprobante
        End Get
        Set(value As Integer)
            _nro_comprobante = value
        End Set
    End Property
    Public Property proveedor_id As Integer
        Get
            Return _proveedor_id
        End Get
        Set(value As Integer)
            _proveedor_id = value
        End Set
    End Property
    Public Property orden_id As Integer
        Get
            Return _orden_id
        End Get
        Set(value As Integer)
            _orden_id = value
        End Set
    End Property
    Public Property usuario_id As Integer
        Get
            Return _usuario_id
        End Get
        Set(value As Integer)
            _usuario_id = value
        End Set
    End Property
    Public Property comunicacion_linea_id As Integer
        Get
            Return _comunicacion_linea_id
        End Get
        Set(value As Integer)
            _comunicacion_linea_id = value
        End Set
    End Property
    Public Property sucursal_id As Integer
        Get
            Return _sucursal_id
        End Get
        Set(value As Integer)
            _sucursal_id = value
        End Set
    End Property
    Public Property sucursal_origen_id As Integer
        Get
            Return _sucursal_origen_id
        End Get
        Set(value As Integer)
            _sucursal_origen_id = value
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
    ''' <summary>
    ''' The first read always runs FillByorden with the stored orden_id, even when that id is 0. The
    ''' result is then cached, so changing orden_id afterwards does not reload it unless Orden is
    ''' set again.
    ''' </summary>
    Public Property Orden As orden
        Get
            If _Orden Is Nothing Then
                _Orden = New orden
                _Orden.FillByorden(Me._orden_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Orden
        End Get
        Set(value As orden)
            _Orden = value
        End Set
    End Property
    ''' <summary>
    ''' The proveedor is resolved from the cached ClsEnumerados list, not from the database. A
    ''' missing or zero id leaves an empty proveedor, which is cached like a real one.
    ''' </summary>
    Public Property Proveedor As proveedor
        Get
            If _Proveedor Is Nothing Then
                _Proveedor = New proveedor
                If proveedor_id > 0 Then
                    Dim p = ClsEnumerados.Instancia.lst_Proveedor.Find(Function(x) x.id = proveedor_id)
                    If p IsNot Nothing Then
                        _Proveedor = p
                    End If
                End If
            End If
            Return _Proveedor
        End Get
        Set(value As proveedor)
            _Proveedor = value
        End Set
    End Property
    ''' <summary>
    ''' The user is resolved the same way, from the cached ClsEnumerados user list.
    ''' </summary>
    Public Property Usuario As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If usuario_id > 0 Then
                    Dim p = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_id)
                    If p IsNot Nothing Then
                        _Usuario = p
                    End If
                End If
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property
    ''' <summary>
    ''' Queries the database only when comunicacion_linea_id is above 0. Otherwise it returns and
    ''' caches an empty object.
    ''' </summary>
    Public Property Comunicacion_Linea As comunicacion_linea
        Get
            If _comunicacion_linea Is Nothing Then
                _comunicacion_linea = New comunicacion_linea
                If comunicacion_linea_id > 0 Then
                    _comunicacion_linea.FillBycomunicacion_linea(Me.comunicacion_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _comunicacion_linea
        End Get
        Set(value As comunicacion_linea)
            _comunicacion_linea = value
        End Set
    End Property
    ''' <summary>
    ''' Sucursal is the destination and SucursalOrigen is the origin. Both look in the same cached
    ''' sucursal list, each by its own id.
    ''' </summary>
    Public Property Sucursal As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                If sucursal_id > 0 Then
                    Dim p = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = sucursal_id)
                    If p IsNot Nothing Then
                        _Sucursal = p
                    End If
                End If
            End If
            Return _Sucursal
        End Get
        Set(value As sucursal)
            _Sucursal = value
        End Set
    End Property
    Public Property SucursalOrigen As sucursal
        Get
            If _SucursalOrigen Is Nothing Then
                _SucursalOrigen = New sucursal
                If sucursal_origen_id > 0 Then
                    Dim p = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = sucursal_origen_id)
                    If p IsNot Nothing Then
                        _SucursalOrigen = p
                    End If
                End If
            End If
            Return _SucursalOrigen
        End Get
        Set(value As sucursal)
            _SucursalOrigen = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike lstMovimiento, this queries even when id is 0, as happens on a line not yet inserted.
    ''' </summary>
    Public Property lst_orden_extraordinaria As List(Of orden_extraordinaria)
        Get
            If _lst_orden_extraordinaria Is Nothing Then
                _lst_orden_extraordinaria = modEntities.orden_extraordinaria.FillListByOrden_linea(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_orden_extraordinaria
        End Get
        Set(value As List(Of orden_extraordinaria))
            _lst_orden_extraordinaria = value
        End Set
    End Property
    ''' <summary>
    ''' A line without an id gets an empty list and no query. That list stays cached after Insert
    ''' assigns an id, until the property is set again.
    ''' </summary>
    Public Property lstMovimiento As List(Of movimiento)
        Get
            If _lstMovimiento Is Nothing Then
                _lstMovimiento = New List(Of movimiento)
                If Me.id > 0 Then
                    _lstMovimiento = modEntities.movimiento.FillListByOrdenLinea(ClsVariablesSesion.Instancia.getConn, Me.id)
                End If
            End If
            Return _lstMovimiento
        End Get
        Set(value As List(Of movimiento))
            _lstMovimiento = value
        End Set
    End Property
    ''' <summary>
    ''' Same caching rule as lstMovimiento.
    ''' </summary>
    Public Property lstMovimientoCantidad As List(Of movimiento_cantidad)
        Get
            If _lstMovimientoCantidad Is Nothing Then
                _lstMovimientoCantidad = New List(Of movimiento_cantidad)
                If Me.id > 0 Then
                    ' movimiento_cantidad takes the id first and the connection second, the
                    ' reverse of movimiento's loader.
                    _lstMovimientoCantidad = movimiento_cantidad.FillListByOrdenLinea(Me.id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstMovimientoCantidad
        End Get
        Set(value As List(Of movimiento_cantidad))
            _lstMovimientoCantidad = value
        End Set
    End Property
#Region "generador de código"
    ''' <summary>
    ''' The table name is returned through the property name. Every other member in this region, and
    ''' every dbTABLAS call in the class, keys off it.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Dim mTabla As String = "orden_linea"
            tabla = mTabla
        End Get
    End Property
    ''' <summary>
    ''' FillList and several queries below use this value as the table alias, while their WHERE
    ''' clauses name the alias o, so the two must agree.
    ''' </summary>
    Protected Shared ReadOnly Property prefijo As String
        Get
            prefijo = dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            lstColumnas = dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            misColumnas = dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    ''' <summary>
    ''' The column list is fetched from dbTABLAS on each access and opens every SELECT in this
    ''' class, so the query results carry whatever columns CargarFila maps.
    ''' </summary>
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            CAMPOS = dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Each instance, including the blank ones created by the lazy getters and by CargarLista, goes
    ''' through dbTABLAS.Nuevo.
    ''' </summary>
    Public Sub New()


        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    ''' <summary>
    ''' Returns every row of the table without any filter.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of orden_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of orden_linea)
            With cmd
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' The only list query here with an explicit order, oldest fechahora first.
    ''' </summary>
    Public Shared Function FillListByOrden(ByVal orden_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of orden_linea)
            With cmd
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo + vbCrLf
                .CommandText += "WHERE o.orden_id = ?orden_id ORDER BY o.fechahora ASC"
                .Parameters.AddWithValue("?orden_id", orden_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using

    End Function
    Public Shared Function FillListByProveedor(ByVal proveedor_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of orden_linea)
            With cmd
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo + vbCrLf
                .CommandText += "WHERE o.proveedor_id = ?proveedor_id"
                .Parameters.AddWithValue("?proveedor_id", proveedor_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using

    End Function
    Public Shared Function FillListByUsuario(ByVal usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of orden_linea)
            With cmd
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo + vbCrLf
                .CommandText += "WHERE o.usuario_id = ?usuario_id"
                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using

    End Function
    ''' <summary>
    ''' Adds one new instance per row, in row order, to the caller's list. Rows are appended, so
    ''' anything already in Lista stays.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of orden_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New orden_linea
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As orden_linea)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    ''' <summary>
    ''' Fills this instance from the first row with the given orden_id. With no ORDER BY, which row
    ''' comes first is up to the database, and when nothing matches the instance keeps its current
    ''' values.
    ''' </summary>
    Public Sub FillByorden(ByVal orden_id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo + vbCrLf
                .CommandText += " WHERE orden_id=?orden_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("orden_id", orden_id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Like FillByorden, only the first matching row is loaded into this instance.
    ''' </summary>
    Public Sub FillByComunicacionLinea(ByVal comunicacion_linea_id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of orden_linea)
            With cmd
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo + vbCrLf
                .CommandText += "WHERE o.comunicacion_linea_id = ?comunicacion_linea_id"
                .Parameters.AddWithValue("?comunicacion_linea_id", comunicacion_linea_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Loads by primary key. A missing id leaves the instance unchanged, so callers can check id
    ''' afterwards.
    ''' </summary>
    Public Sub FillByOrden_linea(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo + vbCrLf
                .CommandText += " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Creates a new instance and lets dbTABLAS.Clone copy this one into it. Use CloneAll to also
    ''' copy the extraordinary orders.
    ''' </summary>
    Public Function Clone() As orden_linea
        Dim O As New orden_linea
        dbTABLAS.Clone(Me, tabla, O)
        Return O
    End Function
    ''' <summary>
    ''' The id returned by dbTABLAS.Insert is written back, so later Update or Delete calls on this
    ''' instance target the new row.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' A returned id of 0 or less leaves the current id as it is, so this method then returns the
    ''' id the instance already had.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim newId = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If newId > 0 Then
            Me.id = newId
        End If
        Return Me.id
    End Function

    ''' <summary>
    ''' Delegates to dbTABLAS with the same optional transaction as Insert and Update.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Column backing fields, read and written through the public properties above.
    ''' </summary>
    Private _id As Int32
    Private _fechahora As Date
    Private _estado As String
    Private _recibida As Boolean
    Private _nro_comprobante As Int32
    Private _proveedor_id As Int32
    Private _orden_id As Int32
    Private _usuario_id As Int32
    Private _comunicacion_linea_id As Int32
    Private _sucursal_id As Int32
    Private _sucursal_origen_id As Int32
    Private _EstadoFila As Char
    ''' <summary>
    ''' Related objects and child lists stay Nothing until their property is first read or assigned.
    ''' Nothing means "not loaded yet", not "none exists".
    ''' </summary>
    Private _Orden As orden
    Private _Proveedor As proveedor
    Private _Usuario As usuario
    Private _comunicacion_linea As comunicacion_linea
    Private _Sucursal As sucursal
    Private _SucursalOrigen As sucursal
    Private _lst_orden_extraordinaria As List(Of orden_extraordinaria)
    Private _lstMovimiento As List(Of movimiento)
    Private _lstMovimientoCantidad As List(Of movimiento_cantidad)
End Class
