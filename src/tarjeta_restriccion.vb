' Maps rows of the tarjeta_restriccion table to objects and back through MySQL. The shared readers
' build a SELECT from CAMPOS and fill a DataTable; CargarLista and CargarFila then turn each row
' into an instance, replacing DBNull with 0 or an empty string. The instance writers (Insert,
' Update, InsertUpdate, Delete) send the object's fields as typed parameters and write zero or
' empty valor, logico and parent id back as NULL. Each writer opens the connection if needed and
' either joins the caller's transaction or runs its own, committing or rolling back only one it
' opened. Tarjeta_restriccion and Tarjeta_cuenta load on first read, and v_formula and
' v_logico_recursivo read through them.
Imports modRecursos
Public Class tarjeta_restriccion
    ''' <summary>
    ''' Key of the row. 0 marks an object that has no stored row yet: the constructor and CargarFila
    ''' use 0 for a missing id, and InsertUpdate sends 0 as NULL.
    ''' </summary>
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get

        Set(ByVal value As Integer)
            Me._id = value
        End Set
    End Property

    Private _nombre As String
    Public Property nombre() As String
        Get
            Return Me._nombre
        End Get


        Set(ByVal value As String)
            Me._nombre = value
        End Set
    End Property

    Private _condicion As String
    Public Property condicion() As String
        Get
            Return Me._condicion
        End Get


        Set(ByVal value As String)
            Me._condicion = value
        End Set
    End Property

    Private _valor As Decimal
    Public Property valor() As Decimal
        Get
            Return Me._valor
        End Get


        Set(ByVal value As Decimal)
            Me._valor = value
        End Set
    End Property

    Private _logico As String
    Public Property logico() As String
        Get
            Return Me._logico
        End Get


        Set(ByVal value As String)
            Me._logico = value
        End Set
    End Property

    ''' <summary>
    ''' Account id. 0 means no account, and Tarjeta_cuenta only searches for it when the value is
    ''' greater than 0.
    ''' </summary>
    Private _tarjeta_cuenta_id As Integer
    Public Property tarjeta_cuenta_id() As Integer
        Get
            Return Me._tarjeta_cuenta_id
        End Get


        Set(ByVal value As Integer)
            Me._tarjeta_cuenta_id = value
        End Set
    End Property

    ''' <summary>
    ''' Parent restriction id. 0 stands for no parent: the writers store it as NULL and CargarFila
    ''' turns a NULL back into 0, so the value survives a save and reload unchanged.
    ''' </summary>
    Private _tarjeta_restriccion_padre_id As Integer
    Public Property tarjeta_restriccion_padre_id() As Integer
        Get
            Return Me._tarjeta_restriccion_padre_id
        End Get


        Set(ByVal value As Integer)
            Me._tarjeta_restriccion_padre_id = value
        End Set
    End Property

    ''' <summary>
    ''' Row state flag. Neither the constructor nor CargarFila sets it, so it starts as the default
    ''' Char. Clone copies it, but none of the queries in this class read or write it.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get

        Set(ByVal value As Char)
            Me._EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' Cached parent restriction. On first read the getter creates an empty instance and fills it
    ''' from the database only when the parent id is positive. Later reads return the cache even if
    ''' tarjeta_restriccion_padre_id has changed, so assign Nothing through the setter to force a
    ''' reload.
    ''' </summary>
    Private _Tarjeta_restriccion As tarjeta_restriccion
    Public Property Tarjeta_restriccion As tarjeta_restriccion
        Get
            If _Tarjeta_restriccion Is Nothing Then
                _Tarjeta_restriccion = New tarjeta_restriccion()
                If Me._tarjeta_restriccion_padre_id > 0 Then
                    With ClsVariablesSesion.Instancia
                        ' Uses the shared session connection, not one passed by the caller. If no
                        ' row has that id, the new instance keeps its constructor defaults, so the
                        ' property yields an empty object rather than Nothing.
                        _Tarjeta_restriccion.FillBytarjeta_restriccion(Me._tarjeta_restriccion_padre_id, .getConn)
                    End With
                End If
            End If
            Return _Tarjeta_restriccion
        End Get
        Set(value As tarjeta_restriccion)
            _Tarjeta_restriccion = value
        End Set
    End Property

    ''' <summary>
    ''' Cached account, resolved once from the in-memory list
    ''' ClsEnumerados.Instancia.lst_tarjeta_cuenta without a query. It is not refreshed when
    ''' tarjeta_cuenta_id changes later.
    ''' </summary>
    Private _Tarjeta_cuenta As tarjeta_cuenta
    Public Property Tarjeta_cuenta As tarjeta_cuenta
        Get
            If _Tarjeta_cuenta Is Nothing Then
                _Tarjeta_cuenta = New tarjeta_cuenta()
                If _tarjeta_cuenta_id > 0 Then
                    ' An id missing from the list, or a zero or negative id, leaves the empty
                    ' tarjeta_cuenta.
                    _Tarjeta_cuenta = If((From tc In ClsEnumerados.Instancia.lst_tarjeta_cuenta Where tc.id = tarjeta_cuenta_id).FirstOrDefault, _Tarjeta_cuenta)
                End If
            End If
            Return _Tarjeta_cuenta
        End Get
        Set(value As tarjeta_cuenta)
            _Tarjeta_cuenta = value
        End Set
    End Property

    ''' <summary>
    ''' Child list, created empty on first read so callers can Add to it without a null check. None
    ''' of the loaders in this class fill it.
    ''' </summary>
    Private _lst_TarjetaRestriccion As List(Of tarjeta_restriccion)
    Public Property lst_TarjetaRestriccion As List(Of tarjeta_restriccion)
        Get
            If _lst_TarjetaRestriccion Is Nothing Then
                _lst_TarjetaRestriccion = New List(Of tarjeta_restriccion)()
            End If
            Return _lst_TarjetaRestriccion
        End Get
        Set(value As List(Of tarjeta_restriccion))
            _lst_TarjetaRestriccion = value
        End Set
    End Property

    ''' <summary>
    ''' Column list shared by every SELECT here. Each name carries the alias t, so every query must
    ''' alias the table as t. CargarFila reads the same columns by bare name, so a new column has to
    ''' be added in both places.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "t.id,t.nombre,t.condicion,t.valor,t.logico,t.tarjeta_cuenta_id,t.tarjeta_restriccion_padre_id"
        End Get
    End Property

    ''' <summary>
    ''' Uses the same defaults that CargarFila uses for NULL columns, so a new object and a row full
    ''' of NULLs look alike.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.nombre = ""
        Me.condicion = ""
        Me.valor = 0D
        Me.logico = ""
        Me.tarjeta_cuenta_id = 0
        Me.tarjeta_restriccion_padre_id = 0
    End Sub

    ''' <summary>
    ''' Loads every row with no filter. An empty table yields an empty list, never Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_restriccion)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand()
            Dim _Lista As New List(Of tarjeta_restriccion)()
            Comando.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_restriccion t"
            Comando.Connection = _Conexion
            Dim Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)
            Dim Dt As New DataTable()
            ' DataAdapter.Fill opens a closed connection and closes it again afterwards, so these
            ' readers work whether or not the caller opened it.
            Adaptador.Fill(Dt)
            CargarLista(Dt, _Lista)
            Return _Lista
        End Using
    End Function

    Public Shared Function FillListByTarjeta_restriccion(ByVal tarjeta_restriccion_padre_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_restriccion)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand()
            Dim _Lista As New List(Of tarjeta_restriccion)()
            ' The literal ends with a line break, which separates the alias t from the WHERE
            ' appended below. Without it the SQL would read tWHERE.
            Comando.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_restriccion t
"
            With Comando
                .CommandText += "WHERE tarjeta_restriccion_padre_id = ?tarjeta_restriccion_padre_id"
                ' The value goes in as a parameter, not as text in the SQL. Passing 0 does not
                ' return restrictions without a parent: the writers store such a parent as NULL,
                ' and the = comparison never matches NULL.
                .Parameters.AddWithValue("?tarjeta_restriccion_padre_id", tarjeta_restriccion_padre_id)
                .Connection = _Conexion
            End With
            Dim Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)
            Dim Dt As New DataTable()
            Adaptador.Fill(Dt)
            CargarLista(Dt, _Lista)
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Same pattern as the parent filter, but selects by account id. An account with no
    ''' restrictions gives an empty list.
    ''' </summary>
    Public Shared Function FillListByTarjeta_cuenta(ByVal tarjeta_cuenta_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_restriccion)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand()
            Dim _Lista As New List(Of tarjeta_restriccion)()
            Comando.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_restriccion t
"
            With Comando
                .CommandText += "WHERE tarjeta_cuenta_id = ?tarjeta_cuenta_id"
                .Parameters.AddWithValue("?tarjeta_cuenta_id", tarjeta_cuenta_id)
                .Connection = _Conexion
            End With
            Dim Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)
            Dim Dt As New DataTable()
            Adaptador.Fill(Dt)
            CargarLista(Dt, _Lista)
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends one new instance per row, in DataTable order, to the caller's list. It does not
    ''' clear the list first, so a non-empty list passed in keeps its old items.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_restriccion))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New tarjeta_restriccion()
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies each column into O, replacing DBNull with the constructor defaults (0, "" and 0D).
    ''' Columns are looked up by name, so the table must contain all seven columns of CAMPOS or the
    ''' indexer throws. EstadoFila and the cached navigation properties are left as they were.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_restriccion)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CType(Fila("id"), Integer)
        Else
            O.id = 0
        End If
        If Fila("nombre") IsNot DBNull.Value Then
            O.nombre = CType(Fila("nombre"), String)
        Else
            O.nombre = ""
        End If
        If Fila("condicion") IsNot DBNull.Value Then
            O.condicion = CType(Fila("condicion"), String)
        Else
            O.condicion = ""
        End If
        If Fila("valor") IsNot DBNull.Value Then
            O.valor = CType(Fila("valor"), Decimal)
        Else
            O.valor = 0D
        End If
        If Fila("logico") IsNot DBNull.Value Then
            O.logico = CType(Fila("logico"), String)
        Else
            O.logico = ""
        End If
        If Fila("tarjeta_cuenta_id") IsNot DBNull.Value Then
            O.tarjeta_cuenta_id = CType(Fila("tarjeta_cuenta_id"), Integer)
        Else
            O.tarjeta_cuenta_id = 0
        End If
        If Fila("tarjeta_restriccion_padre_id") IsNot DBNull.Value Then
            O.tarjeta_restriccion_padre_id = CType(Fila("tarjeta_restriccion_padre_id"), Integer)
        Else
            O.tarjeta_restriccion_padre_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Loads the row with the given id into this instance in place. If no row matches, the object
    ''' keeps its current values. If several rows matched, only the first would be used.
    ''' </summary>
    Public Sub FillBytarjeta_restriccion(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand()
            Comando.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_restriccion t WHERE id=?id"
            Comando.Connection = _Conexion
            Comando.Parameters.AddWithValue("id", Id)
            Dim Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)
            Dim Dt As New DataTable()
            Adaptador.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Copies the seven column fields and EstadoFila. The cached Tarjeta_restriccion,
    ''' Tarjeta_cuenta and child list are not copied, so the clone loads its own on first access.
    ''' </summary>
    Public Function Clone() As tarjeta_restriccion
        Dim O As New tarjeta_restriccion()
        O.id = Me.id
        O.nombre = Me.nombre
        O.condicion = Me.condicion
        O.valor = Me.valor
        O.logico = Me.logico
        O.tarjeta_cuenta_id = Me.tarjeta_cuenta_id
        O.tarjeta_restriccion_padre_id = Me.tarjeta_restriccion_padre_id
        O.EstadoFila = Me.EstadoFila
        Return O
    End Function

    ' Inserta un registro en la tabla tarjeta_restriccion a partir de la instancia del objeto tarjeta_restriccion
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim _param As New MySql.Data.MySqlClient.MySqlParameter()
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand()
            Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
            ' An opened connection stays open after the method returns; nothing in this method
            ' closes it.
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            ' With no caller transaction, this method opens one and owns its commit and rollback.
            ' With a caller transaction it only enlists the command and leaves commit or rollback
            ' to the caller, even when the statement fails.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Comando.Transaction = Tran
            Comando.Connection = _Conexion
            Try
                ' id is left out so the database assigns it. The new key is read back from
                ' LastInsertedId after the statement runs.
                Comando.CommandText = "INSERT INTO tarjeta_restriccion (nombre,condicion,valor,logico,tarjeta_cuenta_id,tarjeta_restriccion_padre_id) VALUES (?nombre,?condicion,?valor,?logico,?tarjeta_cuenta_id,?tarjeta_restriccion_padre_id)"
                _param = Comando.Parameters.Add("?nombre", MySql.Data.MySqlClient.MySqlDbType.VarChar, 80)
                _param.Value = Me.nombre
                _param = Comando.Parameters.Add("?condicion", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                _param.Value = Me.condicion
                _param = Comando.Parameters.Add("?valor", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                ' A valor of 0 is stored as NULL, and CargarFila reads NULL back as 0. After a
                ' round trip, zero and NULL cannot be told apart.
                If Me.valor = 0D Then
                    _param.Value = DBNull.Value
                Else
                    _param.Value = Me.valor
                End If
                _param = Comando.Parameters.Add("?logico", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                ' An empty logico is stored as NULL rather than as an empty string in the enum
                ' column.
                If Me.logico = "" Then
                    _param.Value = DBNull.Value
                Else
                    _param.Value = Me.logico
                End If
                _param = Comando.Parameters.Add("?tarjeta_cuenta_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                ' Unlike the parent id, this value is sent as it stands, so an account id of 0 is
                ' written as 0, not NULL.
                _param.Value = Me.tarjeta_cuenta_id
                _param = Comando.Parameters.Add("?tarjeta_restriccion_padre_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                If Me.tarjeta_restriccion_padre_id = 0 Then
                    _param.Value = DBNull.Value
                Else
                    _param.Value = Me.tarjeta_restriccion_padre_id
                End If
                Comando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                ' The new exception carries only the message text. The original exception type and
                ' inner details are not passed on.
                Throw New Exception(ex.Message)
            End Try
            ' Reached only after success. LastInsertedId holds the key generated by this INSERT;
            ' it is stored on the object and returned.
            Me.id = CInt(Comando.LastInsertedId)
            Return CInt(Comando.LastInsertedId)
        End Using
    End Function

    ' Actualiza un registro en la tabla tarjeta_restriccion a partir de la instancia del objeto 
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim _param As New MySql.Data.MySqlClient.MySqlParameter()
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand()
            Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Comando.Transaction = Tran
            Comando.Connection = _Conexion
            Try
                ' Rows are matched by id. An object whose id is 0 or not in the table updates
                ' nothing, yet the method still returns True, because it reports completion, not
                ' affected rows.
                Comando.CommandText = "UPDATE tarjeta_restriccion SET nombre=?nombre,condicion=?condicion,valor=?valor,logico=?logico,tarjeta_cuenta_id=?tarjeta_cuenta_id,tarjeta_restriccion_padre_id=?tarjeta_restriccion_padre_id WHERE id=?id"
                _param = Comando.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                _param.Value = Me.id
                _param = Comando.Parameters.Add("?nombre", MySql.Data.MySqlClient.MySqlDbType.VarChar, 80)
                _param.Value = Me.nombre
                _param = Comando.Parameters.Add("?condicion", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                _param.Value = Me.condicion
                _param = Comando.Parameters.Add("?valor", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                If Me.valor = 0D Then
                    _param.Value = DBNull.Value
                Else
                    _param.Value = Me.valor
                End If
                _param = Comando.Parameters.Add("?logico", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                If Me.logico = "" Then
                    _param.Value = DBNull.Value
                Else
                    _param.Value = Me.logico
                End If
                _param = Comando.Parameters.Add("?tarjeta_cuenta_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                _param.Value = Me.tarjeta_cuenta_id
                _param = Comando.Parameters.Add("?tarjeta_restriccion_padre_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                If Me.tarjeta_restriccion_padre_id = 0 Then
                    _param.Value = DBNull.Value
                Else
                    _param.Value = Me.tarjeta_restriccion_padre_id
                End If
                Comando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ' Guarda un registro en la tabla tarjeta_restriccion a partir de la instancia del objeto 
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        ' Saves in a single statement. When id is 0 the key is sent as NULL, so the database
        ' generates one and the row is inserted; a non-zero id that already exists hits the
        ' duplicate key and takes the UPDATE branch with the same values.
        Dim _param As New MySql.Data.MySqlClient.MySqlParameter()
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand()
            Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Comando.Transaction = Tran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "INSERT INTO tarjeta_restriccion (id,nombre,condicion,valor,logico,tarjeta_cuenta_id,tarjeta_restriccion_padre_id) VALUES (?id,?nombre,?condicion,?valor,?logico,?tarjeta_cuenta_id,?tarjeta_restriccion_padre_id)
 ON DUPLICATE KEY UPDATE nombre=?nombre,condicion=?condicion,valor=?valor,logico=?logico,tarjeta_cuenta_id=?tarjeta_cuenta_id,tarjeta_restriccion_padre_id=?tarjeta_restriccion_padre_id"
                _param = Comando.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                If Me.id = 0 Then
                    _param.Value = DBNull.Value
                Else
                    _param.Value = Me.id
                End If
                _param = Comando.Parameters.Add("?nombre", MySql.Data.MySqlClient.MySqlDbType.VarChar, 80)
                _param.Value = Me.nombre
                _param = Comando.Parameters.Add("?condicion", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                _param.Value = Me.condicion
                _param = Comando.Parameters.Add("?valor", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                If Me.valor = 0D Then
                    _param.Value = DBNull.Value
                Else
                    _param.Value = Me.valor
                End If
                _param = Comando.Parameters.Add("?logico", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                If Me.logico = "" Then
                    _param.Value = DBNull.Value
                Else
                    _param.Value = Me.logico
                End If
                _param = Comando.Parameters.Add("?tarjeta_cuenta_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                _param.Value = Me.tarjeta_cuenta_id
                _param = Comando.Parameters.Add("?tarjeta_restriccion_padre_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                If Me.tarjeta_restriccion_padre_id = 0 Then
                    _param.Value = DBNull.Value
                Else
                    _param.Value = Me.tarjeta_restriccion_padre_id
                End If
                Comando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' The guard keeps the current id when LastInsertedId is not positive, so the object's
            ' key is only replaced by a generated one. The return value is LastInsertedId in
            ' either case, so read id from the object for the row's key.
            If Comando.LastInsertedId > 0 Then
                Me.id = CInt(Comando.LastInsertedId)
            End If
            Return CInt(Comando.LastInsertedId)
        End Using
    End Function

    ' Elimina un registro de la tabla tarjeta_restriccion a partir de la instancia del objeto tarjeta_restriccion
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim _param As New MySql.Data.MySqlClient.MySqlParameter()
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand()
            Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Comando.Transaction = Tran
            Comando.Connection = _Conexion
            Try
                ' Deletes by id only. Restrictions whose parent id points at this row are not
                ' touched here, and the method returns True whether or not a row was removed.
                Comando.CommandText = "DELETE FROM tarjeta_restriccion WHERE id=?id"
                _param = Comando.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                _param.Value = Me.id
                Comando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' The first read goes through Tarjeta_cuenta and triggers the lookup in the shared account
    ''' list. When no account matches, it returns the formula of an empty tarjeta_cuenta.
    ''' </summary>
    Public ReadOnly Property v_formula As String
        Get
            Return Tarjeta_cuenta.formula
        End Get
    End Property
    ''' <summary>
    ''' Returns the parent's nombre. The first read may query the database through the session
    ''' connection. With no parent id, the result is the empty nombre of a default instance.
    ''' </summary>
    Public ReadOnly Property v_logico_recursivo As String
        Get
            Return Tarjeta_restriccion.nombre
        End Get
    End Property
End Class
