' Maps rows of the tarjeta_liquidacion_acreditacion table to objects that hold an id, an importe
' and two foreign-key ids, using MySQL Connector commands. Reads fill a DataTable through a
' MySqlDataAdapter, and CargarLista and CargarFila copy each row into an instance, turning DBNull
' into 0. Insert, Update, InsertUpdate and Delete follow one pattern: they open the connection if
' it is closed, and they either join the caller's transaction or start their own, committing or
' rolling back only the one they started. The related Ingreso_tipo and Tarjeta_liquidacion objects
' are built lazily from the id fields on first read and then cached.
Imports System.Data.Common
Imports MySql.Data.MySqlClient

Public Class tarjeta_liquidacion_acreditacion
    Public Property id As Integer
    Public Property importe As Decimal
    Public Property tarjeta_liquidacion_id As Integer
    Public Property ingreso_tipo_id As Integer

    ''' <summary>
    ''' Clone copies this field, but no query here reads or writes it, so rows loaded from the
    ''' database leave it at its default Char value.
    ''' </summary>
    Public Property EstadoFila As Char
    Private _Ingreso_tipo As ingreso_tipo
    Public Property Ingreso_tipo() As ingreso_tipo
        Get
            ' The result is cached after the first read, so a later change to ingreso_tipo_id does
            ' not refresh it. Assigning Nothing through the setter makes the next read look it up
            ' again.
            If _Ingreso_tipo Is Nothing Then
                _Ingreso_tipo = New ingreso_tipo
                ' This reads the backing field of the ingreso_tipo_id auto-property. An id of 0 or
                ' less, or one with no matching entry in lstIngresoTipo, leaves an empty
                ' ingreso_tipo.
                If _ingreso_tipo_id > 0 Then
                    ' When FirstOrDefault finds no match it returns Nothing, and the If operator
                    ' then keeps the empty instance, so this getter never returns Nothing.
                    _Ingreso_tipo = If((From it In ClsEnumerados.Instancia.lstIngresoTipo Where it.id = ingreso_tipo_id).FirstOrDefault, _Ingreso_tipo)
                End If
            End If
            Return _Ingreso_tipo
        End Get
        Set(value As ingreso_tipo)
            _Ingreso_tipo = value
        End Set
    End Property
    
    Private _Tarjeta_liquidacion As tarjeta_liquidacion
    Public Property Tarjeta_liquidacion() As tarjeta_liquidacion
        Get
            ' This getter uses the same lazy caching as Ingreso_tipo. Changing
            ' tarjeta_liquidacion_id after the first read does not reload the object.
            If _Tarjeta_liquidacion Is Nothing Then
                _Tarjeta_liquidacion = New tarjeta_liquidacion
                If _tarjeta_liquidacion_id > 0 Then
                    ' The load runs on the shared session connection, not on a connection from the
                    ' caller, so the first read of this property issues a query outside any
                    ' transaction the caller holds.
                    _Tarjeta_liquidacion.FillBytarjeta_liquidacion(_tarjeta_liquidacion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Tarjeta_liquidacion
        End Get
        Set(value As tarjeta_liquidacion)
            _Tarjeta_liquidacion = value
        End Set
    End Property
    
    ''' <summary>
    ''' Every SELECT here uses the alias t, so the alias in this list and in the FROM clauses must
    ''' match. CargarFila reads the same columns by their unqualified names, so a new column has to
    ''' be added in both places.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Dim strCampos As String
            strCampos = "t.id,t.importe,t.tarjeta_liquidacion_id,t.ingreso_tipo_id"
            Return strCampos
        End Get
    End Property
    
    ''' <summary>
    ''' An id of 0 marks an object that has not been stored yet. InsertUpdate relies on this and
    ''' sends NULL so that the database generates the key.
    ''' </summary>
    Public Sub New()
        id = 0
        importe = 0
        tarjeta_liquidacion_id = 0
        ingreso_tipo_id = 0
    End Sub

    ''' <summary>
    ''' Only the four column values and EstadoFila are copied. The cached related objects are not
    ''' copied, so the clone loads its own on first access.
    ''' </summary>
    Public Function Clone() As tarjeta_liquidacion_acreditacion
        Dim O As tarjeta_liquidacion_acreditacion = New tarjeta_liquidacion_acreditacion
        With O
            .id = id
            .importe = importe
            .tarjeta_liquidacion_id = tarjeta_liquidacion_id
            .ingreso_tipo_id = ingreso_tipo_id
            .EstadoFila = EstadoFila
        End With
        Return O
    End Function
    
    ''' <summary>
    ''' Returns every row with no filter and no ORDER BY, so the order is whatever the server
    ''' returns. An empty table gives an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_acreditacion)
        Using _Cmd As New MySqlCommand
            Dim _Lista As New List(Of tarjeta_liquidacion_acreditacion)
            With _Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_acreditacion t"
                .Connection = _Conexion
                Dim _Da As New MySqlDataAdapter(_Cmd)
                Dim _Dt As New DataTable
                _Da.Fill(_Dt)
                CargarLista(_Dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function
    
    Public Shared Function FillListByIngreso_tipo(ByVal ingreso_tipo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_acreditacion)
        Using _Cmd As New MySqlCommand
            Dim _Lista As New List(Of tarjeta_liquidacion_acreditacion)
            With _Cmd
                ' The literal ends with a line break, and that break is the only separator between
                ' the alias t and the WHERE appended next. Joining the two strings without it
                ' would produce "tWHERE".
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_acreditacion t
"
                .CommandText &= "WHERE ingreso_tipo_id = ?ingreso_tipo_id"
                .Parameters.AddWithValue("?ingreso_tipo_id", ingreso_tipo_id)
                .Connection = _Conexion
                Dim _Da As New MySqlDataAdapter(_Cmd)
                Dim _Dt As New DataTable
                _Da.Fill(_Dt)
                CargarLista(_Dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function
    
    Public Shared Function FillListByTarjeta_liquidacion(ByVal tarjeta_liquidacion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_acreditacion)
        Using _Cmd As New MySqlCommand
            Dim _Lista As New List(Of tarjeta_liquidacion_acreditacion)
            With _Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_acreditacion t
"
                ' The same line-break separation applies here. Leaving it out would break the SQL.
                .CommandText &= "WHERE tarjeta_liquidacion_id = ?tarjeta_liquidacion_id"
                .Parameters.AddWithValue("?tarjeta_liquidacion_id", tarjeta_liquidacion_id)
                .Connection = _Conexion
                Dim _Da As New MySqlDataAdapter(_Cmd)
                Dim _Dt As New DataTable
                _Da.Fill(_Dt)
                CargarLista(_Dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function
    
    ''' <summary>
    ''' Appends to the list it is given and never clears it, so callers pass a fresh list. When the
    ''' table has zero rows, the list is left unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_liquidacion_acreditacion))
        If Dt.Rows.Count > 0 Then
            Dim Fila As DataRow
            For Each Fila In Dt.Rows
                Dim O As New tarjeta_liquidacion_acreditacion
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    
    ''' <summary>
    ''' Each column is read by name, and a DBNull becomes 0. For example, a row with importe NULL
    ''' and ingreso_tipo_id 3 gives importe 0 and ingreso_tipo_id 3. Values are assigned from Object
    ''' through implicit conversion.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_liquidacion_acreditacion)
        
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If

        If Fila("importe") IsNot DBNull.Value Then
            O.importe = Fila("importe")
        Else
            O.importe = 0
        End If

        If Fila("tarjeta_liquidacion_id") IsNot DBNull.Value Then
            O.tarjeta_liquidacion_id = Fila("tarjeta_liquidacion_id")
        Else
            O.tarjeta_liquidacion_id = 0
        End If

        If Fila("ingreso_tipo_id") IsNot DBNull.Value Then
            O.ingreso_tipo_id = Fila("ingreso_tipo_id")
        Else
            O.ingreso_tipo_id = 0
        End If

    End Sub
    
    ''' <summary>
    ''' Loads a single row into the current instance. If no row matches Id, every field keeps its
    ''' previous value. Cached related objects are not reset either way, so they may still reflect
    ''' earlier ids.
    ''' </summary>
    Public Sub FillBytarjeta_liquidacion_acreditacion(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Cmd As New MySqlCommand
            With _Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_acreditacion t WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim _Da As New MySqlDataAdapter(_Cmd)
                Dim _Dt As New DataTable
                _Da.Fill(_Dt)
                If _Dt.Rows.Count > 0 Then
                    CargarFila(_Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    
    ''' <summary>
    ''' The id column is left out of the INSERT so that the database assigns it. After success, that
    ''' key is stored in id and also returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim oParam As New MySqlParameter
        Dim _MyTran As MySqlTransaction
        Using _Cmd As New MySqlCommand
            Try
                ' The connection is opened here when it is closed and is not closed again, so the
                ' caller owns closing it.
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                ' When the caller passes a transaction, this method neither commits nor rolls
                ' back. The caller must finish that transaction, and a failure still propagates as
                ' an exception.
                If _tran Is Nothing Then
                    _MyTran = _Conexion.BeginTransaction
                Else
                    _MyTran = _tran
                End If
                _Cmd.Transaction = _MyTran
                _Cmd.Connection = _Conexion
                Try
                    _Cmd.CommandText = "INSERT INTO tarjeta_liquidacion_acreditacion (importe,tarjeta_liquidacion_id,ingreso_tipo_id) VALUES (?importe,?tarjeta_liquidacion_id,?ingreso_tipo_id)"
                    ' The foreign keys are sent as unsigned 32-bit values. A negative id in any of
                    ' these properties would not fit that type.
                    oParam = _Cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 10)
                    oParam.Value = Me.importe
                    oParam = _Cmd.Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.UInt32, 10)
                    oParam.Value = Me.tarjeta_liquidacion_id
                    oParam = _Cmd.Parameters.Add("?ingreso_tipo_id", MySqlDbType.UInt32, 10)
                    oParam.Value = Me.ingreso_tipo_id
                    _Cmd.ExecuteNonQuery()
                    If _tran Is Nothing Then _MyTran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then _MyTran.Rollback()
                    ' Callers receive a plain Exception carrying only the original message.
                    ' Handlers should therefore not expect the provider's own exception type.
                    Throw New Exception(ex.Message)
                End Try
                ' LastInsertedId belongs to the command and is read after the commit, so it still
                ' holds the key generated by the INSERT above.
                id = _Cmd.LastInsertedId
                Return _Cmd.LastInsertedId
            Finally
            End Try
        End Using
    End Function
    
    ''' <summary>
    ''' Matches the row by id. The method returns True whenever no exception occurs, even when no
    ''' row has that id (for example id 0), so True does not mean a row changed.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim oParam As New MySqlParameter
        Dim _MyTran As MySqlTransaction
        Using _Cmd As New MySqlCommand
            Try
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then
                    _MyTran = _Conexion.BeginTransaction
                Else
                    _MyTran = _tran
                End If
                _Cmd.Transaction = _MyTran
                _Cmd.Connection = _Conexion
                Try
                    _Cmd.CommandText = "UPDATE tarjeta_liquidacion_acreditacion SET importe=?importe,tarjeta_liquidacion_id=?tarjeta_liquidacion_id,ingreso_tipo_id=?ingreso_tipo_id WHERE id=?id"
                    oParam = _Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    oParam.Value = Me.id
                    oParam = _Cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 10)
                    oParam.Value = Me.importe
                    oParam = _Cmd.Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.UInt32, 10)
                    oParam.Value = Me.tarjeta_liquidacion_id
                    oParam = _Cmd.Parameters.Add("?ingreso_tipo_id", MySqlDbType.UInt32, 10)
                    oParam.Value = Me.ingreso_tipo_id
                    _Cmd.ExecuteNonQuery()
                    If _tran Is Nothing Then _MyTran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then _MyTran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            Finally
            End Try
        End Using
    End Function
    
    ''' <summary>
    ''' Inserts the row, or, when a row with the same key already exists, updates that row with the
    ''' current values. This lets one call store both new and already-loaded objects.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim oParam As New MySqlParameter
        Dim _MyTran As MySqlTransaction
        Using _Cmd As New MySqlCommand
            Try
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then
                    _MyTran = _Conexion.BeginTransaction
                Else
                    _MyTran = _tran
                End If

                _Cmd.Transaction = _MyTran
                _Cmd.Connection = _Conexion
                Try
                    _Cmd.CommandText = "INSERT INTO tarjeta_liquidacion_acreditacion (id,importe,tarjeta_liquidacion_id,ingreso_tipo_id) VALUES (?id,?importe,?tarjeta_liquidacion_id,?ingreso_tipo_id)
 ON DUPLICATE KEY UPDATE importe=?importe,tarjeta_liquidacion_id=?tarjeta_liquidacion_id,ingreso_tipo_id=?ingreso_tipo_id"
                    oParam = _Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    ' Sending NULL for id 0 lets the auto key be generated instead of inserting a
                    ' literal 0.
                    If Me.id = 0 Then
                        oParam.Value = DBNull.Value
                    Else
                        oParam.Value = Me.id
                    End If
                    oParam = _Cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 10)
                    oParam.Value = Me.importe
                    oParam = _Cmd.Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.UInt32, 10)
                    oParam.Value = Me.tarjeta_liquidacion_id
                    oParam = _Cmd.Parameters.Add("?ingreso_tipo_id", MySqlDbType.UInt32, 10)
                    oParam.Value = Me.ingreso_tipo_id
                    _Cmd.ExecuteNonQuery()
                    If _tran Is Nothing Then _MyTran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then _MyTran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' Only a positive value overwrites id, so an object that already had an id keeps
                ' it when the driver reports 0. Callers should read id rather than the return
                ' value to get the row's key.
                If _Cmd.LastInsertedId > 0 Then id = _Cmd.LastInsertedId
                Return _Cmd.LastInsertedId
            Finally
            End Try
        End Using
    End Function
    
    ''' <summary>
    ''' Deletes by the current id only, and returns True whenever no exception occurs, even if no
    ''' row was removed. The in-memory object keeps its id and values afterwards.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim oParam As New MySqlParameter
        Dim _MyTran As MySqlTransaction
        Using _Cmd As New MySqlCommand
            Try
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then
                    _MyTran = _Conexion.BeginTransaction
                Else
                    _MyTran = _tran
                End If
                _Cmd.Transaction = _MyTran
                _Cmd.Connection = _Conexion
                Try
                    _Cmd.CommandText = "DELETE FROM tarjeta_liquidacion_acreditacion WHERE id=?id"
                    oParam = _Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    oParam.Value = Me.id
                    _Cmd.ExecuteNonQuery()
                    If _tran Is Nothing Then _MyTran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then _MyTran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            Finally
            End Try
        End Using
    End Function
    
End Class
