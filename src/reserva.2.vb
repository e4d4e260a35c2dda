''' <summary>
''' Models one row of the reserva table, with dates for the stay, check-in, check-out and
''' cancellation, and ids of the related room, client, point of sale and user. Shared Fill*
''' functions build SQL from the column list that dbTABLAS supplies, run it on a MySQL connection,
''' and turn each DataRow into a reserva through CargarLista and CargarFila. Insert, Update,
''' InsertUpdate and Delete pass the object to dbTABLAS. Related objects and the detail lines load
''' lazily on first read and stay cached until set to Nothing, which Refresh does before it reloads
''' the row. The v* properties derive display text and state from the stored dates.
''' </summary>
Public Class reserva
    ''' <summary>
    ''' ID
    ''' </summary>
    Public Property id As Integer
    ''' <summary>
    ''' Número de Reserva
    ''' </summary>
    Public Property nro_reserva As String
    ''' <summary>
    ''' Inicio de la Reserva
    ''' </summary>
    Public Property inicio As Date
    ''' <summary>
    ''' Fin de la reserva
    ''' </summary>
    Public Property fin As Date
    ''' <summary>
    ''' Fecha de check in
    ''' </summary>
    Public Property checkin As Date
    ''' <summary>
    ''' Fecha de check out
    ''' </summary>
    Public Property checkout As Date
    ''' <summary>
    ''' Fecha de cancelación (si la reserva ha sido cancelada)
    ''' </summary>
    Public Property cancelado As Date
    ''' <summary>
    ''' Habitación de la reserva
    ''' </summary>
    Public Property habitacion_id As Integer
    ''' <summary>
    ''' Cliente de la reserva
    ''' </summary>
    Public Property cliente_id As Integer
    ''' <summary>
    ''' Punto de Venta desde donde se realizo la reserva
    ''' </summary>
    Public Property pto_vta_id As Integer
    ''' <summary>
    ''' Usuario que armó la reserva
    ''' </summary>
    Public Property usuario_id As Integer
    ''' <summary>
    ''' Observaciones (si hubiera) sobre la reserva
    ''' </summary>
    Public Property observaciones As String
    ''' <summary>
    ''' Estado de la fila (grilla)
    ''' </summary>
    Public Property EstadoFila As Char

#Region "CLASES RELACIONADAS (ForeignKey)"
    ''' <summary>
    ''' Objeto Cliente de la Reserva
    ''' </summary>
    Private _Cliente As cliente
    ''' <summary>
    ''' Lazily built and cached. When cliente_id is 0 or less, callers get an empty cliente with no
    ''' query. Once built it is not rebuilt when cliente_id changes, unless the property is set to
    ''' Nothing first.
    ''' </summary>
    Public Property Cliente As cliente
        Get
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                If cliente_id > 0 Then
                    ' Uses the session connection, not a connection from the caller, so the first
                    ' read of Cliente can hit the database.
                    _Cliente.FillBycliente(_cliente_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cliente
        End Get
        Set(value As cliente)
            _Cliente = value
        End Set
    End Property
    ''' <summary>
    ''' Objeto Habitación de la Reserva
    ''' </summary>
    Private _Habitacion As habitacion
    ''' <summary>
    ''' Same lazy pattern as Cliente: an empty habitacion is cached when habitacion_id is not
    ''' positive, and the room is loaded once through the session connection.
    ''' </summary>
    Public Property Habitacion As habitacion
        Get
            If _Habitacion Is Nothing Then
                _Habitacion = New habitacion
                If habitacion_id > 0 Then
                    _Habitacion.FillByhabitacion(_habitacion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Habitacion
        End Get
        Set(value As habitacion)
            _Habitacion = value
        End Set
    End Property
    ''' <summary>
    ''' Objeto Pto_vta de la Reserva
    ''' </summary>
    Private _Pto_vta As pto_vta
    ''' <summary>
    ''' Resolved from the in-memory list in ClsEnumerados instead of a query. If no entry has that
    ''' id, the empty pto_vta created first stays cached.
    ''' </summary>
    Public Property Pto_vta As pto_vta
        Get
            If _Pto_vta Is Nothing Then
                _Pto_vta = New pto_vta
                If pto_vta_id > 0 Then
                    Dim ptoVta = ClsEnumerados.Instancia.lstPtoVta.Find(Function(x) x.id = pto_vta_id)
                    If ptoVta IsNot Nothing Then _Pto_vta = ptoVta
                End If
            End If
            Return _Pto_vta
        End Get
        Set(value As pto_vta)
            _Pto_vta = value
        End Set
    End Property
    ''' <summary>
    ''' Objeto Usuario de la Reserva
    ''' </summary>
    Private _Usuario As usuario
    ''' <summary>
    ''' Looked up in ClsEnumerados.lst_Usuario. An unmatched id leaves the new empty usuario as the
    ''' cached value.
    ''' </summary>
    Public Property Usuario As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If usuario_id > 0 Then
                    Dim user = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_id)
                    If user IsNot Nothing Then _Usuario = user
                End If
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property
#End Region

#Region "CLASES RELACIONADAS (Foraneas)"
    ''' <summary>
    ''' "Detalle" de la reserva
    ''' </summary>
    Private _lstReservaLinea As List(Of reserva_linea)
    ''' <summary>
    ''' Loads the detail lines by the current id on first read and caches them. Reading this before
    ''' id is set loads lines for whatever id holds at that moment, and that result stays cached.
    ''' </summary>
    Public Property lstReservaLinea As List(Of reserva_linea)
        Get
            If _lstReservaLinea Is Nothing Then
                _lstReservaLinea = New List(Of reserva_linea)
                Me._lstReservaLinea = reserva_linea.FillListByReserva(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstReservaLinea
        End Get
        Set(value As List(Of reserva_linea))
            _lstReservaLinea = value
        End Set
    End Property
#End Region

#Region "DECLARACIONES COMUNES"
    Private Shared ReadOnly Property tabla As String
        Get
            Return "reserva"
        End Get
    End Property
    ''' <summary>
    ''' First letter of the table name, "r". Queries use it as the table alias, so the literal "r."
    ''' columns in FillListByBusqueda depend on it.
    ''' </summary>
    Private Shared ReadOnly Property prefijo As String
        Get
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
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
    ''' Column list that dbTABLAS builds for this table and that every SELECT here uses, so
    ''' CargarFila receives the columns it maps.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As reserva
        Dim nuevoObj As New reserva
        dbTABLAS.Clone(Me, tabla, nuevoObj)
        Return nuevoObj
    End Function

    ''' <summary>
    ''' Loads every reservation without a filter.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of reserva)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of reserva)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByCliente(cliente_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of reserva)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of reserva)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE cliente_id = ?cliente_id"
                .Parameters.AddWithValue("?cliente_id", cliente_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByHabitacion(habitacion_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of reserva)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of reserva)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE habitacion_id = ?habitacion_id"
                .Parameters.AddWithValue("?habitacion_id", habitacion_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Adds one new reserva per row to the list the caller passed in. An empty table leaves the
    ''' list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of reserva))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New reserva
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As reserva)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Fills this instance in place from the first matching row. If nothing matches, the current
    ''' values stay as they were.
    ''' </summary>
    Public Sub FillByreserva(id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                ' The WHERE clause is built from the primary-key columns as column=?column, but
                ' only ?id is bound below.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & String.Join(",", misColumnas(esPrimary:=True).Select(Function(x) x & "=?" & x).ToArray)
                .Connection = _Conexion
                .Parameters.AddWithValue("?id", id)
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Stores the value dbTABLAS.Insert returns as this object's id, so later calls such as
    ''' lstReservaLinea use the new key.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    ''' <summary>
    ''' Keeps the current id unless dbTABLAS returns a positive one.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim IdInsertUpdate As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If IdInsertUpdate > 0 Then
            Me.id = IdInsertUpdate
        End If
        Return Me.id
    End Function
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' An empty id list returns an empty list without running a query.
    ''' </summary>
    Public Shared Function FillListByIds(ReservaIDs As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of reserva)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of reserva)
            If ReservaIDs.Count > 0 Then
                With cmd
                    Dim ids As String
                    For Each id As Integer In ReservaIDs
                        ids &= id & ","
                    Next
                    ' Drops the trailing comma. For example, [3, 7] builds "3,7," and this turns
                    ' it into "3,7" for the IN list.
                    ids = ids.Remove(ids.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & vbCrLf &
                        " FROM " & tabla & " " & prefijo & vbCrLf &
                        " WHERE id IN (" & ids & ")"
                    .Connection = _Conexion
                    Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function
#End Region

    ''' <summary>
    ''' Next sequence number for a point of sale. It takes the text after the first '-' of each
    ''' nro_reserva, converts it to an unsigned number and adds 1 to the maximum. For example,
    ''' "0002-00000015" has its '-' at position 5 and length 13, so the last 8 characters "00000015"
    ''' give 15 and the result is 16. With no rows for that point of sale, IFNULL returns 1.
    ''' </summary>
    Public Function ReturnLastNro(ByVal pto_vta_id As Integer) As Integer
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                .Connection = ClsVariablesSesion.Instancia.getConn
                .CommandText = "SELECT IFNULL(MAX(CONVERT(RIGHT(nro_reserva, LENGTH(nro_reserva) - LOCATE('-', nro_reserva)),UNSIGNED INTEGER))+1,1) AS nuevo" & vbCrLf &
                    " FROM reserva WHERE pto_vta_id=?pto_vta_id "
                ' The parameter shadows the pto_vta_id property, so the value passed in is used,
                ' not this reservation's own.
                .Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
                Return CInt(.ExecuteScalar)
            End With
        End Using
    End Function

    ''' <summary>
    ''' True when another reservation at the same point of sale already has this nro_reserva. The
    ''' r.id&lt;&gt;?id test keeps a saved record from matching itself when it is checked again.
    ''' </summary>
    Public Function NroRepetido() As Boolean
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                .Connection = ClsVariablesSesion.Instancia.getConn

                .CommandText = "SELECT " & CAMPOS & vbCrLf &
                " FROM reserva r" &
                " WHERE r.pto_vta_id=?pto_vta_id AND r.nro_reserva=?nro_reserva AND r.id<>?id"

                .Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
                .Parameters.AddWithValue("?nro_reserva", nro_reserva)
                .Parameters.AddWithValue("?id", id)
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                Return Dt.Rows.Count > 0
            End With
        End Using
    End Function

    ''' <summary>
    ''' Returns reservations whose period overlaps [desde, hasta]. The optional arguments narrow the
    ''' result by room, cancellation and checkout state.
    ''' </summary>
    Public Shared Function FillListByFecha(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, ByVal desde As Date, ByVal hasta As Date, Optional lstHabitacionIds As List(Of Integer) = Nothing, Optional soloPendientes As Boolean = False, Optional hasCheckOut As Boolean? = Nothing) As List(Of reserva)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of reserva)
            With cmd
                .Connection = _Conexion
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                ' Overlap test with inclusive ends. With desde=10 and hasta=12, a stay from 11 to
                ' 15 qualifies (11<=12 and 15>=10), but one from 5 to 9 does not, because 9<10.
                .CommandText &= "WHERE inicio <= ?hasta AND fin >= ?desde"
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)

                If lstHabitacionIds IsNot Nothing AndAlso lstHabitacionIds.Any Then
                    Dim ids As String = String.Join(",", lstHabitacionIds)
                    ' The ids are Integers joined with commas. Reservations with no room (0 or
                    ' NULL) are kept alongside the listed rooms.
                    .CommandText &= String.Format(" AND (habitacion_id IN ({0}) OR habitacion_id = 0 OR ISNULL(habitacion_id))", ids)
                End If

                If soloPendientes Then
                    .CommandText &= " AND IsNull(cancelado)"
                End If

                ' Three-way filter: Nothing applies no checkout condition, True keeps only
                ' checked-out rows, and False keeps only rows without checkout.
                If hasCheckOut IsNot Nothing AndAlso hasCheckOut.HasValue Then
                    If hasCheckOut Then
                        .CommandText &= " AND checkout IS NOT NULL"
                    Else
                        .CommandText &= " AND checkout IS NULL"
                    End If
                End If

                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Free-text search over reservation number and client surname or first name, all using the
    ''' same %texto% pattern. The INNER JOIN drops reservations whose cliente_id has no entidad row.
    ''' </summary>
    Public Shared Function FillListByBusqueda(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, ByVal texto As String) As List(Of reserva)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of reserva)
            With cmd
                .Connection = _Conexion
                Dim oTexto = "%" & texto & "%"
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "INNER JOIN entidad e ON e.id = r.cliente_id" & vbCrLf
                .CommandText &= "WHERE r.nro_reserva LIKE ?texto1" & vbCrLf
                .CommandText &= "   OR e.apellido LIKE ?texto2" & vbCrLf
                .CommandText &= "   OR e.nombre LIKE ?texto3" & vbCrLf
                ' Sorts the closest start dates to today first, whether past or future, and breaks
                ' ties by earlier inicio. At most 100 rows come back.
                .CommandText &= "ORDER BY ABS(DATEDIFF(r.inicio, CURDATE())), r.inicio ASC" & vbCrLf
                .CommandText &= "LIMIT 100"
                .Parameters.AddWithValue("?texto1", oTexto)
                .Parameters.AddWithValue("?texto2", oTexto)
                .Parameters.AddWithValue("?texto3", oTexto)
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Active reservations (not cancelled, not checked out) that hold the given room at any point
    ''' of [desde, hasta]. Callers use blackId to leave one reservation, such as the one being
    ''' edited, out of the check. A value of 0 or less disables that exclusion.
    ''' </summary>
    Public Shared Function FillListByOcupacionHabitacion(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, ByVal desde As Date, ByVal hasta As Date, ByVal habitacionId As Integer, ByVal blackId As Integer) As List(Of reserva)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of reserva)
            With cmd
                .Connection = _Conexion
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE habitacion_id=?idHabitacion AND ISNULL(cancelado) AND ISNULL(checkout)"
                If blackId > 0 Then
                    .CommandText &= " AND id <> ?blackId"
                    .Parameters.AddWithValue("?blackId", blackId)
                End If
                ' Covers all overlap shapes: a stay starting or ending inside the range, or the
                ' range falling inside the stay. BETWEEN is inclusive, so a stay whose fin equals
                ' desde still counts as occupying the room.
                .CommandText &= " AND ((inicio BETWEEN ?desde AND ?hasta) OR (fin BETWEEN ?desde AND ?hasta) OR " &
                    "((?desde BETWEEN inicio AND fin) OR (?hasta BETWEEN inicio AND fin)))"
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)
                .Parameters.AddWithValue("?idHabitacion", habitacionId)
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Non-cancelled reservations of the room whose end falls within [desde, hasta]. Unlike the
    ''' occupation query, checked-out reservations are not excluded.
    ''' </summary>
    Public Shared Function FillListByOcupacionProxFechaFin(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, ByVal desde As Date, ByVal hasta As Date, ByVal habitacionId As Integer) As List(Of reserva)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of reserva)
            With cmd
                .Connection = _Conexion
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE fin BETWEEN ?desde AND ?hasta " & vbCrLf & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab &
                    "AND habitacion_id=?idHabitacion AND ISNULL(cancelado)"
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)
                .Parameters.AddWithValue("?idHabitacion", habitacionId)
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' True only when there is no check-in yet, the session clock has reached inicio, and the room
    ''' reports "DISPONIBLE". Reading Habitacion here can trigger its lazy load.
    ''' </summary>
    Public Function HaveToIniciarCheckIn() As Boolean

        If vHaveCheckIn = False AndAlso
            ClsVariablesSesion.Instancia.FechaHora >= inicio _
            AndAlso Habitacion.vEstadoActual = "DISPONIBLE" Then
            Return True
        End If
        Return False
    End Function

#Region "VIRTUALES"
    Public ReadOnly Property vInicio As String
        Get
            ' Dates equal to the default value that dbCOLUMNS reports for Date are treated as
            ' unset and shown as empty. Other dates use the culture's short "g" format.
            If inicio = dbCOLUMNS.getDefaultValue(inicio.GetType) Then Return ""
            Return inicio.ToString("g")
        End Get
    End Property
    Public ReadOnly Property vFin As String
        Get
            If fin = dbCOLUMNS.getDefaultValue(fin.GetType) Then Return ""
            Return fin.ToString("g")
        End Get
    End Property
    Public ReadOnly Property vCheckIn As String
        Get
            If vHaveCheckIn = False Then Return ""
            Return checkin.ToString("g")
        End Get
    End Property
    ''' <summary>
    ''' Check-in, check-out and cancellation count as present when the stored date differs from the
    ''' type's default value. These flags drive vEstado and the display properties.
    ''' </summary>
    Public ReadOnly Property vHaveCheckIn As Boolean
        Get
            If checkin = dbCOLUMNS.getDefaultValue(checkin.GetType) Then Return False
            Return True
        End Get
    End Property
    Public ReadOnly Property vHaveCheckOut As Boolean
        Get
            If checkout = dbCOLUMNS.getDefaultValue(checkout.GetType) Then Return False
            Return True
        End Get
    End Property
    Public ReadOnly Property vCancelada As Boolean
        Get
            If cancelado = dbCOLUMNS.getDefaultValue(checkout.GetType) Then Return False
            Return True
        End Get
    End Property
    Public ReadOnly Property vCheckOut As String
        Get
            If vHaveCheckOut = False Then Return ""
            Return checkout.ToString("g")
        End Get
    End Property
    Public ReadOnly Property vFechaCancelado As String
        Get
            If vCancelada = False Then Return ""
            Return cancelado.ToString("g")
        End Get
    End Property
    ''' <summary>
    ''' Precedence is fixed: a cancelled reservation reads "Cancelada" even if it also has check-in
    ''' or check-out dates, and a checkout outranks a check-in.
    ''' </summary>
    Public ReadOnly Property vEstado As String
        Get
            If vCancelada Then Return "Cancelada"
            If vHaveCheckOut Then Return "Check-out"
            If vHaveCheckIn Then Return "Check-in"
            Return "Confirmada"
        End Get
    End Property
    Public ReadOnly Property vNombreCliente As String
        Get
            Return Cliente.ApeyNom
        End Get
    End Property
    ''' <summary>
    ''' Sums vSubTotal over the detail lines and rounds to 2 decimals with Math.Round's default
    ''' to-even midpoint rule, so 10.005 gives 10.00 and 10.015 gives 10.02. The first read loads
    ''' the lines.
    ''' </summary>
    Public ReadOnly Property vTotal As Decimal
        Get
            Return Math.Round(lstReservaLinea.Sum(Function(x) x.vSubTotal), 2)
        End Get
    End Property
    ''' <summary>
    ''' Se usa en Grilla_Reserva solamente, en el resto de los casos se utiliza npLstFactura
    ''' </summary>
    Public ReadOnly Property vNroFactura As String
        Get
            ' Joins the invoice numbers with "/", for example two invoices yield "first/second".
            ' The separator is added only after the first number.
            Dim rta = ""
            For Each fc In npLstFactura
                If Not String.IsNullOrWhiteSpace(rta) Then rta &= "/"
                rta &= fc.vNroComprobante
            Next
            Return rta
        End Get
    End Property
    ''' <summary>
    ''' Lista de las Facturas (sin nota de crédito) de esta reserva
    ''' </summary>
    Private Property _np_lstFactura As List(Of factura)
    ''' <summary>
    ''' Recomputed on every read from the detail lines that have factura_linea_id &gt; 0, keeping
    ''' only those whose invoice has no credit note. A value assigned through the setter is
    ''' therefore replaced on the next read. The result holds one entry per qualifying line, with no
    ''' de-duplication.
    ''' </summary>
    Public Property npLstFactura As List(Of factura)
        Get
            Dim lstReservaLineaConFactura = lstReservaLinea.Where(Function(x) x.factura_linea_id > 0).ToList

            If lstReservaLineaConFactura.Any Then
                For Each lineaFacturada In lstReservaLineaConFactura
                    _np_lstFactura = lstReservaLineaConFactura.Where(Function(rl) rl.vFactura.v_isHaveNotaCredito = False).Select(Function(rl) rl.vFactura).ToList
                Next
            Else
                _np_lstFactura = New List(Of factura)
            End If
            Return _np_lstFactura
        End Get
        Set(value As List(Of factura))
            _np_lstFactura = value
        End Set
    End Property
    ''' <summary>
    ''' Builds the full invoice list through npLstFactura, so each call queries the detail lines'
    ''' invoices again.
    ''' </summary>
    Public ReadOnly Property vHaveFactura As Boolean
        Get
            Return npLstFactura.Count > 0
        End Get
    End Property
    ''' <summary>
    ''' Without a check-in, cancellation is always allowed. After check-in it is allowed until
    ''' checkin plus the configured minutes: with a tolerance of 30 and check-in at 14:00, 14:30
    ''' still returns True and 14:31 returns False.
    ''' </summary>
    Public ReadOnly Property vToleranciaCancelacionPermitida As Boolean
        Get
            Dim tolerancia = cfg_Configuracion.Param_TOLERANCIA_CANCELACION_RESERVA
            If Me.vHaveCheckIn Then
                If checkin.AddMinutes(tolerancia) < ClsVariablesSesion.Instancia.FechaHora Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Clears every property with a public setter, which resets the lazy Cliente, Habitacion,
    ''' Pto_vta, Usuario and lstReservaLinea caches. It then reloads the row by the id saved
    ''' beforehand, because the clearing loop also resets id.
    ''' </summary>
    Public Sub Refresh()
        Dim idActual As Integer = Me.id
        Dim T = Me.GetType
        For Each propInfo In T.GetProperties
            If propInfo.CanWrite Then
                If propInfo.GetSetMethod.IsPublic Then
                    propInfo.SetValue(Me, Nothing)
                End If
            End If
        Next
        FillByreserva(idActual, ClsVariablesSesion.Instancia.getConn)
    End Sub

#End Region
End Class
