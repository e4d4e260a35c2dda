Imports MySql.Data.MySqlClient

Partial Public Class transferencia
    ''' <summary>
    ''' Each foreign-key id is kept apart from the object it refers to. The reference properties
    ''' below are filled lazily from these ids and cached until set to Nothing.
    ''' </summary>
    Private _id As Integer
    Private _nro_transferencia As Integer
    Private _fechahora_origen As Date
    Private _fechahora_recibido As Date
    Private _sucursal_origen As Integer
    Private _sucursal_destino As Integer
    Private _caja_destino_id As Integer
    Private _proceso_id As Integer
    Private _usuario_registro As Integer
    Private _usuario_recibio As Integer
    Private _proceso_recibido_id As Integer
    Private _EstadoFila As Char
    ''' <summary>
    ''' Each cached related object stays Nothing until its getter first runs; from then on the
    ''' getter never leaves it Nothing again unless a caller assigns Nothing to the property.
    ''' </summary>
    Private _Proceso As proceso
    Private _SucursalOrigen As sucursal
    Private _SucursalDestino As sucursal
    Private _CajaDestino As caja
    Private _UsuarioRegistro As usuario
    Private _UsuarioRecibio As usuario
    Private _ProcesoRecibido As proceso
    ''' <summary>
    ''' Lines of this transfer, matched on id and filled by the lst_TransferenciaLinea getter.
    ''' </summary>
    Private _lst_TransferenciaLinea As List(Of transferencia_linea)

    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            ' Setting id does not clear _lst_TransferenciaLinea. For example, after the lines of
            ' id 7 are cached, changing id to 9 still returns the lines of transfer 7.
            _id = value
        End Set
    End Property

    Public Property nro_transferencia As Integer
        Get
            Return _nro_transferencia
        End Get
        Set(value As Integer)
            _nro_transferencia = value
        End Set
    End Property

    Public Property fechahora_origen As Date
        Get
            Return _fechahora_origen
        End Get
        Set(value As Date)
            _fechahora_origen = value
        End Set
    End Property

    Public Property fechahora_recibido As Date
        Get
            Return _fechahora_recibido
        End Get
        Set(value As Date)
            _fechahora_recibido = value
        End Set
    End Property

    Public Property sucursal_origen As Integer
        Get
            Return _sucursal_origen
        End Get
        Set(value As Integer)
            _sucursal_origen = value
        End Set
    End Property

    Public Property sucursal_destino As Integer
        Get
            Return _sucursal_destino
        End Get
        Set(value As Integer)
            _sucursal_destino = value
        End Set
    End Property

    Public Property caja_destino_id As Integer
        Get
            Return _caja_destino_id
        End Get
        Set(value As Integer)
            _caja_destino_id = value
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

    Public Property usuario_registro As Integer
        Get
            Return _usuario_registro
        End Get
        Set(value As Integer)
            _usuario_registro = value
        End Set
    End Property

    Public Property usuario_recibio As Integer
        Get
            Return _usuario_recibio
        End Get
        Set(value As Integer)
            _usuario_recibio = value
        End Set
    End Property

    Public Property proceso_recibido_id As Integer
        Get
            Return _proceso_recibido_id
        End Get
        Set(value As Integer)
            _proceso_recibido_id = value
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
            ' Loaded from the database on first read and then cached; with proceso_id 0 an empty
            ' proceso is cached instead. Changing proceso_id later does not reload it, but setting
            ' the property to Nothing does. The load always uses the session connection, not the
            ' caller's.
            If _Proceso Is Nothing Then
                _Proceso = New proceso
                ' Example: proceso_id 5 runs FillByproceso(5, ...). A proceso_id of 0 or a
                ' negative value skips the query and leaves the blank proceso cached.
                If _proceso_id > 0 Then
                    ' FillByproceso fills the object just created in place, so the cached
                    ' reference stays the same instance whether or not a row was found.
                    _Proceso.FillByproceso(_proceso_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Proceso
        End Get
        Set(value As proceso)
            _Proceso = value
        End Set
    End Property

    Public Property ProcesoRecibido As proceso
        Get
            ' Same pattern as Proceso, keyed on proceso_recibido_id. A zero id yields a blank
            ' proceso.
            If _ProcesoRecibido Is Nothing Then
                _ProcesoRecibido = New proceso
                If _proceso_recibido_id > 0 Then
                    ' A negative proceso_recibido_id is treated like 0, so no query runs.
                    _ProcesoRecibido.FillByproceso(_proceso_recibido_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _ProcesoRecibido
        End Get
        Set(value As proceso)
            _ProcesoRecibido = value
        End Set
    End Property

    Public Property SucursalOrigen As sucursal
        Get
            ' Taken from the cached branch list, not the database. An id not in that list gives an
            ' empty sucursal. Changing sucursal_origen later does not replace a branch already
            ' cached.
            If _SucursalOrigen Is Nothing Then
                _SucursalOrigen = New sucursal
                If _sucursal_origen > 0 Then
                    ' FirstOrDefault gives Nothing when no branch matches, and If(...) then falls
                    ' back to the blank sucursal created above. A match is the very object held in
                    ' lst_Sucursal, so edits made through SucursalOrigen also change that shared
                    ' list entry.
                    _SucursalOrigen = If(ClsEnumerados.Instancia.lst_Sucursal.FirstOrDefault(Function(s) s.id = sucursal_origen), _SucursalOrigen)
                End If
            End If
            Return _SucursalOrigen
        End Get
        Set(value As sucursal)
            _SucursalOrigen = value
        End Set
    End Property

    Public Property SucursalDestino As sucursal
        Get
            ' Same rules as SucursalOrigen, keyed on sucursal_destino.
            If _SucursalDestino Is Nothing Then
                _SucursalDestino = New sucursal
                If _sucursal_destino > 0 Then
                    ' Example: if sucursal_destino is 3 and branch 3 is not in lst_Sucursal, a
                    ' blank sucursal is cached. It stays cached even if branch 3 is added to the
                    ' list later, until the property is set to Nothing.
                    _SucursalDestino = If(ClsEnumerados.Instancia.lst_Sucursal.FirstOrDefault(Function(s) s.id = sucursal_destino), _SucursalDestino)
                End If
            End If
            Return _SucursalDestino
        End Get
        Set(value As sucursal)
            _SucursalDestino = value
        End Set
    End Property

    Public Property CajaDestino As caja
        Get
            ' Unlike the branch and user getters, a box id missing from the list leaves the blank
            ' caja instead of throwing.
            If _CajaDestino Is Nothing Then
                _CajaDestino = New caja
                If caja_destino_id > 0 Then
                    ' List.Find returns Nothing when no box matches, and the check below then
                    ' keeps the blank caja. A box that is found is the entry from lstCaja itself,
                    ' not a copy.
                    Dim c As caja = ClsEnumerados.Instancia.lstCaja.Find(Function(x) x.id = caja_destino_id)
                    If c IsNot Nothing Then
                        _CajaDestino = c
                    End If
                End If
            End If
            Return _CajaDestino
        End Get
        Set(value As caja)
            _CajaDestino = value
        End Set
    End Property

    Public Property UsuarioRegistro As usuario
        Get
            ' Users come from the cached list, and an absent id gives an empty usuario.
            If _UsuarioRegistro Is Nothing Then
                _UsuarioRegistro = New usuario
                If _usuario_registro > 0 Then
                    ' A match is the shared usuario object from lst_Usuario. A usuario_registro of
                    ' zero or less skips the lookup entirely.
                    _UsuarioRegistro = If(ClsEnumerados.Instancia.lst_Usuario.FirstOrDefault(Function(u) u.id = usuario_registro), _UsuarioRegistro)
                End If
            End If
            Return _UsuarioRegistro
        End Get
        Set(value As usuario)
            _UsuarioRegistro = value
        End Set
    End Property

    Public Property UsuarioRecibio As usuario
        Get
            ' Stays a blank usuario while usuario_recibio is 0, and vUsuarioDestinoAyN and
            ' vApeyNomRecibio read that blank object.
            If _UsuarioRecibio Is Nothing Then
                _UsuarioRecibio = New usuario
                If _usuario_recibio > 0 Then
                    ' Example: if UsuarioRecibio is read while usuario_recibio is 0, a blank
                    ' usuario is cached. Setting usuario_recibio to 8 afterwards still returns
                    ' that blank object until the property is assigned Nothing.
                    _UsuarioRecibio = If(ClsEnumerados.Instancia.lst_Usuario.FirstOrDefault(Function(u) u.id = usuario_recibio), _UsuarioRecibio)
                End If
            End If
            Return _UsuarioRecibio
        End Get
        Set(value As usuario)
            _UsuarioRecibio = value
        End Set
    End Property

    Public Property lst_TransferenciaLinea As List(Of transferencia_linea)
        Get
            ' Lines load only when id is above zero. Reading this before Insert caches an empty
            ' list, and setting the id afterwards does not reload it.
            If _lst_TransferenciaLinea Is Nothing Then
                _lst_TransferenciaLinea = New List(Of transferencia_linea)
                If id > 0 Then
                    ' The list returned is the cached list itself. A caller's Add or Remove
                    ' changes what later reads see, without touching the database.
                    _lst_TransferenciaLinea = transferencia_linea.FillListByTransferencia(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_TransferenciaLinea
        End Get
        Set(value As List(Of transferencia_linea))
            _lst_TransferenciaLinea = value
        End Set
    End Property

    Private Shared ReadOnly Property tabla As String
        Get
            ' Table name used in every query here and passed to each dbTABLAS helper.
            Return "transferencia"
        End Get
    End Property

    Private Shared ReadOnly Property prefijo As String
        Get
            ' Looked up through dbTABLAS on every read. Each FROM clause built here places it
            ' right after the table name.
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property

    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            ' Column metadata for this table, read through dbTABLAS on each access.
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            ' Passes both optional nullable filters through unchanged, and always passes True as
            ' the last argument.
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    Public Shared ReadOnly Property CAMPOS As String
        Get
            ' Column list text placed after SELECT in every query of this class.
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' Runs for every instance, including those built by CargarLista and Clone. Row loading and
        ' cloning therefore always start from the state dbTABLAS.Nuevo sets up.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Loads every transfer with no filter.
    ''' </summary>
    Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of transferencia)
        ' The adapter fills a DataTable, and CargarLista turns each row into a transferencia. With
        ' no rows the result is an empty list, never Nothing.
        Using cmd As New MySqlCommand
            Dim l As New List(Of transferencia)
            With cmd
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo
                .Connection = _Conexion
                ' MySqlDataAdapter.Fill opens the connection when it is closed and closes it again
                ' afterwards, so callers may pass a closed connection.
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, l)
            End With
            Return l
        End Using
    End Function

    ''' <summary>
    ''' These queries run on the connection passed in. Related objects read later through the lazy
    ''' getters use the session connection instead.
    ''' </summary>
    Shared Function FillListByProceso(proceso_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of transferencia)
        Using cmd As New MySqlCommand
            Dim l As New List(Of transferencia)
            With cmd
                ' vbCrLf puts the WHERE clause on its own line after "SELECT <CAMPOS> FROM
                ' transferencia <prefijo>".
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo + vbCrLf
                .CommandText += "WHERE proceso_id = ?proceso_id"
                ' The value is bound as a parameter by the driver rather than pasted into the SQL
                ' text.
                .Parameters.AddWithValue("?proceso_id", proceso_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, l)
            End With
            Return l
        End Using
    End Function

    ''' <summary>
    ''' Returns the transfers whose origin branch equals sucursal_origen. A branch with no transfers
    ''' gives an empty list.
    ''' </summary>
    Shared Function FillListBySucursalOrigen(sucursal_origen As Int32, ByRef _Conexion As MySqlConnection) As List(Of transferencia)
        Using cmd As New MySqlCommand
            Dim l As New List(Of transferencia)
            With cmd
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo + vbCrLf
                .CommandText += "WHERE sucursal_origen = ?sucursal_origen"
                .Parameters.AddWithValue("?sucursal_origen", sucursal_origen)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, l)
            End With
            Return l
        End Using
    End Function

    ''' <summary>
    ''' Same query pattern as FillListBySucursalOrigen, filtered on the destination branch column.
    ''' </summary>
    Shared Function FillListBySucursalDestino(sucursal_destino As Int32, ByRef _Conexion As MySqlConnection) As List(Of transferencia)
        Using cmd As New MySqlCommand
            Dim l As New List(Of transferencia)
            With cmd
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo + vbCrLf
                .CommandText += "WHERE sucursal_destino = ?sucursal_destino"
                .Parameters.AddWithValue("?sucursal_destino", sucursal_destino)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, l)
            End With
            Return l
        End Using
    End Function

    ''' <summary>
    ''' Filters on usuario_registro. Each returned transfer still resolves UsuarioRegistro from
    ''' lst_Usuario on first read, not from this query.
    ''' </summary>
    Shared Function FillListByUsuarioRegistro(usuario_registro As Int32, ByRef _Conexion As MySqlConnection) As List(Of transferencia)
        Using cmd As New MySqlCommand
            Dim l As New List(Of transferencia)
            With cmd
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo + vbCrLf
                .CommandText += "WHERE usuario_registro = ?usuario_registro"
                .Parameters.AddWithValue("?usuario_registro", usuario_registro)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, l)
            End With
            Return l
        End Using
    End Function

    ''' <summary>
    ''' Filters on usuario_recibio with the same parameterized pattern as the other list loaders.
    ''' </summary>
    Shared Function FillListByUsuarioRecibio(usuario_recibio As Int32, ByRef _Conexion As MySqlConnection) As List(Of transferencia)
        Using cmd As New MySqlCommand
            Dim l As New List(Of transferencia)
            With cmd
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo + vbCrLf
                .CommandText += "WHERE usuario_recibio = ?usuario_recibio"
                .Parameters.AddWithValue("?usuario_recibio", usuario_recibio)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, l)
            End With
            Return l
        End Using
    End Function

    ''' <summary>
    ''' Filters on proceso_recibido_id. The ProcesoRecibido of each result is fetched later, on
    ''' first read, through the session connection.
    ''' </summary>
    Shared Function FillListByProcesoRecibido(proceso_recibido_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of transferencia)
        Using cmd As New MySqlCommand
            Dim l As New List(Of transferencia)
            With cmd
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo + vbCrLf
                .CommandText += "WHERE proceso_recibido_id = ?proceso_recibido_id"
                .Parameters.AddWithValue("?proceso_recibido_id", proceso_recibido_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, l)
            End With
            Return l
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of transferencia))
        ' O gets a new instance on each pass, so every row becomes its own object and no two list
        ' entries share state.
        Dim O As transferencia
        ' Rows are appended to the list passed in, which is not cleared first. An empty table
        ' leaves the list unchanged.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                O = New transferencia
                ' The mapping from columns to properties is delegated to dbTABLAS.CargarFila for
                ' this table.
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Both parameters are ByRef but neither is reassigned, so the caller's object is filled in
    ''' place.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As transferencia)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' When no row has this id, the object keeps its current values.
    ''' </summary>
    Sub FillBytransferencia(Id As Int32, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo + vbCrLf
                .CommandText += " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                ' Only the first row returned is copied into Me.
                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    Function Clone() As transferencia
        ' CloneOBJ comes from the constructor, so dbTABLAS.Nuevo has already run before
        ' dbTABLAS.Clone copies into it.
        Dim CloneOBJ As New transferencia
        dbTABLAS.Clone(Me, tabla, CloneOBJ)
        Return CloneOBJ
    End Function

    ''' <summary>
    ''' Returns the same value it stores in id, so callers can use either. Example: if the helper
    ''' returns 42, id becomes 42 and 42 is returned.
    ''' </summary>
    Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' id is overwritten by whatever dbTABLAS.Insert returns.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' The result comes straight from dbTABLAS.Update, and id is not touched.
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' Example: with id 12, a helper result of 0 leaves id at 12 and returns 12. A result of 15
        ' sets id to 15 and returns 15.
        Dim nuevoId = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' id changes only when a positive id comes back; otherwise the current id is returned
        ' unchanged.
        If nuevoId > 0 Then
            Me.id = nuevoId
        End If
        Return id
    End Function

    Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' Returns the helper's result and leaves id and every cached related object as they were,
        ' so the instance still holds its values after the row is deleted.
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

End Class
