' Maps rows of the proveedor_cuenta table to objects and writes them back through the MySQL
' connector. The shared loaders run a SELECT over the CAMPOS column list, fill a DataTable, and
' pass each row through CargarLista to CargarFila, which turns DBNull into 0 or an empty string.
' FillByproveedor_cuenta loads into the current object instead of a new one. Insert, Update,
' InsertUpdate and Delete send the current fields as parameters and either join the caller's
' transaction or begin, commit and roll back their own. The linked proveedor is read lazily
' through the session connection the first time Proveedor is accessed.
Imports MySql.Data.MySqlClient

Public Class proveedor_cuenta

    Private _id As Int32
    Public Property id() As Int32
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Int32)
            Me._id = Value
        End Set
    End Property

    Private _descripcion As String
    Public Property descripcion() As String
        Get
            Return Me._descripcion
        End Get
        Set(ByVal Value As String)
            Me._descripcion = Value
        End Set
    End Property

    Private _tipo As String
    Public Property tipo() As String
        Get
            Return Me._tipo
        End Get
        Set(ByVal Value As String)
            Me._tipo = Value
        End Set
    End Property

    Private _banco As String
    Public Property banco() As String
        Get
            Return Me._banco
        End Get
        Set(ByVal Value As String)
            Me._banco = Value
        End Set
    End Property

    Private _cbu As String
    Public Property cbu() As String
        Get
            Return Me._cbu
        End Get
        Set(ByVal Value As String)
            Me._cbu = Value
        End Set
    End Property

    Private _cuit As String
    Public Property cuit() As String
        Get
            Return Me._cuit
        End Get
        Set(ByVal Value As String)
            Me._cuit = Value
        End Set
    End Property

    Private _proveedor_id As Int32
    Public Property proveedor_id() As Int32
        Get
            Return Me._proveedor_id
        End Get
        Set(ByVal Value As Int32)
            Me._proveedor_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Row-state marker; no load or write method here sets or reads it, only Clone copies it, and
    ''' the constructor leaves it at the Char default.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property


    Private _Proveedor As proveedor
    ''' <summary>
    ''' Lazy getter: the first read creates a proveedor and fills it only when proveedor_id is
    ''' positive, so an unsaved account (proveedor_id 0) gets an empty proveedor. The result is
    ''' cached, so changing proveedor_id afterwards does not reload it unless the property is set
    ''' back to Nothing.
    ''' </summary>
    Public Property Proveedor() As proveedor
        Get
            If _Proveedor Is Nothing Then
                _Proveedor = New proveedor
                If _proveedor_id > 0 Then
                    ' Uses the shared session connection rather than any connection passed to this
                    ' class's other methods.
                    _Proveedor.FillByproveedor(_proveedor_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Proveedor
        End Get
        Set(ByVal Value As proveedor)
            _Proveedor = Value
        End Set
    End Property

    Private _lst_PagoProvCuenta As List(Of pago_prov_cuenta)
    ''' <summary>
    ''' Created empty on first read and never filled or saved by this class; the getter never
    ''' returns Nothing.
    ''' </summary>
    Public Property lst_PagoProvCuenta() As List(Of pago_prov_cuenta)
        Get
            If _lst_PagoProvCuenta Is Nothing Then
                _lst_PagoProvCuenta = New List(Of pago_prov_cuenta)
            End If

            Return _lst_PagoProvCuenta
        End Get
        Set(ByVal Value As List(Of pago_prov_cuenta))
            _lst_PagoProvCuenta = Value
        End Set
    End Property

    ''' <summary>
    ''' Every query must alias the table as p for these qualified column names to resolve.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "p.id,p.descripcion,p.tipo,p.banco,p.cbu,p.cuit,p.proveedor_id"
        End Get
    End Property


    ''' <summary>
    ''' Strings start empty instead of Nothing, so Insert and Update send empty strings for
    ''' untouched fields; id 0 marks an unsaved row for InsertUpdate.
    ''' </summary>
    Public Sub New()

        Me.id = 0
        Me.descripcion = ""
        Me.tipo = ""
        Me.banco = ""
        Me.cbu = ""
        Me.cuit = ""
        Me.proveedor_id = 0
    End Sub


    ''' <summary>
    ''' Returns every account with no filter and no ORDER BY, so row order is whatever the server
    ''' returns; an empty table yields an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of proveedor_cuenta)

        Using _Cmd As New MySqlCommand
            Dim Lista As New List(Of proveedor_cuenta)
            _Cmd.CommandText = "SELECT " & CAMPOS & " FROM proveedor_cuenta p"
            _Cmd.Connection = _Conexion
            Dim _Da As New MySqlDataAdapter(_Cmd)
            Dim _Dt As New DataTable
            _Da.Fill(_Dt)
            CargarLista(_Dt, Lista)

            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Same as FillList but restricted to one provider; an unknown proveedor_id yields an empty
    ''' list.
    ''' </summary>
    Public Shared Function FillListByProveedor(ByVal proveedor_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of proveedor_cuenta)
        Using _Cmd As New MySqlCommand
            Dim Lista As New List(Of proveedor_cuenta)
            ' The line break inside this literal is the only whitespace between the alias p and
            ' the appended WHERE; removing it would fuse them into one token and break the SQL.
            _Cmd.CommandText = "SELECT " & CAMPOS & " FROM proveedor_cuenta p
"
            _Cmd.CommandText &= "WHERE proveedor_id = ?proveedor_id"
            _Cmd.Parameters.AddWithValue("?proveedor_id", proveedor_id)
            _Cmd.Connection = _Conexion
            Dim _Da As New MySqlDataAdapter(_Cmd)
            Dim _Dt As New DataTable
            _Da.Fill(_Dt)
            CargarLista(_Dt, Lista)

            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Appends to the list it is given without clearing it, so a list with existing items would
    ''' keep them ahead of the new rows.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of proveedor_cuenta))

        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim NewObj As New proveedor_cuenta
                CargarFila(Fila, NewObj)
                Lista.Add(NewObj)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each column is tested for DBNull before assignment because assigning DBNull to an Int32 or
    ''' String property would throw; NULL id or proveedor_id becomes 0 and NULL text becomes an
    ''' empty string, matching the constructor defaults.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As proveedor_cuenta)
        If Fila("id") IsNot DBNull.Value Then
            ' Relies on implicit conversion from the column's object value to Int32.
            O.id = Fila("id")
        Else
            O.id = 0
        End If

        If Fila("descripcion") IsNot DBNull.Value Then
            O.descripcion = Fila("descripcion")
        Else
            O.descripcion = ""
        End If

        If Fila("tipo") IsNot DBNull.Value Then
            O.tipo = Fila("tipo")
        Else
            O.tipo = ""
        End If

        If Fila("banco") IsNot DBNull.Value Then
            O.banco = Fila("banco")
        Else
            O.banco = ""
        End If

        If Fila("cbu") IsNot DBNull.Value Then
            O.cbu = Fila("cbu")
        Else
            O.cbu = ""
        End If

        If Fila("cuit") IsNot DBNull.Value Then
            O.cuit = Fila("cuit")
        Else
            O.cuit = ""
        End If

        If Fila("proveedor_id") IsNot DBNull.Value Then
            O.proveedor_id = Fila("proveedor_id")
        Else
            O.proveedor_id = 0
        End If

    End Sub

    ''' <summary>
    ''' Loads into this instance; if no row matches Id the fields keep their previous values and
    ''' nothing signals the miss.
    ''' </summary>
    Public Sub FillByproveedor_cuenta(ByVal Id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using _Cmd As New MySqlCommand
            _Cmd.CommandText = "SELECT " & CAMPOS & " FROM proveedor_cuenta p WHERE id=?id"
            _Cmd.Connection = _Conexion
            _Cmd.Parameters.AddWithValue("id", Id)
            Dim _Da As New MySqlDataAdapter(_Cmd)
            Dim _Dt As New DataTable
            _Da.Fill(_Dt)

            If _Dt.Rows.Count > 0 Then
                ' id is the key in the WHERE clause, so at most one row is expected and only the
                ' first is read.
                Dim Fila As DataRow = _Dt.Rows(0)
                CargarFila(Fila, Me)
            End If

        End Using
    End Sub

    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila; the cached Proveedor and lst_PagoProvCuenta
    ''' are not copied, so the clone reloads Proveedor lazily from proveedor_id and starts with an
    ''' empty payment list.
    ''' </summary>
    Public Function Clone() As proveedor_cuenta
        Dim _NewObj As New proveedor_cuenta
        _NewObj.id = id
        _NewObj.descripcion = descripcion
        _NewObj.tipo = tipo
        _NewObj.banco = banco
        _NewObj.cbu = cbu
        _NewObj.cuit = cuit
        _NewObj.proveedor_id = proveedor_id

        _NewObj.EstadoFila = EstadoFila

        Return _NewObj
    End Function

    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim _Parametro As New MySqlParameter
        Using _Cmd As New MySqlCommand
            ' Opens the connection if it is closed but never closes it, so the connection stays
            ' open after the call.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim _Tran_local As MySqlTransaction
            ' Without a caller transaction a local one is begun and committed here; with one,
            ' commit and rollback are left to the caller so several writes can succeed or fail
            ' together.
            If _tran Is Nothing Then
                _Tran_local = _Conexion.BeginTransaction()
            Else
                _Tran_local = _tran
            End If

            _Cmd.Transaction = _Tran_local
            _Cmd.Connection = _Conexion
            Try
                _Cmd.CommandText = "INSERT INTO proveedor_cuenta (descripcion,tipo,banco,cbu,cuit,proveedor_id) VALUES (?descripcion,?tipo,?banco,?cbu,?cuit,?proveedor_id)"
                _Cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 60).Value = descripcion
                _Cmd.Parameters.Add("?tipo", MySqlDbType.VarChar, 60).Value = tipo
                _Cmd.Parameters.Add("?banco", MySqlDbType.VarChar, 60).Value = banco
                _Cmd.Parameters.Add("?cbu", MySqlDbType.VarChar, 30).Value = cbu
                _Cmd.Parameters.Add("?cuit", MySqlDbType.VarChar, 30).Value = cuit
                _Cmd.Parameters.Add("?proveedor_id", MySqlDbType.UInt32, 10).Value = proveedor_id
                _Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then _Tran_local.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then _Tran_local.Rollback()
                ' Only the message is kept; the original exception type and stack trace are lost,
                ' and callers see a plain Exception.
                Throw New Exception(ex.Message)
            End Try
            ' Read after the try block, so it runs only when the insert succeeded; the Int64 value
            ' is narrowed to Int32.
            Me.id = _Cmd.LastInsertedId
            Return _Cmd.LastInsertedId

        End Using
    End Function

    ''' <summary>
    ''' Returns True whenever no exception is raised, even if no row has this id and nothing was
    ''' changed.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Parametro As New MySqlParameter
        Using _Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim _Tran_local As MySqlTransaction
            If _tran Is Nothing Then
                _Tran_local = _Conexion.BeginTransaction()
            Else
                _Tran_local = _tran
            End If

            _Cmd.Transaction = _Tran_local
            _Cmd.Connection = _Conexion
            Try
                _Cmd.CommandText = "UPDATE proveedor_cuenta SET descripcion=?descripcion,tipo=?tipo,banco=?banco,cbu=?cbu,cuit=?cuit,proveedor_id=?proveedor_id WHERE id=?id"
                ' Matches the row by the current id, so the object must have been loaded or
                ' inserted first for the UPDATE to touch anything.
                _Cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5).Value = id
                _Cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 60).Value = descripcion
                _Cmd.Parameters.Add("?tipo", MySqlDbType.VarChar, 60).Value = tipo
                _Cmd.Parameters.Add("?banco", MySqlDbType.VarChar, 60).Value = banco
                _Cmd.Parameters.Add("?cbu", MySqlDbType.VarChar, 30).Value = cbu
                _Cmd.Parameters.Add("?cuit", MySqlDbType.VarChar, 30).Value = cuit
                _Cmd.Parameters.Add("?proveedor_id", MySqlDbType.UInt32, 10).Value = proveedor_id
                _Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then _Tran_local.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then _Tran_local.Rollback()
                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using
    End Function

    ''' <summary>
    ''' Upsert keyed on id: with id 0 the row is inserted with a generated key; with a nonzero id an
    ''' existing row is overwritten and a missing one is inserted with that id.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim _Parametro As New MySqlParameter
        Using _Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim _Tran_local As MySqlTransaction
            If _tran Is Nothing Then
                _Tran_local = _Conexion.BeginTransaction()
            Else
                _Tran_local = _tran
            End If

            _Cmd.Transaction = _Tran_local
            _Cmd.Connection = _Conexion
            Try
                ' On a duplicate key every column but id is overwritten.
                _Cmd.CommandText = "INSERT INTO proveedor_cuenta (id,descripcion,tipo,banco,cbu,cuit,proveedor_id) VALUES (?id,?descripcion,?tipo,?banco,?cbu,?cuit,?proveedor_id)
 ON DUPLICATE KEY UPDATE descripcion=?descripcion,tipo=?tipo,banco=?banco,cbu=?cbu,cuit=?cuit,proveedor_id=?proveedor_id"
                _Parametro = _Cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                ' Sending NULL for the key lets the auto-increment column generate it, so 0 is
                ' never written as an id.
                If id = 0 Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = id
                End If
                _Parametro = _Cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 60)
                _Parametro.Value = descripcion
                _Parametro = _Cmd.Parameters.Add("?tipo", MySqlDbType.VarChar, 60)
                _Parametro.Value = tipo
                _Parametro = _Cmd.Parameters.Add("?banco", MySqlDbType.VarChar, 60)
                _Parametro.Value = banco
                _Parametro = _Cmd.Parameters.Add("?cbu", MySqlDbType.VarChar, 30)
                _Parametro.Value = cbu
                _Parametro = _Cmd.Parameters.Add("?cuit", MySqlDbType.VarChar, 30)
                _Parametro.Value = cuit
                _Parametro = _Cmd.Parameters.Add("?proveedor_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = proveedor_id
                _Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then _Tran_local.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then _Tran_local.Rollback()
                Throw New Exception(ex.Message)
            End Try

            ' id is replaced only when the connector reports a positive generated id, so a zero
            ' result keeps the id the object already had. Example: a new object with id 0 whose
            ' generated key is 42 ends with id 42 and the call returns 42.
            If _Cmd.LastInsertedId > 0 Then
                Me.id = _Cmd.LastInsertedId
            End If

            Return _Cmd.LastInsertedId

        End Using
    End Function

    ''' <summary>
    ''' Deletes by the current id only; the in-memory object keeps its field values, including id.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Parametro As New MySqlParameter
        Using _Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim _Tran_local As MySqlTransaction
            If _tran Is Nothing Then
                _Tran_local = _Conexion.BeginTransaction()
            Else
                _Tran_local = _tran
            End If

            _Cmd.Transaction = _Tran_local
            _Cmd.Connection = _Conexion
            Try
                _Cmd.CommandText = "DELETE FROM proveedor_cuenta WHERE id=?id"
                _Cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5).Value = id
                _Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then _Tran_local.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then _Tran_local.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' True does not mean a row was removed: deleting an id that does not exist still
            ' reaches this line.
            Return True
        End Using
    End Function

End Class
