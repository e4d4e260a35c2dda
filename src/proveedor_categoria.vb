''' <summary>
''' Represents one supplier category row whose padre_id links it to a parent category, forming a
''' tree. The hierarchy members (parent lookup, path text, ancestor list, root and cycle check) look
''' up parents in the shared in-memory list ClsEnumerados.Instancia.Proveedor_Categorias rather than
''' in the database. Each walk up the tree carries a set of visited ids, so a cyclic chain stops
''' instead of recursing forever. The fill methods read rows through CAMPOS and CargarFila, turning
''' NULL into 0 or an empty string, and the write methods turn a 0 padre_id back into NULL. Every
''' write method either joins the caller's transaction or opens, commits and rolls back its own, and
''' Update and InsertUpdate run ValidarJerarquia first so that a cycle aborts the write.
''' </summary>
Public Class proveedor_categoria
#Region "Atributos"

#End Region

#Region "Atributos Públicos"
    ''' <summary>
    ''' Stays 0 until the row is saved. A 0 id keeps the child lists empty, and in InsertUpdate it
    ''' makes the database assign the key.
    ''' </summary>
    Public Property id As Integer
    Public Property categoria As String
    ''' <summary>
    ''' 0 marks a root category. Writes store 0 as NULL, and CargarFila reads NULL back as 0, so a
    ''' root survives a save and reload unchanged.
    ''' </summary>
    Public Property padre_id As Integer
    ''' <summary>
    ''' Nothing in this class reads it from or writes it to the database. Only Clone copies it.
    ''' </summary>
    Public Property EstadoFila As Char
#End Region

#Region "Propiedades Públicas"
    ''' <summary>
    ''' Holds the resolved parent. Once set, it is not refreshed when padre_id changes later, unless
    ''' the setter replaces it.
    ''' </summary>
    Private _Proveedor_categoria As proveedor_categoria
    Public Property Proveedor_categoria() As proveedor_categoria
        Get
            ' The lookup runs once. If padre_id is 0, equals id or is not found in the list, the
            ' getter caches and returns a new blank instance (id 0, padre_id 0), so it never
            ' returns Nothing.
            If _Proveedor_categoria Is Nothing Then
                _Proveedor_categoria = New proveedor_categoria
                If _padre_id > 0 AndAlso _padre_id <> id Then
                    Dim objProveedor_categoria = ClsEnumerados.Instancia.Proveedor_Categorias.FirstOrDefault(Function(p) p.id = padre_id)
                    If objProveedor_categoria IsNot Nothing Then
                        _Proveedor_categoria = objProveedor_categoria
                    End If
                End If
            End If
            Return _Proveedor_categoria
        End Get
        Set(value As proveedor_categoria)
            _Proveedor_categoria = value
        End Set
    End Property


    Public ReadOnly Property CategoriaArbol As String
        Get
            ' Each read starts with an empty visited set, so separate reads never share cycle
            ' state.
            Return ArmarStringCat(Me, New HashSet(Of Integer))
        End Get
    End Property


    ''' <summary>
    ''' Builds the path text from the root down. For example, with 1 "Insumos" (padre 0), 5 "Papel"
    ''' (padre 1) and 9 "A4" (padre 5), the call for 9 recurses to 5 and then to 1, returning
    ''' "Insumos  - Papel - A4". The root keeps its trailing space, which gives two spaces before
    ''' the first dash.
    ''' </summary>
    Private Function ArmarStringCat(provcat As proveedor_categoria,
                                    visitados As HashSet(Of Integer)) As String

        ' Any of three cases ends the recursion: a root, a self-parent, or an id already in the
        ' set. For the cycle 2→3→2, the call for 2 adds 2, the call for 3 adds 3, and the second
        ' visit to 2 fails Add, which gives "cat2  - cat3 - cat2".
        If provcat.padre_id = 0 OrElse provcat.padre_id = provcat.id OrElse Not visitados.Add(provcat.id) Then
            Return provcat.categoria & " "
        End If

        Dim OPadre As proveedor_categoria =
            (From c In ClsEnumerados.Instancia.Proveedor_Categorias
             Where provcat.padre_id = c.id).FirstOrDefault

        ' A padre_id that is not in the in-memory list is treated like a root, and the path ends
        ' at this category.
        If OPadre Is Nothing Then
            Return provcat.categoria & " "
        End If

        Return ArmarStringCat(OPadre, visitados) & " - " & provcat.categoria
    End Function
    Public ReadOnly Property vLstPadres As List(Of proveedor_categoria)
        Get
            ' Returns the chain from the root down, with this category last. A root alone yields a
            ' one-element list.
            Return getPadres(New HashSet(Of Integer))
        End Get
    End Property

    ''' <summary>
    ''' Walks up through the cached Proveedor_categoria property, not through a fresh lookup. An
    ''' unresolved parent therefore contributes the blank instance that the getter returns.
    ''' </summary>
    Private Function getPadres(visitados As HashSet(Of Integer)) _
            As List(Of proveedor_categoria)
        Dim listPadres As New List(Of proveedor_categoria)
        If padre_id <> 0 AndAlso padre_id <> id AndAlso visitados.Add(id) Then
            ' The ancestors come first and Me is appended after them, which keeps the list ordered
            ' from the root down.
            listPadres.AddRange(Proveedor_categoria.getPadres(visitados))
        End If
        listPadres.Add(Me)
        Return listPadres
    End Function

    Public ReadOnly Property vRaiz As proveedor_categoria
        Get
            Return getRaiz(New HashSet(Of Integer))
        End Get
    End Property

    ''' <summary>
    ''' Follows the same cached parent chain as getPadres. It stops at padre_id 0, at a self-parent,
    ''' or when an id repeats, and returns that category.
    ''' </summary>
    Private Function getRaiz(visitados As HashSet(Of Integer)) As proveedor_categoria
        If padre_id = 0 OrElse padre_id = id OrElse Not visitados.Add(id) Then
            Return Me
        End If
        Return Proveedor_categoria.getRaiz(visitados)
    End Function


    ''' <summary>
    ''' Throws if saving the current padre_id would make this category its own ancestor. Like the
    ''' other members it reads the in-memory list, so it checks the relationships held there, not
    ''' the database.
    ''' </summary>
    Public Sub ValidarJerarquia()

        ' A root cannot create a cycle, so there is nothing to check.
        If padre_id = 0 Then
            Return
        End If

        If padre_id = id Then
            Throw New Exception(
                "Una categoría de proveedor no puede tener como categoría padre a sí misma."
            )
        End If

        ' Protects the loop from a cycle that already exists higher up and does not pass through
        ' this category.
        Dim visitados As New HashSet(Of Integer)
        Dim actual As proveedor_categoria =
            ClsEnumerados.Instancia.Proveedor_Categorias.
                FirstOrDefault(Function(p) p.id = padre_id)

        ' Starts at the proposed parent and climbs. For example, this category has id 4 and wants
        ' padre 7. Then 7 has padre 12, and 12 has padre 4, so the second step throws. The climb
        ' also ends quietly at a root or at a parent missing from the list.
        While actual IsNot Nothing AndAlso actual.padre_id <> 0 AndAlso visitados.Add(actual.id)
            If actual.padre_id = id Then
                Throw New Exception(
                    "La categoría padre seleccionada generaría un ciclo: es descendiente de esta categoría."
                )
            End If

            actual =
                ClsEnumerados.Instancia.Proveedor_Categorias.
                    FirstOrDefault(Function(p) p.id = actual.padre_id)
        End While

    End Sub

#End Region

#Region "Propiedades padre desde 2 tablas"

#End Region

#Region "Propiedades Relaciones hijas"
    Private _lst_ProveedorCategoria As List(Of proveedor_categoria)
    Public Property lst_ProveedorCategoria() As List(Of proveedor_categoria)
        Get
            ' Loaded lazily on first read and cached. For an unsaved row (id 0) the empty list is
            ' kept and no query runs.
            If _lst_ProveedorCategoria Is Nothing Then
                _lst_ProveedorCategoria = New List(Of proveedor_categoria)
                If _id > 0 Then
                    ' Queries the direct children, meaning the rows whose padre_id equals this id,
                    ' on the session connection.
                    _lst_ProveedorCategoria =
                    proveedor_categoria.FillListByProveedor_categoria(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_ProveedorCategoria
        End Get
        Set(value As List(Of proveedor_categoria))
            _lst_ProveedorCategoria = value
        End Set
    End Property
#End Region

#Region "Propiedades 1:1 Hija"
    Private _lst_ProveedorProveedorCategoria As List(Of proveedor_proveedor_categoria)
    Public Property lst_ProveedorProveedorCategoria() As List(Of proveedor_proveedor_categoria)
        Get
            ' Same lazy pattern as the children list. The related rows are loaded once by id, and
            ' only after the row has been saved.
            If _lst_ProveedorProveedorCategoria Is Nothing Then
                _lst_ProveedorProveedorCategoria = New List(Of proveedor_proveedor_categoria)
                If _id > 0 Then
                    _lst_ProveedorProveedorCategoria =
                    proveedor_proveedor_categoria.FillListByProveedor_categoria(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_ProveedorProveedorCategoria
        End Get
        Set(value As List(Of proveedor_proveedor_categoria))
            _lst_ProveedorProveedorCategoria = value
        End Set
    End Property

#End Region


#Region "Constructores"


    Public Sub New()
        id = 0
        categoria = ""
        ' Assigning Nothing to an Integer gives 0, so a new instance starts as a root.
        padre_id = Nothing
    End Sub


    ''' <summary>
    ''' Every SELECT here uses this column list with the table alias p, and CargarFila reads these
    ''' same column names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return _
            "p.id," &
            "p.categoria," &
            "p.padre_id"

        End Get
    End Property

    ''' <summary>
    ''' Loads every category with no filter. If the connection is closed, DataAdapter.Fill opens it
    ''' and closes it again afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of proveedor_categoria)

        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Entidades As New List(Of proveedor_categoria)
            cmd.CommandText = "SELECT " & proveedor_categoria.CAMPOS & " FROM proveedor_categoria p"
            cmd.Connection = _Conexion
            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, _Entidades)
            Return _Entidades
        End Using
    End Function
    ''' <summary>
    ''' Returns the direct children of one parent. Roots are stored with padre_id NULL, and =
    ''' ?padre_id never matches NULL, so passing 0 returns no roots saved by this class.
    ''' </summary>
    Public Shared Function FillListByProveedor_categoria(padre_id As Integer,
    ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of proveedor_categoria)

        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Entidades As New List(Of proveedor_categoria)
            ' The literal ends with a line break, which keeps "p" and "WHERE" apart when the WHERE
            ' clause is appended below.
            cmd.CommandText = "SELECT " & proveedor_categoria.CAMPOS & " FROM proveedor_categoria p
"
            cmd.CommandText &= "WHERE padre_id = ?padre_id"
            cmd.Parameters.AddWithValue("?padre_id", padre_id)

            cmd.Connection = _Conexion
            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, _Entidades)
            Return _Entidades
        End Using
    End Function


    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of proveedor_categoria))
        ' An empty result leaves the list unchanged, so callers get an empty list, not Nothing.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New proveedor_categoria
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Maps one row onto O. A NULL id or padre_id becomes 0 and a NULL categoria becomes "", so the
    ''' hierarchy code always sees a padre_id of 0 for roots.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As proveedor_categoria)
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = Nothing
        End If
        If Fila("categoria") IsNot DBNull.Value Then
            O.categoria = Fila("categoria")
        Else
            O.categoria = ""
        End If
        If Fila("padre_id") IsNot DBNull.Value Then
            O.padre_id = Fila("padre_id")
        Else
            O.padre_id = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Fills this instance in place. If no row has that id, every field keeps its previous value
    ''' and no error is raised.
    ''' </summary>
    Public Sub FillByproveedor_categoria(Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            cmd.CommandText = "SELECT " & proveedor_categoria.CAMPOS & " FROM proveedor_categoria p WHERE id=?id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("id", Id)
            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Copies only the four plain fields. The cached parent and child lists start empty on the copy
    ''' and load again lazily.
    ''' </summary>
    Public Function Clone() As proveedor_categoria
        Dim _newproveedor_categoria As New proveedor_categoria
        _newproveedor_categoria.id = id
        _newproveedor_categoria.categoria = categoria
        _newproveedor_categoria.padre_id = padre_id
        _newproveedor_categoria.EstadoFila = EstadoFila
        Return _newproveedor_categoria
    End Function


    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                           Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer

        Dim _param As New MySql.Data.MySqlClient.MySqlParameter
        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction

        Try

            ' Opens a closed connection but never closes it, so the caller owns the connection's
            ' lifetime.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            ' With no transaction passed in, the method owns its transaction, and only in that
            ' case does it commit or roll back. A caller's transaction is left for the caller to
            ' finish.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "INSERT INTO proveedor_categoria (categoria,padre_id) VALUES (?categoria,?padre_id)"
                _param = cmd.Parameters.Add("?categoria", MySql.Data.MySqlClient.MySqlDbType.VarChar, 70)
                _param.Value = categoria
                _param = cmd.Parameters.Add("?padre_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 10)

                ' Stores a root as NULL, which CargarFila turns back into 0.
                If padre_id = 0 Then
                    _param.Value = DBNull.Value
                Else
                    _param.Value = padre_id
                End If
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                ' The caller receives a plain Exception that carries only the original message,
                ' after any rollback of the method's own transaction.
                Throw New Exception(ex.Message)
            End Try
            Me.id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Function


    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                           Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean

        Dim _param As New MySql.Data.MySqlClient.MySqlParameter
        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction

        Try

            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                ' Runs inside the try, so a cycle error rolls back the method's own transaction
                ' and reaches the caller through the same rethrow.
                ValidarJerarquia()
                cmd.CommandText = "UPDATE proveedor_categoria SET categoria=?categoria," & _
                "padre_id=?padre_id WHERE id=?id"
                _param = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.Int32, 10)
                _param.Value = id
                _param = cmd.Parameters.Add("?categoria", MySql.Data.MySqlClient.MySqlDbType.VarChar, 70)
                _param.Value = categoria
                _param = cmd.Parameters.Add("?padre_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 10)
                If padre_id = 0 Then
                    _param.Value = DBNull.Value
                Else
                    _param.Value = padre_id
                End If
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Returns True whenever no exception occurs, whether or not a row matched the id.
            Return True
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                           Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer

        Dim _param As New MySql.Data.MySqlClient.MySqlParameter
        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction

        Try

            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                ValidarJerarquia()
                ' Inserts the row, or updates categoria and padre_id when the id already exists.
                cmd.CommandText = "INSERT INTO proveedor_categoria (id,categoria,padre_id) VALUES (?id,?categoria,?padre_id)
 ON DUPLICATE KEY UPDATE categoria=?categoria,padre_id=?padre_id"
                _param = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.Int32, 10)
                ' Sending NULL for a 0 id lets the database assign a new key, which makes the
                ' statement a plain insert.
                If id = 0 Then
                    _param.Value = DBNull.Value
                Else
                    _param.Value = id
                End If
                _param = cmd.Parameters.Add("?categoria", MySql.Data.MySqlClient.MySqlDbType.VarChar, 70)
                _param.Value = categoria
                _param = cmd.Parameters.Add("?padre_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 10)
                If padre_id = 0 Then
                    _param.Value = DBNull.Value
                Else
                    _param.Value = padre_id
                End If
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' The id is overwritten only when the driver reports a positive inserted id. Otherwise
            ' the current id stays, and the return value may be 0.
            If cmd.LastInsertedId > 0 Then
                id = cmd.LastInsertedId
            End If
            Return cmd.LastInsertedId
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Deletes the row by its current id and returns True unless an exception is raised.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                           Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean

        Dim _param As New MySql.Data.MySqlClient.MySqlParameter
        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction


        Try

            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "DELETE FROM proveedor_categoria WHERE id=?id"
                ' For an unsaved instance the id is 0, and the statement affects only a row whose
                ' id is 0.
                cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.Int32, 10).Value = id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

    End Function



#End Region

End Class
