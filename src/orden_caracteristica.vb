''' <summary>
''' Clase que representa la tabla orden_caracteristica
''' </summary>
Public Class orden_caracteristica
    ''' <summary>
    ''' Primary key of the row. A value of 0 means the row is not stored yet. InsertUpdate sends 0
    ''' as NULL so the database generates the key, and Insert and InsertUpdate copy the generated
    ''' key back into this field.
    ''' </summary>
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property
    ''' <summary>
    ''' Start timestamp, defaulting to 1900-01-01. Insert and the insert branch of InsertUpdate
    ''' write the server's NOW() instead of this value. Only Update and the ON DUPLICATE KEY branch
    ''' store what the caller put here.
    ''' </summary>
    Private _inicio As Date
    Public Property inicio() As Date
        Get
            Return Me._inicio
        End Get
        Set(ByVal Value As Date)
            Me._inicio = Value
        End Set
    End Property
    ''' <summary>
    ''' End timestamp. 1900-01-01 means "no end": every write path sends it as NULL, and CargarFila
    ''' turns a NULL back into 1900-01-01, so the value survives a save-and-reload unchanged.
    ''' </summary>
    Private _fin As Date
    Public Property fin() As Date
        Get
            Return Me._fin
        End Get
        Set(ByVal Value As Date)
            Me._fin = Value
        End Set
    End Property
    ''' <summary>
    ''' Every write sends an empty string as NULL, and CargarFila reads NULL back as "". After a
    ''' round trip, an empty observation and a missing one look the same.
    ''' </summary>
    Private _observacion_inicio As String
    Public Property observacion_inicio() As String
        Get
            Return Me._observacion_inicio
        End Get
        Set(ByVal Value As String)
            Me._observacion_inicio = Value
        End Set
    End Property
    ''' <summary>
    ''' Uses the same empty-string-to-NULL rule as observacion_inicio, in Insert, Update and
    ''' InsertUpdate alike.
    ''' </summary>
    Private _observacion_fin As String
    Public Property observacion_fin() As String
        Get
            Return Me._observacion_fin
        End Get
        Set(ByVal Value As String)
            Me._observacion_fin = Value
        End Set
    End Property
    ''' <summary>
    ''' Sent as a one-bit value on every write, and read back through an implicit conversion from
    ''' whatever type the provider returns for the column.
    ''' </summary>
    Private _baja As Boolean
    Public Property baja() As Boolean
        Get
            Return Me._baja
        End Get
        Set(ByVal Value As Boolean)
            Me._baja = Value
        End Set
    End Property
    ''' <summary>
    ''' Foreign key resolved by the Caracteristica property against the in-memory list in
    ''' ClsEnumerados, not by a database query. A value of 0 means no characteristic.
    ''' </summary>
    Private _caracteristica_id As Integer
    Public Property caracteristica_id() As Integer
        Get
            Return Me._caracteristica_id
        End Get
        Set(ByVal Value As Integer)
            Me._caracteristica_id = Value
        End Set
    End Property
    ''' <summary>
    ''' Foreign key used by the Orden property and by the FillListByOrden and FillListByOrdenIds
    ''' queries. It is written as-is, so 0 is stored as 0, not as NULL.
    ''' </summary>
    Private _orden_id As Integer
    Public Property orden_id() As Integer
        Get
            Return Me._orden_id
        End Get
        Set(ByVal Value As Integer)
            Me._orden_id = Value
        End Set
    End Property
    ''' <summary>
    ''' Written to the database as-is even when it is 0. usuario_fin_id behaves differently: its 0
    ''' becomes NULL.
    ''' </summary>
    Private _usuario_inicio_id As Integer
    Public Property usuario_inicio_id() As Integer
        Get
            Return Me._usuario_inicio_id
        End Get
        Set(ByVal Value As Integer)
            Me._usuario_inicio_id = Value
        End Set
    End Property
    ''' <summary>
    ''' A value of 0 means nobody has closed the row. Writes store it as NULL, and vFinalizada
    ''' treats any value above 0 as finished.
    ''' </summary>
    Private _usuario_fin_id As Integer
    Public Property usuario_fin_id() As Integer
        Get
            Return Me._usuario_fin_id
        End Get
        Set(ByVal Value As Integer)
            Me._usuario_fin_id = Value
        End Set
    End Property
    ''' <summary>
    ''' Not part of CAMPOS and never written to the database. Only Clone copies it. The constructor
    ''' does not set it, so a new object holds the default Char, Chr(0), until a caller assigns one.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(ByVal Value As Char)
            Me._EstadoFila = Value
        End Set
    End Property
    Private _Caracteristica As caracteristica
    Public Property Caracteristica() As caracteristica
        Get
            ' Resolved lazily on first read and then cached. If caracteristica_id is 0 or no list
            ' entry has that id, a new empty caracteristica is cached instead. Changing
            ' caracteristica_id later does not refresh it unless the property is first set back to
            ' Nothing.
            If _Caracteristica Is Nothing Then
                _Caracteristica = New caracteristica
                If Me.caracteristica_id > 0 Then
                    ' List.Find returns the first element with a matching id, or Nothing. On
                    ' Nothing the empty placeholder created just above is kept.
                    Dim caracteristicaTemp = ClsEnumerados.Instancia.lstCaracteristica.Find(Function(bus) bus.id = Me.caracteristica_id)

                    If Not caracteristicaTemp Is Nothing Then
                        _Caracteristica = caracteristicaTemp
                    End If

                End If
            End If

            Return Me._Caracteristica
        End Get
        Set(ByVal Value As caracteristica)
            Me._Caracteristica = Value
        End Set
    End Property
    Private _UsuarioInicio As usuario
    Public Property UsuarioInicio() As usuario
        Get
            ' Uses the same lazy, cached lookup as Caracteristica, but searches lst_Usuario by
            ' usuario_inicio_id. A later change to the id is not reflected until the property is
            ' set to Nothing.
            If _UsuarioInicio Is Nothing Then
                _UsuarioInicio = New usuario
                If Me.usuario_inicio_id > 0 Then
                    Dim usuarioTemp = ClsEnumerados.Instancia.lst_Usuario.Find(Function(bus) bus.id = Me.usuario_inicio_id)

                    If Not usuarioTemp Is Nothing Then
                        _UsuarioInicio = usuarioTemp
                    End If

                End If
            End If

            Return Me._UsuarioInicio
        End Get
        Set(ByVal Value As usuario)
            Me._UsuarioInicio = Value
        End Set
    End Property
    Private _Orden As orden
    Public Property Orden() As orden
        Get
            ' Unlike the other navigation properties, this one loads from the database. On first
            ' read it builds an empty orden and, when orden_id is above 0, fills it through
            ' FillByorden on the session connection. The result is cached, so later changes to
            ' orden_id are ignored.
            If _Orden Is Nothing Then
                _Orden = New orden
                If Me._orden_id > 0 Then
                    _Orden.FillByorden(Me._orden_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return Me._Orden
        End Get
        Set(ByVal Value As orden)
            Me._Orden = Value
        End Set
    End Property
    Private _UsuarioFin As usuario
    Public Property UsuarioFin() As usuario
        Get
            ' Resolves usuario_fin_id the same way UsuarioInicio resolves usuario_inicio_id. For
            ' an unfinished row (id 0) it returns an empty usuario, never Nothing.
            If _UsuarioFin Is Nothing Then
                _UsuarioFin = New usuario
                If Me.usuario_fin_id > 0 Then
                    Dim usuarioTemp = ClsEnumerados.Instancia.lst_Usuario.Find(Function(bus) bus.id = Me.usuario_fin_id)

                    If Not usuarioTemp Is Nothing Then
                        _UsuarioFin = usuarioTemp
                    End If

                End If
            End If

            Return Me._UsuarioFin
        End Get
        Set(ByVal Value As usuario)
            Me._UsuarioFin = Value
        End Set
    End Property


    ''' <summary>
    ''' Campos o columnas de la tabla orden_caracteristica
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            ' Column list shared by every SELECT in this class, always used with the table alias
            ' "o". CargarFila reads columns by name, so a column added here must also be mapped
            ' there, and a column removed here makes CargarFila fail on that name.
            Return "o.id,o.inicio,o.fin,o.observacion_inicio,o.observacion_fin,o.baja,o.caracteristica_id,o.orden_id,o.usuario_inicio_id,o.usuario_fin_id"
        End Get
    End Property

    ''' <summary>
    ''' Sets the same defaults that CargarFila uses for NULL columns. A new object and a row read
    ''' with all-NULL columns therefore look alike. EstadoFila is the one field left at its type
    ''' default.
    ''' </summary>
    Public Sub New()
        id = 0
        inicio = CDate("1900-01-01 00:00:00")
        fin = CDate("1900-01-01 00:00:00")
        observacion_inicio = ""
        observacion_fin = ""
        baja = False
        caracteristica_id = 0
        orden_id = 0
        usuario_inicio_id = 0
        usuario_fin_id = 0
    End Sub


    ''' <summary>
    ''' Copies only the stored columns and EstadoFila. The cached navigation objects
    ''' (Caracteristica, Orden, UsuarioInicio, UsuarioFin) are not copied, so the clone resolves
    ''' them again on first read. It also gets its own adicional instance built around itself.
    ''' </summary>
    Public Function Clone() As orden_caracteristica
        Dim pNew As New orden_caracteristica
        pNew.id = Me.id
        pNew.inicio = Me.inicio
        pNew.fin = Me.fin
        pNew.observacion_inicio = Me.observacion_inicio
        pNew.observacion_fin = Me.observacion_fin
        pNew.baja = Me.baja
        pNew.caracteristica_id = Me.caracteristica_id
        pNew.orden_id = Me.orden_id
        pNew.usuario_inicio_id = Me.usuario_inicio_id
        pNew.usuario_fin_id = Me.usuario_fin_id
        pNew.EstadoFila = Me.EstadoFila

        Return pNew
    End Function

    ''' <summary>
    ''' Carga todos los datos de la tabla orden_caracteristica en una lista List(of orden_caracteristica)
    ''' </summary>
    ''' <param name="_Conexion">Conexión a la base de datos</param>
    ''' <returns>List(of orden_caracteristica)</returns>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of modEntities.orden_caracteristica)
        ' Reads every row of the table with no filter. The connection is passed in and not opened
        ' here: the data adapter's Fill opens a closed connection for the duration of the fill and
        ' closes it again, and leaves an already-open connection open.
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand()
            Dim _Lista As New List(Of modEntities.orden_caracteristica)
            Dim _DataTable As New DataTable()
            Dim _Adaptador As MySql.Data.MySqlClient.MySqlDataAdapter
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM orden_caracteristica o"
            _Comando.Connection = _Conexion
            _Adaptador = New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
            _Adaptador.Fill(_DataTable)
            ' CargarLista turns each DataRow into a new object. An empty table yields an empty
            ' list, never Nothing.
            CargarLista(_DataTable, _Lista)
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Devuelve una lista List(of orden_caracteristica) de acuerdo al valor de la columna usuario_fin_id
    ''' </summary>
    ''' <param name="usuario_fin_id">valor de referencia para cargar la lista</param>
    ''' <param name="_Conexion">Conexión a la base de datos</param>
    ''' <returns>List(of orden_caracteristica) de acuerdo al valor de la columna usuario_fin_id</returns>
    Public Shared Function FillListByUsuarioFin(ByVal usuario_fin_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of modEntities.orden_caracteristica)
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand()
            Dim _Lista As New List(Of modEntities.orden_caracteristica)
            Dim _DataTable As DataTable
            Dim _Adaptador As MySql.Data.MySqlClient.MySqlDataAdapter
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM orden_caracteristica o" & vbCrLf
            ' The filter value is bound as a parameter rather than concatenated. A usuario_fin_id
            ' of 0 matches nothing, because unfinished rows store NULL in that column.
            _Comando.CommandText += "WHERE usuario_fin_id = ?usuario_fin_id"
            _Comando.Parameters.AddWithValue("?usuario_fin_id", usuario_fin_id)
            _Comando.Connection = _Conexion
            _Adaptador = New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
            _DataTable = New DataTable
            _Adaptador.Fill(_DataTable)
            ' Same loading path as FillList. Only the WHERE clause differs.
            CargarLista(_DataTable, _Lista)
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Devuelve una lista List(of orden_caracteristica) de acuerdo al valor de la columna orden_id
    ''' </summary>
    ''' <param name="orden_id">valor de referencia para cargar la lista</param>
    ''' <param name="_Conexion">Conexión a la base de datos</param>
    ''' <returns>List(of orden_caracteristica) de acuerdo al valor de la columna orden_id</returns>
    Public Shared Function FillListByOrden(ByVal orden_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of modEntities.orden_caracteristica)
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand()
            Dim _Lista As New List(Of modEntities.orden_caracteristica)
            Dim _DataTable As DataTable
            Dim _Adaptador As MySql.Data.MySqlClient.MySqlDataAdapter
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM orden_caracteristica o" & vbCrLf
            ' Returns every characteristic row of one order, in whatever order the database
            ' returns them, since there is no ORDER BY.
            _Comando.CommandText += "WHERE orden_id = ?orden_id"
            _Comando.Parameters.AddWithValue("?orden_id", orden_id)
            _Comando.Connection = _Conexion
            _Adaptador = New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
            _DataTable = New DataTable
            _Adaptador.Fill(_DataTable)
            CargarLista(_DataTable, _Lista)
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Devuelve una lista List(of orden_caracteristica) de acuerdo al valor de la columna usuario_inicio_id
    ''' </summary>
    ''' <param name="usuario_inicio_id">valor de referencia para cargar la lista</param>
    ''' <param name="_Conexion">Conexión a la base de datos</param>
    ''' <returns>List(of orden_caracteristica) de acuerdo al valor de la columna usuario_inicio_id</returns>
    Public Shared Function FillListByUsuarioInicio(ByVal usuario_inicio_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of modEntities.orden_caracteristica)
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand()
            Dim _Lista As New List(Of modEntities.orden_caracteristica)
            Dim _DataTable As DataTable
            Dim _Adaptador As MySql.Data.MySqlClient.MySqlDataAdapter
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM orden_caracteristica o" & vbCrLf
            ' Filters on usuario_inicio_id. Inserts store 0 literally for this column, so passing
            ' 0 here returns rows saved without a starting user.
            _Comando.CommandText += "WHERE usuario_inicio_id = ?usuario_inicio_id"
            _Comando.Parameters.AddWithValue("?usuario_inicio_id", usuario_inicio_id)
            _Comando.Connection = _Conexion
            _Adaptador = New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
            _DataTable = New DataTable
            _Adaptador.Fill(_DataTable)
            CargarLista(_DataTable, _Lista)
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Carga los datos de una Tabla (DataTable) en una Lista (List(of T))
    ''' </summary>
    ''' <param name="Dt">Tabla (DataTable) de valores a cargar</param>
    ''' <param name="Lista">Lista (List(of T))donde se cargan los valores</param>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of modEntities.orden_caracteristica))
        ' For each row, a fresh object is filled by CargarFila and appended. Rows already in the
        ' list are kept, so a caller may reuse a list across several calls.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim n As New modEntities.orden_caracteristica
                CargarFila(Fila, n)
                Lista.Add(n)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Carga una fila (DataRow) en una Clase orden_caracteristica
    ''' </summary>
    ''' <param name="_Fila">Fila (DataRow) con valores a cargar</param>
    ''' <param name="O">Clase a cargar</param>
    Private Shared Sub CargarFila(ByRef _Fila As DataRow, ByRef O As orden_caracteristica)
        ' Maps each column to its property. A DBNull becomes the same default the constructor
        ' uses: 0, "", False or 1900-01-01. Non-null values are assigned through implicit
        ' conversions, so a column type the property cannot convert raises an exception here.
        If Not _Fila.Item("id") Is DBNull.Value Then
            O.id = _Fila.Item("id")
        Else
            O.id = 0
        End If
        If Not _Fila.Item("inicio") Is DBNull.Value Then
            ' The date is rebuilt by formatting the cell as text and parsing that text back. Both
            ' steps use the current culture, so the value round-trips on the same thread.
            O.inicio = Date.Parse(_Fila.Item("inicio").ToString())
        Else
            O.inicio = CDate("1900-01-01 00:00:00")
        End If
        If Not _Fila.Item("fin") Is DBNull.Value Then
            O.fin = Date.Parse(_Fila.Item("fin").ToString())
        Else
            O.fin = CDate("1900-01-01 00:00:00")
        End If
        If Not _Fila.Item("observacion_inicio") Is DBNull.Value Then
            ' Assigned directly from the cell object. A non-string column value goes through the
            ' language's implicit conversion.
            O.observacion_inicio = _Fila.Item("observacion_inicio")
        Else
            O.observacion_inicio = ""
        End If
        If Not _Fila.Item("observacion_fin") Is DBNull.Value Then
            O.observacion_fin = _Fila.Item("observacion_fin")
        Else
            O.observacion_fin = ""
        End If
        If Not _Fila.Item("baja") Is DBNull.Value Then
            O.baja = _Fila.Item("baja")
        Else
            O.baja = False
        End If
        If Not _Fila.Item("caracteristica_id") Is DBNull.Value Then
            ' When caracteristica_id is reassigned, the cached Caracteristica object is not
            ' cleared. Reloading an existing instance can leave that cached object pointing at the
            ' old id.
            O.caracteristica_id = _Fila.Item("caracteristica_id")
        Else
            O.caracteristica_id = 0
        End If
        If Not _Fila.Item("orden_id") Is DBNull.Value Then
            O.orden_id = _Fila.Item("orden_id")
        Else
            O.orden_id = 0
        End If
        If Not _Fila.Item("usuario_inicio_id") Is DBNull.Value Then
            O.usuario_inicio_id = _Fila.Item("usuario_inicio_id")
        Else
            O.usuario_inicio_id = 0
        End If
        If Not _Fila.Item("usuario_fin_id") Is DBNull.Value Then
            O.usuario_fin_id = _Fila.Item("usuario_fin_id")
        Else
            O.usuario_fin_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Carga una fila (DataRow) en una Clase orden_caracteristica
    ''' </summary>
    ''' <param name="_Conexion">Conexión a la base de datos</param>
    Public Sub FillByorden_caracteristica(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        ' Refreshes this instance in place from the row with the given key. If no row matches,
        ' every property keeps its current value and no error is raised. Insert and InsertUpdate
        ' call it to pick up server-side values such as NOW().
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand()
            Dim _Adaptador As MySql.Data.MySqlClient.MySqlDataAdapter
            Dim _Fila As DataRow
            Dim _Tabla As New DataTable()
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM orden_caracteristica o WHERE id=?id"
            _Comando.Connection = _Conexion
            _Comando.Parameters.AddWithValue("id", Id)
            _Adaptador = New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
            _Adaptador.Fill(_Tabla)
            ' Only the first row is used. The query filters on the primary key, so at most one row
            ' is expected.
            If _Tabla.Rows.Count > 0 Then
                _Fila = _Tabla.Rows(0)
                CargarFila(_Fila, Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Inserta un(a) orden_caracteristica en la base de datos
    ''' </summary>
    ''' <param name="_Conexion">Conexión a la base de datos</param>
    ''' <param name="_tran">Transacción a utilizar</param>
    ''' <returns>Valor de la llave primaria del objeto insertado</returns>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        ' Inserts this object and returns the new key. If the connection is closed it is opened
        ' and left open. If the caller passes no transaction, the method runs in its own
        ' transaction and commits or rolls back itself. With a caller's transaction it never
        ' commits or rolls back, leaving that to the caller.
        Dim _Comando As New MySql.Data.MySqlClient.MySqlCommand()
        Dim _Campo As New MySql.Data.MySqlClient.MySqlParameter
        Dim _tranLocal As MySql.Data.MySqlClient.MySqlTransaction
        Try
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                _tranLocal = _Conexion.BeginTransaction
            Else
                _tranLocal = _tran
            End If

            ' The command must be enlisted in the transaction chosen above, whether that is the
            ' caller's or the local one, so the insert commits or rolls back with it.
            _Comando.Transaction = _tranLocal

            _Comando.Connection = _Conexion

            Try
                ' The key is left out so the database generates it. inicio is set by NOW() on the
                ' server.
                _Comando.CommandText = "INSERT INTO orden_caracteristica (inicio,fin,observacion_inicio,observacion_fin,baja,caracteristica_id,orden_id,usuario_inicio_id,usuario_fin_id) VALUES (NOW(),?fin,?observacion_inicio,?observacion_fin,?baja,?caracteristica_id,?orden_id,?usuario_inicio_id,?usuario_fin_id)"

                ' This parameter has no placeholder in the INSERT text, because the statement uses
                ' NOW(). Its value never reaches the stored row.
                _Campo = _Comando.Parameters.Add("?inicio", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                _Campo.Value = Me.inicio

                _Campo = _Comando.Parameters.Add("?fin", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                ' The 1900-01-01 sentinel becomes NULL, so a row saved with no end time has fin
                ' NULL in the table.
                If Me.fin = CDate("1900-01-01 00:00:00") Then
                    _Campo.Value = DBNull.Value
                Else
                    _Campo.Value = Me.fin
                End If

                _Campo = _Comando.Parameters.Add("?observacion_inicio", MySql.Data.MySqlClient.MySqlDbType.String, 250)
                If Me.observacion_inicio = "" Then
                    _Campo.Value = DBNull.Value
                Else
                    _Campo.Value = Me.observacion_inicio
                End If

                _Campo = _Comando.Parameters.Add("?observacion_fin", MySql.Data.MySqlClient.MySqlDbType.String, 250)
                If Me.observacion_fin = "" Then
                    _Campo.Value = DBNull.Value
                Else
                    _Campo.Value = Me.observacion_fin
                End If

                _Campo = _Comando.Parameters.Add("?baja", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                _Campo.Value = Me.baja

                _Campo = _Comando.Parameters.Add("?caracteristica_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 5)
                _Campo.Value = Me.caracteristica_id

                _Campo = _Comando.Parameters.Add("?orden_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                _Campo.Value = Me.orden_id

                _Campo = _Comando.Parameters.Add("?usuario_inicio_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                _Campo.Value = Me.usuario_inicio_id

                _Campo = _Comando.Parameters.Add("?usuario_fin_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                ' A missing closing user (0) is stored as NULL. That NULL is what
                ' FillListByUsuarioFin and vFinalizada rely on to tell open rows from closed ones.
                If Me.usuario_fin_id = 0 Then
                    _Campo.Value = DBNull.Value
                Else
                    _Campo.Value = Me.usuario_fin_id
                End If

                _Comando.ExecuteNonQuery()
                ' Commits only a transaction this method began. A caller's transaction stays open
                ' for further statements.
                If _tran Is Nothing Then _tranLocal.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _tranLocal.Rollback()
                ' The original exception is replaced by a plain Exception carrying only its
                ' message. Callers cannot catch a specific MySql exception type from this method.
                Throw New Exception(ex.Message)
            End Try

            ' The key generated by this command's insert. It is read after the commit, from the
            ' command object that performed the insert.
            Me.id = _Comando.LastInsertedId

            ' Reloads the row so inicio holds the time the server actually stored, rather than the
            ' value the object had before the insert.
            FillByorden_caracteristica(Me.id, _Conexion)
            Return Me.id
        Finally
            If Not _Comando Is Nothing Then _Comando.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Modifica un(a) orden_caracteristica en la base de datos
    ''' </summary>
    ''' <param name="_Conexion">Conexión a la base de datos</param>
    ''' <param name="_tran">Transacción a utilizar</param>
    ''' <returns>True si el objeto fue modificado, False si no fue modificado</returns>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        ' Writes every column of the row whose key equals Me.id, using the same connection and
        ' transaction handling as Insert. It returns True whenever no exception occurs, even if no
        ' row has that id and nothing changed.
        Dim _Comando As New MySql.Data.MySqlClient.MySqlCommand()
        Dim _Campo As New MySql.Data.MySqlClient.MySqlParameter
        Dim _tranLocal As MySql.Data.MySqlClient.MySqlTransaction
        Try
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                _tranLocal = _Conexion.BeginTransaction
            Else
                _tranLocal = _tran
            End If

            _Comando.Transaction = _tranLocal

            _Comando.Connection = _Conexion

            Try
                ' Unlike Insert, inicio is written from the object here. If inicio was never
                ' loaded, the 1900-01-01 default is stored as a real date, because only fin gets
                ' the NULL substitution.
                _Comando.CommandText = "UPDATE orden_caracteristica SET inicio=?inicio,fin=?fin,observacion_inicio=?observacion_inicio,observacion_fin=?observacion_fin,baja=?baja,caracteristica_id=?caracteristica_id,orden_id=?orden_id,usuario_inicio_id=?usuario_inicio_id,usuario_fin_id=?usuario_fin_id WHERE id=?id"

                _Campo = _Comando.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                _Campo.Value = Me.id

                _Campo = _Comando.Parameters.Add("?inicio", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                _Campo.Value = Me.inicio

                _Campo = _Comando.Parameters.Add("?fin", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                If Me.fin = CDate("1900-01-01 00:00:00") Then
                    _Campo.Value = DBNull.Value
                Else
                    _Campo.Value = Me.fin
                End If

                _Campo = _Comando.Parameters.Add("?observacion_inicio", MySql.Data.MySqlClient.MySqlDbType.String, 250)
                If Me.observacion_inicio = "" Then
                    _Campo.Value = DBNull.Value
                Else
                    _Campo.Value = Me.observacion_inicio
                End If

                _Campo = _Comando.Parameters.Add("?observacion_fin", MySql.Data.MySqlClient.MySqlDbType.String, 250)
                If Me.observacion_fin = "" Then
                    _Campo.Value = DBNull.Value
                Else
                    _Campo.Value = Me.observacion_fin
                End If

                _Campo = _Comando.Parameters.Add("?baja", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                _Campo.Value = Me.baja

                _Campo = _Comando.Parameters.Add("?caracteristica_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 5)
                _Campo.Value = Me.caracteristica_id

                _Campo = _Comando.Parameters.Add("?orden_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                _Campo.Value = Me.orden_id

                _Campo = _Comando.Parameters.Add("?usuario_inicio_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                _Campo.Value = Me.usuario_inicio_id

                _Campo = _Comando.Parameters.Add("?usuario_fin_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If Me.usuario_fin_id = 0 Then
                    _Campo.Value = DBNull.Value
                Else
                    _Campo.Value = Me.usuario_fin_id
                End If

                _Comando.ExecuteNonQuery()

                If _tran Is Nothing Then _tranLocal.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _tranLocal.Rollback()
                Throw New Exception(ex.Message)
            End Try

            ' No rows-affected count is checked. The boolean only reports that the statement ran
            ' without error.
            Return True
        Finally
            If Not _Comando Is Nothing Then _Comando.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Inserta o actualiza un(a) orden_caracteristica en la base de datos
    ''' </summary>
    ''' <param name="_Conexion">Conexión a la base de datos</param>
    ''' <param name="_tran">Transacción a utilizar</param>
    ''' <returns>Valor de la llave primaria del objeto insertado o modificado</returns>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        ' Inserts or overwrites the row in one statement and returns the key. The object is
        ' reloaded afterwards, so its fields match what the table now holds.
        Dim _Comando As New MySql.Data.MySqlClient.MySqlCommand()
        Dim _Campo As New MySql.Data.MySqlClient.MySqlParameter
        Dim _tranLocal As MySql.Data.MySqlClient.MySqlTransaction
        Try
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                _tranLocal = _Conexion.BeginTransaction
            Else
                _tranLocal = _tran
            End If

            _Comando.Transaction = _tranLocal

            _Comando.Connection = _Conexion

            Try
                ' ON DUPLICATE KEY UPDATE fires when the given id, or any other unique key on the
                ' table, already exists. In that case the row takes this object's values,
                ' including inicio. A fresh insert uses NOW() for inicio instead.
                _Comando.CommandText = "INSERT INTO orden_caracteristica (id,inicio,fin,observacion_inicio,observacion_fin,baja,caracteristica_id,orden_id,usuario_inicio_id,usuario_fin_id) VALUES (?id,NOW(),?fin,?observacion_inicio,?observacion_fin,?baja,?caracteristica_id,?orden_id,?usuario_inicio_id,?usuario_fin_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE inicio=?inicio,fin=?fin,observacion_inicio=?observacion_inicio,observacion_fin=?observacion_fin,baja=?baja,caracteristica_id=?caracteristica_id,orden_id=?orden_id,usuario_inicio_id=?usuario_inicio_id,usuario_fin_id=?usuario_fin_id"

                _Campo = _Comando.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If Me.id = 0 Then
                    _Campo.Value = DBNull.Value
                Else
                    _Campo.Value = Me.id
                End If

                ' Used only by the ON DUPLICATE KEY branch. The insert branch writes NOW().
                _Campo = _Comando.Parameters.Add("?inicio", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                _Campo.Value = Me.inicio

                _Campo = _Comando.Parameters.Add("?fin", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                If Me.fin = CDate("1900-01-01 00:00:00") Then
                    _Campo.Value = DBNull.Value
                Else
                    _Campo.Value = Me.fin
                End If

                _Campo = _Comando.Parameters.Add("?observacion_inicio", MySql.Data.MySqlClient.MySqlDbType.String, 250)
                If Me.observacion_inicio = "" Then
                    _Campo.Value = DBNull.Value
                Else
                    _Campo.Value = Me.observacion_inicio
                End If

                _Campo = _Comando.Parameters.Add("?observacion_fin", MySql.Data.MySqlClient.MySqlDbType.String, 250)
                If Me.observacion_fin = "" Then
                    _Campo.Value = DBNull.Value
                Else
                    _Campo.Value = Me.observacion_fin
                End If

                _Campo = _Comando.Parameters.Add("?baja", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                _Campo.Value = Me.baja

                _Campo = _Comando.Parameters.Add("?caracteristica_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 5)
                _Campo.Value = Me.caracteristica_id

                _Campo = _Comando.Parameters.Add("?orden_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                _Campo.Value = Me.orden_id

                _Campo = _Comando.Parameters.Add("?usuario_inicio_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                _Campo.Value = Me.usuario_inicio_id

                _Campo = _Comando.Parameters.Add("?usuario_fin_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If Me.usuario_fin_id = 0 Then
                    _Campo.Value = DBNull.Value
                Else
                    _Campo.Value = Me.usuario_fin_id
                End If

                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then _tranLocal.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _tranLocal.Rollback()
                Throw New Exception(ex.Message)
            End Try

            ' Me.id is taken from LastInsertedId only when that value is above 0. If the statement
            ' reports no new key, the id the object already had is kept for the reload and the
            ' return value.
            If _Comando.LastInsertedId > 0 Then
                Me.id = _Comando.LastInsertedId
            End If

            ' Reloads this instance from the row matching Me.id. If Me.id is 0 and no key was
            ' reported, the query matches no row and the object is left as it was.
            FillByorden_caracteristica(Me.id, _Conexion)
            Return Me.id
        Finally
            If Not _Comando Is Nothing Then _Comando.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Elimina un(a) orden_caracteristica de la base de datos
    ''' </summary>
    ''' <param name="_Conexion">Conexión a la base de datos</param>
    ''' <param name="_tran">Transacción a utilizar</param>
    ''' <returns>True si el objeto fue eliminado, False si no fue eliminado</returns>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        ' Deletes the row with key Me.id, using the same transaction rules as Insert. It always
        ' returns True when no exception occurs, including when no row matched. The object's
        ' fields, Me.id included, are left unchanged.
        Dim _Campo As New MySql.Data.MySqlClient.MySqlParameter
        Dim _tranLocal As MySql.Data.MySqlClient.MySqlTransaction
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                _tranLocal = _Conexion.BeginTransaction
            Else
                _tranLocal = _tran
            End If
            _Comando.Transaction = _tranLocal
            _Comando.Connection = _Conexion

            Try
                _Comando.CommandText = "DELETE FROM orden_caracteristica WHERE id=?id"
                _Comando.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then _tranLocal.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _tranLocal.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The Using block disposes the command on every exit, including the rethrown
            ' exception.
            Return True
        End Using
    End Function
#Region "Adicionales"
    ''' <summary>
    ''' A field initializer that passes Me. It runs before the constructor body, so the helper
    ''' receives this instance before its default values are set.
    ''' </summary>
    Private _adicional As New adicional(Me)

    Public Function getAdicional(ByVal nombreAdicional As String) As String
        ' All of these members pass straight through to the helper. Storage and lookup rules for
        ' the extra values belong to the adicional class.
        Return _adicional.getAdicional(nombreAdicional)
    End Function

    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub

    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores As String())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub

    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As Decimal)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub

    Public Function hasAdicional(ByVal nombreAdicional As String, ByVal unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function

#End Region


    ''' <summary>
    ''' True once a closing user has been recorded, meaning usuario_fin_id is above 0. A row loaded
    ''' with a NULL closing user reads 0 and counts as not finished.
    ''' </summary>
    Public ReadOnly Property vFinalizada() As Boolean
        Get
            Return Me.usuario_fin_id > 0
        End Get
    End Property

    ''' <summary>
    ''' Loads the rows of several orders in one query. An empty id list returns an empty list
    ''' without touching the database. A list of Nothing raises an exception at the Count check.
    ''' </summary>
    Public Shared Function FillListByOrdenIds(ByVal OrdenIDs As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of modEntities.orden_caracteristica)

        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand()
            Dim _Lista As New List(Of modEntities.orden_caracteristica)
            If OrdenIDs.Count > 0 Then

                With _Comando
                    Dim _IDSStr As String
                    ' The ids are joined into a comma-separated text. The string starts as
                    ' Nothing, which the &= operator treats as empty. For example, {3, 7} builds
                    ' "3,7," here.
                    For Each lcid As Integer In OrdenIDs
                        _IDSStr &= lcid & ","
                    Next

                    ' Strips the trailing comma, turning "3,7," into "3,7". This is only reached
                    ' when the list has at least one id, so the string is never empty at this
                    ' point.
                    _IDSStr = _IDSStr.Remove(_IDSStr.Length - 1)

                    .CommandText = "SELECT " & CAMPOS & " FROM orden_caracteristica o" & vbCrLf
                    ' The ids are written into the SQL text directly rather than bound as
                    ' parameters. They are Integers, so only digits and minus signs can appear.
                    .CommandText &= " WHERE orden_id IN (" & _IDSStr & ")"

                    .Connection = _Conexion
                    Dim _Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
                    Dim _DataTable As New DataTable()

                    _Adaptador.Fill(_DataTable)
                    CargarLista(_DataTable, _Lista)

                End With
            End If

            ' Rows for ids that have no match simply do not appear, and each order's rows arrive
            ' in whatever order the database returns them.
            Return _Lista
        End Using

    End Function


End Class
