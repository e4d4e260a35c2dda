Imports MySql.Data.MySqlClient
''' <summary>
''' Data class for one card-payment movement row. The scalar ids mirror the table columns, and the
''' related objects are resolved from them on first access.
''' </summary>
Public Class pago_tarjeta_movimiento

#Region "Propiedades"
    Public Property id As Integer = 0
    Public Property fechahora As DateTime = #01/01/1900 00:00:00#
    Public Property pago_tarjeta_id As Integer = 0
    Public Property usuario_id As Integer = 0
    Public Property movimiento_estado_id As Integer = 0
    Public Property sucursal_id As Integer = 0
    ''' <summary>
    ''' Not part of CAMPOS or any SQL here. Only Clone copies it, and rows loaded from the database
    ''' leave it unset.
    ''' </summary>
    Public Property EstadoFila As Char

    Private _Sucursal As sucursal
    ''' <summary>
    ''' On first read this caches a sucursal. It is an empty one when sucursal_id is 0 or not found
    ''' in lst_Sucursal. The cache is never refreshed, so changing sucursal_id afterwards does not
    ''' change what this returns until it is set to Nothing.
    ''' </summary>
    Public Property Sucursal As sucursal
        Get
            If IsNothing(_Sucursal) Then
                _Sucursal = New sucursal
                If _sucursal_id > 0 Then
                    Dim o As sucursal = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = _sucursal_id)
                    If Not IsNothing(o) Then
                        _Sucursal = o
                    End If
                End If
            End If
            Return _Sucursal
        End Get
        Set(value As sucursal)
            _Sucursal = value
        End Set
    End Property


    Private _Movimiento_estado As movimiento_estado
    ''' <summary>
    ''' Same caching rule as Sucursal: an empty movimiento_estado is cached when the id is 0 or
    ''' missing from the list, and later id changes are not picked up.
    ''' </summary>
    Public Property Movimiento_estado As movimiento_estado
        Get
            If IsNothing(_Movimiento_estado) Then
                _Movimiento_estado = New movimiento_estado
                If _movimiento_estado_id > 0 Then
                    Dim o As movimiento_estado = ClsEnumerados.Instancia.lst_Movimiento_Estado.Find(Function(x) x.id = _movimiento_estado_id)
                    If Not IsNothing(o) Then
                        _Movimiento_estado = o
                    End If
                End If
            End If
            Return _Movimiento_estado
        End Get
        Set(value As movimiento_estado)
            _Movimiento_estado = value
        End Set
    End Property

    Private _Pago_tarjeta As pago_tarjeta
    ''' <summary>
    ''' Unlike the other related objects, this one is not taken from an in-memory list.
    ''' </summary>
    Public Property Pago_tarjeta As pago_tarjeta
        Get
            If IsNothing(_Pago_tarjeta) Then
                _Pago_tarjeta = New pago_tarjeta
                If _pago_tarjeta_id > 0 Then
                    ' It queries the database on the session connection, so the first read of
                    ' Pago_tarjeta can fail on connection errors.
                    _Pago_tarjeta.FillBypago_tarjeta(_pago_tarjeta_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Pago_tarjeta
        End Get
        Set(value As pago_tarjeta)
            _Pago_tarjeta = value
        End Set
    End Property

    Private _Usuario As usuario
    ''' <summary>
    ''' Same caching rule as Sucursal: an empty usuario is cached when usuario_id is 0 or not in
    ''' lst_Usuario.
    ''' </summary>
    Public Property Usuario As usuario
        Get
            If IsNothing(_Usuario) Then
                _Usuario = New usuario
                If _usuario_id > 0 Then
                    Dim o As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = _usuario_id)
                    If Not IsNothing(o) Then
                        _Usuario = o
                    End If
                End If
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property
#End Region

#Region "Funciones"

    ''' <summary>
    ''' Every column is prefixed with alias p, so any query using CAMPOS must alias the table as p.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "p.id,p.fechahora,p.pago_tarjeta_id,p.usuario_id,p.movimiento_estado_id,p.sucursal_id"
        End Get
    End Property

    ''' <summary>
    ''' Copies the scalar fields and EstadoFila only. The clone's related objects are resolved again
    ''' on first access instead of sharing the cached instances.
    ''' </summary>
    Public Function Clone() As pago_tarjeta_movimiento
        Clone = New pago_tarjeta_movimiento
        Clone.id = id
        Clone.fechahora = fechahora
        Clone.pago_tarjeta_id = pago_tarjeta_id
        Clone.usuario_id = usuario_id
        Clone.movimiento_estado_id = movimiento_estado_id
        Clone.sucursal_id = sucursal_id
        Clone.EstadoFila = EstadoFila
    End Function

    ''' <summary>
    ''' Returns an empty list when the table has no rows.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of pago_tarjeta_movimiento)

        Using _Comando As New MySqlCommand()
            FillList = New List(Of pago_tarjeta_movimiento)
            'preparo la consulta
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM pago_tarjeta_movimiento p"
            _Comando.Connection = _Conexion
            'para el caso SELECT
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim _Dt As New DataTable()
            _Adaptador.Fill(_Dt)
            CargarLista(_Dt, FillList)
        End Using
    End Function

    Public Shared Function FillListBySucursal(sucursal_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_tarjeta_movimiento)

        Using _Comando As New MySqlCommand()
            FillListBySucursal = New List(Of pago_tarjeta_movimiento)
            'preparo la consulta
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM pago_tarjeta_movimiento p" & vbNewLine
            _Comando.CommandText += "WHERE sucursal_id = ?sucursal_id"
            _Comando.Parameters.AddWithValue("?sucursal_id", sucursal_id)
            _Comando.Connection = _Conexion
            'para el caso SELECT
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim _Dt As New DataTable()
            _Adaptador.Fill(_Dt)
            CargarLista(_Dt, FillListBySucursal)
        End Using
    End Function

    Public Shared Function FillListByMovimiento_estado(movimiento_estado_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_tarjeta_movimiento)

        Using _Comando As New MySqlCommand()
            FillListByMovimiento_estado = New List(Of pago_tarjeta_movimiento)
            'preparo la consulta
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM pago_tarjeta_movimiento p" & vbNewLine
            _Comando.CommandText += "WHERE movimiento_estado_id = ?movimiento_estado_id"
            _Comando.Parameters.AddWithValue("?movimiento_estado_id", movimiento_estado_id)
            _Comando.Connection = _Conexion
            'para el caso SELECT
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim _Dt As New DataTable()
            _Adaptador.Fill(_Dt)
            CargarLista(_Dt, FillListByMovimiento_estado)
        End Using
    End Function


    Public Shared Function FillListByPago_tarjeta(pago_tarjeta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_tarjeta_movimiento)

        Using _Comando As New MySqlCommand()
            FillListByPago_tarjeta = New List(Of pago_tarjeta_movimiento)
            'preparo la consulta
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM pago_tarjeta_movimiento p" & vbNewLine
            _Comando.CommandText += "WHERE pago_tarjeta_id = ?pago_tarjeta_id"
            _Comando.Parameters.AddWithValue("?pago_tarjeta_id", pago_tarjeta_id)
            _Comando.Connection = _Conexion
            'para el caso SELECT
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim _Dt As New DataTable()
            _Adaptador.Fill(_Dt)
            CargarLista(_Dt, FillListByPago_tarjeta)
        End Using
    End Function

    Public Shared Function FillListByUsuario(usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_tarjeta_movimiento)

        Using _Comando As New MySqlCommand()
            FillListByUsuario = New List(Of pago_tarjeta_movimiento)
            'preparo la consulta
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM pago_tarjeta_movimiento p" & vbNewLine
            _Comando.CommandText += "WHERE usuario_id = ?usuario_id"
            _Comando.Parameters.AddWithValue("?usuario_id", usuario_id)
            _Comando.Connection = _Conexion
            'para el caso SELECT
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim _Dt As New DataTable()
            _Adaptador.Fill(_Dt)
            CargarLista(_Dt, FillListByUsuario)
        End Using
    End Function


    ''' <summary>
    ''' An empty table leaves Lista unchanged. Rows are appended, so a list that already has items
    ''' keeps them.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of pago_tarjeta_movimiento))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim o As New pago_tarjeta_movimiento
                CargarFila(Fila, o)
                Lista.Add(o)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Null columns are mapped to the same defaults as the property initialisers, so a loaded
    ''' object looks like a new one for any null field.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As pago_tarjeta_movimiento)

        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If

        If Fila("fechahora") IsNot DBNull.Value Then
            ' The value goes through its string form and is parsed back with the current culture
            ' settings.
            O.fechahora = DateTime.Parse(Fila("fechahora").ToString)
        Else
            O.fechahora = #01/01/1900 00:00:00#
        End If

        If Fila("pago_tarjeta_id") IsNot DBNull.Value Then
            O.pago_tarjeta_id = Fila("pago_tarjeta_id")
        Else
            ' Nothing assigned to an Integer is 0, which the lazy getters treat as "no related
            ' object".
            O.pago_tarjeta_id = Nothing
        End If

        If Fila("usuario_id") IsNot DBNull.Value Then
            O.usuario_id = Fila("usuario_id")
        Else
            O.usuario_id = Nothing
        End If

        If Fila("movimiento_estado_id") IsNot DBNull.Value Then
            O.movimiento_estado_id = Fila("movimiento_estado_id")
        Else
            O.movimiento_estado_id = Nothing
        End If

        If Fila("sucursal_id") IsNot DBNull.Value Then
            O.sucursal_id = Fila("sucursal_id")
        Else
            O.sucursal_id = Nothing
        End If
    End Sub

    ''' <summary>
    ''' When no row has this id, the object keeps all of its current values and no error is raised.
    ''' </summary>
    Public Sub FillBypago_tarjeta_movimiento(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Comando As New MySqlCommand()
            'preparo la consulta
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM pago_tarjeta_movimiento p WHERE id=?id"
            _Comando.Connection = _Conexion
            _Comando.Parameters.AddWithValue("id", Id)
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim _Dt As New DataTable()
            _Adaptador.Fill(_Dt)

            Dim r As DataRow
            If _Dt.Rows.Count > 0 Then
                r = _Dt.Rows(0)
                CargarFila(r, Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Inserts a new row and returns the generated id. The id field on this object is ignored on
    ''' input and overwritten afterwards.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Parametro As New MySqlParameter

        'INSTACIO EL COMANDO a ejecutar
        Using _Comando As New MySqlCommand()
            'VALIDACION DE TRANSACCION
            Dim _MyTransaction As MySqlTransaction

            'verifico que el valor este abiero
            If _Conexion.State = ConnectionState.Closed Then
                ' The connection is opened if it is closed but is never closed here, so the caller
                ' owns closing it.
                _Conexion.Open()
            End If

            'Luego de abrirla pido una transaccion si ya me pasaron una, la uso en vez de crear
            'y controlar una mia
            If _tran Is Nothing Then
                ' When no transaction is passed, this method owns one and commits or rolls it back
                ' itself. A transaction passed by the caller is never committed or rolled back
                ' here, so the caller must finish it.
                _MyTransaction = _Conexion.BeginTransaction
            Else
                _MyTransaction = _tran
            End If

            _Comando.Transaction = _MyTransaction

            'El command ahora tiene la misma conexion que la transaccion
            _Comando.Connection = _Conexion
            Try
                ' fechahora is set by the server with NOW(). The value held in this object is not
                ' sent.
                _Comando.CommandText = "INSERT INTO pago_tarjeta_movimiento (fechahora,pago_tarjeta_id,usuario_id,movimiento_estado_id,sucursal_id) VALUES (NOW(),?pago_tarjeta_id,?usuario_id,?movimiento_estado_id,?sucursal_id)"

                _Comando.Parameters.Add("?pago_tarjeta_id", MySqlDbType.UInt32, 10).Value = Me.pago_tarjeta_id
                _Comando.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10).Value = Me.usuario_id
                ' UInt24 holds at most 16777215, which bounds movimiento_estado_id and sucursal_id
                ' on write.
                _Comando.Parameters.Add("?movimiento_estado_id", MySqlDbType.UInt24, 5).Value = Me.movimiento_estado_id
                _Comando.Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5).Value = Me.sucursal_id

                _Comando.ExecuteNonQuery()

                'Se actualiza la fila en la base de datos
                'Y ahora hago el commit de la transaccion, si no hubiera necesidad de (y dejara la transaccion abierta), puede no hacer commit

                'si no se me paso una transaccion, hago el commit y libero los recursos
                If _tran Is Nothing Then
                    _MyTransaction.Commit()
                End If
            Catch ex As Exception
                'Hubo inconvenientes por lo tanto, revierto la transaccion
                If _tran Is Nothing Then
                    _MyTransaction.Rollback()
                End If
                ' Only the message is kept. The original exception type, for example
                ' MySqlException, and its stack trace are lost, so callers can only catch
                ' Exception.
                Throw New Exception(ex.Message)
            End Try

            ' Read after the commit. This is the id generated by this command's INSERT.
            id = _Comando.LastInsertedId()

            ' Reloads the row so that fechahora holds the server time written by NOW().
            FillBypago_tarjeta_movimiento(id, _Conexion)

            Return id
        End Using
    End Function

    ''' <summary>
    ''' Writes every column, including fechahora as held in this object. An object that was never
    ''' loaded would therefore write 01/01/1900.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Parametro As New MySqlParameter

        'INSTACIO EL COMANDO a ejecutar
        Using _Comando As New MySqlCommand()
            'VALIDACION DE TRANSACCION
            Dim _MyTransaction As MySqlTransaction

            'verifico que el valor este abiero
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            'Luego de abrirla pido una transaccion si ya me pasaron una, la uso en vez de crear
            'y controlar una mia
            If _tran Is Nothing Then
                _MyTransaction = _Conexion.BeginTransaction
            Else
                _MyTransaction = _tran
            End If

            _Comando.Transaction = _MyTransaction

            'El command ahora tiene la misma conexion que la transaccion
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "UPDATE pago_tarjeta_movimiento SET fechahora=?fechahora,pago_tarjeta_id=?pago_tarjeta_id,usuario_id=?usuario_id,movimiento_estado_id=?movimiento_estado_id,sucursal_id=?sucursal_id WHERE id=?id"

                _Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
                _Comando.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0).Value = Me.fechahora
                _Comando.Parameters.Add("?pago_tarjeta_id", MySqlDbType.UInt32, 10).Value = Me.pago_tarjeta_id
                _Comando.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10).Value = Me.usuario_id
                _Comando.Parameters.Add("?movimiento_estado_id", MySqlDbType.UInt24, 5).Value = Me.movimiento_estado_id
                _Comando.Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5).Value = Me.sucursal_id

                _Comando.ExecuteNonQuery()

                'Se actualiza la fila en la base de datos
                'Y ahora hago el commit de la transaccion, si no hubiera necesidad de (y dejara la transaccion abierta), puede no hacer commit

                'si no se me paso una transaccion, hago el commit y libero los recursos
                If _tran Is Nothing Then
                    _MyTransaction.Commit()
                End If
            Catch ex As Exception
                'Hubo inconvenientes por lo tanto, revierto la transaccion
                If _tran Is Nothing Then
                    _MyTransaction.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            ' Returns True even when no row matched id. Failures surface only as exceptions.
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Upsert keyed on id. Unlike Insert, fechahora is taken from this object, so the 01/01/1900
    ''' default is written when it was never set.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Parametro As New MySqlParameter

        'INSTACIO EL COMANDO a ejecutar
        Using _Comando As New MySqlCommand()
            'VALIDACION DE TRANSACCION
            Dim _MyTransaction As MySqlTransaction

            'verifico que el valor este abiero
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            'Luego de abrirla pido una transaccion si ya me pasaron una, la uso en vez de crear
            'y controlar una mia
            If _tran Is Nothing Then
                _MyTransaction = _Conexion.BeginTransaction
            Else
                _MyTransaction = _tran
            End If

            _Comando.Transaction = _MyTransaction

            'El command ahora tiene la misma conexion que la transaccion
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "INSERT INTO pago_tarjeta_movimiento (id,fechahora,pago_tarjeta_id,usuario_id,movimiento_estado_id,sucursal_id) VALUES (?id,?fechahora,?pago_tarjeta_id,?usuario_id,?movimiento_estado_id,?sucursal_id)
 ON DUPLICATE KEY UPDATE fechahora=?fechahora,pago_tarjeta_id=?pago_tarjeta_id,usuario_id=?usuario_id,movimiento_estado_id=?movimiento_estado_id,sucursal_id=?sucursal_id"
                _Parametro = _Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                If id = 0 Then
                    ' An id of 0 is sent as NULL so the server assigns a new id instead of
                    ' inserting or updating a row with id 0.
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = Me.id
                End If
                _Parametro = _Comando.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                _Parametro.Value = Me.fechahora
                _Parametro = _Comando.Parameters.Add("?pago_tarjeta_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = Me.pago_tarjeta_id
                _Parametro = _Comando.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = Me.usuario_id
                _Parametro = _Comando.Parameters.Add("?movimiento_estado_id", MySqlDbType.UInt24, 5)
                _Parametro.Value = Me.movimiento_estado_id
                _Parametro = _Comando.Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5)
                _Parametro.Value = Me.sucursal_id

                _Comando.ExecuteNonQuery()

                'Se actualiza la fila en la base de datos
                'Y ahora hago el commit de la transaccion, si no hubiera necesidad de (y dejara la transaccion abierta), puede no hacer commit

                'si no se me paso una transaccion, hago el commit y libero los recursos
                If _tran Is Nothing Then
                    _MyTransaction.Commit()
                End If
            Catch ex As Exception
                'Hubo inconvenientes por lo tanto, revierto la transaccion
                If _tran Is Nothing Then
                    _MyTransaction.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            ' LastInsertedId is only taken when it is greater than 0. When an existing row was
            ' updated, id keeps the value it already had.
            If _Comando.LastInsertedId > 0 Then
                Me.id = _Comando.LastInsertedId
            End If
            Return id
        End Using
    End Function

    ''' <summary>
    ''' Returns True even when no row had this id. The object's fields and cached related objects
    ''' are left as they were.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Parametro As New MySqlParameter

        'INSTACIO EL COMANDO a ejecutar
        Using _Comando As New MySqlCommand()
            'VALIDACION DE TRANSACCION
            Dim _MyTransaction As MySqlTransaction

            'verifico que el valor este abiero
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            'Luego de abrirla pido una transaccion si ya me pasaron una, la uso en vez de crear
            'y controlar una mia
            If _tran Is Nothing Then
                _MyTransaction = _Conexion.BeginTransaction
            Else
                _MyTransaction = _tran
            End If

            _Comando.Transaction = _MyTransaction

            'El command ahora tiene la misma conexion que la transaccion
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "DELETE FROM pago_tarjeta_movimiento WHERE id=?id"

                _Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id

                _Comando.ExecuteNonQuery()

                'Se actualiza la fila en la base de datos
                'Y ahora hago el commit de la transaccion, si no hubiera necesidad de (y dejara la transaccion abierta), puede no hacer commit

                'si no se me paso una transaccion, hago el commit y libero los recursos
                If _tran Is Nothing Then
                    _MyTransaction.Commit()
                End If
            Catch ex As Exception
                'Hubo inconvenientes por lo tanto, revierto la transaccion
                If _tran Is Nothing Then
                    _MyTransaction.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using
    End Function

#End Region


End Class
