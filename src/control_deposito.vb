''' <summary>
''' Represents one stock count of a deposit (physical, recorded and system quantities, start and
''' confirmation times, counting user and responsable) and maps it to the control_deposito table.
''' Shared FillList methods build a SELECT, fill a DataTable, and pass each row through CargarLista
''' and CargarFila to dbTABLAS, which copies columns into new instances. Insert, Update and Delete
''' also go through dbTABLAS with the table name. Related users, the group-deposit link and the
''' difference list load lazily on first access, from the in-memory lists of ClsEnumerados.Instancia
''' or, for differences, from the session connection. Read-only v-properties build display text and
''' permission checks from these values and the session user.
''' </summary>
Public Class control_deposito
    Public Property id As Integer
    Public Property fecha As DateTime
    Public Property fisico As Integer
    Public Property registrado As Integer
    Public Property sistema As Integer
    Public Property iniciado As DateTime
    Public Property confirmado As DateTime
    Public Property usuario_id As Integer
    Public Property grupo_dep_id As Integer
    Public Property deposito_id As Integer
    Public Property grupo_linea_id As Integer
    Public Property responsable_id As Integer
    Public Property EstadoFila As Char

    Private _Usuario As usuario
    Public Property Usuario As usuario
        Get
            ' Resolved only on the first get. If usuario_id is 0 or no match exists, an empty
            ' usuario is cached, so later changes to usuario_id are not seen until the setter
            ' resets the field.
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If usuario_id > 0 Then
                    Dim encontrado As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_id)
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

    Private _Grupo_dep_deposito As grupo_dep_deposito
    Public Property Grupo_dep_deposito As grupo_dep_deposito
        Get
            ' Lookup order: grupo_linea_id is matched against the link's own id first; only when
            ' it is 0 is the pair grupo_dep_id plus deposito_id used. If neither finds a match, an
            ' empty grupo_dep_deposito stays cached.
            If _Grupo_dep_deposito Is Nothing Then
                _Grupo_dep_deposito = New grupo_dep_deposito
                If grupo_linea_id > 0 Then
                    Dim encontrado As grupo_dep_deposito = ClsEnumerados.Instancia.lst_DepositosGrupoSucursal.Find(Function(gd) gd.id = grupo_linea_id)
                    If encontrado IsNot Nothing Then
                        _Grupo_dep_deposito = encontrado
                    End If
                ElseIf grupo_dep_id > 0 And deposito_id > 0 Then
                    Dim encontradoPorGrupo As grupo_dep_deposito = ClsEnumerados.Instancia.lst_DepositosGrupoSucursal.Find(Function(gd) gd.grupo_dep_id = grupo_dep_id And gd.deposito_id = deposito_id)
                    If encontradoPorGrupo IsNot Nothing Then
                        _Grupo_dep_deposito = encontradoPorGrupo
                    End If
                End If
            End If
            Return _Grupo_dep_deposito
        End Get
        Set(value As grupo_dep_deposito)
            _Grupo_dep_deposito = value
        End Set
    End Property

    Private _Responsable As usuario
    Public Property Responsable As usuario
        Get
            ' Same lazy pattern as Usuario but keyed on responsable_id. An unmatched or zero id
            ' caches an empty usuario rather than Nothing.
            If _Responsable Is Nothing Then
                _Responsable = New usuario
                If responsable_id > 0 Then
                    Dim encontrado As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = responsable_id)
                    If encontrado IsNot Nothing Then
                        _Responsable = encontrado
                    End If
                End If
            End If
            Return _Responsable
        End Get
        Set(value As usuario)
            _Responsable = value
        End Set
    End Property

    Private _lst_ControlDepositoDiferencia As List(Of control_deposito_diferencia)
    Public Property lst_ControlDepositoDiferencia As List(Of control_deposito_diferencia)
        Get
            ' Unsaved records (id 0) get an empty list that stays cached, so after Insert the list
            ' is not reloaded unless the setter clears or replaces it. Saved records query the
            ' session connection once.
            If _lst_ControlDepositoDiferencia Is Nothing Then
                _lst_ControlDepositoDiferencia = New List(Of control_deposito_diferencia)
                If id > 0 Then
                    _lst_ControlDepositoDiferencia = control_deposito_diferencia.FillListByControl_deposito(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_ControlDepositoDiferencia
        End Get
        Set(value As List(Of control_deposito_diferencia))
            _lst_ControlDepositoDiferencia = value
        End Set
    End Property

    ''' <summary>
    ''' Single table name shared by every query and dbTABLAS call in this class, so prefijo, column
    ''' lists and CRUD all resolve against the same metadata.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "control_deposito"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo() As String
        Get
            Return dbTABLAS.get_prefijo([tabla])
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.get_lstColumnas([tabla])
        End Get
    End Property
    ''' <summary>
    ''' Nothing for either filter is passed through unchanged to dbTABLAS.get_misColumnas.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.get_misColumnas([tabla], esPrimary, esAutoIncrement, True)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.get_CAMPOS([tabla])
        End Get
    End Property
    Public Sub New()
        dbTABLAS.Nuevo(Me, [tabla]) 'inicializo son sus valores x defecto
    End Sub
#Region "FillList"
    ''' <summary>
    ''' Every loader follows the same flow: build SQL from CAMPOS, the table and its prefix, fill a
    ''' DataTable through an adapter, then convert the rows with CargarLista.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of control_deposito)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of control_deposito)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & [tabla] & " " & prefijo
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByUsuario(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, usuario_id As Integer) As List(Of control_deposito)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of control_deposito)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & [tabla] & " " & prefijo & vbNewLine
                ' Filters on the counting user only. Rows where this user is only the responsable
                ' are not returned, unlike FillListByFecha.
                .CommandText &= "WHERE usuario_id = ?usuario_id"

                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByGrupo_dep_deposito(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, grupo_dep_id As Integer, deposito_id As Integer) As List(Of control_deposito)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of control_deposito)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & [tabla] & " " & prefijo & vbNewLine
                .CommandText &= "WHERE grupo_dep_id = ?grupo_dep_id AND deposito_id=?deposito_id"

                .Parameters.AddWithValue("?grupo_dep_id", grupo_dep_id)
                .Parameters.AddWithValue("?deposito_id", deposito_id)
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Creates one new control_deposito per row, so each starts from the constructor defaults
    ''' before CargarFila overwrites the loaded columns. An empty table leaves the caller's list
    ''' untouched.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of control_deposito))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New control_deposito
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

#End Region

#Region "Fill Entidad"

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As control_deposito)
        dbTABLAS.CargarFila(O, [tabla], Fila)
    End Sub
    ''' <summary>
    ''' Loads into the current instance instead of returning a new one. Only the first row is used,
    ''' and if no row matches, every field keeps its previous value.
    ''' </summary>
    Public Sub FillBycontrol_deposito(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, ByVal Id As Integer)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & [tabla] & " " & prefijo & vbNewLine
                .CommandText &= " WHERE id=?id"

                .Connection = _Conexion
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
#End Region

#Region "Clone"
    ''' <summary>
    ''' The copy is built by dbTABLAS from the table metadata, so which members are copied depends
    ''' on that metadata, not on the properties declared here.
    ''' </summary>
    Public Function Clone() As control_deposito
        Dim Obj As New control_deposito
        dbTABLAS.Clone(Me, [tabla], Obj)
        Return Obj
    End Function
#End Region

#Region "CRUD"
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        ' The value returned by dbTABLAS.Insert is written back into id, so the object refers to
        ' its new row afterwards.
        id = dbTABLAS.Insert(Me, [tabla], _Conexion, _tran)
        Return id
    End Function
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, [tabla], _Conexion, _tran)
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        ' id is overwritten only when the returned value is positive. A result of 0 or less keeps
        ' the existing id, and that id is returned.
        Dim newID As Integer = dbTABLAS.InsertUpdate(Me, [tabla], _Conexion, _tran)
        If newID > 0 Then
            id = newID
        End If
        Return id
    End Function
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, [tabla], _Conexion, _tran)
    End Function
#End Region

    ''' <summary>
    ''' No deposito_id guard here. The value comes from whatever link Grupo_dep_deposito resolved,
    ''' including the empty placeholder when no match was found.
    ''' </summary>
    Public ReadOnly Property v_deposito_orden As Integer
        Get
            Return Grupo_dep_deposito.orden
        End Get
    End Property
    Public ReadOnly Property v_deposito_nombre As String
        Get
            ' Returns an empty string when deposito_id is 0. Otherwise the name is read through
            ' the lazily resolved group-deposit link and its Deposito.
            If deposito_id > 0 Then
                Return Grupo_dep_deposito.Deposito.nombre
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property v_deposito_descripcion As String
        Get
            If deposito_id > 0 Then
                Return Grupo_dep_deposito.Deposito.descripcion
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property v_deposito_NombreDesc As String
        Get
            If deposito_id > 0 Then
                Return Grupo_dep_deposito.Deposito.v_NombreDesc
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property v_sector_nombre As String
        Get
            If deposito_id > 0 Then
                Return Grupo_dep_deposito.Deposito.Sector.nombre
            End If
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' Guarded on usuario_id, unlike vUsuario below, which reads straight from the Usuario
    ''' placeholder.
    ''' </summary>
    Public ReadOnly Property v_usuarioAyN As String
        Get
            If usuario_id > 0 Then
                Return Usuario.vAyN
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property vUsuario As String
        Get
            Return Usuario.usuario
        End Get
    End Property
    Public ReadOnly Property vResponsable As String
        Get
            Return Responsable.usuario
        End Get
    End Property
    Public ReadOnly Property vGrupo As String
        Get
            Return Grupo_dep_deposito.Grupo_dep.descripcion
        End Get
    End Property

    Public ReadOnly Property vDetalleUsuarioConto As String
        Get
            ' A confirmed count shows its start time and user, for example "09:10 jperez". An
            ' unconfirmed one shows "(pendiente) " followed by the user name.
            If vConfirmado Then
                Return vHoraIniciado & " " & vUsuario
            Else
                Return "(pendiente) " & vUsuario
            End If
        End Get
    End Property
    Public ReadOnly Property vHoraConfirmado As String
        Get
            If vConfirmado Then
                ' A confirmation on the same calendar day as fecha shows only the time, for
                ' example "14:05". On another day it uses the "g" short date and time pattern of
                ' the current culture.
                If fecha.Date = Me.confirmado.Date Then
                    Return Me.confirmado.ToString("HH:mm")
                Else
                    Return Me.confirmado.ToString("g")
                End If
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property vHoraIniciado As String
        Get
            If vIniciado Then
                If fecha.Date = Me.iniciado.Date Then
                    Return Me.iniciado.ToString("HH:mm")
                Else
                    Return Me.iniciado.ToString("g")
                End If
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property vDuracion As TimeSpan
        Get
            If vConfirmado Then
                ' Example: iniciado 09:00 and confirmado 09:45 give 45 minutes. Unconfirmed counts
                ' return a zero TimeSpan.
                Return Me.confirmado - Me.iniciado
            Else
                Return New TimeSpan
            End If
        End Get
    End Property
    Public Shared ReadOnly Property vDuracion(lstCD As List(Of control_deposito)) As TimeSpan
        Get
            'tiempo que tardo sumando los tiempos que tardo de cada uno
            Dim dur As New TimeSpan
            ' Sums each count's own duration, so unconfirmed entries add nothing. Two counts of 20
            ' and 30 minutes give 50 minutes, even if they overlapped in time.
            For Each cd As control_deposito In lstCD
                dur += cd.vDuracion
            Next
            Return dur
        End Get
    End Property
    Public Shared ReadOnly Property vMinutos(lstCD As List(Of control_deposito)) As Decimal
        Get
            'tiempo que tardo entre que empezo el primero y termino el último
            lstCD = lstCD.FindAll(Function(x) x.vConfirmado)
            If lstCD.Count > 0 Then
                ' The start is the fecha of the first confirmed entry in list order, not the
                ' earliest one, so the result depends on the caller's ordering. Example: first
                ' fecha 08:00 and latest confirmado 10:30 give 150.
                Dim dtDesde As DateTime = lstCD.First.fecha
                Dim dtHasta As DateTime = lstCD.Max(Function(x) x.confirmado)
                ' DateDiff with DateInterval.Minute counts minute boundaries crossed, so 08:00:50
                ' to 08:01:10 counts as 1.
                Return DateDiff(DateInterval.Minute, dtDesde, dtHasta)
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property vConfirmado As Boolean
        Get
            ' A count is confirmed when confirmado differs from the default value that dbCOLUMNS
            ' reports for DateTime.
            Return Me.confirmado <> dbCOLUMNS.getDefaultValue(Me.confirmado.GetType)
        End Get
    End Property
    Public ReadOnly Property vIniciado As Boolean
        Get
            Return Me.iniciado <> dbCOLUMNS.getDefaultValue(Me.iniciado.GetType)
        End Get
    End Property
    'Usuario  verificador: grupo usuario_id sin confirmar,  o ya confirmado pero es él. teniendo en cuenta el responsable()
    Public ReadOnly Property vSePuedeTransferir As Boolean
        Get
            ' The record must be unassigned (usuario_id 0) and unconfirmed, and the session user
            ' must be its responsable. Because the operator is And rather than AndAlso, both sides
            ' are always evaluated.
            Dim Usuario_verificador As Boolean = Me.usuario_id = 0 And Not vConfirmado
            Return Usuario_verificador And Me.responsable_id = ClsVariablesSesion.Instancia.Usuario.id
        End Get
    End Property
    Public ReadOnly Property vSePuedeDeshacerTransferencia As Boolean
        Get
            ' Undoing a transfer requires a count assigned to someone other than the responsable,
            ' not yet confirmed, and the session user to be that responsable.
            Return usuario_id > 0 And responsable_id > 0 And usuario_id <> responsable_id And Not vConfirmado And responsable_id = ClsVariablesSesion.Instancia.Usuario.id
        End Get
    End Property
    Private _vUsuarioAgrupa As usuario
    ''' <summary>
    ''' Never loaded from the database. It holds only what callers assign, and on a get it returns
    ''' an empty usuario instead of Nothing.
    ''' </summary>
    Public Property vUsuarioAgrupa As usuario
        Get
            If _vUsuarioAgrupa Is Nothing Then
                _vUsuarioAgrupa = New usuario
            End If
            Return _vUsuarioAgrupa
        End Get
        Set(value As usuario)
            _vUsuarioAgrupa = value
        End Set
    End Property
    Public ReadOnly Property vSePuedeConfirmar As Boolean
        Get
            ' Confirming is allowed on an unconfirmed count that is either unassigned or assigned
            ' to the session user.
            Return vConfirmado = False AndAlso (Me.usuario_id = 0 Or Me.usuario_id = ClsVariablesSesion.Instancia.Usuario.id)
        End Get
    End Property
    Public ReadOnly Property vSePuedeDeshacerConfirmacion As Boolean
        Get
            Return vConfirmado AndAlso (Me.usuario_id = 0 Or Me.usuario_id = ClsVariablesSesion.Instancia.Usuario.id)
        End Get
    End Property
    Public Function GetStockSistemaActual() As Integer
        ' The deposit's stock is cleared before reading vStockActual, so the value returned is not
        ' one cached by an earlier read on that deposit.
        Me.Grupo_dep_deposito.Deposito.clearStockActual()
        Return Me.Grupo_dep_deposito.Deposito.vStockActual
    End Function
    Public Shared Function FillListByFecha(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, desde As Date, hasta As Date, Optional grupo_dep_id As Integer = 0, Optional usuario_id As Integer = 0) As List(Of control_deposito)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of control_deposito)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM control_deposito c" & vbNewLine
                ' With a group id the query filters only on c.grupo_dep_id, with no join.
                ' Otherwise it joins deposito and sector and keeps rows from the session's
                ' sucursal. Either branch ends in a WHERE, so the following clauses can start with
                ' AND.
                If grupo_dep_id > 0 Then
                    .CommandText &= " WHERE c.grupo_dep_id=?grupo_dep_id"
                    .Parameters.AddWithValue("?grupo_dep_id", grupo_dep_id)
                Else
                    .CommandText &= "JOIN deposito d ON d.id=c.deposito_id" & vbNewLine
                    .CommandText &= "JOIN sector s ON s.id=d.sector_id" & vbNewLine
                    .CommandText &= " WHERE s.sucursal_id=?sucursal_id"
                    .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                End If

                ' DATE(c.fecha) drops the time from the stored value, and desde is passed as a
                ' date only, so a range of the 1st to the 3rd includes rows from any time on the
                ' 1st.
                .CommandText &= " AND DATE(c.fecha) BETWEEN ?desde AND ?hasta"
                .Parameters.AddWithValue("?desde", desde.Date)
                .Parameters.AddWithValue("?hasta", hasta)
                If usuario_id > 0 Then
                    ' The same parameter is used twice, so a user matches as either the counter or
                    ' the responsable.
                    .CommandText &= " AND (c.usuario_id=?usuario_id OR c.responsable_id=?usuario_id)"
                    .Parameters.AddWithValue("?usuario_id", usuario_id)
                End If
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByDiferencias(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional grupo_dep_id As Integer = 0, Optional usuario_id As Integer = 0) As List(Of control_deposito)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of control_deposito)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM control_deposito c" & vbNewLine
                ' Only the sucursal branch adds the c.fisico<>c.sistema filter and excludes counts
                ' already in control_deposito_diferencia. With a group id, every count of that
                ' group is returned.
                If grupo_dep_id > 0 Then
                    .CommandText &= " WHERE c.grupo_dep_id=?grupo_dep_id"
                    .Parameters.AddWithValue("?grupo_dep_id", grupo_dep_id)
                Else
                    .CommandText &= "JOIN deposito d ON d.id=c.deposito_id" & vbNewLine
                    .CommandText &= "JOIN sector s ON s.id=d.sector_id" & vbNewLine
                    .CommandText &= " WHERE c.fisico<>c.sistema AND s.sucursal_id=?sucursal_id AND c.id NOT IN (SELECT control_deposito_id FROM control_deposito_diferencia)"
                    .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                End If
                If usuario_id > 0 Then
                    .CommandText &= " AND (c.usuario_id=?usuario_id OR c.responsable_id=?usuario_id)"
                    .Parameters.AddWithValue("?usuario_id", usuario_id)
                End If
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' es lista por fecha y grupo... deberia haber solo 1
    ''' </summary>
    ''' <param name="_Conexion"></param>
    ''' <param name="fecha"></param>
    ''' <param name="grupo_dep_id"></param>
    ''' <returns></returns>
    Public Shared Function FillListByFechaGrupo(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, fecha As Date, grupo_dep_id As Integer) As List(Of control_deposito)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of control_deposito)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM control_deposito c" & vbNewLine
            With cmd
                .CommandText &= " WHERE c.grupo_dep_id=?grupo_dep_id"
                .Parameters.AddWithValue("?grupo_dep_id", grupo_dep_id)
                ' c.fecha is compared for exact equality with the given value, time part included,
                ' so the time in fecha must match the stored one.
                .CommandText &= " AND c.fecha=?fecha"
                .Parameters.AddWithValue("?fecha", fecha)
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function
#Region "FILL CON Lista de Ids"
    Public Shared Function FillListByIds(ControlDepositoIDs As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of control_deposito)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of control_deposito)
            ' An empty id list skips the query and returns an empty list.
            If ControlDepositoIDs.Count > 0 Then
                With cmd
                    Dim comando As String
                    ' Builds the IN list from the integer ids. For example, 3, 7 and 12 give
                    ' "3,7,12,", and the trailing comma is removed on the next line.
                    For Each i As Integer In ControlDepositoIDs
                        comando &= i & ","
                    Next
                    comando = comando.Remove(comando.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM control_deposito c " & vbNewLine
                    .CommandText &= " WHERE id IN (" & comando & ")"
                    .Connection = _Conexion
                    Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    da.Fill(dt)
                    CargarLista(dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function
#End Region

End Class
