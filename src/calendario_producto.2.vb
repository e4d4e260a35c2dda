' Maps rows of the calendario_producto MySQL table, each linking a calendar entry, a menu dish
' entry and a product by id, to objects and back. The shared Fill methods run a SELECT built on
' CAMPOS, load the rows into a DataTable and turn each row into an object through CargarLista and
' CargarFila, which map null columns to 0. Insert, Update, InsertUpdate and Delete share one
' pattern: open the connection if it is closed, use the caller's transaction or begin and finish
' their own, and rethrow any failure. The related calendario, menu_plato and producto objects are
' built from the id fields on first read and then cached, and the v-prefixed properties read
' through them.
Partial Public Class calendario_producto


#Region "Propiedades"

    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property

    Public Property menu_plato_id() As Integer
        Get
            Return _menu_plato_id
        End Get
        Set(ByVal value As Integer)
            _menu_plato_id = value
        End Set
    End Property

    Public Property calendario_id() As Integer
        Get
            Return _calendario_id
        End Get
        Set(ByVal value As Integer)
            _calendario_id = value
        End Set
    End Property

    Public Property producto_id() As Integer
        Get
            Return _producto_id
        End Get
        Set(ByVal value As Integer)
            _producto_id = value
        End Set
    End Property

    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded on first read. An empty calendario is stored in the field before FillBycalendario is
    ''' called, so the nested Calendario read inside the With block returns that same instance
    ''' instead of recursing. Once cached, it is not refreshed: changing calendario_id later leaves
    ''' the old object in place until this property is assigned.
    ''' </summary>
    Public Property Calendario() As calendario
        Get
            If IsNothing(_Calendario) Then
                _Calendario = New calendario
                ' An id of 0, the value after New or after a null column, skips the lookup and
                ' leaves a blank calendario.
                If _calendario_id > 0 Then
                    With ClsVariablesSesion.Instancia
                        Calendario.FillBycalendario(_calendario_id, .getConn)
                    End With
                End If
            End If
            Return _Calendario
        End Get
        Set(ByVal value As calendario)
            _Calendario = value
        End Set
    End Property


    ''' <summary>
    ''' Looked up in the in-memory list rather than the database. If no entry has this id, the
    ''' empty menu_plato is kept.
    ''' </summary>
    Public Property Menu_plato() As menu_plato
        Get
            If IsNothing(_Menu_plato) Then
                _Menu_plato = New menu_plato
                If _menu_plato_id > 0 Then
                    ' The lookup runs only on the first read, so a later change to menu_plato_id
                    ' is not reflected until Menu_plato is assigned again.
                    _Menu_plato = If(ClsEnumerados.Instancia.lstMenuPlato.Find(Function(x) x.id = _menu_plato_id), _Menu_plato)
                End If
            End If
            Return _Menu_plato
        End Get
        Set(ByVal value As menu_plato)
            _Menu_plato = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same pattern as Calendario. The empty producto is stored first so that the inner
    ''' Producto read returns it, and it is loaded through FillByproducto only when producto_id is
    ''' positive.
    ''' </summary>
    Public Property Producto() As producto
        Get
            If IsNothing(_Producto) Then
                _Producto = New producto
                If producto_id > 0 Then
                    With ClsVariablesSesion.Instancia
                        Producto.FillByproducto(producto_id, .getConn)
                    End With
                End If
            End If
            Return _Producto
        End Get
        Set(ByVal value As producto)
            _Producto = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Column list used by every SELECT in the class. It requires the table to be aliased as c. The
    ''' resulting DataTable columns are named id, menu_plato_id, calendario_id and producto_id, and
    ''' CargarFila reads them by those names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.id,c.menu_plato_id,c.calendario_id,c.producto_id"
        End Get

    End Property

    ''' <summary>
    ''' Zero ids mark an object that is not yet stored: the lazy getters skip loading for them, and
    ''' InsertUpdate sends a zero id as NULL. EstadoFila is left at its Char default.
    ''' </summary>
    Public Sub New()
        With Me
            id = 0
            menu_plato_id = 0
            calendario_id = 0
            producto_id = 0
        End With

    End Sub

    ''' <summary>
    ''' Copies only the four ids and EstadoFila. The cached related objects and vCantReal are not
    ''' copied, so the clone loads its related objects again on first read.
    ''' </summary>
    Public Function Clone() As calendario_producto
        Dim my_clone As New calendario_producto
        With my_clone
            .id = id
            .menu_plato_id = menu_plato_id
            .calendario_id = calendario_id
            .producto_id = producto_id
            .EstadoFila = EstadoFila
        End With
        Return my_clone
    End Function

    ''' <summary>
    ''' Returns every row of the table. MySqlDataAdapter.Fill opens a closed connection for the
    ''' query and closes it again, and it leaves an already open connection open.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of calendario_producto)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of calendario_producto)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM calendario_producto c"
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' The calendar id is passed as a query parameter. An id with no rows yields an empty list, not
    ''' an exception.
    ''' </summary>
    Public Shared Function FillListByCalendario(calendario_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of calendario_producto)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of calendario_producto)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM calendario_producto c" & vbCrLf
                .CommandText += "WHERE calendario_id = ?calendario_id"
                .Parameters.AddWithValue("?calendario_id", calendario_id)
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Follows the same flow as FillListByCalendario, filtered on the menu dish id instead.
    ''' </summary>
    Public Shared Function FillListByMenu_plato(menu_plato_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of calendario_producto)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of calendario_producto)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM calendario_producto c" & vbCrLf
                .CommandText += "WHERE menu_plato_id = ?menu_plato_id"
                .Parameters.AddWithValue("?menu_plato_id", menu_plato_id)
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Creates one new object per row, in table order, and appends it to the list the caller
    ''' passed. An empty table leaves that list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of calendario_producto))
        If Dt.Rows.Count > 0 Then
            For Each mFila As DataRow In Dt.Rows
                Dim O As New calendario_producto
                CargarFila(mFila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Any column holding DBNull becomes 0, so a missing link behaves as "no related object" in the
    ''' lazy getters. Each named column must exist in the row, or the indexer throws.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As calendario_producto)
        With O
            If Fila("id") IsNot DBNull.Value Then
                .id = CInt(Fila("id"))
            Else
                .id = 0
            End If
            If Fila("menu_plato_id") IsNot DBNull.Value Then
                .menu_plato_id = CInt(Fila("menu_plato_id"))
            Else
                .menu_plato_id = 0
            End If
            If Fila("calendario_id") IsNot DBNull.Value Then
                .calendario_id = CInt(Fila("calendario_id"))
            Else
                .calendario_id = 0
            End If
            If Fila("producto_id") IsNot DBNull.Value Then
                .producto_id = CInt(Fila("producto_id"))
            Else
                .producto_id = 0
            End If
        End With
    End Sub

    ''' <summary>
    ''' Fills this instance instead of returning a new one. Only the first row is used, and if no
    ''' row has the id, the current field values stay as they were. Cached related objects are not
    ''' cleared, so they can still reflect the previous ids.
    ''' </summary>
    Public Sub FillBycalendario_producto(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM calendario_producto c WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' The key comes from the table's auto-increment, so the current id is not sent. After the
    ''' command runs, LastInsertedId is written back to id and also returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim _Resultado As Integer
        Dim miParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' Without a caller transaction, one is begun here and committed or rolled back inside
            ' this method. With a caller transaction, commit and rollback are left to the caller,
            ' so the insert becomes durable only when the caller commits. The connection is opened
            ' if needed but is not closed here.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO calendario_producto (menu_plato_id,calendario_id,producto_id) VALUES (?menu_plato_id,?calendario_id,?producto_id)"
                miParam = cmd.Parameters.Add("?menu_plato_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                miParam.Value = menu_plato_id
                miParam = cmd.Parameters.Add("?calendario_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                miParam.Value = calendario_id
                miParam = cmd.Parameters.Add("?producto_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                miParam.Value = producto_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' The caller receives a plain Exception that carries only the original message;
                ' the original exception type and stack trace are not kept.
                Throw New Exception(ex.Message)
            End Try
            Me.id = CInt(cmd.LastInsertedId)
            _Resultado = CInt(cmd.LastInsertedId)
            Return _Resultado
        End Using
    End Function

    ''' <summary>
    ''' Rewrites all three link columns of the row whose key equals id. It returns True whenever no
    ''' exception is raised, even if no row had that id, because the affected-row count from
    ''' ExecuteNonQuery is not checked.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim miParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE calendario_producto SET menu_plato_id=?menu_plato_id,calendario_id=?calendario_id,producto_id=?producto_id WHERE id=?id"
                miParam = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                miParam.Value = id
                miParam = cmd.Parameters.Add("?menu_plato_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                miParam.Value = menu_plato_id
                miParam = cmd.Parameters.Add("?calendario_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                miParam.Value = calendario_id
                miParam = cmd.Parameters.Add("?producto_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                miParam.Value = producto_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Works as an upsert. With id 0, the key is sent as NULL, so the auto-increment assigns one
    ''' and a new row is inserted. A nonzero id that already exists hits ON DUPLICATE KEY UPDATE,
    ''' which rewrites the three link columns of that row. A nonzero id not in the table is inserted
    ''' with that key.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim _Resultado As Integer
        Dim miParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO calendario_producto (id,menu_plato_id,calendario_id,producto_id) VALUES (?id,?menu_plato_id,?calendario_id,?producto_id)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE menu_plato_id=?menu_plato_id,calendario_id=?calendario_id,producto_id=?producto_id"
                miParam = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If id = 0 Then
                    miParam.Value = DBNull.Value
                Else
                    miParam.Value = id
                End If
                miParam = cmd.Parameters.Add("?menu_plato_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                miParam.Value = menu_plato_id
                miParam = cmd.Parameters.Add("?calendario_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                miParam.Value = calendario_id
                miParam = cmd.Parameters.Add("?producto_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                miParam.Value = producto_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id is overwritten only when the command reports a positive LastInsertedId, so a
            ' result of 0 keeps the id already held. The return value is the raw LastInsertedId,
            ' including 0.
            If cmd.LastInsertedId > 0 Then
                Me.id = CInt(cmd.LastInsertedId)
            End If
            _Resultado = CInt(cmd.LastInsertedId)
            Return _Resultado
        End Using
    End Function

    ''' <summary>
    ''' Deletes by id only and, like Update, returns True even when no row matched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim miParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM calendario_producto WHERE id=?id"
                miParam = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                miParam.Value = id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

#Region "PROPIEDAD CALCULADA"
    ''' <summary>
    ''' Reads through the lazily loaded Producto, so the first access can query the database. With
    ''' producto_id 0, it reads from a blank producto.
    ''' </summary>
    ReadOnly Property vCosto() As Decimal
        Get
            Return Producto.vCostoRecetaOBruto()
        End Get
    End Property

    ReadOnly Property vProducto() As String
        Get
            Return Producto.descripcion
        End Get
    End Property

    ReadOnly Property vRubro() As String
        Get
            ' Goes through two levels of lazy navigation: first Producto, then its Rubro.
            Return Producto.Rubro.descripcion
        End Get
    End Property

    ReadOnly Property vMenuTipo() As String
        Get
            ' Menu_plato comes from the in-memory list, not from the database.
            Return Menu_plato.Menu.descripcion
        End Get
    End Property

    ''' <summary>
    ''' Not a table column. CargarFila does not read it, Insert and Update do not write it, and
    ''' Clone does not copy it, so callers must set it themselves.
    ''' </summary>
    Public Property vCantReal() As Decimal
        Get
            Return _vCantReal
        End Get
        Set(ByVal value As Decimal)
            _vCantReal = value
        End Set
    End Property

    ReadOnly Property vPlatoSust As String
        Get
            Dim str As String = ""
            ' A substitute dish is shown in parentheses. For example, a plato described as Sopa
            ' yields "(Sopa)" when sustituto is true and "Sopa" otherwise.
            If Menu_plato.sustituto Then str = "(" & Menu_plato.Plato.descripcion & ")" Else str = Menu_plato.Plato.descripcion
            Return str
        End Get
    End Property

#End Region

End Class
