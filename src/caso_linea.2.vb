''' <summary>
''' Maps rows of the caso_linea MySQL table to objects and writes them back. The shared FillList
''' methods run a SELECT over the CAMPOS column list and fill a DataTable. They pass it to
''' CargarLista, which builds one object per row through CargarFila; FillBycaso_linea reuses
''' CargarFila to load the current instance instead. Insert, Update, InsertUpdate and Delete share
''' one pattern: open the connection if it is closed, use the caller's transaction or run their own,
''' bind the fields as parameters and execute. The single-row load, Update and Delete match on id
''' together with caso_id, so caso_id must be set before those calls, while the Usuario, Caso and
''' Via properties load their related records on first read through the session connection.
''' </summary>
Public Class caso_linea
    Public Property id As Integer
    Public Property fechahora As Date
    Public Property estado As String
    Public Property observacion As String
    Public Property via_id As Integer
    Public Property caso_id As Integer
    Public Property usuario_id As Integer
    ''' <summary>
    ''' EstadoFila is not set by the constructor or by CargarFila and is never written to the
    ''' database; Clone is the only method here that copies it.
    ''' </summary>
    Public Property EstadoFila As Char
    ''' <summary>
    ''' Backing field for the lazily loaded user; it stays Nothing until Usuario is first read or
    ''' assigned.
    ''' </summary>
    Private _Usuario As usuario
    Public Property Usuario As usuario
        Get
            ' On first read this creates the object and fills it through the session connection
            ' only when usuario_id is above zero, so usuario_id 0 yields an empty usuario rather
            ' than Nothing. The object is then cached: if usuario_id is 12 on first read and later
            ' becomes 15, this still returns user 12 until a new value is assigned.
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If Me._usuario_id > 0 Then
                    _Usuario.FillByUsuario(Me._usuario_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property
    Private _Caso As caso
    Public Property Caso As caso
        Get
            ' Same lazy load as Usuario, keyed by caso_id; a cached caso is not reloaded when
            ' caso_id changes afterwards.
            If _Caso Is Nothing Then
                _Caso = New caso
                If Me._caso_id > 0 Then
                    _Caso.FillBycaso(Me._caso_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Caso
        End Get
        Set(value As caso)
            _Caso = value
        End Set
    End Property
    Private _Via As via
    Public Property Via As via
        Get
            ' Same lazy load keyed by via_id; via_id 0 gives an empty via object, which v_ViaSol
            ' then reads.
            If _Via Is Nothing Then
                _Via = New via
                If Me._via_id > 0 Then
                    _Via.FillByvia(Me._via_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Via
        End Get
        Set(value As via)
            _Via = value
        End Set
    End Property

#Region " Campos "

    ''' <summary>
    ''' Every column carries the alias c, so any query using this list must name the table as c.
    ''' Column order does not matter to CargarFila, which reads columns by name.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "c.id,c.fechahora,c.estado,c.observacion,c.via_id,c.caso_id,c.usuario_id"
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Starts the fields at the same defaults CargarFila writes for NULL columns, so a new object
    ''' and a row of NULLs look the same.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        ' The string is converted implicitly to a Date; Insert and Update send this value as it
        ' is, since fechahora has no NULL mapping.
        Me.fechahora = "1900-01-01 00:00:00"
        Me.estado = ""
        Me.observacion = ""
        Me.via_id = 0
        Me.caso_id = 0
        Me.usuario_id = 0
    End Sub

    ''' <summary>
    ''' Reads the whole table with no filter or order. The data adapter opens the connection for the
    ''' fill if it is closed and closes it again, and zero rows give an empty list rather than
    ''' Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of caso_linea)

        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim L As New List(Of caso_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM caso_linea c"
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim DT As New DataTable
                Da.Fill(DT)
                CargarLista(DT, L)
                Return L
            End With
        End Using
    End Function

    ''' <summary>
    ''' Same as FillList but limited to one user's lines through a bound parameter; an id that
    ''' matches nothing returns an empty list.
    ''' </summary>
    Public Shared Function FillListByUsuario(ByVal usuario_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of caso_linea)

        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim L As New List(Of caso_linea)
            With cmd
                ' vbCrLf only separates the FROM clause from the WHERE clause appended on the next
                ' line.
                .CommandText = "SELECT " & CAMPOS & " FROM caso_linea c" & vbCrLf
                .CommandText &= "WHERE usuario_id = ?usuario_id"
                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim DT As New DataTable
                Da.Fill(DT)
                CargarLista(DT, L)

                Return L
            End With
        End Using
    End Function

    ''' <summary>
    ''' Returns every line of one case with no ORDER BY, so the order of the list is whatever order
    ''' the server returns.
    ''' </summary>
    Public Shared Function FillListByCaso(ByVal caso_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of caso_linea)

        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim L As New List(Of caso_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM caso_linea c" & vbCrLf
                .CommandText &= "WHERE caso_id = ?caso_id"
                .Parameters.AddWithValue("?caso_id", caso_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim DT As New DataTable
                Da.Fill(DT)
                CargarLista(DT, L)

                Return L
            End With
        End Using
    End Function

    ''' <summary>
    ''' Rows stored with a NULL via_id never match here, not even for via_id 0, because NULL equals
    ''' no value. Since Insert stores via_id 0 as NULL, a line saved with via_id 0 is not found by
    ''' FillListByVia(0).
    ''' </summary>
    Public Shared Function FillListByVia(ByVal via_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of caso_linea)

        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim L As New List(Of caso_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM caso_linea c" & vbCrLf
                .CommandText &= "WHERE via_id = ?via_id"
                .Parameters.AddWithValue("?via_id", via_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim DT As New DataTable
                Da.Fill(DT)
                CargarLista(DT, L)

                Return L
            End With
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list passed in rather than creating one, so items already in the caller's
    ''' list are kept ahead of the new ones.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of caso_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New caso_linea
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads each column by name and maps DBNull to the constructor defaults: 0 for ids, empty text
    ''' for strings and the 1900-01-01 date. A NULL via_id comes back as 0, which Insert and Update
    ''' turn back into NULL, so the value survives a load and save.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As caso_linea)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CType(Fila("id"), Integer)
        Else
            O.id = 0
        End If
        If Fila("fechahora") IsNot DBNull.Value Then
            ' The date goes through its text form and Date.Parse instead of a direct cast, so
            ' parsing follows the current culture's reading of that text.
            O.fechahora = Date.Parse(Fila("fechahora").ToString)
        Else
            O.fechahora = "1900-01-01 00:00:00"
        End If
        If Fila("estado") IsNot DBNull.Value Then
            O.estado = CType(Fila("estado"), String)
        Else
            O.estado = ""
        End If
        If Fila("observacion") IsNot DBNull.Value Then
            O.observacion = CType(Fila("observacion"), String)
        Else
            O.observacion = ""
        End If
        If Fila("via_id") IsNot DBNull.Value Then
            O.via_id = CType(Fila("via_id"), Integer)
        Else
            O.via_id = 0
        End If
        If Fila("caso_id") IsNot DBNull.Value Then
            O.caso_id = CType(Fila("caso_id"), Integer)
        Else
            O.caso_id = 0
        End If
        If Fila("usuario_id") IsNot DBNull.Value Then
            O.usuario_id = CType(Fila("usuario_id"), Integer)
        Else
            O.usuario_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Fills this instance only if a row matches both Id and the caso_id this object already holds,
    ''' so set caso_id first: with caso_id 0, a line stored under case 3 is not found. When nothing
    ''' matches, every field keeps its previous value, including the old id.
    ''' </summary>
    Public Sub FillBycaso_linea(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM caso_linea c WHERE id=?id AND caso_id=?caso_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                .Parameters.AddWithValue("caso_id", Me.caso_id)
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim DT As New DataTable
                Da.Fill(DT)
                If DT.Rows.Count > 0 Then
                    Dim Row As DataRow
                    Row = DT.Rows(0)
                    ' Passing Me lets CargarFila overwrite this object's fields in place; the
                    ' cached Usuario, Caso and Via objects are left as they were.
                    CargarFila(Row, Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila; the cached Usuario, Caso and Via objects are
    ''' not copied, so the clone loads its own on first read.
    ''' </summary>
    Public Function Clone() As caso_linea
        Dim O As New caso_linea
        With O
            .id = id
            .fechahora = fechahora
            .estado = Me.estado
            .observacion = observacion
            .via_id = via_id
            .caso_id = caso_id
            .usuario_id = usuario_id
            .EstadoFila = EstadoFila
        End With
        Return O
    End Function

    ''' <summary>
    ''' Writes a new row without an id and returns the id the server reports, but does not store it
    ''' in this object's id. With no transaction passed in, it starts one and commits or rolls back
    ''' itself. With a transaction passed in, it only executes and leaves commit and rollback to the
    ''' caller. The connection is opened if it is closed and is left open afterwards.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer

        Dim P As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            ' The command must be bound to the transaction started on this connection, or
            ' executing it while that transaction is open would fail.
            cmd.Transaction = Tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "INSERT INTO caso_linea " &
                                    "(fechahora,estado,observacion,via_id,caso_id,usuario_id)" &
                                    " VALUES " &
                                    "(?fechahora,?estado,?observacion,?via_id,?caso_id,?usuario_id)"
                P = cmd.Parameters.Add("?fechahora", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                P.Value = Me.fechahora

                ' Empty estado or observacion and via_id 0 are sent as NULL, while caso_id and
                ' usuario_id are always sent as given, even when 0. For example, estado "" with
                ' via_id 5 stores NULL and 5.
                P = cmd.Parameters.Add("?estado", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                If Me.estado = "" Then
                    P.Value = DBNull.Value
                Else
                    P.Value = Me.estado
                End If

                P = cmd.Parameters.Add("?observacion", MySql.Data.MySqlClient.MySqlDbType.Text, 0)
                If Me.observacion = "" Then
                    P.Value = DBNull.Value
                Else
                    P.Value = Me.observacion
                End If

                P = cmd.Parameters.Add("?via_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                If Me.via_id = 0 Then
                    P.Value = DBNull.Value
                Else
                    P.Value = Me.via_id
                End If

                P = cmd.Parameters.Add("?caso_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                P.Value = Me.caso_id

                P = cmd.Parameters.Add("?usuario_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                P.Value = Me.usuario_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                ' The original exception is replaced by a plain Exception that carries only its
                ' message, so callers cannot catch the specific MySQL exception type.
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is read from the command that ran the INSERT, after any commit.
            Return cmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Updates the row matching both id and caso_id; caso_id appears only in the WHERE clause, so
    ''' it cannot be changed here. The result is True whenever no exception occurs, even if no row
    ''' matched. If id 7 is held in memory under caso_id 4 but stored under case 3, nothing changes
    ''' and True is still returned. Transaction handling and NULL mapping are the same as in Insert.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean

        Dim P As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "UPDATE caso_linea SET " &
                                    "fechahora=?fechahora,estado=?estado,observacion=?observacion,via_id=?via_id,usuario_id=?usuario_id" &
                                    " WHERE id=?id AND caso_id=?caso_id"
                P = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                P.Value = Me.id

                P = cmd.Parameters.Add("?fechahora", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                P.Value = Me.fechahora

                P = cmd.Parameters.Add("?estado", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                If Me.estado = "" Then
                    P.Value = DBNull.Value
                Else
                    P.Value = Me.estado
                End If

                P = cmd.Parameters.Add("?observacion", MySql.Data.MySqlClient.MySqlDbType.Text, 0)
                If Me.observacion = "" Then
                    P.Value = DBNull.Value
                Else
                    P.Value = Me.observacion
                End If

                P = cmd.Parameters.Add("?via_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                If Me.via_id = 0 Then
                    P.Value = DBNull.Value
                Else
                    P.Value = Me.via_id
                End If

                P = cmd.Parameters.Add("?caso_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                P.Value = Me.caso_id

                P = cmd.Parameters.Add("?usuario_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                P.Value = Me.usuario_id

                cmd.ExecuteNonQuery()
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
    ''' Inserts the row, or, when its key already exists, updates the listed columns instead.
    ''' caso_id is not in the update list, so an existing row keeps its case. With id 0 the id is
    ''' sent as NULL, so the insert does not supply a key.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer

        Dim P As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "INSERT INTO caso_linea " &
                                    "(id,fechahora,estado,observacion,via_id,caso_id,usuario_id)" &
                                    " VALUES " &
                                    "(?id,?fechahora,?estado,?observacion,?via_id,?caso_id,?usuario_id)" & vbCrLf &
                                    " ON DUPLICATE KEY UPDATE " &
                                    "fechahora=?fechahora,estado=?estado,observacion=?observacion,via_id=?via_id,usuario_id=?usuario_id"
                P = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If Me.id = 0 Then
                    P.Value = DBNull.Value
                Else
                    P.Value = Me.id
                End If

                P = cmd.Parameters.Add("?fechahora", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                P.Value = Me.fechahora

                P = cmd.Parameters.Add("?estado", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                If Me.estado = "" Then
                    P.Value = DBNull.Value
                Else
                    P.Value = Me.estado
                End If

                P = cmd.Parameters.Add("?observacion", MySql.Data.MySqlClient.MySqlDbType.Text, 0)
                If Me.observacion = "" Then
                    P.Value = DBNull.Value
                Else
                    P.Value = Me.observacion
                End If

                P = cmd.Parameters.Add("?via_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                If Me.via_id = 0 Then
                    P.Value = DBNull.Value
                Else
                    P.Value = Me.via_id
                End If

                P = cmd.Parameters.Add("?caso_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                P.Value = Me.caso_id

                P = cmd.Parameters.Add("?usuario_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                P.Value = Me.usuario_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Only a positive LastInsertedId replaces id, so when it reports 0 the object keeps
            ' the id it already had.
            If cmd.LastInsertedId > 0 Then
                Me.id = cmd.LastInsertedId
            End If
            Return cmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Deletes by id and caso_id, which must both match. Like Update, it returns True even when no
    ''' row was removed, and it follows the same transaction rules as Insert.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean

        Dim P As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "DELETE FROM caso_linea WHERE id=?id AND caso_id=?caso_id"
                P = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                P.Value = Me.id

                P = cmd.Parameters.Add("?caso_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                P.Value = Me.caso_id

                cmd.ExecuteNonQuery()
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
    ''' Reading this triggers the lazy Via load, and a query on first use; with via_id 0 it returns
    ''' the nombre of an empty via object.
    ''' </summary>
    Public ReadOnly Property v_ViaSol As String
        Get
            Return Via.nombre
        End Get
    End Property

    ''' <summary>
    ''' Triggers the lazy Usuario load in the same way and returns that record's usuario field; with
    ''' usuario_id 0 it reads from an empty usuario.
    ''' </summary>
    Public ReadOnly Property v_Registro As String
        Get
            Return Usuario.usuario
        End Get
    End Property

End Class
