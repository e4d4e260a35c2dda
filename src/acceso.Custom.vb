' Maps rows of the MySQL table acceso to acceso objects and back. Each read builds a SELECT from
' the shared column list CAMPOS and fills a DataTable through a MySqlDataAdapter. It then hands
' each row to CargarFila, which turns NULL into 0 or an empty string. Insert, Update, InsertUpdate
' and Delete share one pattern: open the connection if it is closed, join the caller's transaction
' or start their own, run one parameterized statement, and commit or roll back only a transaction
' they started. Zeros and empty strings in several columns are written as NULL and read back as 0
' or "".
Imports MySql.Data.MySqlClient
Imports System.Data.Common
Partial Public Class acceso
    ''' <summary>
    ''' Column list shared by every SELECT here, qualified with the alias a. CargarFila reads these
    ''' columns back by their bare names, so adding a column means changing both places.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "a.id,a.usuario,a.clave,a.senal,a.ruido,a.transferencia,a.observacion,a.nodo_id,a.estado_enlace_id,a.punto_id,a.producto_id,a.contrato_servicio_id"
        End Get
    End Property

    ''' <summary>
    ''' These defaults are the same values CargarFila assigns for NULL columns, so a new object and
    ''' one loaded from an all-NULL row hold identical values.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.usuario = ""
        Me.clave = ""
        Me.senal = 0
        Me.ruido = 0
        Me.transferencia = ""
        Me.observacion = ""
        Me.nodo_id = 0
        Me.estado_enlace_id = 0
        Me.punto_id = 0
        Me.producto_id = 0
        Me.contrato_servicio_id = 0
    End Sub
    ''' <summary>
    ''' Returns every row of acceso in no set order, because there is no ORDER BY. With no rows it
    ''' returns an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of acceso)
        Using _Comando As New MySqlCommand
            Dim L As New List(Of acceso)
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM acceso a"
            _Comando.Connection = _Conexion
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable
            ' DataAdapter.Fill opens a closed connection and closes it again afterwards; a
            ' connection that is already open is left open.
            _Adaptador.Fill(Dt)
            CargarLista(Dt, L)
            Return L
        End Using
    End Function


    ''' <summary>
    ''' Same steps as FillList, filtered by contract service. The ?name placeholder is bound by the
    ''' MySQL connector, so the id value never becomes part of the SQL text.
    ''' </summary>
    Public Shared Function FillListByServicioId(ContratoServicioId As Int32, ByRef _Conexion As MySqlConnection) As List(Of acceso)
        Using _Comando As New MySqlCommand
            Dim L As New List(Of acceso)
            _Comando.CommandText = "SELECT " & CAMPOS &
            " FROM acceso a" & vbCrLf & "WHERE contrato_servicio_id = ?contrato_servicio_id"
            _Comando.Parameters.AddWithValue("?contrato_servicio_id", ContratoServicioId)
            _Comando.Connection = _Conexion
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable
            _Adaptador.Fill(Dt)
            CargarLista(Dt, L)
            Return L
        End Using
    End Function


    ''' <summary>
    ''' Returns the rows whose estado_enlace_id matches, or an empty list when none match.
    ''' </summary>
    Public Shared Function FillListByEstado_enlace(estado_enlace_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of acceso)
        Using _Comando As New MySqlCommand
            Dim L As New List(Of acceso)
            _Comando.CommandText = "SELECT " & CAMPOS &
            " FROM acceso a" & vbCrLf & "WHERE estado_enlace_id = ?estado_enlace_id"
            _Comando.Parameters.AddWithValue("?estado_enlace_id", estado_enlace_id)
            _Comando.Connection = _Conexion
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable
            _Adaptador.Fill(Dt)
            CargarLista(Dt, L)
            Return L
        End Using
    End Function


    ''' <summary>
    ''' Returns the rows whose nodo_id matches, or an empty list when none match.
    ''' </summary>
    Public Shared Function FillListByNodo(nodo_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of acceso)
        Using _Comando As New MySqlCommand
            Dim L As New List(Of acceso)
            _Comando.CommandText = "SELECT " & CAMPOS &
            " FROM acceso a" & vbCrLf & "WHERE nodo_id = ?nodo_id"
            _Comando.Parameters.AddWithValue("?nodo_id", nodo_id)
            _Comando.Connection = _Conexion
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable
            _Adaptador.Fill(Dt)
            CargarLista(Dt, L)
            Return L
        End Using
    End Function


    ''' <summary>
    ''' Returns the rows whose producto_id matches. A row whose producto_id was stored as NULL by
    ''' Insert is never matched here, even when 0 is passed.
    ''' </summary>
    Public Shared Function FillListByProducto(producto_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of acceso)
        Using _Comando As New MySqlCommand
            Dim L As New List(Of acceso)
            _Comando.CommandText = "SELECT " & CAMPOS &
            " FROM acceso a" & vbCrLf & "WHERE producto_id = ?producto_id"
            _Comando.Parameters.AddWithValue("?producto_id", producto_id)
            _Comando.Connection = _Conexion
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable
            _Adaptador.Fill(Dt)
            CargarLista(Dt, L)
            Return L
        End Using
    End Function


    ''' <summary>
    ''' Returns the rows whose punto_id matches, or an empty list when none match.
    ''' </summary>
    Public Shared Function FillListByPunto(punto_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of acceso)
        Using _Comando As New MySqlCommand
            Dim L As New List(Of acceso)
            _Comando.CommandText = "SELECT " & CAMPOS &
            " FROM acceso a" & vbCrLf & "WHERE punto_id = ?punto_id"
            _Comando.Parameters.AddWithValue("?punto_id", punto_id)
            _Comando.Connection = _Conexion
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable
            _Adaptador.Fill(Dt)
            CargarLista(Dt, L)
            Return L
        End Using
    End Function


    ''' <summary>
    ''' Appends one new acceso per row in table order to the list it is given, without clearing the
    ''' list first. Calling it twice on the same list therefore duplicates entries.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of acceso))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New acceso
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Reads columns by bare name, so the DataTable must contain every column listed in CAMPOS; a
    ''' missing column makes the DataRow indexer throw. Non-NULL numbers go through CInt, so a value
    ''' outside the Int32 range raises an overflow.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As acceso)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CInt(Fila("id"))
        Else
            O.id = 0
        End If
        If Fila("usuario") IsNot DBNull.Value Then
            O.usuario = CStr(Fila("usuario"))
        Else
            O.usuario = ""
        End If
        If Fila("clave") IsNot DBNull.Value Then
            O.clave = CStr(Fila("clave"))
        Else
            O.clave = ""
        End If
        ' Example: a row with senal NULL yields senal = 0, the same result as a stored 0, so the
        ' two cases cannot be told apart after loading.
        If Fila("senal") IsNot DBNull.Value Then
            O.senal = CInt(Fila("senal"))
        Else
            O.senal = 0
        End If
        If Fila("ruido") IsNot DBNull.Value Then
            O.ruido = CInt(Fila("ruido"))
        Else
            O.ruido = 0
        End If
        If Fila("transferencia") IsNot DBNull.Value Then
            O.transferencia = CStr(Fila("transferencia"))
        Else
            O.transferencia = ""
        End If
        If Fila("observacion") IsNot DBNull.Value Then
            O.observacion = CStr(Fila("observacion"))
        Else
            O.observacion = ""
        End If
        If Fila("nodo_id") IsNot DBNull.Value Then
            O.nodo_id = CInt(Fila("nodo_id"))
        Else
            O.nodo_id = 0
        End If
        If Fila("estado_enlace_id") IsNot DBNull.Value Then
            O.estado_enlace_id = CInt(Fila("estado_enlace_id"))
        Else
            O.estado_enlace_id = 0
        End If
        If Fila("punto_id") IsNot DBNull.Value Then
            O.punto_id = CInt(Fila("punto_id"))
        Else
            O.punto_id = 0
        End If
        If Fila("producto_id") IsNot DBNull.Value Then
            O.producto_id = CInt(Fila("producto_id"))
        Else
            O.producto_id = 0
        End If
        If Fila("contrato_servicio_id") IsNot DBNull.Value Then
            O.contrato_servicio_id = CInt(Fila("contrato_servicio_id"))
        Else
            O.contrato_servicio_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Loads into this instance the first row returned for the given contract service. With no
    ''' ORDER BY, which row is first when several match is up to the server.
    ''' </summary>
    Public Sub FillByacceso(ContratoServicioId As Int32, ByRef _Conexion As MySqlConnection)
        Using _Comando As New MySqlCommand
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM acceso a WHERE contrato_servicio_id=?contrato_servicio_id"
            _Comando.Connection = _Conexion
            _Comando.Parameters.AddWithValue("contrato_servicio_id", ContratoServicioId)
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable
            _Adaptador.Fill(Dt)
            ' When nothing matches, the object keeps whatever values it already held; it is not
            ' reset to the constructor defaults.
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub


    ''' <summary>
    ''' Copies the scalar columns and EstadoFila only. The cached related entities (Nodo, Producto,
    ''' Punto and the others) are left unset on the copy, so it loads or creates its own on first
    ''' access.
    ''' </summary>
    Public Function Clone() As acceso
        Dim O As New acceso
        O.id = Me.id
        O.usuario = Me.usuario
        O.clave = Me.clave
        O.senal = Me.senal
        O.ruido = Me.ruido
        O.transferencia = Me.transferencia
        O.observacion = Me.observacion
        O.nodo_id = Me.nodo_id
        O.estado_enlace_id = Me.estado_enlace_id
        O.punto_id = Me.punto_id
        O.producto_id = Me.producto_id
        O.contrato_servicio_id = Me.contrato_servicio_id
        O.EstadoFila = Me.EstadoFila
        Return O
    End Function

    ''' <summary>
    ''' Inserts this object as a new row and returns the key generated by the server, also storing
    ''' that key in id.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim _Parametro As New MySqlParameter
        Dim _Transaccion As MySqlTransaction
        Dim _Comando As New MySqlCommand

        Try
            ' A connection opened here is not closed by this method; closing it is left to the
            ' caller.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            ' With no caller transaction, the method owns a new one and commits it. A caller's
            ' transaction is only joined, and committing or rolling it back is left to the caller.
            If _tran Is Nothing Then
                _Transaccion = _Conexion.BeginTransaction()
            Else
                _Transaccion = _tran
            End If
            _Comando.Transaction = _Transaccion
            _Comando.Connection = _Conexion


            Try
                ' id is not in the column list, so the server supplies it and LastInsertedId
                ' reports it below.
                _Comando.CommandText = "INSERT INTO acceso " &
"(usuario,clave,senal,ruido,transferencia,observacion,nodo_id,estado_enlace_id,punto_id,producto_id,contrato_servicio_id)" &
" VALUES (?usuario,?clave,?senal,?ruido,?transferencia,?observacion,?nodo_id,?estado_enlace_id,?punto_id,?producto_id,?contrato_servicio_id)"
                ' Unlike the columns that follow, usuario and clave are sent as they are, so an
                ' empty string is stored as "" rather than NULL.
                _Parametro = _Comando.Parameters.Add("?usuario", MySqlDbType.VarChar, 40)
                _Parametro.Value = Me.usuario
                _Parametro = _Comando.Parameters.Add("?clave", MySqlDbType.VarChar, 40)
                _Parametro.Value = clave
                _Parametro = _Comando.Parameters.Add("?senal", MySqlDbType.Int32, 11)
                ' For an Int32, comparing with Nothing is comparing with 0. Example: senal = 0 is
                ' stored as NULL, and senal = -45 is stored as -45.
                If senal = Nothing Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = senal
                End If
                _Parametro = _Comando.Parameters.Add("?ruido", MySqlDbType.Int32, 11)
                If ruido = Nothing Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = ruido
                End If
                _Parametro = _Comando.Parameters.Add("?transferencia", MySqlDbType.VarChar, 100)
                ' An empty string is stored as NULL, and CargarFila turns it back into "".
                If Me.transferencia = "" Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = Me.transferencia
                End If
                _Parametro = _Comando.Parameters.Add("?observacion", MySqlDbType.VarChar, 200)
                If observacion = "" Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = observacion
                End If
                ' nodo_id, estado_enlace_id, punto_id and contrato_servicio_id are sent even when
                ' they are 0; only producto_id below maps 0 to NULL.
                _Parametro = _Comando.Parameters.Add("?nodo_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = nodo_id
                _Parametro = _Comando.Parameters.Add("?estado_enlace_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = estado_enlace_id
                _Parametro = _Comando.Parameters.Add("?punto_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = punto_id
                _Parametro = _Comando.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10)
                If producto_id = Nothing Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = producto_id
                End If
                _Parametro = _Comando.Parameters.Add("?contrato_servicio_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = contrato_servicio_id
                _Comando.ExecuteNonQuery()

                If _tran Is Nothing Then
                    _Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Transaccion.Rollback()
                End If
                ' The new exception carries only the message, so the original exception type and
                ' stack trace do not reach the caller.
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is 64-bit, and CInt throws if the key exceeds the Int32 range.
            Me.id = CInt(_Comando.LastInsertedId)
            Insert = CInt(_Comando.LastInsertedId)
        Finally
            ' Disposing the command does not dispose the transaction or close the connection.
            If _Comando IsNot Nothing Then _Comando.Dispose()
        End Try
    End Function 'Insert

    ''' <summary>
    ''' Overwrites every column of the row whose key equals id. It returns True whenever no
    ''' exception occurs, even if no row had that id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Parametro As New MySqlParameter
        Dim _Transaccion As MySqlTransaction
        Dim _Comando As New MySqlCommand

        Try
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Transaccion = _Conexion.BeginTransaction()
            Else
                _Transaccion = _tran
            End If
            _Comando.Transaction = _Transaccion
            _Comando.Connection = _Conexion


            Try
                _Comando.CommandText = "UPDATE acceso SET " &
         "usuario=?usuario," &
         "clave=?clave," &
         "senal=?senal," &
         "ruido=?ruido," &
         "transferencia=?transferencia," &
         "observacion=?observacion," &
         "nodo_id=?nodo_id," &
         "estado_enlace_id=?estado_enlace_id," &
         "punto_id=?punto_id," &
         "producto_id=?producto_id," &
         "contrato_servicio_id=?contrato_servicio_id" &
         " WHERE id=?id"
                ' Parameters are matched by name, not by position, so adding ?id before the SET
                ' values is harmless.
                _Parametro = _Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                _Parametro.Value = id
                _Parametro = _Comando.Parameters.Add("?usuario", MySqlDbType.VarChar, 40)
                _Parametro.Value = Me.usuario
                _Parametro = _Comando.Parameters.Add("?clave", MySqlDbType.VarChar, 40)
                _Parametro.Value = clave
                _Parametro = _Comando.Parameters.Add("?senal", MySqlDbType.Int32, 11)
                If senal = Nothing Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = senal
                End If
                _Parametro = _Comando.Parameters.Add("?ruido", MySqlDbType.Int32, 11)
                If ruido = Nothing Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = ruido
                End If
                _Parametro = _Comando.Parameters.Add("?transferencia", MySqlDbType.VarChar, 100)
                If Me.transferencia = "" Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = Me.transferencia
                End If
                _Parametro = _Comando.Parameters.Add("?observacion", MySqlDbType.VarChar, 200)
                If observacion = "" Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = observacion
                End If
                _Parametro = _Comando.Parameters.Add("?nodo_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = nodo_id
                _Parametro = _Comando.Parameters.Add("?estado_enlace_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = estado_enlace_id
                _Parametro = _Comando.Parameters.Add("?punto_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = punto_id
                _Parametro = _Comando.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10)
                If producto_id = Nothing Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = producto_id
                End If
                _Parametro = _Comando.Parameters.Add("?contrato_servicio_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = contrato_servicio_id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Update = True
        Finally
            If _Comando IsNot Nothing Then _Comando.Dispose()
        End Try
    End Function 'Update

    ''' <summary>
    ''' Inserts the row, or, when the key already exists, overwrites all its columns through ON
    ''' DUPLICATE KEY UPDATE. It returns the resulting id.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim _Parametro As New MySqlParameter
        Dim _Transaccion As MySqlTransaction
        Dim _Comando As New MySqlCommand

        Try
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Transaccion = _Conexion.BeginTransaction()
            Else
                _Transaccion = _tran
            End If
            _Comando.Transaction = _Transaccion
            _Comando.Connection = _Conexion


            Try
                _Comando.CommandText = "INSERT INTO acceso " &
         "(id,usuario,clave,senal,ruido,transferencia,observacion,nodo_id,estado_enlace_id,punto_id,producto_id,contrato_servicio_id)" &
         " VALUES (?id,?usuario,?clave,?senal,?ruido,?transferencia,?observacion,?nodo_id,?estado_enlace_id,?punto_id,?producto_id,?contrato_servicio_id)" & vbCrLf &
         " ON DUPLICATE KEY UPDATE usuario=?usuario,clave=?clave,senal=?senal,ruido=?ruido,transferencia=?transferencia,observacion=?observacion,nodo_id=?nodo_id,estado_enlace_id=?estado_enlace_id,punto_id=?punto_id,producto_id=?producto_id,contrato_servicio_id=?contrato_servicio_id"
                _Parametro = _Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' id 0 is sent as NULL, letting the server choose a new key, so an object that was
                ' never saved is inserted rather than updated.
                If id = Nothing Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = id
                End If
                _Parametro = _Comando.Parameters.Add("?usuario", MySqlDbType.VarChar, 40)
                _Parametro.Value = Me.usuario
                _Parametro = _Comando.Parameters.Add("?clave", MySqlDbType.VarChar, 40)
                _Parametro.Value = clave
                _Parametro = _Comando.Parameters.Add("?senal", MySqlDbType.Int32, 11)
                If senal = Nothing Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = senal
                End If
                _Parametro = _Comando.Parameters.Add("?ruido", MySqlDbType.Int32, 11)
                If ruido = Nothing Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = ruido
                End If
                _Parametro = _Comando.Parameters.Add("?transferencia", MySqlDbType.VarChar, 100)
                If Me.transferencia = "" Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = Me.transferencia
                End If
                _Parametro = _Comando.Parameters.Add("?observacion", MySqlDbType.VarChar, 200)
                If observacion = "" Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = observacion
                End If
                _Parametro = _Comando.Parameters.Add("?nodo_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = nodo_id
                _Parametro = _Comando.Parameters.Add("?estado_enlace_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = estado_enlace_id
                _Parametro = _Comando.Parameters.Add("?punto_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = punto_id
                _Parametro = _Comando.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10)
                If producto_id = Nothing Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = producto_id
                End If
                _Parametro = _Comando.Parameters.Add("?contrato_servicio_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = contrato_servicio_id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' When the driver reports no generated key (0), id keeps the value it already had,
            ' which is the case for an existing row that was updated.
            If _Comando.LastInsertedId > 0 Then
                id = CInt(_Comando.LastInsertedId)
            End If
            InsertUpdate = id
        Finally
            If _Comando IsNot Nothing Then _Comando.Dispose()
        End Try
    End Function 'InsertUpdate

    ''' <summary>
    ''' Removes the row whose key equals id. It returns True whenever no exception occurs, whether
    ''' or not a row was deleted.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Parametro As New MySqlParameter
        Dim _Transaccion As MySqlTransaction
        Dim _Comando As New MySqlCommand


        Try
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Transaccion = _Conexion.BeginTransaction()
            Else
                _Transaccion = _tran
            End If
            _Comando.Transaction = _Transaccion
            _Comando.Connection = _Conexion


            Try
                _Comando.CommandText = "DELETE FROM acceso WHERE id=?id"
                _Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id

                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Delete = True
        Finally
            If _Comando IsNot Nothing Then _Comando.Dispose()
        End Try
    End Function 'Delete

    ''' <summary>
    ''' Punto's getter only creates an empty punto and never queries the database, so this value is
    ''' whatever an unloaded punto holds unless Punto was assigned.
    ''' </summary>
    Public ReadOnly Property latitud() As Decimal
        Get
            Return Punto.latitud
        End Get
    End Property
    Public ReadOnly Property longitud() As Decimal
        Get
            Return Punto.longitud
        End Get
    End Property
    ''' <summary>
    ''' Reading this may trigger the lazy database load in Nodo through the session connection.
    ''' </summary>
    Public ReadOnly Property descripcionNodo() As String
        Get
            Return Nodo.descripcion
        End Get
    End Property
    ''' <summary>
    ''' Reading this may trigger the lazy load in Estado_enlace, which queries only when
    ''' estado_enlace_id is greater than 0.
    ''' </summary>
    Public ReadOnly Property descripcionEnlace() As String
        Get
            Return Estado_enlace.descripcion
        End Get
    End Property
    ''' <summary>
    ''' Returns the product description, loading Producto lazily on first access when producto_id is
    ''' greater than 0.
    ''' </summary>
    Public ReadOnly Property descripcion() As String
        Get
            Return Producto.descripcion
        End Get
    End Property
End Class
