Imports MySql.Data.MySqlClient
Public Class sf_guard_user
    ''' <summary>
    ''' Kept as a String although the fill subs look rows up by an Int32. Insert and InsertUpdate
    ''' store the driver's LastInsertedId here by implicit conversion, and Update and Delete send it
    ''' back as the row key.
    ''' </summary>
    Private _id As String
    Private _first_name As String
    Private _last_name As String
    Private _email_address As String
    Private _username As String
    Private _algorithm As String
    Private _salt As String
    Private _password As String
    ''' <summary>
    ''' Held as an Integer. Every write method sends 0 as NULL, so a 0 set here never reaches the
    ''' column as the number 0.
    ''' </summary>
    Private _is_active As Integer
    Private _is_super_admin As Integer
    ''' <summary>
    ''' The date 1900-01-01 00:00:00 stands for "no date". The constructor and CargarFila put it
    ''' here for a NULL column, and the write methods turn it back into NULL for last_login only.
    ''' </summary>
    Private _last_login As Date
    Private _cliente_id As String
    Private _created_at As Date
    Private _updated_at As Date
    ''' <summary>
    ''' Not in CAMPOS and not read or written by any query in the class. Only Clone copies it, so
    ''' after construction or loading it keeps its Char default.
    ''' </summary>
    Private _EstadoFila As Char
    Private _clave As String
    ''' <summary>
    ''' Loads the first row whose cliente_id matches into this instance. If several rows match, the
    ''' rest are ignored; if none match, every property keeps its prior value. MySqlDataAdapter.Fill
    ''' opens a closed connection for the call and closes it again, and leaves an already open one
    ''' open.
    ''' </summary>
    Public Sub FillByCliente(ClienteId As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_user s WHERE cliente_id=?cliente_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("cliente_id", ClienteId)
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    ' The query has no ORDER BY, so when several users share a cliente_id, the
                    ' server decides which one comes first and is loaded.
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Hashes on the server rather than in .NET, using the session connection from
    ''' ClsVariablesSesion.Instancia instead of a parameter. The input is lowercased first, so "Abc"
    ''' and "abc" give the same digest. CONVERT(...,CHAR) makes the digest come back as text, which
    ''' ToString returns.
    ''' </summary>
    Public Function getSha1(Valor As String) As String
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT CONVERT(SHA1(?valor),CHAR) "
                .Connection = ClsVariablesSesion.Instancia.getConn
                ' ToLower uses the current culture, and a Valor of Nothing throws here before the
                ' query runs.
                .Parameters.AddWithValue("valor", Valor.ToLower)
                Return .ExecuteScalar.ToString
            End With
        End Using
    End Function
    ''' <summary>
    ''' Follows the same path as getSha1 but uses the server's MD5 function. Because the input is
    ''' lowercased first, case differences in Valor never change the digest.
    ''' </summary>
    Public Function getMd5(Valor As String) As String
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT CONVERT(MD5(?valor),CHAR) "
                .Connection = ClsVariablesSesion.Instancia.getConn
                .Parameters.AddWithValue("valor", Valor.ToLower)
                Return .ExecuteScalar.ToString
            End With
        End Using
    End Function

    Public Property id() As String
        Get
            Return _id
        End Get
        Set(value As String)
            _id = value
        End Set
    End Property
    Public Property first_name() As String
        Get
            Return _first_name
        End Get
        Set(value As String)
            _first_name = value
        End Set
    End Property
    Public Property last_name() As String
        Get
            Return _last_name
        End Get
        Set(value As String)
            _last_name = value
        End Set
    End Property
    Public Property email_address() As String
        Get
            Return _email_address
        End Get
        Set(value As String)
            _email_address = value
        End Set
    End Property
    Public Property username() As String
        Get
            Return _username
        End Get
        Set(value As String)
            _username = value
        End Set
    End Property
    Public Property algorithm() As String
        Get
            Return _algorithm
        End Get
        Set(value As String)
            _algorithm = value
        End Set
    End Property
    Public Property salt() As String
        Get
            Return _salt
        End Get
        Set(value As String)
            _salt = value
        End Set
    End Property
    Public Property password() As String
        Get
            Return _password
        End Get
        Set(value As String)
            _password = value
        End Set
    End Property
    Public Property is_active() As Integer
        Get
            Return _is_active
        End Get
        Set(value As Integer)
            _is_active = value
        End Set
    End Property
    Public Property is_super_admin() As Integer
        Get
            Return _is_super_admin
        End Get
        Set(value As Integer)
            _is_super_admin = value
        End Set
    End Property
    Public Property last_login() As Date
        Get
            Return _last_login
        End Get
        Set(value As Date)
            _last_login = value
        End Set
    End Property
    Public Property cliente_id() As String
        Get
            Return _cliente_id
        End Get
        Set(value As String)
            _cliente_id = value
        End Set
    End Property
    Public Property created_at() As Date
        Get
            Return _created_at
        End Get
        Set(value As Date)
            _created_at = value
        End Set
    End Property
    Public Property updated_at() As Date
        Get
            Return _updated_at
        End Get
        Set(value As Date)
            _updated_at = value
        End Set
    End Property
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property
    Public Property clave() As String
        Get
            Return _clave
        End Get
        Set(value As String)
            _clave = value
        End Set
    End Property

    ''' <summary>
    ''' The column list shared by every SELECT in the class, prefixed with the alias s that each
    ''' query gives the table. CargarFila reads exactly these names, so a column added here also
    ''' needs a branch there, and a column removed here makes CargarFila throw when it asks the row
    ''' for it.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "s.id,s.first_name,s.last_name,s.email_address,s.username,s.algorithm,s.salt,s.password,s.is_active,s.is_super_admin,s.last_login,s.cliente_id,s.created_at,s.updated_at,s.clave"
        End Get
    End Property
    ''' <summary>
    ''' Sets every property to the same empty values CargarFila uses for NULL columns: "" for text,
    ''' 0 for the flags and 1900-01-01 for timestamps. As a result, a new instance and one loaded
    ''' from an all-NULL row look alike.
    ''' </summary>
    Public Sub New()
        id = ""
        first_name = ""
        last_name = ""
        email_address = ""
        username = ""
        algorithm = ""
        salt = ""
        password = ""
        is_active = 0
        is_super_admin = 0
        ' Assigning the string relies on implicit conversion to Date. The write methods compare
        ' last_login against this same literal to decide whether to send NULL.
        last_login = "1900-01-01 00:00:00"
        cliente_id = ""
        created_at = "1900-01-01 00:00:00"
        updated_at = "1900-01-01 00:00:00"
        clave = ""
    End Sub
    ''' <summary>
    ''' Copies every property, EstadoFila included, into a new instance. All members are strings,
    ''' numbers, dates or a Char, so changing the copy never changes this one.
    ''' </summary>
    Public Function Clone() As sf_guard_user
        Dim O As New sf_guard_user
        With O
            .id = id
            .first_name = first_name
            .last_name = last_name
            .email_address = email_address
            .username = username
            .algorithm = algorithm
            .salt = salt
            .password = password
            .is_active = is_active
            .is_super_admin = is_super_admin
            .last_login = last_login
            .cliente_id = cliente_id
            .created_at = created_at
            .updated_at = updated_at
            .EstadoFila = EstadoFila
            .clave = clave
        End With
        Return O
    End Function
    ''' <summary>
    ''' Returns one instance per row of the whole table, in the order the server returns them. An
    ''' empty table gives an empty list, never Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of sf_guard_user)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of sf_guard_user)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_user s"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' The Rows.Count check only skips the loop, so an empty table leaves Lista as it was passed
    ''' in. Lista is filled in place, and any items already in it stay ahead of the new ones.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sf_guard_user))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New sf_guard_user
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Converts each column of Fila into the matching property of O, turning DBNull into the same
    ''' defaults the constructor sets. The row must contain every column named in CAMPOS, or
    ''' indexing it throws.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As modEntities.sf_guard_user)
        ' CStr turns a numeric key into its decimal text, so 42 becomes "42".
        If Fila("id") IsNot DBNull.Value Then
            O.id = CStr(Fila("id"))
        Else
            O.id = ""
        End If
        If Fila("first_name") IsNot DBNull.Value Then
            O.first_name = CStr(Fila("first_name"))
        Else
            O.first_name = ""
        End If
        If Fila("last_name") IsNot DBNull.Value Then
            O.last_name = CStr(Fila("last_name"))
        Else
            O.last_name = ""
        End If
        If Fila("email_address") IsNot DBNull.Value Then
            O.email_address = CStr(Fila("email_address"))
        Else
            O.email_address = ""
        End If
        If Fila("username") IsNot DBNull.Value Then
            O.username = CStr(Fila("username"))
        Else
            O.username = ""
        End If
        If Fila("algorithm") IsNot DBNull.Value Then
            O.algorithm = CStr(Fila("algorithm"))
        Else
            O.algorithm = ""
        End If
        If Fila("salt") IsNot DBNull.Value Then
            O.salt = CStr(Fila("salt"))
        Else
            O.salt = ""
        End If
        If Fila("password") IsNot DBNull.Value Then
            O.password = CStr(Fila("password"))
        Else
            O.password = ""
        End If
        If Fila("is_active") IsNot DBNull.Value Then
            ' CInt throws if the stored value cannot convert to an Integer.
            O.is_active = CInt(Fila("is_active"))
        Else
            O.is_active = 0
        End If
        If Fila("is_super_admin") IsNot DBNull.Value Then
            O.is_super_admin = CInt(Fila("is_super_admin"))
        Else
            O.is_super_admin = 0
        End If
        If Fila("last_login") IsNot DBNull.Value Then
            ' The value goes through ToString and back through Date.Parse with the current
            ' culture, so it parses only if that culture can read the text it just produced.
            O.last_login = Date.Parse(Fila("last_login").ToString)
        Else
            O.last_login = "1900-01-01 00:00:00"
        End If
        If Fila("cliente_id") IsNot DBNull.Value Then
            O.cliente_id = CStr(Fila("cliente_id"))
        Else
            O.cliente_id = ""
        End If
        If Fila("created_at") IsNot DBNull.Value Then
            O.created_at = Date.Parse(Fila("created_at").ToString)
        Else
            O.created_at = "1900-01-01 00:00:00"
        End If
        If Fila("updated_at") IsNot DBNull.Value Then
            O.updated_at = Date.Parse(Fila("updated_at").ToString)
        Else
            O.updated_at = "1900-01-01 00:00:00"
        End If
        If Fila("clave") IsNot DBNull.Value Then
            O.clave = CStr(Fila("clave"))
        Else
            O.clave = ""
        End If
    End Sub
    ''' <summary>
    ''' Follows the same flow as FillByCliente but is keyed on id, so at most one row is expected.
    ''' If none is found, the instance keeps its prior values.
    ''' </summary>
    Public Sub FillBysf_guard_user(Id As Int32, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_user s WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub


    ''' <summary>
    ''' Inserts a new row from the current properties, leaves id to the table, and returns the id
    ''' the driver reports; on success that id is also stored in the id property. If _tran is given,
    ''' the caller owns the commit and rollback; otherwise the method begins, commits or rolls back
    ''' its own transaction. The connection is opened when closed but never closed here.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim paramx As New MySqlParameter
        Dim _localTran As MySqlTransaction
        Using Cmd As New MySqlCommand
            With Cmd
                ' Opening has to come first, because BeginTransaction needs an open connection.
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then
                    _localTran = _Conexion.BeginTransaction
                Else
                    _localTran = _tran
                End If
                .Transaction = _localTran
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO sf_guard_user (first_name,last_name,email_address,username,algorithm,salt,password,is_active,is_super_admin,last_login,cliente_id,created_at,updated_at,clave) VALUES (?first_name,?last_name,?email_address,?username,?algorithm,?salt,?password,?is_active,?is_super_admin,?last_login,?cliente_id,?created_at,?updated_at,?clave)"
                    paramx = .Parameters.Add("?first_name", MySqlDbType.VarChar, 255)
                    ' Empty strings are sent as NULL for this column and the others checked the
                    ' same way. email_address, username and algorithm are not checked, so "" is
                    ' stored as an empty string for those three.
                    If first_name = "" Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = first_name
                    End If
                    paramx = .Parameters.Add("?last_name", MySqlDbType.VarChar, 255)
                    If last_name = "" Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = last_name
                    End If
                    paramx = .Parameters.Add("?email_address", MySqlDbType.VarChar, 255)
                    paramx.Value = email_address
                    paramx = .Parameters.Add("?username", MySqlDbType.VarChar, 128)
                    paramx.Value = username
                    paramx = .Parameters.Add("?algorithm", MySqlDbType.VarChar, 128)
                    paramx.Value = algorithm
                    paramx = .Parameters.Add("?salt", MySqlDbType.VarChar, 128)
                    If salt = "" Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = salt
                    End If
                    paramx = .Parameters.Add("?password", MySqlDbType.VarChar, 128)
                    If password = "" Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = password
                    End If
                    paramx = .Parameters.Add("?is_active", MySqlDbType.Int16, 1)
                    ' A 0 flag is sent as NULL rather than 0. For example, is_active = 0 inserts
                    ' NULL while is_active = 1 inserts 1, so whatever NULL means to the column's
                    ' default or to its readers applies.
                    If is_active = 0 Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = is_active
                    End If
                    paramx = .Parameters.Add("?is_super_admin", MySqlDbType.Int16, 1)
                    If is_super_admin = 0 Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = is_super_admin
                    End If
                    paramx = .Parameters.Add("?last_login", MySqlDbType.DateTime, 0)
                    ' Only last_login turns the 1900-01-01 marker into NULL. created_at and
                    ' updated_at are bound unchanged, so a fresh instance writes 1900-01-01 into
                    ' both columns.
                    If last_login = "1900-01-01 00:00:00" Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = last_login
                    End If
                    paramx = .Parameters.Add("?cliente_id", MySqlDbType.String, 20)
                    If cliente_id = "" Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = cliente_id
                    End If
                    paramx = .Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                    paramx.Value = created_at
                    paramx = .Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                    paramx.Value = updated_at
                    paramx = .Parameters.Add("?clave", MySqlDbType.VarChar, 60)
                    If clave = "" Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = clave
                    End If
                    .ExecuteNonQuery()
                    ' Commits only a transaction this method began. A caller's transaction stays
                    ' open, so several writes can share it and be committed together.
                    If _tran Is Nothing Then
                        _localTran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        _localTran.Rollback()
                    End If
                    ' Rolls back only its own transaction, then throws a plain Exception carrying
                    ' the original message text. Callers that catch by MySqlException type
                    ' therefore won't match here.
                    Throw New Exception(ex.Message)
                End Try
                ' Read after the commit. On this connection, LastInsertedId still reports the id
                ' generated by this INSERT, and it is converted to text for the id property.
                id = .LastInsertedId
                Return .LastInsertedId
            End With
        End Using
    End Function

    ''' <summary>
    ''' Writes every column from the current properties to the row whose key equals id, using the
    ''' same NULL rules as Insert. It returns True whenever no exception occurs, even when no row
    ''' matched id, since the count from ExecuteNonQuery is not checked.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim paramx As New MySqlParameter
        Dim _localTran As MySqlTransaction
        Using Cmd As New MySqlCommand
            With Cmd
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then
                    _localTran = _Conexion.BeginTransaction
                Else
                    _localTran = _tran
                End If
                .Transaction = _localTran
                .Connection = _Conexion
                Try
                    .CommandText = "UPDATE sf_guard_user SET first_name=?first_name,last_name=?last_name,email_address=?email_address,username=?username,algorithm=?algorithm,salt=?salt,password=?password,is_active=?is_active,is_super_admin=?is_super_admin,last_login=?last_login,cliente_id=?cliente_id,created_at=?created_at,updated_at=?updated_at,clave=?clave WHERE id=?id"
                    ' id is bound as given, even when empty. The order of parameters doesn't
                    ' matter, because values are matched to the SQL by name.
                    paramx = .Parameters.Add("?id", MySqlDbType.String, 20)
                    paramx.Value = id
                    paramx = .Parameters.Add("?first_name", MySqlDbType.VarChar, 255)
                    If first_name = "" Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = first_name
                    End If
                    paramx = .Parameters.Add("?last_name", MySqlDbType.VarChar, 255)
                    If last_name = "" Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = last_name
                    End If
                    paramx = .Parameters.Add("?email_address", MySqlDbType.VarChar, 255)
                    paramx.Value = email_address
                    paramx = .Parameters.Add("?username", MySqlDbType.VarChar, 128)
                    paramx.Value = username
                    paramx = .Parameters.Add("?algorithm", MySqlDbType.VarChar, 128)
                    paramx.Value = algorithm
                    paramx = .Parameters.Add("?salt", MySqlDbType.VarChar, 128)
                    If salt = "" Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = salt
                    End If
                    paramx = .Parameters.Add("?password", MySqlDbType.VarChar, 128)
                    If password = "" Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = password
                    End If
                    paramx = .Parameters.Add("?is_active", MySqlDbType.Int16, 1)
                    If is_active = 0 Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = is_active
                    End If
                    paramx = .Parameters.Add("?is_super_admin", MySqlDbType.Int16, 1)
                    If is_super_admin = 0 Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = is_super_admin
                    End If
                    paramx = .Parameters.Add("?last_login", MySqlDbType.DateTime, 0)
                    If last_login = "1900-01-01 00:00:00" Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = last_login
                    End If
                    paramx = .Parameters.Add("?cliente_id", MySqlDbType.String, 20)
                    If cliente_id = "" Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = cliente_id
                    End If
                    paramx = .Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                    paramx.Value = created_at
                    paramx = .Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                    paramx.Value = updated_at
                    paramx = .Parameters.Add("?clave", MySqlDbType.VarChar, 60)
                    If clave = "" Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = clave
                    End If
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        _localTran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        _localTran.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        End Using
    End Function

    ''' <summary>
    ''' Inserts the row with its own id, or, when that id or another unique key already exists,
    ''' updates every other column of the existing row. An empty id is sent as NULL. Transaction and
    ''' error handling match Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim paramx As New MySqlParameter
        Dim _localTran As MySqlTransaction
        Using Cmd As New MySqlCommand
            With Cmd
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then
                    _localTran = _Conexion.BeginTransaction
                Else
                    _localTran = _tran
                End If
                .Transaction = _localTran
                .Connection = _Conexion
                Try
                    ' The UPDATE part reuses the same named parameters, so each value is bound
                    ' once and serves both branches. id is not in the SET list, so a matched row
                    ' keeps its key.
                    .CommandText = "INSERT INTO sf_guard_user (id,first_name,last_name,email_address,username,algorithm,salt,password,is_active,is_super_admin,last_login,cliente_id,created_at,updated_at,clave) VALUES (?id,?first_name,?last_name,?email_address,?username,?algorithm,?salt,?password,?is_active,?is_super_admin,?last_login,?cliente_id,?created_at,?updated_at,?clave)" & vbCrLf &
                        " ON DUPLICATE KEY UPDATE first_name=?first_name,last_name=?last_name,email_address=?email_address,username=?username,algorithm=?algorithm,salt=?salt,password=?password,is_active=?is_active,is_super_admin=?is_super_admin,last_login=?last_login,cliente_id=?cliente_id,created_at=?created_at,updated_at=?updated_at, clave=?clave"
                    paramx = .Parameters.Add("?id", MySqlDbType.String, 20)
                    If id = "" Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = id
                    End If
                    paramx = .Parameters.Add("?first_name", MySqlDbType.VarChar, 255)
                    If first_name = "" Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = first_name
                    End If
                    paramx = .Parameters.Add("?last_name", MySqlDbType.VarChar, 255)
                    If last_name = "" Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = last_name
                    End If
                    paramx = .Parameters.Add("?email_address", MySqlDbType.VarChar, 255)
                    paramx.Value = email_address
                    paramx = .Parameters.Add("?username", MySqlDbType.VarChar, 128)
                    paramx.Value = username
                    paramx = .Parameters.Add("?algorithm", MySqlDbType.VarChar, 128)
                    paramx.Value = algorithm
                    paramx = .Parameters.Add("?salt", MySqlDbType.VarChar, 128)
                    If salt = "" Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = salt
                    End If
                    paramx = .Parameters.Add("?password", MySqlDbType.VarChar, 128)
                    If password = "" Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = password
                    End If
                    paramx = .Parameters.Add("?is_active", MySqlDbType.Int16, 1)
                    If is_active = 0 Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = is_active
                    End If
                    paramx = .Parameters.Add("?is_super_admin", MySqlDbType.Int16, 1)
                    If is_super_admin = 0 Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = is_super_admin
                    End If
                    paramx = .Parameters.Add("?last_login", MySqlDbType.DateTime, 0)
                    If last_login = "1900-01-01 00:00:00" Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = last_login
                    End If
                    paramx = .Parameters.Add("?cliente_id", MySqlDbType.String, 20)
                    If cliente_id = "" Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = cliente_id
                    End If
                    paramx = .Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                    paramx.Value = created_at
                    paramx = .Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                    paramx.Value = updated_at
                    paramx = .Parameters.Add("?clave", MySqlDbType.VarChar, 60)
                    If clave = "" Then
                        paramx.Value = DBNull.Value
                    Else
                        paramx.Value = clave
                    End If
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        _localTran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        _localTran.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                ' Only a positive LastInsertedId replaces id. When the driver reports 0, the id
                ' property keeps its current value, and that 0 is still what the method returns.
                If .LastInsertedId > 0 Then id = .LastInsertedId
                Return .LastInsertedId
            End With
        End Using
    End Function

    ''' <summary>
    ''' Deletes the row whose key equals id, with the same transaction and exception rules as
    ''' Insert. It returns True even when no row had that id.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim paramx As New MySqlParameter
        Dim _localTran As MySqlTransaction
        Using Cmd As New MySqlCommand
            With Cmd
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then
                    _localTran = _Conexion.BeginTransaction
                Else
                    _localTran = _tran
                End If
                .Transaction = _localTran
                .Connection = _Conexion
                Try
                    .CommandText = "DELETE FROM sf_guard_user WHERE id=?id"
                    paramx = .Parameters.Add("?id", MySqlDbType.String, 20)
                    ' An empty id is bound as "" here, whereas InsertUpdate sends it as NULL.
                    paramx.Value = id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        _localTran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        _localTran.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        End Using
    End Function

End Class
