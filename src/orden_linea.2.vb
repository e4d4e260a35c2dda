' Loads, numbers and saves orden_linea rows of a MySQL table, turning each result row into an
' orden_linea object. Every query builds a MySqlCommand, fills a DataTable through a
' MySqlDataAdapter and hands it to CargarLista, which creates one object per row and lets
' dbTABLAS.CargarFila copy the columns in. Insert, update, clone and delete likewise delegate to
' dbTABLAS, keyed by the table name. Related objects (orden, proveedor, usuario, sucursal,
' comunicacion_linea and the movement and extraordinaria lists) load lazily in property getters
' the first time they are read, either from shared lists in ClsEnumerados or by a query on the
' session connection, and stay cached in their backing fields.
Imports MySql.Data.MySqlClient
Imports modFunciones
Imports modRecursos

Partial Public Class orden_linea
    ''' <summary>
    ''' Returns one more than the highest nro_comprobante among this branch's lines in the ENVIADA
    ''' state, so numbering runs per branch and per state; e.g. existing numbers 4 and 9 give 10.
    ''' ENVIADA is written into the SQL text as a quoted literal, while the branch id goes in as a
    ''' parameter.
    ''' </summary>
    Public Shared Function nuevoNroEnvio(sucursalId As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As Integer
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT MAX(o.nro_comprobante) + 1 as nuevoNroEnvio FROM orden_linea o WHERE o.estado = '" & ENVIADA & "' AND o.sucursal_id=?sucursalId"
                .Connection = _Conexion
                .Parameters.AddWithValue("?sucursalId", sucursalId)

                Dim da = New MySqlDataAdapter(cmd)
                Dim Dt = New DataTable
                da.Fill(Dt)

                If Dt.Rows.Count > 0 Then
                    Dim Fila = Dt.Rows(0)
                    If Not Fila("nuevoNroEnvio") Is DBNull.Value Then
                        ' The cell holds an Object, and returning it from an Integer function
                        ' converts it implicitly.
                        Return Fila("nuevoNroEnvio")
                    End If
                End If
            End With
        End Using
        ' Reached both when no row comes back and when MAX over no rows yields NULL, so a branch's
        ' first voucher is numbered 1.
        Return 1
    End Function

    ''' <summary>
    ''' Same scheme as nuevoNroEnvio but over lines in the RECIBIDA_ESTADO state, so received lines
    ''' keep their own sequence per branch; e.g. received numbers 1 to 3 give 4, however high the
    ''' sent numbers are.
    ''' </summary>
    Public Shared Function nuevoNroRecepcion(sucursalId As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As Integer
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT MAX(o.nro_comprobante) + 1 as nuevoNroRecepcion FROM orden_linea o WHERE o.estado = '" & RECIBIDA_ESTADO & "' AND o.sucursal_id=?sucursalId"
                .Connection = _Conexion
                .Parameters.AddWithValue("?sucursalId", sucursalId)

                Dim da = New MySqlDataAdapter(cmd)
                Dim Dt = New DataTable
                da.Fill(Dt)

                If Dt.Rows.Count > 0 Then
                    Dim Fila = Dt.Rows(0)
                    If Not Fila("nuevoNroRecepcion") Is DBNull.Value Then
                        Return Fila("nuevoNroRecepcion")
                    End If
                End If
            End With
        End Using
        Return 1
    End Function

    ''' <summary>
    ''' Lines whose date falls in the range, with both ends inclusive. A sucursal_id of 0 means
    ''' every branch of the session company. A proveedor_id of 0 or less skips the supplier filter.
    ''' Nothing or an empty list skips the state filter.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, desde As Date,
                                            hasta As Date, Optional sucursal_id As Integer = 0, Optional lstEstados As List(Of String) = Nothing,
                                            Optional proveedor_id As Integer = 0) As List(Of orden_linea)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of orden_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM orden_linea o" & vbCrLf
                ' DATE() drops the time of fechahora and the parameters pass only the date part,
                ' so every line on the hasta day counts, even one at 23:59; desde equal to hasta
                ' returns that whole day.
                .CommandText += " WHERE DATE(o.fechahora) BETWEEN ?desde AND ?hasta"
                .Parameters.AddWithValue("?desde", desde.Date)
                .Parameters.AddWithValue("?hasta", hasta.Date)

                If sucursal_id <> 0 Then
                    ' A line matches when the branch is either its sucursal_id or its
                    ' sucursal_origen_id, so a transfer is listed at both ends. The placeholder
                    ' appears twice in the text but is added once.
                    .CommandText += " AND (o.sucursal_id=?sucursal_id OR o.sucursal_origen_id=?sucursal_id)"
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                Else
                    ' StringIdsSucursales is inserted verbatim into both IN lists, so it must
                    ' already be a comma-separated list of ids.
                    .CommandText += " AND (o.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ") OR o.sucursal_origen_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & "))"
                End If

                If Not lstEstados Is Nothing AndAlso lstEstados.Count > 0 Then
                    Dim nombresEstados As New List(Of String)
                    ' Each state gets its own numbered placeholder, e.g. two states yield
                    ' "?estado0,?estado1" inside the IN list, and the values travel as parameters.
                    For i As Integer = 0 To lstEstados.Count - 1
                        nombresEstados.Add("?estado" & i)
                        .Parameters.AddWithValue("?estado" & i, lstEstados(i))
                    Next
                    .CommandText += " AND o.estado IN (" & String.Join(",", nombresEstados) & ")"
                End If

                ' Only a positive id filters; 0 or a negative id returns lines for any supplier,
                ' including lines with none.
                If proveedor_id > 0 Then
                    .CommandText += " AND o.proveedor_id=?proveedor_id"
                    .Parameters.AddWithValue("?proveedor_id", proveedor_id)
                End If

                .Connection = _Conexion
                Dim da = New MySqlDataAdapter(cmd)
                Dim Dt = New DataTable
                da.Fill(Dt)

                ' CargarLista appends to the list created above, so a query with no matches
                ' returns an empty list, not Nothing.
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Finds lines by exact state and voucher number, always within one branch through
    ''' ?sucursal_id. A sucursal_id of 0 or less means the session's current branch. A positive
    ''' sucursal_id combined with a proveedor_id of exactly 0 also requires a null proveedor_id, so
    ''' only lines without a supplier come back. A negative proveedor_id adds neither supplier
    ''' condition.
    ''' </summary>
    Public Shared Function FillListByEstadoComprobante(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                                                       estado As String, nro_comprobante As String,
                                                       Optional proveedor_id As Integer = 0,
                                                       Optional sucursal_id As Integer = 0) As List(Of orden_linea)

        Using cmd As New MySqlCommand
            Dim lista As New List(Of orden_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM orden_linea o" & vbCrLf
                ' The ?sucursal_id placeholder is already in the base text, so the If/Else below
                ' must supply its value on both paths.
                .CommandText += " WHERE estado=?estado AND nro_comprobante=?nro_comprobante AND sucursal_id=?sucursal_id"
                .Parameters.AddWithValue("?estado", estado)
                .Parameters.AddWithValue("?nro_comprobante", nro_comprobante)

                If proveedor_id > 0 Then
                    .CommandText += " AND proveedor_id=?proveedor_id"
                    .Parameters.AddWithValue("?proveedor_id", proveedor_id)
                End If

                If sucursal_id > 0 Then
                    ' This extra condition applies only on the positive-branch path; with
                    ' sucursal_id 0 or less the supplier stays unfiltered when proveedor_id is 0.
                    If proveedor_id = 0 Then .CommandText += " AND ISNULL(proveedor_id)"
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                Else
                    .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                End If

                .Connection = _Conexion
                Dim da = New MySqlDataAdapter(cmd)
                Dim Dt = New DataTable
                da.Fill(Dt)

                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Fetches the lines whose id is in the list with one IN query. An empty list skips the query
    ''' and returns an empty list; a repeated id still matches its row once.
    ''' </summary>
    Public Shared Function FillListByIds(OrdenLineaIDs As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_linea)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of orden_linea)
            If OrdenLineaIDs.Count > 0 Then
                With cmd
                    Dim ids = ""
                    For Each i In OrdenLineaIDs
                        ' Builds the IN list as text, e.g. {3, 7} becomes "3,7," and the Remove
                        ' below trims it to "3,7".
                        ids += i & ","
                    Next
                    ' The Count > 0 check above guarantees at least one id and so a trailing comma
                    ' for Remove to drop.
                    ids = ids.Remove(ids.Length - 1)

                    .CommandText = "SELECT " & CAMPOS & " FROM orden_linea o " & vbCrLf & " where o.id IN (" & ids & ")"

                    .Connection = _Conexion
                    Dim da = New MySqlDataAdapter(cmd)
                    Dim Dt = New DataTable
                    da.Fill(Dt)

                    CargarLista(Dt, lista)
                End With
            End If
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Same as FillListByIds but matches on the parent orden_id, so one id can return several
    ''' lines. An empty list returns an empty list without querying.
    ''' </summary>
    Public Shared Function FillListByOrdenIds(OrdenIDs As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_linea)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of orden_linea)
            If OrdenIDs.Count > 0 Then
                With cmd
                    Dim ids = ""
                    For Each i In OrdenIDs
                        ids += i & ","
                    Next
                    ids = ids.Remove(ids.Length - 1)

                    .CommandText = "SELECT " & CAMPOS & " FROM orden_linea o " & vbCrLf & " where o.orden_id IN (" & ids & ")"

                    .Connection = _Conexion
                    Dim da = New MySqlDataAdapter(cmd)
                    Dim Dt = New DataTable
                    da.Fill(Dt)

                    CargarLista(Dt, lista)
                End With
            End If
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Collects the distinct order ids of the given lines, so lines that share an order yield one
    ''' orden, and loads those orders on the session connection rather than a caller-supplied one.
    ''' orden.CargarRelaciones then receives the orders, the optional supplier and the lines
    ''' themselves. An empty input returns an empty list without querying.
    ''' </summary>
    Public Shared Function CargarRelaciones(ByRef lstOL As List(Of orden_linea), Optional Proveedor As proveedor = Nothing) As List(Of orden)
        Dim lst = New List(Of orden)
        If lstOL.Count > 0 Then
            Dim lstIds = lstOL.Select(Function(x) x.orden_id).Distinct.ToList
            lst = orden.FillListByIds(lstIds, ClsVariablesSesion.Instancia.getConn)

            Call orden.CargarRelaciones(lst, Proveedor, lstOL)
        End If

        Return lst
    End Function

    ''' <summary>
    ''' Like CargarRelaciones, but forwards each flag unchanged to orden.CargarRelacionesAlgunas so
    ''' the caller picks which relations get loaded; every flag defaults to False.
    ''' </summary>
    Public Shared Function CargarRelacionesAlgunas(ByRef lstOL As List(Of orden_linea), Optional Proveedor As proveedor = Nothing, Optional cargarClienteVeh As Boolean = False,
                                              Optional cargarProductos As Boolean = False,
                                              Optional cargarPropiedadesProd As Boolean = False, Optional cargarTrabajos As Boolean = False,
                                              Optional cargarMateriales As Boolean = False, Optional cargarComunicaciones As Boolean = False,
                                              Optional cargarCaracteristicas As Boolean = False, Optional cargarFacturas As Boolean = False) As List(Of orden)
        Dim lst = New List(Of orden)
        If lstOL.Count > 0 Then
            Dim lstIds = lstOL.Select(Function(x) x.orden_id).Distinct.ToList
            lst = orden.FillListByIds(lstIds, ClsVariablesSesion.Instancia.getConn)

            Call orden.CargarRelacionesAlgunas(lst, Proveedor, lstOL, cargarClienteVeh,
                                              cargarProductos, cargarPropiedadesProd, cargarTrabajos,
                                              cargarMateriales, cargarComunicaciones, cargarCaracteristicas, cargarFacturas)
        End If

        Return lst
    End Function

    ''' <summary>
    ''' Integer ids default to 0, which the lazy getters below treat as no related record.
    ''' </summary>
    Public Property id As Integer
    Public Property fechahora As Date
    Public Property estado As String
    Public Property recibida As Boolean
    Public Property nro_comprobante As Integer
    Public Property proveedor_id As Integer
    Public Property orden_id As Integer
    Public Property usuario_id As Integer
    Public Property comunicacion_linea_id As Integer
    Public Property sucursal_id As Integer
    Public Property sucursal_origen_id As Integer
    Public Property EstadoFila As Char

    ''' <summary>
    ''' On first read builds an orden, fills it with the order id held in the _orden_id backing
    ''' field of orden_id, and caches it; this path checks no id before filling. Assigning through
    ''' the setter replaces the cache, and the getter then reloads nothing.
    ''' </summary>
    Public Property Orden As orden
        Get
            If _Orden Is Nothing Then
                _Orden = New orden
                _Orden.FillByorden(_orden_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Orden
        End Get
        Set(value As orden)
            _Orden = value
        End Set
    End Property

    ''' <summary>
    ''' Resolves the supplier from the cached ClsEnumerados list, not the database. When
    ''' proveedor_id is 0 or not in the list, an empty proveedor is cached, so later reads return
    ''' that empty object even if proveedor_id changes afterwards.
    ''' </summary>
    Public Property Proveedor As proveedor
        Get
            If _Proveedor Is Nothing Then
                _Proveedor = New proveedor
                If proveedor_id > 0 Then
                    Dim prov = ClsEnumerados.Instancia.lst_Proveedor.Find(Function(x) x.id = proveedor_id)
                    If Not prov Is Nothing Then _Proveedor = prov
                End If
            End If
            Return _Proveedor
        End Get
        Set(value As proveedor)
            _Proveedor = value
        End Set
    End Property

    ''' <summary>
    ''' Same lookup pattern as Proveedor, over the shared user list; an unknown or 0 usuario_id
    ''' leaves an empty usuario cached.
    ''' </summary>
    Public Property Usuario As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If usuario_id > 0 Then
                    Dim usu = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_id)
                    If Not usu Is Nothing Then _Usuario = usu
                End If
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the list-backed lookups, this queries the database on first read, and only when
    ''' comunicacion_linea_id is positive; otherwise an empty object is cached.
    ''' </summary>
    Public Property Comunicacion_Linea As comunicacion_linea
        Get
            If _comunicacion_linea Is Nothing Then
                _comunicacion_linea = New comunicacion_linea
                If comunicacion_linea_id > 0 Then
                    _comunicacion_linea.FillBycomunicacion_linea(comunicacion_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _comunicacion_linea
        End Get
        Set(value As comunicacion_linea)
            _comunicacion_linea = value
        End Set
    End Property

    ''' <summary>
    ''' Resolves sucursal_id from the shared branch list; vSucursalDestino in the other part reads
    ''' its name.
    ''' </summary>
    Public Property Sucursal As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                If sucursal_id > 0 Then
                    Dim suc = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = sucursal_id)
                    If Not suc Is Nothing Then _Sucursal = suc
                End If
            End If
            Return _Sucursal
        End Get
        Set(value As sucursal)
            _Sucursal = value
        End Set
    End Property

    ''' <summary>
    ''' Same as Sucursal but keyed by sucursal_origen_id, with its own cache, so origin and
    ''' destination can differ.
    ''' </summary>
    Public Property SucursalOrigen As sucursal
        Get
            If _SucursalOrigen Is Nothing Then
                _SucursalOrigen = New sucursal
                If sucursal_origen_id > 0 Then
                    Dim suc = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = sucursal_origen_id)
                    If Not suc Is Nothing Then _SucursalOrigen = suc
                End If
            End If
            Return _SucursalOrigen
        End Get
        Set(value As sucursal)
            _SucursalOrigen = value
        End Set
    End Property

    Public Property lst_orden_extraordinaria As List(Of orden_extraordinaria)
        Get
            ' The empty list set first is replaced straight away by the query result, and that
            ' query runs even while id is still 0.
            If _lst_orden_extraordinaria Is Nothing Then
                _lst_orden_extraordinaria = New List(Of orden_extraordinaria)
                Me._lst_orden_extraordinaria = orden_extraordinaria.FillListByOrden_linea(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_orden_extraordinaria
        End Get
        Set(value As List(Of orden_extraordinaria))
            _lst_orden_extraordinaria = value
        End Set
    End Property

    Public Property lstMovimiento As List(Of movimiento)
        Get
            If _lstMovimiento Is Nothing Then
                _lstMovimiento = New List(Of movimiento)
                ' Only a saved line (id > 0) queries its movements; an unsaved line keeps the
                ' empty list.
                If id > 0 Then _lstMovimiento = movimiento.FillListByOrdenLinea(ClsVariablesSesion.Instancia.getConn, id)
            End If
            Return _lstMovimiento
        End Get
        Set(value As List(Of movimiento))
            _lstMovimiento = value
        End Set
    End Property

    Public Property lstMovimientoCantidad As List(Of movimiento_cantidad)
        Get
            If _lstMovimientoCantidad Is Nothing Then
                ' Same guard as lstMovimiento: an unsaved line gets an empty list without
                ' querying.
                _lstMovimientoCantidad = New List(Of movimiento_cantidad)
                If id > 0 Then
                    Me._lstMovimientoCantidad = movimiento_cantidad.FillListByOrdenLinea(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstMovimientoCantidad
        End Get
        Set(value As List(Of movimiento_cantidad))
            _lstMovimientoCantidad = value
        End Set
    End Property

    ''' <summary>
    ''' Every dbTABLAS call here is keyed by this name, so prefijo, the column lists and CAMPOS all
    ''' derive from it.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "orden_linea"
        End Get
    End Property

    Protected Shared ReadOnly Property prefijo As String
        Get
            ' FillList and the queries of the other part put this after the table name as its
            ' alias, while their WHERE clauses name the alias o, so it must resolve to o.
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    ''' <summary>
    ''' The column list each SELECT of this class splices in before FROM.
    ''' </summary>
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Each object that CargarLista or Clone creates goes through this before its columns are
    ''' filled.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Returns every row of the table with no filter, as a new list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_linea)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of orden_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim da = New MySqlDataAdapter(cmd)
                Dim Dt = New DataTable
                da.Fill(Dt)

                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Appends rather than replaces, so callers pass a fresh list; an empty table leaves the list
    ''' unchanged.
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
    ''' Copies the column values through dbTABLAS into a new object; CloneAll in the other part
    ''' builds on this and also copies lst_orden_extraordinaria.
    ''' </summary>
    Public Function Clone() As orden_linea
        Dim nuevo As New orden_linea
        dbTABLAS.Clone(Me, tabla, nuevo)
        Return nuevo
    End Function

    ''' <summary>
    ''' Stores the returned key in id, so after an insert the object carries its new id and the lazy
    ''' list getters can query by it.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Adopts the returned id only when it is positive; a result of 0 or less leaves the current id
    ''' in place.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim nuevoId = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If nuevoId > 0 Then id = nuevoId
        Return id
    End Function

    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

End Class
