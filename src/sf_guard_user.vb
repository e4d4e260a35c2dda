Imports MySql.Data.MySqlClient
Public Class sf_guard_user
    ''' <summary>
    ''' Each field backs the public property of the same name; every column in CAMPOS has a field
    ''' here, and _EstadoFila is the one field that no query reads or writes.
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
    ''' Kept as Integer: Insert, Update and InsertUpdate write a 0 as NULL, and CargarFila turns a
    ''' NULL back into 0, so 0 and NULL are treated as the same value.
    ''' </summary>
    Private _is_active As Integer
    Private _is_super_admin As Integer
    ''' <summary>
    ''' The DateTime fields use 1900-01-01 00:00:00 as their "no value" marker. The constructor and
    ''' CargarFila set it, and the save methods compare against it.
    ''' </summary>
    Private _last_login As DateTime
    ''' <summary>
    ''' Held as text even though FillByCliente filters with an Integer; the save methods send it as
    ''' a String parameter of size 20, and an empty string goes out as NULL.
    ''' </summary>
    Private _cliente_id As String
    Private _created_at As DateTime
    Private _updated_at As DateTime
    ''' <summary>
    ''' Clone is the only code that copies it; the constructor never sets it, so a new instance
    ''' holds Char's default, ChrW(0).
    ''' </summary>
    Private _EstadoFila As Char
    Private _clave As String
    ''' <summary>
    ''' Loads into this instance the first row whose cliente_id matches; if no row matches, every
    ''' property keeps the value it had before the call.
    ''' </summary>
    Public Sub FillByCliente(ByVal ClienteId As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As MySqlCommand = New MySqlCommand()
            ' The SELECT uses alias s because CAMPOS qualifies every column with "s.", and
            ' CargarFila later reads these columns by name.
            cmd.CommandText = "SELECT " & sf_guard_user.CAMPOS & " FROM sf_guard_user s WHERE cliente_id=?cliente_id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("cliente_id", ClienteId)
            Dim da As MySqlDataAdapter = New MySqlDataAdapter(cmd)
            Dim dt As DataTable = New DataTable
            ' DataAdapter.Fill opens a closed connection itself and closes it again afterwards; a
            ' connection that was already open stays open.
            da.Fill(dt)
            ' Any rows after the first are ignored, so the outcome with several matches depends on
            ' the order the server returns them in.
            If dt.Rows.Count > 0 Then
                sf_guard_user.CargarFila(dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Gets the SHA-1 digest from the MySQL server rather than computing it locally, and returns
    ''' the hexadecimal text that MySQL's SHA1 produces.
    ''' </summary>
    Public Function getSha1(ByVal Valor As String) As String
        Using cmd As MySqlCommand = New MySqlCommand
            cmd.CommandText = "SELECT CONVERT(SHA1(?valor),CHAR) "
            ' Uses the shared session connection instead of taking one as an argument, so that
            ' connection must already be open when this is called.
            cmd.Connection = modEntities.ClsVariablesSesion.Instancia.getConn
            With cmd.Parameters
                ' The input is lowercased before hashing, so "Abc" and "abc" give the same digest;
                ' a Nothing argument fails at ToLower before any query is sent.
                .AddWithValue("valor", Valor.ToLower)
            End With
            ' CONVERT(...,CHAR) makes the server return text, and ToString turns the scalar into a
            ' .NET String.
            Return cmd.ExecuteScalar.ToString
        End Using

    End Function
    ''' <summary>
    ''' Same pattern as getSha1 but with MySQL's MD5, which returns hexadecimal text; it also runs
    ''' on the shared session connection.
    ''' </summary>
    Public Function getMd5(ByVal Valor As String) As String
        Using cmd As MySqlCommand = New MySqlCommand
            cmd.CommandText = "SELECT CONVERT(MD5(?valor),CHAR) "
            cmd.Connection = modEntities.ClsVariablesSesion.Instancia.getConn
            With cmd.Parameters
                ' Lowercased for the same reason as in getSha1, so letter case in Valor never
                ' changes the digest.
                .AddWithValue("valor", Valor.ToLower)
            End With
            Return cmd.ExecuteScalar.ToString
        End Using

    End Function

    Public Property id() As String
        Get
            Return _id
        End Get
        Set(ByVal Value As String)
            _id = Value
        End Set
    End Property
    Public Property first_name() As String
        Get
            Return _first_name
        End Get
        Set(ByVal Value As String)
            _first_name = Value
        End Set
    End Property
    Public Property last_name() As String
        Get
            Return _last_name
        End Get
        Set(ByVal Value As String)
            _last_name = Value
        End Set
    End Property
    Public Property email_address() As String
        Get
            Return _email_address
        End Get
        Set(ByVal Value As String)
            _email_address = Value
        End Set
    End Property
    Public Property username() As String
        Get
            Return _username
        End Get
        Set(ByVal Value As String)
            _username = Value
        End Set
    End Property
    Public Property algorithm() As String
        Get
            Return _algorithm
        End Get
        Set(ByVal Value As String)
            _algorithm = Value
        End Set
    End Property
    Public Property salt() As String
        Get
            Return _salt
        End Get
        Set(ByVal Value As String)
            _salt = Value
        End Set
    End Property
    Public Property password() As String
        Get
            Return _password
        End Get
        Set(ByVal Value As String)
            _password = Value
        End Set
    End Property
    Public Property is_active() As Integer
        Get
            Return _is_active
        End Get
        Set(ByVal Value As Integer)
            _is_active = Value
        End Set
    End Property
    Public Property is_super_admin() As Integer
        Get
            Return _is_super_admin
        End Get
        Set(ByVal Value As Integer)
            _is_super_admin = Value
        End Set
    End Property
    Public Property last_login() As DateTime
        Get
            Return _last_login
        End Get
        Set(ByVal Value As DateTime)
            _last_login = Value
        End Set
    End Property
    Public Property cliente_id() As String
        Get
            Return _cliente_id
        End Get
        Set(ByVal Value As String)
            _cliente_id = Value
        End Set
    End Property
    Public Property created_at() As DateTime
        Get
            Return _created_at
        End Get
        Set(ByVal Value As DateTime)
            _created_at = Value
        End Set
    End Property
    Public Property updated_at() As DateTime
        Get
            Return _updated_at
        End Get
        Set(ByVal Value As DateTime)
            _updated_at = Value
        End Set
    End Property
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property
    Public Property clave() As String
        Get
            Return _clave
        End Get
        Set(ByVal Value As String)
            _clave = Value
        End Set
    End Property
    ''' <summary>
    ''' Every SELECT in the class uses this column list, and CargarFila reads each of these names
    ''' from the row. A new column has to be added here, in CargarFila, in Clone and in all three
    ''' save statements.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "s.id,s.first_name,s.last_name,s.email_address,s.username,s.algorithm,s.salt,s.password,s.is_active,s.is_super_admin,s.last_login,s.cliente_id,s.created_at,s.updated_at,s.clave"
        End Get
    End Property
    ''' <summary>
    ''' Sets strings to "", flags to 0 and dates to the 1900 marker, so a new object matches what
    ''' CargarFila produces for a row of all NULLs.
    ''' </summary>
    Public Sub New()
        Me.id = ""
        Me.first_name = ""
        Me.last_name = ""
        Me.email_address = ""
        Me.username = ""
        Me.algorithm = ""
        Me.salt = ""
        Me.password = ""
        Me.is_active = 0
        Me.is_super_admin = 0
        ' The string is implicitly converted to a DateTime. The save methods compare against this
        ' same text, so an unset date is written as NULL.
        Me.last_login = "1900-01-01 00:00:00"
        Me.cliente_id = ""
        Me.created_at = "1900-01-01 00:00:00"
        Me.updated_at = "1900-01-01 00:00:00"
        Me.clave = ""
    End Sub
    ''' <summary>
    ''' Builds a fresh instance and copies every property, including EstadoFila. All members are
    ''' strings, integers, dates or a char, so changing the copy never changes the original.
    ''' </summary>
    Public Function Clone() As sf_guard_user
        Dim Copia As sf_guard_user = New sf_guard_user

        Copia.id = Me.id
        Copia.first_name = Me.first_name
        Copia.last_name = Me.last_name
        Copia.email_address = Me.email_address
        Copia.username = Me.username
        Copia.algorithm = Me.algorithm
        Copia.salt = Me.salt
        Copia.password = Me.password
        Copia.is_active = Me.is_active
        Copia.is_super_admin = Me.is_super_admin
        Copia.last_login = Me.last_login
        Copia.cliente_id = Me.cliente_id
        Copia.created_at = Me.created_at
        Copia.updated_at = Me.updated_at
        ' The only place EstadoFila moves between instances; CargarFila never sets it.
        Copia.EstadoFila = Me.EstadoFila
        Copia.clave = Me.clave
        Return Copia
    End Function
    ''' <summary>
    ''' Reads every row of the table, with no filter, into new objects; an empty table gives an
    ''' empty list rather than Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of sf_guard_user)
        Using cmd As MySqlCommand = New MySqlCommand()
            Dim Lista As List(Of sf_guard_user) = New List(Of sf_guard_user)()
            cmd.CommandText = "SELECT " & sf_guard_user.CAMPOS & " FROM sf_guard_user s"
            cmd.Connection = _Conexion
            Dim da As MySqlDataAdapter = New MySqlDataAdapter(cmd)
            Dim dt As DataTable = New DataTable()
            da.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' A new instance is created for each row, so the list never holds two references to the same
    ''' object; a table with no rows leaves Lista unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sf_guard_user))
        If Dt.Rows.Count > 0 Then
            For Each fila As DataRow In Dt.Rows
                Dim O As sf_guard_user = New sf_guard_user()
                CargarFila(fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Maps one result row onto O, replacing each NULL with the default the constructor uses. The
    ''' row must contain every column named here, which holds for any query built from CAMPOS.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As Global.modEntities.sf_guard_user)
        ' The assignment relies on Visual Basic's implicit conversion to the property type; for
        ' example, a numeric 42 in the id column becomes the string "42".
        If Fila("id") IsNot DBNull.Value Then O.id = Fila("id") Else O.id = ""
        If Fila("first_name") IsNot DBNull.Value Then O.first_name = Fila("first_name") Else O.first_name = ""
        If Fila("last_name") IsNot DBNull.Value Then O.last_name = Fila("last_name") Else O.last_name = ""
        If Fila("email_address") IsNot DBNull.Value Then O.email_address = Fila("email_address") Else O.email_address = ""
        If Fila("username") IsNot DBNull.Value Then O.username = Fila("username") Else O.username = ""
        If Fila("algorithm") IsNot DBNull.Value Then O.algorithm = Fila("algorithm") Else O.algorithm = ""
        If Fila("salt") IsNot DBNull.Value Then O.salt = Fila("salt") Else O.salt = ""
        If Fila("password") IsNot DBNull.Value Then O.password = Fila("password") Else O.password = ""
        ' A NULL flag becomes 0, which is how the save methods stored a 0, so saving and loading
        ' an inactive user returns is_active = 0.
        If Fila("is_active") IsNot DBNull.Value Then O.is_active = Fila("is_active") Else O.is_active = 0
        If Fila("is_super_admin") IsNot DBNull.Value Then O.is_super_admin = Fila("is_super_admin") Else O.is_super_admin = 0
        ' The date is formatted with ToString and then read back with DateTime.Parse, both under
        ' the current culture; a NULL becomes the 1900 marker that the save methods turn back into
        ' NULL.
        If Fila("last_login") IsNot DBNull.Value Then O.last_login = DateTime.Parse(Fila("last_login").ToString()) Else O.last_login = "1900-01-01 00:00:00"
        If Fila("cliente_id") IsNot DBNull.Value Then O.cliente_id = Fila("cliente_id") Else O.cliente_id = ""
        If Fila("created_at") IsNot DBNull.Value Then O.created_at = DateTime.Parse(Fila("created_at").ToString()) Else O.created_at = "1900-01-01 00:00:00"
        If Fila("updated_at") IsNot DBNull.Value Then O.updated_at = DateTime.Parse(Fila("updated_at").ToString()) Else O.updated_at = "1900-01-01 00:00:00"
        If Fila("clave") IsNot DBNull.Value Then O.clave = Fila("clave") Else O.clave = ""
    End Sub
    ''' <summary>
    ''' Same flow as FillByCliente but filters on the primary id; when the id does not exist the
    ''' instance stays unchanged, which the caller cannot tell from a successful load.
    ''' </summary>
    Public Sub FillBysf_guard_user(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As MySqlCommand = New MySqlCommand()
            cmd.CommandText = "SELECT " & sf_guard_user.CAMPOS & " FROM sf_guard_user s WHERE id=?id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("id", Id)
            Dim da As MySqlDataAdapter = New MySqlDataAdapter(cmd)
            Dim dt As DataTable = New DataTable()
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                sf_guard_user.CargarFila(dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Inserts this object as a new row and returns the id the database generated; the same value
    ''' is also stored in the id property.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim par As MySqlParameter = New MySqlParameter()
        Dim Tran As MySqlTransaction

        Using cmd As MySqlCommand = New MySqlCommand()
            ' The connection is opened here only if it was closed, and it is never closed
            ' afterwards, so the caller owns its lifetime.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' When a transaction is passed in, the caller must commit or roll it back; otherwise
            ' this method opens its own transaction and ends it below.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                ' id is left out of the column list so the database chooses the key; any id
                ' already set on the object is ignored.
                cmd.CommandText = "INSERT INTO sf_guard_user (first_name,last_name,email_address,username,algorithm,salt,password,is_active,is_super_admin,last_login,cliente_id,created_at,updated_at,clave) VALUES (?first_name,?last_name,?email_address,?username,?algorithm,?salt,?password,?is_active,?is_super_admin,?last_login,?cliente_id,?created_at,?updated_at,?clave)"
                par = cmd.Parameters.Add("?first_name", MySqlDbType.VarChar, 255)
                ' Empty strings are sent as NULL. For example, first_name = "" stores NULL, and
                ' CargarFila later reads that NULL back as "".
                If first_name = "" Then par.Value = DBNull.Value Else par.Value = first_name
                par = cmd.Parameters.Add("?last_name", MySqlDbType.VarChar, 255)
                If last_name = "" Then par.Value = DBNull.Value Else par.Value = last_name
                par = cmd.Parameters.Add("?email_address", MySqlDbType.VarChar, 255)
                ' email_address, username and algorithm are sent as they are, so an empty value is
                ' stored as an empty string rather than NULL.
                par.Value = email_address
                par = cmd.Parameters.Add("?username", MySqlDbType.VarChar, 128)
                par.Value = username
                par = cmd.Parameters.Add("?algorithm", MySqlDbType.VarChar, 128)
                par.Value = algorithm
                par = cmd.Parameters.Add("?salt", MySqlDbType.VarChar, 128)
                If salt = "" Then par.Value = DBNull.Value Else par.Value = salt
                par = cmd.Parameters.Add("?password", MySqlDbType.VarChar, 128)
                If password = "" Then par.Value = DBNull.Value Else par.Value = password
                par = cmd.Parameters.Add("?is_active", MySqlDbType.Int16, 1)
                ' A 0 flag is stored as NULL; any other value, for example 1, is stored as is.
                If is_active = 0 Then par.Value = DBNull.Value Else par.Value = is_active
                par = cmd.Parameters.Add("?is_super_admin", MySqlDbType.Int16, 1)
                If is_super_admin = 0 Then par.Value = DBNull.Value Else par.Value = is_super_admin
                par = cmd.Parameters.Add("?last_login", MySqlDbType.DateTime, 0)
                ' The DateTime is compared with the marker text after implicit conversion, so a
                ' last_login still set to 1900-01-01 00:00:00 is written as NULL.
                If last_login = "1900-01-01 00:00:00" Then par.Value = DBNull.Value Else par.Value = last_login
                par = cmd.Parameters.Add("?cliente_id", MySqlDbType.String, 20)
                If cliente_id = "" Then par.Value = DBNull.Value Else par.Value = cliente_id
                par = cmd.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                ' created_at and updated_at are always sent, marker included, so an object from
                ' the constructor stores 1900-01-01 unless the caller sets these dates.
                par.Value = created_at
                par = cmd.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                par.Value = updated_at
                par = cmd.Parameters.Add("?clave", MySqlDbType.VarChar, 60)
                If clave = "" Then par.Value = DBNull.Value Else par.Value = clave
                cmd.ExecuteNonQuery()
                ' Commits only a transaction this method started; a transaction passed in stays
                ' open for the caller.
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                ' The new exception keeps only the original message, so callers cannot catch the
                ' driver's specific exception type.
                Throw New Exception(ex.Message)
            End Try
            ' Reached only after the insert succeeds, so on failure id keeps its earlier value.
            id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Writes every column of the row whose id equals this object's id, using the same NULL rules
    ''' as Insert.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim par As MySqlParameter = New MySqlParameter()
        Dim Tran As MySqlTransaction

        Using cmd As MySqlCommand = New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE sf_guard_user SET first_name=?first_name,last_name=?last_name,email_address=?email_address,username=?username,algorithm=?algorithm,salt=?salt,password=?password,is_active=?is_active,is_super_admin=?is_super_admin,last_login=?last_login,cliente_id=?cliente_id,created_at=?created_at,updated_at=?updated_at,clave=?clave WHERE id=?id"
                ' id is sent exactly as held; if no row has that id, nothing is changed and no
                ' error is raised.
                par = cmd.Parameters.Add("?id", MySqlDbType.String, 20)
                par.Value = id
                par = cmd.Parameters.Add("?first_name", MySqlDbType.VarChar, 255)
                If first_name = "" Then par.Value = DBNull.Value Else par.Value = first_name
                par = cmd.Parameters.Add("?last_name", MySqlDbType.VarChar, 255)
                If last_name = "" Then par.Value = DBNull.Value Else par.Value = last_name
                par = cmd.Parameters.Add("?email_address", MySqlDbType.VarChar, 255)
                par.Value = email_address
                par = cmd.Parameters.Add("?username", MySqlDbType.VarChar, 128)
                par.Value = username
                par = cmd.Parameters.Add("?algorithm", MySqlDbType.VarChar, 128)
                par.Value = algorithm
                par = cmd.Parameters.Add("?salt", MySqlDbType.VarChar, 128)
                If salt = "" Then par.Value = DBNull.Value Else par.Value = salt
                par = cmd.Parameters.Add("?password", MySqlDbType.VarChar, 128)
                If password = "" Then par.Value = DBNull.Value Else par.Value = password
                par = cmd.Parameters.Add("?is_active", MySqlDbType.Int16, 1)
                If is_active = 0 Then par.Value = DBNull.Value Else par.Value = is_active
                par = cmd.Parameters.Add("?is_super_admin", MySqlDbType.Int16, 1)
                If is_super_admin = 0 Then par.Value = DBNull.Value Else par.Value = is_super_admin
                par = cmd.Parameters.Add("?last_login", MySqlDbType.DateTime, 0)
                If last_login = "1900-01-01 00:00:00" Then par.Value = DBNull.Value Else par.Value = last_login
                par = cmd.Parameters.Add("?cliente_id", MySqlDbType.String, 20)
                If cliente_id = "" Then par.Value = DBNull.Value Else par.Value = cliente_id
                par = cmd.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                par.Value = created_at
                par = cmd.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                par.Value = updated_at
                par = cmd.Parameters.Add("?clave", MySqlDbType.VarChar, 60)
                If clave = "" Then par.Value = DBNull.Value Else par.Value = clave
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Returns True whenever the statement runs without an exception, whether or not any
            ' row matched.
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserts the row, or updates it when the insert hits an existing primary or unique key, and
    ''' returns the id the driver reports.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim par As MySqlParameter = New MySqlParameter()
        Dim Tran As MySqlTransaction

        Using cmd As MySqlCommand = New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                ' With ON DUPLICATE KEY UPDATE, a key that matches an existing row turns the
                ' insert into an update of every column listed, using the same parameter values.
                cmd.CommandText = "INSERT INTO sf_guard_user (id,first_name,last_name,email_address,username,algorithm,salt,password,is_active,is_super_admin,last_login,cliente_id,created_at,updated_at,clave) VALUES (?id,?first_name,?last_name,?email_address,?username,?algorithm,?salt,?password,?is_active,?is_super_admin,?last_login,?cliente_id,?created_at,?updated_at,?clave)" & vbCrLf &
                          " ON DUPLICATE KEY UPDATE first_name=?first_name,last_name=?last_name,email_address=?email_address,username=?username,algorithm=?algorithm,salt=?salt,password=?password,is_active=?is_active,is_super_admin=?is_super_admin,last_login=?last_login,cliente_id=?cliente_id,created_at=?created_at,updated_at=?updated_at, clave=?clave"
                par = cmd.Parameters.Add("?id", MySqlDbType.String, 20)
                ' Unlike Insert, id is sent here; an empty id goes out as NULL rather than as
                ' empty text.
                If id = "" Then par.Value = DBNull.Value Else par.Value = id
                par = cmd.Parameters.Add("?first_name", MySqlDbType.VarChar, 255)
                If first_name = "" Then par.Value = DBNull.Value Else par.Value = first_name
                par = cmd.Parameters.Add("?last_name", MySqlDbType.VarChar, 255)
                If last_name = "" Then par.Value = DBNull.Value Else par.Value = last_name
                par = cmd.Parameters.Add("?email_address", MySqlDbType.VarChar, 255)
                par.Value = email_address
                par = cmd.Parameters.Add("?username", MySqlDbType.VarChar, 128)
                par.Value = username
                par = cmd.Parameters.Add("?algorithm", MySqlDbType.VarChar, 128)
                par.Value = algorithm
                par = cmd.Parameters.Add("?salt", MySqlDbType.VarChar, 128)
                If salt = "" Then par.Value = DBNull.Value Else par.Value = salt
                par = cmd.Parameters.Add("?password", MySqlDbType.VarChar, 128)
                If password = "" Then par.Value = DBNull.Value Else par.Value = password
                par = cmd.Parameters.Add("?is_active", MySqlDbType.Int16, 1)
                If is_active = 0 Then par.Value = DBNull.Value Else par.Value = is_active
                par = cmd.Parameters.Add("?is_super_admin", MySqlDbType.Int16, 1)
                If is_super_admin = 0 Then par.Value = DBNull.Value Else par.Value = is_super_admin
                par = cmd.Parameters.Add("?last_login", MySqlDbType.DateTime, 0)
                If last_login = "1900-01-01 00:00:00" Then par.Value = DBNull.Value Else par.Value = last_login
                par = cmd.Parameters.Add("?cliente_id", MySqlDbType.String, 20)
                If cliente_id = "" Then par.Value = DBNull.Value Else par.Value = cliente_id
                par = cmd.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                par.Value = created_at
                par = cmd.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                par.Value = updated_at
                par = cmd.Parameters.Add("?clave", MySqlDbType.VarChar, 60)
                If clave = "" Then par.Value = DBNull.Value Else par.Value = clave
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Only a positive reported id replaces the id property, so a reported 0 leaves the id
            ' the caller set.
            If cmd.LastInsertedId > 0 Then id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Deletes the row whose id equals this object's id, with the same connection and transaction
    ''' handling as Insert.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim par As MySqlParameter = New MySqlParameter()
        Dim Tran As MySqlTransaction

        Using cmd As MySqlCommand = New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM sf_guard_user WHERE id=?id"
                ' An id that matches no row deletes nothing and raises no error.
                cmd.Parameters.Add("?id", MySqlDbType.String, 20).Value = id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Returns True whenever no exception occurred, even if no row was deleted.
            Return True
        End Using
    End Function
End Class
