''' <summary>
''' Maps one row of the rol_restriccion_linea table, which ties a restriction to an optional section
''' and optional provider and client categories, to an object and back. The shared FillList methods
''' run a SELECT over the CAMPOS column list and fill a DataTable. CargarLista then builds one
''' object per row through CargarFila, and FillByrol_restriccion_linea reuses CargarFila to load the
''' current instance. Insert, Update, InsertUpdate and Delete write the scalar id fields, turning a
''' zero foreign key into NULL, and either join a caller's transaction or run in their own. Related
''' objects are loaded lazily from their id fields on first read, using the session connection, and
''' the v_ properties read display text through them.
''' </summary>
Public Class rol_restriccion_linea
    ''' <summary>
    ''' Primary key; 0 marks an object not yet stored, and Insert and InsertUpdate replace it with
    ''' the key the database reports.
    ''' </summary>
    Private _id As Integer
    ''' <summary>
    ''' This key is always written as its value, even when it is 0, unlike the three optional keys
    ''' below.
    ''' </summary>
    Private _rol_restriccion_id As Integer
    ''' <summary>
    ''' Optional foreign keys use 0 for "none": CargarFila maps NULL to 0, and the write methods
    ''' send 0 back as NULL.
    ''' </summary>
    Private _rol_restriccion_seccion_id As Integer
    Private _proveedor_categoria_id As Integer
    Private _cliente_categoria_id As Integer
    ''' <summary>
    ''' Row state flag that only Clone copies; neither the constructor nor CargarFila assigns it, so
    ''' it keeps the default Char until a caller sets it.
    ''' </summary>
    Private _EstadoFila As Char
    ''' <summary>
    ''' Cache behind the Rol_restriccion property; it stays Nothing until first read or set, and
    ''' once filled it is not reloaded when _rol_restriccion_id changes.
    ''' </summary>
    Private _Rol_restriccion As rol_restriccion
    Private _Cliente_categoria As cliente_categoria
    Private _Proveedor_categoria As proveedor_categoria

    ''' <summary>
    ''' Cache behind Rol_restriccion_seccion, with the same first-read loading and no reload on a
    ''' later id change.
    ''' </summary>
    Private _Rol_restriccion_seccion As rol_restriccion_seccion
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property
    Public Property rol_restriccion_id() As Integer
        Get
            Return _rol_restriccion_id
        End Get
        Set(ByVal Value As Integer)
            _rol_restriccion_id = Value
        End Set
    End Property
    Public Property rol_restriccion_seccion_id() As Integer
        Get
            Return _rol_restriccion_seccion_id
        End Get
        Set(ByVal Value As Integer)
            _rol_restriccion_seccion_id = Value
        End Set
    End Property
    Public Property proveedor_categoria_id() As Integer
        Get
            Return _proveedor_categoria_id
        End Get
        Set(ByVal Value As Integer)
            _proveedor_categoria_id = Value
        End Set
    End Property
    Public Property cliente_categoria_id() As Integer
        Get
            Return _cliente_categoria_id
        End Get
        Set(ByVal Value As Integer)
            _cliente_categoria_id = Value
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

    ''' <summary>
    ''' On first read this creates the object and fills it from the database only when the id is
    ''' positive. With id 0 the caller gets an empty, unfilled instance, which is cached like a
    ''' loaded one. Example: with _rol_restriccion_id = 7, FillByrol_restriccion(7, session
    ''' connection) runs once, and later reads return the same object without querying.
    ''' </summary>
    Public Property Rol_restriccion As rol_restriccion
        Get
            If _Rol_restriccion Is Nothing Then
                _Rol_restriccion = New rol_restriccion()
                If _rol_restriccion_id > 0 Then
                    _Rol_restriccion.FillByrol_restriccion(_rol_restriccion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Rol_restriccion
        End Get
        Set(ByVal Value As rol_restriccion)
            ' Replaces the cached object without touching _rol_restriccion_id, and the write
            ' methods persist only that scalar, so both must be kept in step by the caller.
            _Rol_restriccion = Value
        End Set
    End Property

    ''' <summary>
    ''' Loads the client category on first read when cliente_categoria_id is positive; otherwise it
    ''' caches an empty instance.
    ''' </summary>
    Public Property Cliente_categoria As cliente_categoria
        Get
            If _Cliente_categoria Is Nothing Then
                _Cliente_categoria = New cliente_categoria()
                If _cliente_categoria_id > 0 Then
                    _Cliente_categoria.FillBycliente_categoria(_cliente_categoria_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cliente_categoria
        End Get
        Set(ByVal Value As cliente_categoria)
            _Cliente_categoria = Value
        End Set
    End Property

    ''' <summary>
    ''' Loads the provider category on first read when proveedor_categoria_id is positive; otherwise
    ''' it caches an empty instance.
    ''' </summary>
    Public Property Proveedor_categoria As proveedor_categoria
        Get
            If _Proveedor_categoria Is Nothing Then
                _Proveedor_categoria = New proveedor_categoria()
                If _proveedor_categoria_id > 0 Then
                    _Proveedor_categoria.FillByproveedor_categoria(_proveedor_categoria_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Proveedor_categoria
        End Get
        Set(ByVal Value As proveedor_categoria)
            _Proveedor_categoria = Value
        End Set
    End Property

    ''' <summary>
    ''' Loads the section on first read when rol_restriccion_seccion_id is positive; v_seccion
    ''' relies on this property.
    ''' </summary>
    Public Property Rol_restriccion_seccion As rol_restriccion_seccion
        Get
            If _Rol_restriccion_seccion Is Nothing Then
                _Rol_restriccion_seccion = New rol_restriccion_seccion()
                If _rol_restriccion_seccion_id > 0 Then
                    _Rol_restriccion_seccion.FillByrol_restriccion_seccion(_rol_restriccion_seccion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Rol_restriccion_seccion
        End Get
        Set(ByVal Value As rol_restriccion_seccion)
            _Rol_restriccion_seccion = Value
        End Set
    End Property

    ''' <summary>
    ''' Zeroes every id, so a new object counts as unsaved with no links, which the write methods
    ''' turn into NULLs for the optional keys.
    ''' </summary>
    Public Sub New()
        id = 0
        rol_restriccion_id = 0
        rol_restriccion_seccion_id = 0
        proveedor_categoria_id = 0
        cliente_categoria_id = 0
    End Sub

    ''' <summary>
    ''' Copies the scalar fields and EstadoFila only. The cached related objects are not carried
    ''' over, so the copy loads its own on first access.
    ''' </summary>
    Public Function Clone() As rol_restriccion_linea
        Dim n As New rol_restriccion_linea()
        n.id = id
        n.rol_restriccion_id = rol_restriccion_id
        n.rol_restriccion_seccion_id = rol_restriccion_seccion_id
        n.proveedor_categoria_id = proveedor_categoria_id
        n.cliente_categoria_id = cliente_categoria_id
        n.EstadoFila = EstadoFila
        Return n
    End Function

    ''' <summary>
    ''' Column list with table alias r, shared by every SELECT here. CargarFila reads these columns
    ''' by name, so adding a column means updating both.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "r.id,r.rol_restriccion_id,r.rol_restriccion_seccion_id,r.proveedor_categoria_id,r.cliente_categoria_id"
        End Get
    End Property

    ''' <summary>
    ''' Returns every row of the table, with no filter; an empty table yields an empty list. The
    ''' data adapter opens a closed connection for the fill and closes it again.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of rol_restriccion_linea)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of rol_restriccion_linea)
            Comm.CommandText = "SELECT " & CAMPOS & " FROM rol_restriccion_linea r"
            Comm.Connection = _Conexion
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns rows whose rol_restriccion_id equals the argument, bound as a parameter. The vbCrLf
    ''' keeps the WHERE clause apart from the alias r.
    ''' </summary>
    Public Shared Function FillListByRol_restriccion(ByVal rol_restriccion_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of rol_restriccion_linea)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of rol_restriccion_linea)
            Comm.CommandText = "SELECT " & CAMPOS & " FROM rol_restriccion_linea r" & vbCrLf
            Comm.CommandText += "WHERE rol_restriccion_id = ?rol_restriccion_id"
            Comm.Parameters.AddWithValue("?rol_restriccion_id", rol_restriccion_id)
            Comm.Connection = _Conexion
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns rows for one client category. A 0 argument matches no NULL column, so it does not
    ''' find rows that have no category.
    ''' </summary>
    Public Shared Function FillListByCliente_categoria(ByVal cliente_categoria_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of rol_restriccion_linea)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of rol_restriccion_linea)
            Comm.CommandText = "SELECT " & CAMPOS & " FROM rol_restriccion_linea r" & vbCrLf
            Comm.CommandText += "WHERE cliente_categoria_id = ?cliente_categoria_id"
            Comm.Parameters.AddWithValue("?cliente_categoria_id", cliente_categoria_id)
            Comm.Connection = _Conexion
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns rows for one provider category, built the same way as the other filtered lists.
    ''' </summary>
    Public Shared Function FillListByProveedor_categoria(ByVal proveedor_categoria_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of rol_restriccion_linea)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of rol_restriccion_linea)
            Comm.CommandText = "SELECT " & CAMPOS & " FROM rol_restriccion_linea r" & vbCrLf
            Comm.CommandText += "WHERE proveedor_categoria_id = ?proveedor_categoria_id"
            Comm.Parameters.AddWithValue("?proveedor_categoria_id", proveedor_categoria_id)
            Comm.Connection = _Conexion
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns rows for one section, built the same way as the other filtered lists.
    ''' </summary>
    Public Shared Function FillListByRol_restriccion_seccion(ByVal rol_restriccion_seccion_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of rol_restriccion_linea)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of rol_restriccion_linea)
            Comm.CommandText = "SELECT " & CAMPOS & " FROM rol_restriccion_linea r" & vbCrLf
            Comm.CommandText += "WHERE rol_restriccion_seccion_id = ?rol_restriccion_seccion_id"
            Comm.Parameters.AddWithValue("?rol_restriccion_seccion_id", rol_restriccion_seccion_id)
            Comm.Connection = _Conexion
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends one new object per DataRow to the caller's list, in the table's row order. The count
    ''' check only skips the loop when there are no rows.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of rol_restriccion_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New rol_restriccion_linea()
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies each column into the object, mapping DBNull to 0 and converting the provider's
    ''' numeric type with CInt. Example: a row with proveedor_categoria_id NULL gives 0, which
    ''' Insert or Update would write back as NULL.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As rol_restriccion_linea)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CInt(Fila("id"))
        Else
            O.id = 0
        End If
        If Fila("rol_restriccion_id") IsNot DBNull.Value Then
            O.rol_restriccion_id = CInt(Fila("rol_restriccion_id"))
        Else
            O.rol_restriccion_id = 0
        End If
        If Fila("rol_restriccion_seccion_id") IsNot DBNull.Value Then
            O.rol_restriccion_seccion_id = CInt(Fila("rol_restriccion_seccion_id"))
        Else
            O.rol_restriccion_seccion_id = 0
        End If
        If Fila("proveedor_categoria_id") IsNot DBNull.Value Then
            O.proveedor_categoria_id = CInt(Fila("proveedor_categoria_id"))
        Else
            O.proveedor_categoria_id = 0
        End If
        If Fila("cliente_categoria_id") IsNot DBNull.Value Then
            O.cliente_categoria_id = CInt(Fila("cliente_categoria_id"))
        Else
            O.cliente_categoria_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Loads the row with the given key into this instance, using only the first row returned. If
    ''' no row matches, the object keeps its current values and is not reset.
    ''' </summary>
    Public Sub FillByrol_restriccion_linea(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand()
            Comm.CommandText = "SELECT " & CAMPOS & " FROM rol_restriccion_linea r WHERE id=?id"
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("id", Id)
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Inserts the four foreign keys, leaving id to the database, then stores the generated key in
    ''' id and returns it.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim prm As New MySql.Data.MySqlClient.MySqlParameter()
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand()
            ' BeginTransaction needs an open connection, so a closed one is opened here. The
            ' method never closes it, so the caller owns the connection's lifetime.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' With no caller transaction the method begins, commits or rolls back its own. With
            ' one, it only enlists the command and leaves commit and rollback to the caller.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "INSERT INTO rol_restriccion_linea (rol_restriccion_id,rol_restriccion_seccion_id,proveedor_categoria_id,cliente_categoria_id)" & _
                    " VALUES (?rol_restriccion_id,?rol_restriccion_seccion_id,?proveedor_categoria_id,?cliente_categoria_id)"
                prm = Comm.Parameters.Add("?rol_restriccion_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                prm.Value = rol_restriccion_id
                prm = Comm.Parameters.Add("?rol_restriccion_seccion_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                ' A section id of 0 is stored as NULL; the same zero-to-NULL rule follows for both
                ' categories.
                If rol_restriccion_seccion_id = 0 Then prm.Value = DBNull.Value Else prm.Value = rol_restriccion_seccion_id
                prm = Comm.Parameters.Add("?proveedor_categoria_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If proveedor_categoria_id = 0 Then prm.Value = DBNull.Value Else prm.Value = proveedor_categoria_id
                prm = Comm.Parameters.Add("?cliente_categoria_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If cliente_categoria_id = 0 Then prm.Value = DBNull.Value Else prm.Value = cliente_categoria_id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                ' Only a transaction the method opened itself is rolled back. The error is
                ' rethrown as a plain Exception holding just the message, so callers cannot catch
                ' the original provider exception type.
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The command still holds the generated key after the commit. Example: if the server
            ' assigns 42, id becomes 42 and 42 is returned.
            id = CInt(Comm.LastInsertedId)
            Return CInt(Comm.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Writes all four foreign keys to the row matching id, with the same zero-to-NULL mapping and
    ''' transaction rules as Insert. It returns True whenever no exception occurs, even if no row
    ''' matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim prm As New MySql.Data.MySqlClient.MySqlParameter()
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try

                Comm.CommandText = "UPDATE rol_restriccion_linea SET rol_restriccion_id=?rol_restriccion_id,rol_restriccion_seccion_id=?rol_restriccion_seccion_id,proveedor_categoria_id=?proveedor_categoria_id,cliente_categoria_id=?cliente_categoria_id" & " WHERE id=?id"
                ' The ?id parameter is added first although it comes last in the SQL. Parameters
                ' bind by name, so their order here does not matter.
                prm = Comm.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                prm.Value = id
                prm = Comm.Parameters.Add("?rol_restriccion_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                prm.Value = rol_restriccion_id
                prm = Comm.Parameters.Add("?rol_restriccion_seccion_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                If rol_restriccion_seccion_id = 0 Then prm.Value = DBNull.Value Else prm.Value = rol_restriccion_seccion_id
                prm = Comm.Parameters.Add("?proveedor_categoria_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If proveedor_categoria_id = 0 Then prm.Value = DBNull.Value Else prm.Value = proveedor_categoria_id
                prm = Comm.Parameters.Add("?cliente_categoria_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If cliente_categoria_id = 0 Then prm.Value = DBNull.Value Else prm.Value = cliente_categoria_id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Upsert: inserts the row with the given id or, when that key already exists, updates its four
    ''' foreign keys in place. It follows the same transaction and error rules as Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim prm As New MySql.Data.MySqlClient.MySqlParameter()
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "INSERT INTO rol_restriccion_linea (id,rol_restriccion_id,rol_restriccion_seccion_id,proveedor_categoria_id,cliente_categoria_id)" & _
                    " VALUES (?id,?rol_restriccion_id,?rol_restriccion_seccion_id,?proveedor_categoria_id,?cliente_categoria_id)" & vbCrLf & _
                    " ON DUPLICATE KEY UPDATE rol_restriccion_id=?rol_restriccion_id,rol_restriccion_seccion_id=?rol_restriccion_seccion_id,proveedor_categoria_id=?proveedor_categoria_id,cliente_categoria_id=?cliente_categoria_id"
                prm = Comm.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                ' An id of 0 is sent as NULL rather than 0, so a new object gets a key the same
                ' way Insert gives one, instead of being stored under 0.
                If id = 0 Then prm.Value = DBNull.Value Else prm.Value = id
                prm = Comm.Parameters.Add("?rol_restriccion_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                prm.Value = rol_restriccion_id
                prm = Comm.Parameters.Add("?rol_restriccion_seccion_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                If rol_restriccion_seccion_id = 0 Then prm.Value = DBNull.Value Else prm.Value = rol_restriccion_seccion_id
                prm = Comm.Parameters.Add("?proveedor_categoria_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If proveedor_categoria_id = 0 Then prm.Value = DBNull.Value Else prm.Value = proveedor_categoria_id
                prm = Comm.Parameters.Add("?cliente_categoria_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If cliente_categoria_id = 0 Then prm.Value = DBNull.Value Else prm.Value = cliente_categoria_id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The id is overwritten only when a positive key is reported, so an object whose
            ' existing row was updated keeps its id. The raw value is returned either way, so a 0
            ' result does not mean failure.
            If Comm.LastInsertedId > 0 Then id = CInt(Comm.LastInsertedId)
            Return CInt(Comm.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Removes the row matching id, with the same connection, transaction and error rules as
    ''' Insert. It returns True whenever no exception occurs, whether or not a row was deleted.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim prm As New MySql.Data.MySqlClient.MySqlParameter()
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "DELETE FROM rol_restriccion_linea WHERE id=?id"
                Comm.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function


    ''' <summary>
    ''' Reads the section name through the lazy property, so the first call may query the database.
    ''' With section id 0 it reads from an unfilled object.
    ''' </summary>
    Public ReadOnly Property v_seccion As String
        Get
            Return Rol_restriccion_seccion.v_nombreSeccion
        End Get
    End Property
    ''' <summary>
    ''' Provider category text, read through the lazily loaded category; with id 0 it comes from an
    ''' unfilled object.
    ''' </summary>
    Public ReadOnly Property v_categoria_proveedor As String
        Get
            Return Proveedor_categoria.categoria
        End Get
    End Property
    ''' <summary>
    ''' Client category text, read through the lazily loaded category; with id 0 it comes from an
    ''' unfilled object.
    ''' </summary>
    Public ReadOnly Property v_categoria_cliente As String
        Get
            Return Cliente_categoria.categoria
        End Get
    End Property


End Class
