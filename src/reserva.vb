' Loads, saves and presents hotel-style reservations stored in the MySQL table "reserva". The
' shared Fill* methods build a SELECT from CAMPOS and the table alias, fill a DataTable, and hand
' it to CargarLista, which turns each row into a new reserva through dbTABLAS.CargarFila. The
' instance methods write the current object back through dbTABLAS under the same table name.
' Related client, room, point of sale, user and line objects are loaded on first read and then
' cached. The read-only v* properties derive display text and status from the dates, where a Date
' equal to the column's default value counts as "not set".
Imports modEntities.ClsEnumerados
Imports modEntities.ClsVariablesSesion
Imports MySql.Data.MySqlClient
Imports modFunciones
Imports System.Data.Common
Imports System.Math

Public Class reserva

    Private _id As Integer
    Private _nro_reserva As String
    ''' <summary>
    ''' Like _fin, _checkin, _checkout and _cancelado, this holds the default Date value when the
    ''' event has not happened. The v* properties below test for that value rather than for Nothing.
    ''' </summary>
    Private _inicio As Date
    Private _fin As Date
    Private _checkin As Date
    Private _checkout As Date
    Private _cancelado As Date
    Private _habitacion_id As Integer
    Private _cliente_id As Integer
    Private _pto_vta_id As Integer
    Private _usuario_id As Integer
    Private _obsevaciones As String
    Private _EstadoFila As Char
    Private _Cliente As cliente
    Private _Habitacion As habitacion
    Private _Pto_vta As pto_vta
    Private _Usuario As usuario
    Private _lstReservaLinea As List(Of reserva_linea)

    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property

    Public Property nro_reserva As String
        Get
            Return _nro_reserva
        End Get
        Set(value As String)
            _nro_reserva = value
        End Set
    End Property

    Public Property inicio As Date
        Get
            Return _inicio
        End Get
        Set(value As Date)
            _inicio = value
        End Set
    End Property

    Public Property fin As Date
        Get
            Return _fin
        End Get
        Set(value As Date)
            _fin = value
        End Set
    End Property

    Public Property checkin As Date
        Get
            Return _checkin
        End Get
        Set(value As Date)
            _checkin = value
        End Set
    End Property

    Public Property checkout As Date
        Get
            Return _checkout
        End Get
        Set(value As Date)
            _checkout = value
        End Set
    End Property

    Public Property cancelado As Date
        Get
            Return _cancelado
        End Get
        Set(value As Date)
            _cancelado = value
        End Set
    End Property

    Public Property habitacion_id As Integer
        Get
            Return _habitacion_id
        End Get
        Set(value As Integer)
            _habitacion_id = value
        End Set
    End Property

    Public Property cliente_id As Integer
        Get
            Return _cliente_id
        End Get
        Set(value As Integer)
            _cliente_id = value
        End Set
    End Property

    Public Property pto_vta_id As Integer
        Get
            Return _pto_vta_id
        End Get
        Set(value As Integer)
            _pto_vta_id = value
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

    Public Property observaciones As String
        Get
            Return _obsevaciones
        End Get
        Set(value As String)
            _obsevaciones = value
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
    ''' Loaded on first read through FillBycliente on the session connection, and only when
    ''' cliente_id &gt; 0; otherwise an empty cliente is cached. The cached object is kept even if
    ''' cliente_id changes later, so assign Nothing or call Refresh to force a reload.
    ''' </summary>
    Public Property Cliente As cliente
        Get
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                If cliente_id > 0 Then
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
    ''' Same lazy pattern as Cliente. Note that reading vEstadoActual in HaveToIniciarCheckIn
    ''' triggers this load and its database query the first time.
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
    ''' Unlike Cliente, this resolves from the in-memory ClsEnumerados list with no query. If
    ''' pto_vta_id is 0 or not in the list, a blank pto_vta stays cached, so later reads do not
    ''' search again.
    ''' </summary>
    Public Property Pto_vta As pto_vta
        Get
            If _Pto_vta Is Nothing Then
                _Pto_vta = New pto_vta
                If pto_vta_id > 0 Then
                    Dim encontrado = ClsEnumerados.Instancia.lstPtoVta.Find(Function(x) x.id = pto_vta_id)
                    If encontrado IsNot Nothing Then
                        _Pto_vta = encontrado
                    End If
                End If
            End If
            Return _Pto_vta
        End Get
        Set(value As pto_vta)
            _Pto_vta = value
        End Set
    End Property

    ''' <summary>
    ''' Resolved from ClsEnumerados.Instancia.lst_Usuario the same way as Pto_vta; an unmatched id
    ''' leaves a blank usuario cached.
    ''' </summary>
    Public Property Usuario As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If usuario_id > 0 Then
                    Dim encontrado = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_id)
                    If encontrado IsNot Nothing Then
                        _Usuario = encontrado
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
    ''' Lines are fetched once by the current id and cached; vTotal, npLstFactura and vNroFactura
    ''' all read through this property. Changing id afterwards does not refetch the lines unless the
    ''' field is reset, for example by Refresh.
    ''' </summary>
    Public Property lstReservaLinea As List(Of reserva_linea)
        Get
            If _lstReservaLinea Is Nothing Then
                Me._lstReservaLinea = reserva_linea.FillListByReserva(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstReservaLinea
        End Get
        Set(value As List(Of reserva_linea))
            _lstReservaLinea = value
        End Set
    End Property

    Private Shared ReadOnly Property tabla As String
        Get
            Return "reserva"
        End Get
    End Property

    ''' <summary>
    ''' Takes the first letter of the table name, so "reserva" gives "r". FillListByBusqueda and
    ''' NroRepetido write "r." in their SQL and rely on this alias.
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

    ''' <summary>
    ''' Both filters are optional nullable flags passed straight to dbTABLAS.misColumnas.
    ''' FillByreserva calls it with esPrimary = True to build its WHERE clause from the key columns.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Every row loaded through CargarLista is built with this constructor first, so dbTABLAS.Nuevo
    ''' runs before CargarFila copies the row's values in.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As reserva
        Dim copia As New reserva
        dbTABLAS.Clone(Me, tabla, copia)
        Return copia
    End Function

    ''' <summary>
    ''' Returns every row of the table with no filter or ordering.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of reserva)
        Using _Command As New MySqlCommand
            FillList = New List(Of reserva)
            With _Command
                .CommandText = "SELECT " + CAMPOS + " FROM " & tabla & " " & prefijo & vbCrLf
                .Connection = _Conexion
                Dim DaSel As MySqlDataAdapter
                DaSel = New MySqlDataAdapter(_Command)
                Dim DtSel As New DataTable
                DaSel.Fill(DtSel)
                CargarLista(DtSel, FillList)
            End With
        End Using
    End Function

    Public Shared Function FillListByCliente(ByVal cliente_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of reserva)
        Using _Command As New MySqlCommand
            FillListByCliente = New List(Of reserva)
            With _Command
                .CommandText = "SELECT " + CAMPOS + " FROM " & tabla & " " & prefijo & vbCrLf
                ' The value is sent as a bound parameter, not concatenated into the SQL.
                .CommandText &= "WHERE cliente_id = ?cliente_id"
                .Parameters.AddWithValue("?cliente_id", cliente_id)
                .Connection = _Conexion
                Dim DaSel As MySqlDataAdapter
                DaSel = New MySqlDataAdapter(_Command)
                Dim DtSel As New DataTable
                DaSel.Fill(DtSel)
                CargarLista(DtSel, FillListByCliente)
            End With
        End Using
    End Function

    Public Shared Function FillListByHabitacion(ByVal habitacion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of reserva)
        Using _Command As New MySqlCommand
            FillListByHabitacion = New List(Of reserva)
            With _Command
                .CommandText = "SELECT " + CAMPOS + " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE habitacion_id = ?habitacion_id"
                .Parameters.AddWithValue("?habitacion_id", habitacion_id)
                .Connection = _Conexion
                Dim DaSel As MySqlDataAdapter
                DaSel = New MySqlDataAdapter(_Command)
                Dim DtSel As New DataTable
                DaSel.Fill(DtSel)
                CargarLista(DtSel, FillListByHabitacion)
            End With
        End Using
    End Function

    ''' <summary>
    ''' An empty DataTable leaves Lista unchanged. Callers pass their own function-name return
    ''' variable, so the rows are appended to the list being returned.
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

    Public Sub FillByreserva(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Command As New MySqlCommand
            With _Command
                ' The condition joins "col=?col" for each primary-key column, but only ?id is
                ' bound below. With the single key "id" this gives "WHERE id=?id".
                .CommandText = "SELECT " + CAMPOS + " FROM " & tabla & " " & prefijo & " WHERE " & String.Join(",", misColumnas(True).Select(Function(x) x & "=?" & x).ToArray)
                .Connection = _Conexion
                .Parameters.AddWithValue("?id", id)
                Dim DtSel As New DataTable
                Dim DaSel As MySqlDataAdapter
                DaSel = New MySqlDataAdapter(_Command)
                DaSel.Fill(DtSel)
                ' When no row matches, Me keeps whatever values it already had.
                If DtSel.Rows.Count > 0 Then
                    Dim Fila As DataRow
                    Fila = DtSel.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Overwrites id with whatever dbTABLAS.Insert returns and hands back that same value.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Insert = id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' id is replaced only when dbTABLAS.InsertUpdate returns a positive value. For example, a
    ''' result of 0 on an object with id 57 keeps 57 and returns 57.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim res As Integer
        res = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If res > 0 Then
            Me.id = res
        End If
        Return Me.id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
    ''' <summary>
    ''' An empty list returns an empty result without running any query. Otherwise the ids are
    ''' joined with commas, so {3, 8} gives "WHERE id IN (3,8)". The trailing comma is removed
    ''' before the SQL is built.
    ''' </summary>
    Public Shared Function FillListByIds(ByVal ReservaIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of reserva)
        Using _Command = New MySqlCommand
            FillListByIds = New List(Of reserva)
            If ReservaIDs.Count > 0 Then
                With _Command
                    Dim ids = ""
                    For Each i In ReservaIDs
                        ids &= i & ","
                    Next
                    ids = ids.Remove(ids.Length - 1)
                    .CommandText = "SELECT " + CAMPOS + vbCrLf & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE id IN (" & ids & ")"
                    .Connection = _Conexion
                    Dim DtSel As New DataTable
                    Dim DaSel As MySqlDataAdapter
                    DaSel = New MySqlDataAdapter(_Command)
                    DaSel.Fill(DtSel)
                    CargarLista(DtSel, FillListByIds)
                End With
            End If
        End Using
    End Function
    ''' <summary>
    ''' Takes the text after the first '-' in nro_reserva, converts it to an unsigned number, and
    ''' returns the highest value + 1 among reservations of that point of sale, or 1 if there are
    ''' none. For example, "0002-00000045" yields 45 and returns 46. It uses the session connection,
    ''' not a caller-supplied one.
    ''' </summary>
    Public Function ReturnLastNro(pto_vta_id As Integer) As Integer
        Using _Command = New MySqlCommand
            _Command.Connection = ClsVariablesSesion.Instancia.getConn
            _Command.CommandText = "SELECT IFNULL(MAX(CONVERT(RIGHT(nro_reserva, LENGTH(nro_reserva) - LOCATE('-', nro_reserva)),UNSIGNED INTEGER))+1,1) AS nuevo
 FROM reserva WHERE pto_vta_id=?pto_vta_id "
            With _Command
                .Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
                Return .ExecuteScalar
            End With
        End Using

    End Function
    ''' <summary>
    ''' True when another reservation of the same point of sale already has this nro_reserva. The
    ''' row's own id is excluded, so re-saving an existing reservation does not match itself.
    ''' </summary>
    Public Function NroRepetido() As Boolean
        Using _Command = New MySqlCommand
            _Command.Connection = ClsVariablesSesion.Instancia.getConn
            _Command.CommandText = "SELECT " + CAMPOS + vbCrLf & " FROM reserva r WHERE r.pto_vta_id=?pto_vta_id AND r.nro_reserva=?nro_reserva AND r.id<>?id"
            With _Command
                .Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
                .Parameters.AddWithValue("?nro_reserva", nro_reserva)
                .Parameters.AddWithValue("?id", id)
                Dim DtSel As New DataTable
                Dim DaSel As MySqlDataAdapter
                DaSel = New MySqlDataAdapter(_Command)
                DaSel.Fill(DtSel)
                Return DtSel.Rows.Count > 0
            End With
        End Using

    End Function
    ''' <summary>
    ''' Returns reservations whose period overlaps [desde, hasta]. For example, desde = 10th and
    ''' hasta = 12th includes a stay from the 11th to the 15th, because 11 &lt;= 12 and 15 &gt;= 10.
    ''' </summary>
    Public Shared Function FillListByFecha(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date,
                                           Optional lstHabitacionIds As List(Of Integer) = Nothing,
                                           Optional soloPendientes As Boolean = False,
                                           Optional hasCheckOut As Boolean? = Nothing) As List(Of reserva)

        Using _Command = New MySqlCommand
            FillListByFecha = New List(Of reserva)
            With _Command
                .Connection = _Conexion
                .CommandText = "SELECT " + CAMPOS + " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE inicio <= ?hasta AND fin >= ?desde"
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)
                ' The room filter also keeps reservations with no room assigned (habitacion_id 0
                ' or NULL). The ids are integers and are written into the SQL text.
                If lstHabitacionIds IsNot Nothing AndAlso lstHabitacionIds.Any Then
                    Dim params As String = String.Join(",", lstHabitacionIds)
                    .CommandText &= $" AND (habitacion_id IN ({params}) OR habitacion_id = 0 OR ISNULL(habitacion_id))"
                End If
                ' Excludes cancelled reservations by requiring a NULL cancelado.
                If soloPendientes Then
                    .CommandText &= " AND IsNull(cancelado)"
                End If
                ' A Nothing value applies no check-out filter. True keeps only reservations with a
                ' check-out, and False keeps only those without one.
                If hasCheckOut.HasValue AndAlso hasCheckOut.HasValue Then
                    If hasCheckOut.Value Then
                        .CommandText &= " AND checkout IS NOT NULL"
                    Else
                        .CommandText &= " AND checkout IS NULL"
                    End If
                End If


                Dim DtSel As New DataTable
                Dim DaSel As MySqlDataAdapter
                DaSel = New MySqlDataAdapter(_Command)
                DaSel.Fill(DtSel)
                CargarLista(DtSel, FillListByFecha)
            End With
        End Using
    End Function
    ''' <summary>
    ''' The text is wrapped in % on both sides, so it matches anywhere in the reservation number or
    ''' the client's surname or first name. A % or _ typed by the user also acts as a wildcard.
    ''' </summary>
    Public Shared Function FillListByBusqueda(ByRef _Conexion As MySqlConnection, texto As String) As List(Of reserva)
        Using _Command = New MySqlCommand
            FillListByBusqueda = New List(Of reserva)
            With _Command
                .Connection = _Conexion
                Dim _texto = "%" & texto & "%"
                .CommandText = "SELECT " + CAMPOS + " FROM " & tabla & " " & prefijo & vbCrLf
                ' INNER JOIN drops reservations whose cliente_id has no matching entidad row.
                .CommandText += "INNER JOIN entidad e ON e.id = r.cliente_id" + vbCrLf
                .CommandText += "WHERE r.nro_reserva LIKE ?texto1" + vbCrLf
                .CommandText += "   OR e.apellido LIKE ?texto2" + vbCrLf
                .CommandText += "   OR e.nombre LIKE ?texto3" + vbCrLf
                ' Sorts by closeness of the start date to today in either direction. For example,
                ' with today the 10th, a stay starting on the 8th (2 days away) comes before one
                ' starting on the 13th (3 days away).
                .CommandText += "ORDER BY ABS(DATEDIFF(r.inicio, CURDATE())), r.inicio ASC" + vbCrLf
                .CommandText += "LIMIT 100" 'limito registros para no saturar, se sabe que el diferencial entre el top 100 y el 101 seria minimo.

                .Parameters.AddWithValue("?texto1", _texto)
                .Parameters.AddWithValue("?texto2", _texto)
                .Parameters.AddWithValue("?texto3", _texto)


                Dim DtSel As New DataTable
                Dim DaSel As MySqlDataAdapter
                DaSel = New MySqlDataAdapter(_Command)
                DaSel.Fill(DtSel)
                CargarLista(DtSel, FillListByBusqueda)
            End With
        End Using
    End Function
    ''' <summary>
    ''' Finds active reservations (not cancelled, not checked out) on one room that collide with
    ''' [desde, hasta]. blackId &gt; 0 leaves one reservation out of the check, such as the one
    ''' being edited.
    ''' </summary>
    Public Shared Function FillListByOcupacionHabitacion(ByRef _Conexion As MySqlConnection, ByVal desde As Date, ByVal hasta As Date, ByVal habitacionId As Integer, ByVal blackId As Integer) As List(Of reserva)
        Using _Command = New MySqlCommand
            FillListByOcupacionHabitacion = New List(Of reserva)
            With _Command
                .Connection = _Conexion
                .CommandText = "SELECT " + CAMPOS + " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += "WHERE habitacion_id=?idHabitacion AND ISNULL(cancelado) AND ISNULL(checkout)"

                If blackId > 0 Then
                    .CommandText += " AND id <> ?blackId"
                    .Parameters.AddWithValue("?blackId", blackId)
                End If

                ' BETWEEN is inclusive on both ends. A stay ending exactly at desde therefore
                ' counts as overlapping; for example, an existing fin of the 12th collides with a
                ' new desde of the 12th.
                .CommandText += " AND ((inicio BETWEEN ?desde AND ?hasta) OR (fin BETWEEN ?desde AND ?hasta) OR ((?desde BETWEEN inicio AND fin) OR (?hasta BETWEEN inicio AND fin)))"

                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)
                .Parameters.AddWithValue("?idHabitacion", habitacionId)

                Dim DtSel As New DataTable
                Dim DaSel As MySqlDataAdapter
                DaSel = New MySqlDataAdapter(_Command)
                DaSel.Fill(DtSel)
                CargarLista(DtSel, FillListByOcupacionHabitacion)
            End With
        End Using
    End Function
    ''' <summary>
    ''' Unlike FillListByOcupacionHabitacion, this keeps checked-out reservations and matches only
    ''' on fin falling inside the range, excluding only cancelled ones.
    ''' </summary>
    Public Shared Function FillListByOcupacionProxFechaFin(ByRef _Conexion As MySqlConnection, ByVal desde As Date, ByVal hasta As Date, ByVal habitacionId As Integer) As List(Of reserva)
        Using _Command = New MySqlCommand
            FillListByOcupacionProxFechaFin = New List(Of reserva)
            With _Command
                .Connection = _Conexion
                .CommandText = "SELECT " + CAMPOS + " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += "WHERE fin BETWEEN ?desde AND ?hasta 
								AND habitacion_id=?idHabitacion AND ISNULL(cancelado)"
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)
                .Parameters.AddWithValue("?idHabitacion", habitacionId)

                Dim DtSel As New DataTable
                Dim DaSel As MySqlDataAdapter
                DaSel = New MySqlDataAdapter(_Command)
                DaSel.Fill(DtSel)
                CargarLista(DtSel, FillListByOcupacionProxFechaFin)
            End With
        End Using
    End Function
    ''' <summary>
    ''' True only when no check-in is recorded, the session date and time has reached inicio, and
    ''' the room's current state is exactly "DISPONIBLE".
    ''' </summary>
    Public Function HaveToIniciarCheckIn() As Boolean
        Return Not vHaveCheckIn AndAlso ClsVariablesSesion.Instancia.FechaHora >= Me.inicio _
            AndAlso Habitacion.vEstadoActual = "DISPONIBLE"
    End Function

    Public ReadOnly Property vInicio As String
        Get
            ' An unset date is shown as an empty string. Otherwise format "g" gives the short date
            ' and short time of the current culture.
            If inicio = dbCOLUMNS.getDefaultValue(inicio.GetType) Then
                Return ""
            Else
                Return inicio.ToString("g")
            End If
        End Get
    End Property

    Public ReadOnly Property vFin As String
        Get
            If fin = dbCOLUMNS.getDefaultValue(fin.GetType) Then
                Return ""
            Else
                Return fin.ToString("g")
            End If
        End Get
    End Property

    Public ReadOnly Property vCheckIn As String
        Get
            If vHaveCheckIn Then
                Return checkin.ToString("g")
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' A checkin equal to the default Date counts as no check-in. vCheckIn, vEstado,
    ''' HaveToIniciarCheckIn and the cancellation tolerance all depend on this.
    ''' </summary>
    Public ReadOnly Property vHaveCheckIn As Boolean
        Get
            If checkin = dbCOLUMNS.getDefaultValue(checkin.GetType) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property vHaveCheckOut As Boolean
        Get
            If checkout = dbCOLUMNS.getDefaultValue(checkout.GetType) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Decides whether the reservation is cancelled by comparing cancelado with the default Date
    ''' value.
    ''' </summary>
    Public ReadOnly Property vCancelada As Boolean
        Get
            If cancelado = dbCOLUMNS.getDefaultValue(checkout.GetType) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property vCheckOut As String
        Get
            If vHaveCheckOut Then
                Return checkout.ToString("g")
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property vFechaCancelado As String
        Get
            If vCancelada Then
                Return cancelado.ToString("g")
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Checks run in priority order: a cancelled reservation reports "Cancelada" even if it also
    ''' has check-in or check-out dates, and a check-out outranks a check-in.
    ''' </summary>
    Public ReadOnly Property vEstado As String
        Get
            If vCancelada Then
                Return "Cancelada"
            ElseIf vHaveCheckOut Then
                Return "Check-out"
            ElseIf vHaveCheckIn Then
                Return "Check-in"
            Else
                Return "Confirmada"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reading this loads Cliente on first use, which may query the database.
    ''' </summary>
    Public ReadOnly Property vNombreCliente As String
        Get
            Return Cliente.ApeyNom
        End Get
    End Property

    ''' <summary>
    ''' Sums vSubTotal over all lines, loading them if needed, and rounds to 2 decimals. Math.Round
    ''' on a Decimal defaults to round-half-to-even, so 10.125 becomes 10.12.
    ''' </summary>
    Public ReadOnly Property vTotal As Decimal
        Get
            Return Math.Round(lstReservaLinea.Sum(Function(x) x.vSubTotal), 2)
        End Get
    End Property

    ''' <summary>
    ''' Joins the receipt numbers of npLstFactura with "/" between them. For example, two invoices
    ''' numbered X and Y give "X/Y", and none gives "".
    ''' </summary>
    Public ReadOnly Property vNroFactura As String
        Get
            Dim res As String = ""
            For Each fac As factura In npLstFactura
                If Not String.IsNullOrWhiteSpace(res) Then
                    res &= "/"
                End If
                res &= fac.vNroComprobante
            Next
            Return res
        End Get
    End Property

    ''' <summary>
    ''' Backing store for npLstFactura. It is overwritten on every read of that property.
    ''' </summary>
    Private Property _np_lstFactura As List(Of factura)

    ''' <summary>
    ''' Rebuilt on every read from the lines with factura_linea_id &gt; 0. It keeps each line's
    ''' invoice unless that invoice has a credit note, producing one entry per invoiced line with no
    ''' de-duplication. A value assigned through the setter is replaced on the next read.
    ''' </summary>
    Public Property npLstFactura As List(Of factura)
        Get
            Dim lstConFactura As List(Of reserva_linea) = lstReservaLinea.Where(Function(x) x.factura_linea_id > 0).ToList
            If lstConFactura.Any Then
                For Each linea As reserva_linea In lstConFactura
                    _np_lstFactura = lstConFactura.Where(Function(rl) Not rl.vFactura.v_isHaveNotaCredito).Select(Function(rl) rl.vFactura).ToList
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
    ''' True when at least one line is tied to an invoice that has no credit note.
    ''' </summary>
    Public ReadOnly Property vHaveFactura As Boolean
        Get
            Return npLstFactura.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Without a check-in, cancelling is always allowed. After a check-in, it is allowed while the
    ''' current time is no later than checkin plus the configured minutes. For example, with a
    ''' 30-minute tolerance and check-in at 14:00, it is allowed at 14:20 but not at 14:31.
    ''' </summary>
    Public ReadOnly Property vToleranciaCancelacionPermitida As Boolean
        Get
            Dim minutos As Integer = cfg_Configuracion.Param_TOLERANCIA_CANCELACION_RESERVA
            If vHaveCheckIn Then
                If checkin.AddMinutes(minutos) >= ClsVariablesSesion.Instancia.FechaHora Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' The id is saved first because the loop below also resets id to 0. Writing Nothing to every
    ''' public writable property sets the dates to their default values and clears the cached
    ''' related objects, so they load again on next read. If the row no longer exists, the object is
    ''' left with those cleared values.
    ''' </summary>
    Public Sub Refresh()
        Dim idActual As Integer = id
        For Each prop As System.Reflection.PropertyInfo In Me.GetType.GetProperties
            If prop.CanWrite AndAlso prop.GetSetMethod.IsPublic Then
                prop.SetValue(Me, Nothing, Nothing)
            End If
        Next
        FillByreserva(idActual, ClsVariablesSesion.Instancia.getConn)
    End Sub
End Class
