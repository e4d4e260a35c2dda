''' <summary>
''' Maps rows of the MySQL table menu_plato to objects that hold an id, a sustituto flag, the
''' menu_id and plato_id links and a row-state character. FillList, FillListByMenu and
''' FillBymenu_plato read rows through a data adapter into a DataTable, and CargarFila turns each
''' row into an object. Insert, Update, InsertUpdate and Delete open the connection if it is closed.
''' Each either joins a transaction supplied by the caller, leaving commit and rollback to that
''' caller, or starts, commits and rolls back its own. Menu and Plato are resolved lazily from the
''' shared lists in ClsEnumerados.Instancia and then cached, and the display properties at the end
''' read through Plato.
''' </summary>
Public Class menu_plato
    ''' <summary>
    ''' Zero marks an object not yet stored; Insert fills it from the generated key and InsertUpdate
    ''' does so when that key is positive.
    ''' </summary>
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property

    Private _sustituto As Boolean
    Public Property sustituto() As Boolean
        Get
            Return _sustituto
        End Get
        Set(ByVal Value As Boolean)
            _sustituto = Value
        End Set
    End Property

    Private _menu_id As Integer
    Public Property menu_id() As Integer
        Get
            Return _menu_id
        End Get
        Set(ByVal Value As Integer)
            _menu_id = Value
        End Set
    End Property

    Private _plato_id As Integer
    Public Property plato_id() As Integer
        Get
            Return _plato_id
        End Get
        Set(ByVal Value As Integer)
            _plato_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Neither the constructor nor CargarFila sets this, so it keeps the Char default until a
    ''' caller assigns it; Clone copies it across.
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

    Private _Menu As menu
    Public Property Menu As menu
        Get
            ' On first read an empty menu is created, then replaced by the shared-list entry whose
            ' id equals menu_id when menu_id is positive. The result is cached, so a later change
            ' to menu_id does not change what Menu returns.
            If _Menu Is Nothing Then
                _Menu = New menu
                If Me.menu_id > 0 Then
                    Dim oMenu = ClsEnumerados.Instancia.lstMenu.Find(Function(x) x.id = Me.menu_id)
                    If oMenu IsNot Nothing Then _Menu = oMenu
                End If
            End If
            Return _Menu
        End Get
        Set(ByVal Value As menu)
            _Menu = Value
        End Set
    End Property

    Private _Plato As modEntities.plato
    Public Property Plato As modEntities.plato
        Get
            ' Same lazy lookup as Menu: with plato_id 0 or no match, the getter returns a newly
            ' created plato.
            If _Plato Is Nothing Then
                _Plato = New modEntities.plato
                If Me.plato_id > 0 Then
                    Dim oPlato = ClsEnumerados.Instancia.lstPlato.Find(Function(x) x.id = Me.plato_id)
                    If oPlato IsNot Nothing Then _Plato = oPlato
                End If
            End If
            Return _Plato
        End Get
        Set(ByVal Value As modEntities.plato)
            _Plato = Value
        End Set
    End Property

    Private _lstCalendarioProducto As List(Of calendario_producto)
    Public Property lstCalendarioProducto As List(Of calendario_producto)
        Get
            ' Never returns Nothing, because an empty list is created on first read; nothing in
            ' this class fills it.
            If _lstCalendarioProducto Is Nothing Then
                _lstCalendarioProducto = New List(Of calendario_producto)
            End If
            Return _lstCalendarioProducto
        End Get
        Set(ByVal Value As List(Of calendario_producto))
            _lstCalendarioProducto = Value
        End Set
    End Property
    ''' <summary>
    ''' Every column carries the alias m, so each SELECT that uses this list must alias menu_plato
    ''' as m.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "m.id,m.sustituto,m.menu_id,m.plato_id"
        End Get
    End Property

    ''' <summary>
    ''' A new object has id 0, which Insert and InsertUpdate treat as not yet stored.
    ''' </summary>
    Public Sub New()
        id = 0
        sustituto = False
        menu_id = 0
        plato_id = 0
    End Sub

    ''' <summary>
    ''' Only the scalar fields are copied. Cached Menu, Plato and lstCalendarioProducto are not
    ''' carried over, so the clone resolves Menu and Plato again on first read.
    ''' </summary>
    Public Function Clone() As menu_plato
        Dim nuevo As New menu_plato
        With nuevo
            .id = Me.id
            .sustituto = Me.sustituto
            .menu_id = Me.menu_id
            .plato_id = Me.plato_id
            .EstadoFila = Me.EstadoFila
        End With
        Return nuevo
    End Function


    ''' <summary>
    ''' Loads every row of the table. DataAdapter.Fill opens a closed connection and closes it
    ''' again, and no rows gives an empty list rather than Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of menu_plato)
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim res = New List(Of menu_plato)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM menu_plato" & " m"
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, res)
            End With
            Return res
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given and never clears it, so rows from one call are added after
    ''' anything already in Lista.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of menu_plato))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim o As New menu_plato
                CargarFila(Fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same load as FillList, limited to rows whose menu_id equals the argument, which is passed as
    ''' a parameter rather than joined into the SQL.
    ''' </summary>
    Public Shared Function FillListByMenu(menu_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of menu_plato)
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim res = New List(Of menu_plato)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM menu_plato" & " m" & vbNewLine
                .CommandText &= "WHERE menu_id = ?menu_id"
                .Parameters.AddWithValue("?menu_id", menu_id)
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, res)
            End With
            Return res
        End Using
    End Function


    ''' <summary>
    ''' Columns are read by name, so column order in CAMPOS does not matter. A DBNull becomes 0 or
    ''' False, matching the writers that store 0 links as NULL, and other values are assigned
    ''' through implicit conversion from Object.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As menu_plato)
        If Not Fila("id") Is DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Not Fila("sustituto") Is DBNull.Value Then
            O.sustituto = Fila("sustituto")
        Else
            O.sustituto = False
        End If
        If Not Fila("menu_id") Is DBNull.Value Then
            O.menu_id = Fila("menu_id")
        Else
            O.menu_id = 0
        End If
        If Not Fila("plato_id") Is DBNull.Value Then
            O.plato_id = Fila("plato_id")
        Else
            O.plato_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Loads the first matching row into this object itself. When no row matches, every field keeps
    ''' its previous value.
    ''' </summary>
    Public Sub FillBymenu_plato(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM menu_plato m WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Row As DataRow = Dt.Rows(0)
                    CargarFila(Row, Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' The id column is left out of the INSERT so the database assigns it. The new key is both
    ''' stored in id and returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim param As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            ' The connection is opened here if needed and is left open afterwards; Using disposes
            ' only the command.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' When the caller passes a transaction, this method neither commits nor rolls back, so
            ' several writes can be grouped atomically by the caller.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            comm.Transaction = tran
            comm.Connection = _Conexion
            Try
                comm.CommandText = "INSERT INTO menu_plato (sustituto,menu_id,plato_id) " &
                "VALUES (?sustituto,?menu_id,?plato_id)"
                param = comm.Parameters.Add("?sustituto", MySql.Data.MySqlClient.MySqlDbType.Bit, 1) : param.Value = Me.sustituto
                param = comm.Parameters.Add("?menu_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                ' A zero link is written as NULL, not 0. For example, menu_id 0 stores NULL, while
                ' menu_id 7 stores 7.
                If Me.menu_id = 0 Then param.Value = DBNull.Value Else param.Value = Me.menu_id
                param = comm.Parameters.Add("?plato_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                If Me.plato_id = 0 Then param.Value = DBNull.Value Else param.Value = Me.plato_id
                comm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Read from the command after commit; a failed insert never reaches here because the
            ' catch rethrows.
            id = comm.LastInsertedId
            Return comm.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Overwrites the three data columns of the row with this id. Returns True whenever no
    ''' exception occurs, because the affected-row count from ExecuteNonQuery is not checked.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim param As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            comm.Transaction = tran
            comm.Connection = _Conexion
            Try
                comm.CommandText = "UPDATE menu_plato SET sustituto=?sustituto,menu_id=?menu_id,plato_id=?plato_id " &
                "WHERE id=?id"
                ' id is always sent as a value here, unlike the link columns, which turn 0 into
                ' NULL.
                param = comm.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5) : param.Value = Me.id
                param = comm.Parameters.Add("?sustituto", MySql.Data.MySqlClient.MySqlDbType.Bit, 1) : param.Value = Me.sustituto
                param = comm.Parameters.Add("?menu_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                If Me.menu_id = 0 Then param.Value = DBNull.Value Else param.Value = Me.menu_id
                param = comm.Parameters.Add("?plato_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                If Me.plato_id = 0 Then param.Value = DBNull.Value Else param.Value = Me.plato_id
                comm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim param As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            comm.Transaction = tran
            comm.Connection = _Conexion
            Try
                ' With id 0 the key is sent as NULL, so the database generates a new row. With an
                ' existing id, the duplicate-key clause updates that row's three columns instead.
                comm.CommandText = "INSERT INTO menu_plato (id,sustituto,menu_id,plato_id) " &
                "VALUES (?id,?sustituto,?menu_id,?plato_id)" & vbNewLine &
                " ON DUPLICATE KEY UPDATE sustituto=?sustituto,menu_id=?menu_id,plato_id=?plato_id"
                param = comm.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                If Me.id = 0 Then param.Value = DBNull.Value Else param.Value = Me.id
                param = comm.Parameters.Add("?sustituto", MySql.Data.MySqlClient.MySqlDbType.Bit, 1) : param.Value = Me.sustituto
                param = comm.Parameters.Add("?menu_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                If Me.menu_id = 0 Then param.Value = DBNull.Value Else param.Value = Me.menu_id
                param = comm.Parameters.Add("?plato_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                If Me.plato_id = 0 Then param.Value = DBNull.Value Else param.Value = Me.plato_id
                comm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id changes only when the reported key is positive; otherwise it keeps its current
            ' value, while the raw value is still returned.
            If comm.LastInsertedId > 0 Then id = comm.LastInsertedId
            Return comm.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Removes the row whose id equals this object's id and returns True whenever no exception
    ''' occurs, even if no row matched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim param As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            comm.Transaction = tran
            comm.Connection = _Conexion
            Try
                comm.CommandText = "DELETE FROM menu_plato WHERE id=?id"
                param = comm.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5) : param.Value = Me.id
                comm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    'FUNCIONES LOCALES
    Public ReadOnly Property vPlato As String
        Get
            ' Reading Plato here triggers its lazy lookup. An unresolved plato_id gives the
            ' descripcion of a newly created plato.
            Return Plato.descripcion
        End Get
    End Property
    Public ReadOnly Property vPlatoSust As String
        Get
            ' A sustituto entry wraps the trimmed description in parentheses, so " Sopa " becomes
            ' "(Sopa)"; otherwise the description is returned untrimmed.
            If sustituto Then
                Return "(" & vPlato.Trim & ")"
            End If
            Return vPlato
        End Get
    End Property
    Public ReadOnly Property v_rubro As String
        Get
            ' Goes through Plato, so the same lazy lookup applies before Rubro is read.
            Return Plato.Rubro.descripcion
        End Get
    End Property

End Class
