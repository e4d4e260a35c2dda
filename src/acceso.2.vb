' Maps rows of the MySQL table acceso to acceso objects and writes them back. The shared FillList
' methods run a SELECT over the CAMPOS column list, fill a DataTable and pass it to CargarLista,
' which builds one object per row through CargarFila; FillByacceso loads a single row into the
' current instance through the same CargarFila. Insert, Update, InsertUpdate and Delete each open
' the caller's connection if it is not open, run one parameterized statement, and either join a
' transaction the caller passes or begin, commit and roll back their own. Related nodo,
' estado_enlace, producto, punto and contrato_servicio objects are created on first read and
' cached, and the read-only text and coordinate properties at the end read through them.
Imports MySql.Data.MySqlClient

Public Class acceso
    'Campos Tabla 
    Public Property id As Integer = 0
    Public Property usuario As String = ""
    Public Property clave As String = ""
    Public Property senal As Integer = 0
    Public Property ruido As Integer = 0
    Public Property transferencia As String = ""
    Public Property observacion As String = ""
    Public Property nodo_id As Integer = 0
    Public Property estado_enlace_id As Integer = 0
    Public Property punto_id As Integer = 0
    Public Property producto_id As Integer = 0
    Public Property contrato_servicio_id As Integer = 0
    ''' <summary>
    ''' Not part of CAMPOS and never read or written by any SQL here; CargarFila leaves it at its
    ''' default, and only Clone copies it.
    ''' </summary>
    Public Property EstadoFila As Char


    ''' <summary>
    ''' Every column carries the alias a, so each SELECT that uses this list must alias the table as
    ''' a. The DataTable columns come back without the prefix ("id", "usuario", ...), which are the
    ''' exact names CargarFila indexes, so a column added here needs a matching block there, and a
    ''' name missing from the result makes the DataRow indexer throw.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "a.id,a.usuario,a.clave,a.senal,a.ruido,a.transferencia,a.observacion,a.nodo_id,a.estado_enlace_id,a.punto_id,a.producto_id,a.contrato_servicio_id"
        End Get
    End Property

    Private _Contrato_servicio As contrato_servicio
    ''' <summary>
    ''' On first read creates a new contrato_servicio and caches it; the contrato_servicio_id check
    ''' loads nothing, so the getter returns that empty instance unless a caller has assigned one
    ''' through Set.
    ''' </summary>
    Public Property ContratoServicio As contrato_servicio
        Get
            If (_Contrato_servicio Is Nothing) Then
                _Contrato_servicio = New contrato_servicio
                If (contrato_servicio_id > 0) Then
                    'motivo dato nulo no existe llave 
                End If
            End If
            Return _Contrato_servicio
        End Get
        Set(value As contrato_servicio)
            _Contrato_servicio = value
        End Set
    End Property
    Private _Estado_enlace As estado_enlace
    ''' <summary>
    ''' On first read builds an estado_enlace and, when the id is positive, fills it from the
    ''' session connection; the result is cached, so changing estado_enlace_id afterwards does not
    ''' reload it until the property is set again.
    ''' </summary>
    Public Property Estado_enlace As estado_enlace
        Get
            If (_Estado_enlace Is Nothing) Then
                _Estado_enlace = New estado_enlace
                ' _estado_enlace_id is the backing field of the auto-property estado_enlace_id, so
                ' it holds the same value; an id of 0 means no row was loaded, and the object
                ' stays empty.
                If (_estado_enlace_id > 0) Then
                    _Estado_enlace.FillByestado_enlace(_estado_enlace_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Estado_enlace
        End Get
        Set(value As estado_enlace)
            _Estado_enlace = value
        End Set
    End Property
    Private _Nodo As nodo
    ''' <summary>
    ''' Same lazy pattern as Estado_enlace: a positive nodo_id triggers one FillBynodo on the
    ''' session connection, and the cached nodo is returned on every later read even if nodo_id
    ''' changes.
    ''' </summary>
    Public Property Nodo As nodo
        Get
            If (_Nodo Is Nothing) Then
                _Nodo = New nodo
                If (_nodo_id > 0) Then
                    _Nodo.FillBynodo(_nodo_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Nodo
        End Get
        Set(value As nodo)
            _Nodo = value
        End Set
    End Property
    Private _Producto As producto
    ''' <summary>
    ''' A positive producto_id loads the producto once through FillByproducto; 0, which Insert and
    ''' Update store as NULL, leaves an empty producto whose values feed the descripcion property.
    ''' </summary>
    Public Property Producto As producto
        Get
            If (_Producto Is Nothing) Then
                _Producto = New producto
                If (_producto_id > 0) Then
                    _Producto.FillByproducto(_producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Producto
        End Get
        Set(value As producto)
            _Producto = value
        End Set
    End Property
    Private _Punto As punto
    ''' <summary>
    ''' Creates and caches a new punto on first read; as with ContratoServicio, the punto_id check
    ''' performs no load, so the coordinates come from this instance or from one assigned through
    ''' Set.
    ''' </summary>
    Public Property Punto As punto
        Get
            If (_Punto Is Nothing) Then
                _Punto = New punto
                If (punto_id > 0) Then
                    'motivo dato nulo no existe llave 
                End If
            End If
            Return _Punto
        End Get
        Set(value As punto)
            _Punto = value
        End Set
    End Property
    ''' <summary>
    ''' Returns every row of acceso, one object per row, in whatever order the server returns them;
    ''' an empty table gives an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of acceso)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of acceso)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM acceso a"
                .Connection = _Conexion
                ' DbDataAdapter.Fill opens a closed connection for the query and closes it again,
                ' while a connection that is already open is left open.
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns every acceso row whose contrato_servicio_id equals the argument; the value goes in
    ''' as a parameter, so it is never spliced into the SQL text.
    ''' </summary>
    Public Shared Function FillListByServicioId(ContratoServicioId As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of acceso)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of acceso)
            With cmd
                ' vbCrLf separates the FROM clause from the WHERE clause that the next line
                ' appends; without a separator the alias a and WHERE would run together.
                .CommandText = "SELECT " & CAMPOS & " FROM acceso a" & vbCrLf
                .CommandText &= "WHERE contrato_servicio_id = ?contrato_servicio_id"
                .Parameters.AddWithValue("?contrato_servicio_id", ContratoServicioId)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Same pattern as FillListByServicioId, filtered on estado_enlace_id; passing 0 matches only
    ''' rows that actually store 0, not rows where the column is NULL.
    ''' </summary>
    Public Shared Function FillListByEstado_enlace(estado_enlace_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of acceso)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of acceso)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM acceso a" & vbCrLf
                .CommandText &= "WHERE estado_enlace_id = ?estado_enlace_id"
                .Parameters.AddWithValue("?estado_enlace_id", estado_enlace_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Filters on nodo_id through the ?nodo_id parameter and builds the list with CargarLista.
    ''' </summary>
    Public Shared Function FillListByNodo(nodo_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of acceso)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of acceso)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM acceso a" & vbCrLf
                .CommandText &= "WHERE nodo_id = ?nodo_id"
                .Parameters.AddWithValue("?nodo_id", nodo_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Filters on producto_id; since the write methods store a producto_id of 0 as NULL, passing 0
    ''' here does not return those rows.
    ''' </summary>
    Public Shared Function FillListByProducto(producto_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of acceso)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of acceso)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM acceso a" & vbCrLf
                .CommandText &= "WHERE producto_id = ?producto_id"
                .Parameters.AddWithValue("?producto_id", producto_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Filters on punto_id through the ?punto_id parameter; each returned object's Punto is still
    ''' created lazily on first read.
    ''' </summary>
    Public Shared Function FillListByPunto(punto_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of acceso)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of acceso)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM acceso a" & vbCrLf
                .CommandText &= "WHERE punto_id = ?punto_id"
                .Parameters.AddWithValue("?punto_id", punto_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Appends one new acceso per row to the list it is given, keeping row order; rows are added to
    ''' whatever the list already holds, and a table with no rows leaves it unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of acceso))
        If (Dt.Rows.Count > 0) Then
            For Each Fila As DataRow In Dt.Rows
                Dim C As New acceso
                CargarFila(Fila, C)
                Lista.Add(C)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Copies one DataRow into an existing object, turning each DBNull into 0 for numbers or "" for
    ''' text. Values are assigned by late-bound conversion from Object, so a column whose type
    ''' cannot convert to the property type throws here.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As acceso)
        If (Fila("id") IsNot DBNull.Value) Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If (Fila("usuario") IsNot DBNull.Value) Then
            O.usuario = Fila("usuario")
        Else
            O.usuario = ""
        End If
        If (Fila("clave") IsNot DBNull.Value) Then
            O.clave = Fila("clave")
        Else
            O.clave = ""
        End If
        ' NULL becomes 0, which mirrors the write methods: a senal of 0 is saved as NULL and reads
        ' back as 0, so the round trip keeps 0 while it never stores 0 itself.
        If (Fila("senal") IsNot DBNull.Value) Then
            O.senal = Fila("senal")
        Else
            O.senal = 0
        End If
        If (Fila("ruido") IsNot DBNull.Value) Then
            O.ruido = Fila("ruido")
        Else
            O.ruido = 0
        End If
        If (Fila("transferencia") IsNot DBNull.Value) Then
            O.transferencia = Fila("transferencia")
        Else
            O.transferencia = ""
        End If
        If (Fila("observacion") IsNot DBNull.Value) Then
            O.observacion = Fila("observacion")
        Else
            O.observacion = ""
        End If
        If (Fila("nodo_id") IsNot DBNull.Value) Then
            O.nodo_id = Fila("nodo_id")
        Else
            O.nodo_id = 0
        End If
        If (Fila("estado_enlace_id") IsNot DBNull.Value) Then
            O.estado_enlace_id = Fila("estado_enlace_id")
        Else
            O.estado_enlace_id = 0
        End If
        If (Fila("punto_id") IsNot DBNull.Value) Then
            O.punto_id = Fila("punto_id")
        Else
            O.punto_id = 0
        End If
        If (Fila("producto_id") IsNot DBNull.Value) Then
            O.producto_id = Fila("producto_id")
        Else
            O.producto_id = 0
        End If
        If (Fila("contrato_servicio_id") IsNot DBNull.Value) Then
            O.contrato_servicio_id = Fila("contrato_servicio_id")
        Else
            O.contrato_servicio_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Loads into this instance the first row whose contrato_servicio_id matches the argument, not
    ''' the row with that id; with no match every property keeps its current value, and with several
    ''' matches the query has no ORDER BY, so which row comes first is up to the server.
    ''' </summary>
    Public Sub FillByacceso(ContratoServicioId As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM acceso a WHERE contrato_servicio_id=?contrato_servicio_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("contrato_servicio_id", ContratoServicioId)
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                ' Only Rows(0) is read; CargarFila overwrites every column-backed property, while
                ' the cached related objects and EstadoFila are left as they were.
                If (Dt.Rows.Count > 0) Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Copies the column values and EstadoFila into a new acceso; the cached related objects are
    ''' not copied, so the clone loads or creates its own on first read.
    ''' </summary>
    Public Function Clone() As acceso
        Dim Nuevo As New acceso With {
            .id = id,
            .usuario = Me.usuario,
            .clave = clave,
            .senal = senal,
            .ruido = ruido,
            .transferencia = Me.transferencia,
            .observacion = observacion,
            .nodo_id = nodo_id,
            .estado_enlace_id = estado_enlace_id,
            .punto_id = punto_id,
            .producto_id = producto_id,
            .contrato_servicio_id = contrato_servicio_id,
            .EstadoFila = Me.EstadoFila
        }
        Return Nuevo
    End Function
    ''' <summary>
    ''' Inserts this object as a new row, lets the server assign id, stores that id in Me.id and
    ''' returns it. With no transaction given it runs in its own and commits; with one given, commit
    ''' and rollback are left to the caller.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim objparam As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand
            ' The connection is opened here but never closed by this method, so the caller keeps
            ' ownership of it and must close it.
            If (_Conexion.State <> ConnectionState.Open) Then
                _Conexion.Open()
            End If
            ' A transaction the caller passes is only attached to the command; only the one begun
            ' here is committed or rolled back below.
            If (_tran Is Nothing) Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO acceso " &
           "(usuario,clave,senal,ruido,transferencia,observacion,nodo_id,estado_enlace_id,punto_id,producto_id,contrato_servicio_id) " &
           "VALUES (?usuario,?clave,?senal,?ruido,?transferencia,?observacion,?nodo_id,?estado_enlace_id,?punto_id,?producto_id,?contrato_servicio_id)"
                objparam = cmd.Parameters.Add("?usuario", MySqlDbType.VarChar, 40)
                objparam.Value = Me.usuario
                objparam = cmd.Parameters.Add("?clave", MySqlDbType.VarChar, 40)
                objparam.Value = clave
                objparam = cmd.Parameters.Add("?senal", MySqlDbType.Int32, 11)
                ' Zero means no value: senal, ruido and producto_id are sent as NULL when 0, and
                ' transferencia and observacion when "". For example, senal = -62 is stored as
                ' -62, and senal = 0 is stored as NULL.
                If (senal = 0) Then
                    objparam.Value = DBNull.Value
                Else
                    objparam.Value = senal
                End If
                objparam = cmd.Parameters.Add("?ruido", MySqlDbType.Int32, 11)
                If (ruido = 0) Then
                    objparam.Value = DBNull.Value
                Else
                    objparam.Value = ruido
                End If
                objparam = cmd.Parameters.Add("?transferencia", MySqlDbType.VarChar, 100)
                If (Me.transferencia = "") Then
                    objparam.Value = DBNull.Value
                Else
                    objparam.Value = Me.transferencia
                End If
                objparam = cmd.Parameters.Add("?observacion", MySqlDbType.VarChar, 200)
                If (observacion = "") Then
                    objparam.Value = DBNull.Value
                Else
                    objparam.Value = observacion
                End If
                ' nodo_id, estado_enlace_id, punto_id and contrato_servicio_id are sent as they
                ' are, 0 included, unlike producto_id below.
                objparam = cmd.Parameters.Add("?nodo_id", MySqlDbType.UInt32, 10)
                objparam.Value = nodo_id
                objparam = cmd.Parameters.Add("?estado_enlace_id", MySqlDbType.UInt32, 10)
                objparam.Value = estado_enlace_id
                objparam = cmd.Parameters.Add("?punto_id", MySqlDbType.UInt32, 10)
                objparam.Value = punto_id
                objparam = cmd.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10)
                If (producto_id = 0) Then
                    objparam.Value = DBNull.Value
                Else
                    objparam.Value = producto_id
                End If
                objparam = cmd.Parameters.Add("?contrato_servicio_id", MySqlDbType.UInt32, 10)
                objparam.Value = contrato_servicio_id
                cmd.ExecuteNonQuery()
                If (_tran Is Nothing) Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                ' Rolls back only the transaction this method began, then rethrows. The new
                ' Exception keeps only the message, so callers cannot tell a MySqlException from
                ' another error by its type.
                If (_tran Is Nothing) Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is a Long holding the key generated by this INSERT; it is converted
            ' to Integer both for Me.id and for the return value.
            Me.id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Overwrites every column of the row whose key equals id with this object's values, using the
    ''' same 0 and "" to NULL rules as Insert. It returns True whenever no exception occurs,
    ''' including when no row has that id and nothing changes.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Tran As MySqlTransaction
        Dim objparam As New MySqlParameter
        Using cmd As New MySqlCommand
            If (_Conexion.State <> ConnectionState.Open) Then
                _Conexion.Open()
            End If
            If (_tran Is Nothing) Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE acceso SET " &
          "usuario=?usuario,clave=?clave,senal=?senal,ruido=?ruido,transferencia=?transferencia,observacion=?observacion,nodo_id=?nodo_id,estado_enlace_id=?estado_enlace_id,punto_id=?punto_id,producto_id=?producto_id,contrato_servicio_id=?contrato_servicio_id " &
          "WHERE id=?id"
                ' The WHERE value is id as held in memory; an object never loaded or inserted has
                ' id 0, so the statement matches only a row whose key is 0.
                objparam = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                objparam.Value = id
                objparam = cmd.Parameters.Add("?usuario", MySqlDbType.VarChar, 40)
                objparam.Value = Me.usuario
                objparam = cmd.Parameters.Add("?clave", MySqlDbType.VarChar, 40)
                objparam.Value = clave
                objparam = cmd.Parameters.Add("?senal", MySqlDbType.Int32, 11)
                If (senal = 0) Then
                    objparam.Value = DBNull.Value
                Else
                    objparam.Value = senal
                End If
                objparam = cmd.Parameters.Add("?ruido", MySqlDbType.Int32, 11)
                If (ruido = 0) Then
                    objparam.Value = DBNull.Value
                Else
                    objparam.Value = ruido
                End If
                objparam = cmd.Parameters.Add("?transferencia", MySqlDbType.VarChar, 100)
                If (Me.transferencia = "") Then
                    objparam.Value = DBNull.Value
                Else
                    objparam.Value = Me.transferencia
                End If
                objparam = cmd.Parameters.Add("?observacion", MySqlDbType.VarChar, 200)
                If (observacion = "") Then
                    objparam.Value = DBNull.Value
                Else
                    objparam.Value = observacion
                End If
                objparam = cmd.Parameters.Add("?nodo_id", MySqlDbType.UInt32, 10)
                objparam.Value = nodo_id
                objparam = cmd.Parameters.Add("?estado_enlace_id", MySqlDbType.UInt32, 10)
                objparam.Value = estado_enlace_id
                objparam = cmd.Parameters.Add("?punto_id", MySqlDbType.UInt32, 10)
                objparam.Value = punto_id
                objparam = cmd.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10)
                If (producto_id = 0) Then
                    objparam.Value = DBNull.Value
                Else
                    objparam.Value = producto_id
                End If
                objparam = cmd.Parameters.Add("?contrato_servicio_id", MySqlDbType.UInt32, 10)
                objparam.Value = contrato_servicio_id
                cmd.ExecuteNonQuery()
                If (_tran Is Nothing) Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If (_tran Is Nothing) Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Inserts the row, or updates it when id already exists, in one statement. An id of 0 is sent
    ''' as NULL so the server generates a key, for example new row 57; a nonzero id such as 12 that
    ''' already exists takes the ON DUPLICATE KEY UPDATE branch and keeps id 12.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Tran As MySqlTransaction
        Dim objparam As New MySqlParameter
        Using cmd As New MySqlCommand
            If (_Conexion.State <> ConnectionState.Open) Then
                _Conexion.Open()
            End If
            If (_tran Is Nothing) Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                ' The UPDATE part repeats the same named parameters as the VALUES list, so each
                ' value is bound once and used in both places; id is left out of the UPDATE list,
                ' so the key of an existing row never changes.
                cmd.CommandText = "INSERT INTO acceso " &
          "(id,usuario,clave,senal,ruido,transferencia,observacion,nodo_id,estado_enlace_id,punto_id,producto_id,contrato_servicio_id) " &
          "VALUES (?id,?usuario,?clave,?senal,?ruido,?transferencia,?observacion,?nodo_id,?estado_enlace_id,?punto_id,?producto_id,?contrato_servicio_id)" & vbCrLf &
          " ON DUPLICATE KEY UPDATE usuario=?usuario,clave=?clave,senal=?senal,ruido=?ruido,transferencia=?transferencia,observacion=?observacion,nodo_id=?nodo_id,estado_enlace_id=?estado_enlace_id,punto_id=?punto_id,producto_id=?producto_id,contrato_servicio_id=?contrato_servicio_id"
                objparam = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                If (id = 0) Then
                    objparam.Value = DBNull.Value
                Else
                    objparam.Value = id
                End If
                objparam = cmd.Parameters.Add("?usuario", MySqlDbType.VarChar, 40)
                objparam.Value = Me.usuario
                objparam = cmd.Parameters.Add("?clave", MySqlDbType.VarChar, 40)
                objparam.Value = clave
                objparam = cmd.Parameters.Add("?senal", MySqlDbType.Int32, 11)
                If (senal = 0) Then
                    objparam.Value = DBNull.Value
                Else
                    objparam.Value = senal
                End If
                objparam = cmd.Parameters.Add("?ruido", MySqlDbType.Int32, 11)
                If (ruido = 0) Then
                    objparam.Value = DBNull.Value
                Else
                    objparam.Value = ruido
                End If
                objparam = cmd.Parameters.Add("?transferencia", MySqlDbType.VarChar, 100)
                If (Me.transferencia = "") Then
                    objparam.Value = DBNull.Value
                Else
                    objparam.Value = Me.transferencia
                End If
                objparam = cmd.Parameters.Add("?observacion", MySqlDbType.VarChar, 200)
                If (observacion = "") Then
                    objparam.Value = DBNull.Value
                Else
                    objparam.Value = observacion
                End If
                objparam = cmd.Parameters.Add("?nodo_id", MySqlDbType.UInt32, 10)
                objparam.Value = nodo_id
                objparam = cmd.Parameters.Add("?estado_enlace_id", MySqlDbType.UInt32, 10)
                objparam.Value = estado_enlace_id
                objparam = cmd.Parameters.Add("?punto_id", MySqlDbType.UInt32, 10)
                objparam.Value = punto_id
                objparam = cmd.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10)
                If (producto_id = 0) Then
                    objparam.Value = DBNull.Value
                Else
                    objparam.Value = producto_id
                End If
                objparam = cmd.Parameters.Add("?contrato_servicio_id", MySqlDbType.UInt32, 10)
                objparam.Value = contrato_servicio_id
                cmd.ExecuteNonQuery()
                If (_tran Is Nothing) Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If (_tran Is Nothing) Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' id is replaced only when the driver reports a positive generated key; otherwise it
            ' keeps the value it already had, and that value is returned.
            If (cmd.LastInsertedId > 0) Then
                id = cmd.LastInsertedId
            End If
            Return id
        End Using
    End Function
    ''' <summary>
    ''' Deletes the row whose key equals id through the same transaction handling as Insert; it
    ''' returns True even when no row matched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Tran As MySqlTransaction
        Dim objparam As New MySqlParameter
        Using cmd As New MySqlCommand
            If (_Conexion.State <> ConnectionState.Open) Then
                _Conexion.Open()
            End If
            If (_tran Is Nothing) Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM acceso WHERE id=?id"
                objparam = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                objparam.Value = id
                cmd.ExecuteNonQuery()
                If (_tran Is Nothing) Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If (_tran Is Nothing) Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Reading this property goes through Punto, so the first read creates the cached punto; the
    ''' value is whatever latitud that instance holds.
    ''' </summary>
    Public ReadOnly Property latitud As Decimal
        Get
            latitud = Me.Punto.latitud
        End Get
    End Property
    ''' <summary>
    ''' Reads longitud from the same cached punto as latitud.
    ''' </summary>
    Public ReadOnly Property longitud As Decimal
        Get
            longitud = Me.Punto.longitud
        End Get
    End Property
    ''' <summary>
    ''' Reading this property triggers the lazy load of Nodo, which queries the session connection
    ''' once when nodo_id is positive.
    ''' </summary>
    Public ReadOnly Property descripcionNodo As String
        Get
            descripcionNodo = Me.Nodo.descripcion
        End Get
    End Property
    ''' <summary>
    ''' Reads through Estado_enlace, so the first read may run FillByestado_enlace on the session
    ''' connection.
    ''' </summary>
    Public ReadOnly Property descripcionEnlace As String
        Get
            descripcionEnlace = Me.Estado_enlace.descripcion
        End Get
    End Property
    ''' <summary>
    ''' Returns the producto's descripcion, not a column of acceso; with producto_id 0 nothing is
    ''' loaded and the value comes from an empty producto.
    ''' </summary>
    Public ReadOnly Property descripcion As String
        Get
            descripcion = Me.Producto.descripcion
        End Get
    End Property
End Class
