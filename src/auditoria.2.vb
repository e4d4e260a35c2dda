' Maps rows of the auditoria table to objects of this class and writes them back through MySQL
' commands. Each shared FillList method runs a SELECT into a DataTable and passes it to
' CargarLista, which creates one object per row and fills it through CargarFila. FillByauditoria
' reuses CargarFila to load a single row into the current instance. Insert, Update, InsertUpdate
' and Delete write the instance's fields, either inside a transaction the caller supplies or
' inside one they open, commit and roll back themselves. The Comunicacion, Entidad and Usuario
' properties load their related record on first read through the session connection, and
' UsuarioAyN and EntidadAyN read through them.
Imports MySql.Data.MySqlClient
''' <summary>
''' Each instance holds one row of the auditoria table. An id of 0 means the row has not been
''' stored, and InsertUpdate uses that to decide whether the database assigns the key.
''' </summary>
Public Class auditoria
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property
    Private _fecha_hora As DateTime
    Public Property fecha_hora() As DateTime
        Get
            Return _fecha_hora
        End Get
        Set(ByVal Value As DateTime)
            _fecha_hora = Value
        End Set
    End Property
    Private _detalle As String
    Public Property detalle() As String
        Get
            Return _detalle
        End Get
        Set(ByVal Value As String)
            _detalle = Value
        End Set
    End Property
    Private _valoracion As String
    Public Property valoracion() As String
        Get
            Return _valoracion
        End Get
        Set(ByVal Value As String)
            _valoracion = Value
        End Set
    End Property
    Private _entidad_id As Integer
    Public Property entidad_id() As Integer
        Get
            Return _entidad_id
        End Get
        Set(ByVal Value As Integer)
            _entidad_id = Value
        End Set
    End Property
    Private _usuario_id As Integer
    Public Property usuario_id() As Integer
        Get
            Return _usuario_id
        End Get
        Set(ByVal Value As Integer)
            _usuario_id = Value
        End Set
    End Property
    Private _comunicacion_id As Integer
    Public Property comunicacion_id() As Integer
        Get
            Return _comunicacion_id
        End Get
        Set(ByVal Value As Integer)
            _comunicacion_id = Value
        End Set
    End Property
    ''' <summary>
    ''' The constructor does not set this value, and no query, write or Clone here reads or writes
    ''' it, so it keeps the Char default unless a caller assigns it.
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
    ''' <summary>
    ''' The related record is loaded lazily through the session's shared connection, not through a
    ''' connection passed by the caller.
    ''' </summary>
    Private _Comunicacion As comunicacion
    Public Property Comunicacion() As comunicacion
        Get
            ' The record is loaded only once. Later reads return the cached object even if
            ' comunicacion_id has changed since. Assigning through the setter replaces the cache,
            ' and assigning Nothing makes the next read load it again.
            If _Comunicacion Is Nothing Then
                _Comunicacion = New comunicacion
                _Comunicacion.FillBycomunicacion(_comunicacion_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Comunicacion
        End Get
        Set(ByVal Value As comunicacion)
            _Comunicacion = Value
        End Set
    End Property
    Private _Entidad As entidad
    Public Property Entidad() As entidad
        Get
            ' Same lazy, load-once rule as Comunicacion. The cache does not follow later changes
            ' to entidad_id.
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                _Entidad.FillByEntidad(_entidad_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Entidad
        End Get
        Set(ByVal Value As entidad)
            _Entidad = Value
        End Set
    End Property
    Private _Usuario As usuario
    Public Property Usuario() As usuario
        Get
            ' Same lazy, load-once rule as Comunicacion. The cache does not follow later changes
            ' to usuario_id.
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                _Usuario.FillByUsuario(_usuario_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Usuario
        End Get
        Set(ByVal Value As usuario)
            _Usuario = Value
        End Set
    End Property
    ''' <summary>
    ''' These defaults match what the write methods treat as empty. A new object saved unchanged
    ''' stores NULL for valoracion, entidad_id and comunicacion_id, stores 0 for usuario_id, and
    ''' stores the 1900-01-01 date. An id of 0 marks the object as not yet stored.
    ''' </summary>
    Public Sub New()
        id = 0
        fecha_hora = CDate("1900-01-01 00:00:00")
        detalle = ""
        valoracion = ""
        entidad_id = 0
        usuario_id = 0
        comunicacion_id = 0
    End Sub

    ''' <summary>
    ''' Reads the whole table, with no filter and no ORDER BY, so row order is whatever the server
    ''' returns. An empty table yields an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of auditoria)

        Using Cmd As New MySqlCommand

            Dim L As New List(Of auditoria)

            With Cmd
                .CommandText = "SELECT id,fecha_hora,detalle,valoracion,entidad_id,usuario_id,comunicacion_id FROM auditoria"

                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)

                CargarLista(Dt, L)
            End With

            Return L

        End Using

    End Function

    Public Shared Function FillListByComunicacion(ByVal comunicacion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of auditoria)

        Using Cmd As New MySqlCommand

            Dim L As New List(Of auditoria)

            With Cmd
                ' The two parts join with a line break, so the final text is the SELECT followed
                ' by the WHERE clause on its own line. The integer is bound as a parameter, not
                ' concatenated into the SQL.
                .CommandText = "SELECT id,fecha_hora,detalle,valoracion,entidad_id,usuario_id,comunicacion_id FROM auditoria" & vbCrLf
                .CommandText += "WHERE comunicacion_id = ?comunicacion_id"
                .Parameters.AddWithValue("?comunicacion_id", comunicacion_id)

                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)

                CargarLista(Dt, L)
            End With

            Return L

        End Using

    End Function

    Public Shared Function FillListByEntidad(ByVal entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of auditoria)

        Using Cmd As New MySqlCommand

            Dim L As New List(Of auditoria)

            With Cmd
                .CommandText = "SELECT id,fecha_hora,detalle,valoracion,entidad_id,usuario_id,comunicacion_id FROM auditoria" & vbCrLf
                .CommandText += "WHERE entidad_id = ?entidad_id"
                .Parameters.AddWithValue("?entidad_id", entidad_id)

                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)

                CargarLista(Dt, L)
            End With

            Return L

        End Using

    End Function

    Public Shared Function FillListByUsuario(ByVal usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of auditoria)

        Using Cmd As New MySqlCommand

            Dim L As New List(Of auditoria)

            With Cmd
                .CommandText = "SELECT id,fecha_hora,detalle,valoracion,entidad_id,usuario_id,comunicacion_id FROM auditoria" & vbCrLf
                .CommandText += "WHERE usuario_id = ?usuario_id"
                .Parameters.AddWithValue("?usuario_id", usuario_id)

                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)

                CargarLista(Dt, L)
            End With

            Return L

        End Using

    End Function

    ''' <summary>
    ''' Appends to the list it is given and never clears it, so rows from several tables can be
    ''' collected into one list. An empty table leaves the list unchanged.
    ''' </summary>
    Public Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of auditoria))
        Dim O As auditoria
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                O = New auditoria
                auditoria.CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If

    End Sub
    ''' <summary>
    ''' A NULL column is skipped, so the target keeps its earlier value. On a fresh object a NULL
    ''' entidad_id stays 0 and a NULL valoracion stays "", which mirrors the writes turning 0 and ""
    ''' into NULL. Every SELECT in this class returns all seven columns, so each Item lookup finds
    ''' its column.
    ''' </summary>
    Public Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As auditoria)
        If Fila.Item("id") IsNot DBNull.Value Then O.id = CInt(Fila.Item("id"))
        ' The value passes through its text form and is parsed back, so the result depends on
        ' Date.Parse accepting the string the driver produces.
        If Fila.Item("fecha_hora") IsNot DBNull.Value Then O.fecha_hora = Date.Parse(Fila.Item("fecha_hora").ToString)
        If Fila.Item("detalle") IsNot DBNull.Value Then O.detalle = CStr(Fila.Item("detalle"))
        If Fila.Item("valoracion") IsNot DBNull.Value Then O.valoracion = CStr(Fila.Item("valoracion"))
        If Fila.Item("entidad_id") IsNot DBNull.Value Then O.entidad_id = CInt(Fila.Item("entidad_id"))
        If Fila.Item("usuario_id") IsNot DBNull.Value Then O.usuario_id = CInt(Fila.Item("usuario_id"))
        If Fila.Item("comunicacion_id") IsNot DBNull.Value Then O.comunicacion_id = CInt(Fila.Item("comunicacion_id"))
    End Sub

    ''' <summary>
    ''' Loads one row by primary key into this instance. If no row matches, every field keeps its
    ''' current value, so callers cannot tell "not found" from an unchanged object except by
    ''' checking id.
    ''' </summary>
    Public Sub FillByauditoria(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)

        Using Cmd As New MySqlCommand

            With Cmd
                .CommandText = "SELECT id,fecha_hora,detalle,valoracion,entidad_id,usuario_id,comunicacion_id FROM auditoria WHERE id=?id"

                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)

                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    auditoria.CargarFila(Fila, Me)
                End If
            End With

        End Using

    End Sub

    ''' <summary>
    ''' Copies only the seven column fields. EstadoFila and the cached related objects are not
    ''' copied, so the clone loads its Comunicacion, Entidad and Usuario afresh on first read.
    ''' </summary>
    Public Function Clone() As auditoria

        Dim Ret As New auditoria

        With Ret
            .id = id
            .fecha_hora = fecha_hora
            .detalle = detalle
            .valoracion = valoracion
            .entidad_id = entidad_id
            .usuario_id = usuario_id
            .comunicacion_id = comunicacion_id

        End With

        Return Ret

    End Function

    ''' <summary>
    ''' Inserts a new row without sending id, so the database assigns the key. On success the
    ''' generated key is stored in id and returned. With a caller transaction, nothing is committed
    ''' here.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim param As New MySqlParameter
        Dim Tran As MySqlTransaction
        Dim Cmd As New MySqlCommand

        Try

            ' Opens the connection only when needed and never closes it. The caller owns the
            ' connection's lifetime across these methods.
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            ' When no transaction is passed, the method owns the one it begins and must commit or
            ' roll it back itself. A passed transaction is left for the caller to finish.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If

            With Cmd
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO auditoria (fecha_hora,detalle,valoracion,entidad_id,usuario_id,comunicacion_id) VALUES (?fecha_hora,?detalle,?valoracion,?entidad_id,?usuario_id,?comunicacion_id)"

                    param = .Parameters.Add("?fecha_hora", MySqlDbType.DateTime, 0)
                    param.Value = fecha_hora
                    param = .Parameters.Add("?detalle", MySqlDbType.VarString, 250)
                    param.Value = detalle
                    param = .Parameters.Add("?valoracion", MySqlDbType.VarString, 10)
                    ' An empty string is stored as NULL, and CargarFila reads NULL back as "", so
                    ' the round trip keeps "".
                    If valoracion = "" Then
                        param.Value = DBNull.Value
                    Else
                        param.Value = valoracion
                    End If
                    param = .Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                    ' A 0 foreign key is stored as NULL. usuario_id below has no such mapping and
                    ' is written as given, even when it is 0.
                    If entidad_id = 0 Then
                        param.Value = DBNull.Value
                    Else
                        param.Value = entidad_id
                    End If
                    param = .Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                    param.Value = usuario_id
                    param = .Parameters.Add("?comunicacion_id", MySqlDbType.UInt32, 10)
                    If comunicacion_id = 0 Then
                        param.Value = DBNull.Value
                    Else
                        param.Value = comunicacion_id
                    End If

                    .ExecuteNonQuery()

                    ' The commit happens only for a self-owned transaction. With a caller's
                    ' transaction, the row stays uncommitted until the caller commits.
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If

                Catch ex As Exception
                    ' After a rollback of a self-owned transaction, the error is rethrown as a
                    ' plain Exception carrying only the original message. Callers cannot catch the
                    ' driver's specific exception type.
                    If _tran Is Nothing Then
                        Tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)

                End Try

                ' The generated key is read from the same command after it has run. For example,
                ' if the database assigns 57, id becomes 57 and 57 is returned.
                id = CInt(.LastInsertedId)

                Return CInt(.LastInsertedId)

            End With

        Finally
            If Cmd IsNot Nothing Then
                Cmd.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Overwrites every column of the row whose key equals id. Returns True whenever no exception
    ''' is thrown, including when no row matched, such as for an id of 0.
    ''' </summary>
    Public Overloads Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim param As New MySqlParameter
        Dim Tran As MySqlTransaction
        Dim Cmd As New MySqlCommand

        Try

            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If

            With Cmd
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    .CommandText = "UPDATE auditoria SET fecha_hora=?fecha_hora,detalle=?detalle,valoracion=?valoracion,entidad_id=?entidad_id,usuario_id=?usuario_id,comunicacion_id=?comunicacion_id WHERE id=?id"

                    param = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    param.Value = id
                    param = .Parameters.Add("?fecha_hora", MySqlDbType.DateTime, 0)
                    param.Value = fecha_hora
                    param = .Parameters.Add("?detalle", MySqlDbType.VarString, 250)
                    param.Value = detalle
                    param = .Parameters.Add("?valoracion", MySqlDbType.VarString, 10)
                    If valoracion = "" Then
                        param.Value = DBNull.Value
                    Else
                        param.Value = valoracion
                    End If
                    param = .Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                    If entidad_id = 0 Then
                        param.Value = DBNull.Value
                    Else
                        param.Value = entidad_id
                    End If
                    param = .Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                    param.Value = usuario_id
                    param = .Parameters.Add("?comunicacion_id", MySqlDbType.UInt32, 10)
                    If comunicacion_id = 0 Then
                        param.Value = DBNull.Value
                    Else
                        param.Value = comunicacion_id
                    End If

                    .ExecuteNonQuery()

                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If

                Catch ex As Exception
                    If _tran Is Nothing Then
                        Tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)

                End Try

            End With

        Finally
            If Cmd IsNot Nothing Then
                Cmd.Dispose()
            End If
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Runs an insert that turns into an update on a duplicate key. An id of 0 is sent as NULL, so
    ''' the database generates a new key. A non-zero id inserts a row with that key, or updates the
    ''' existing row with that key.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim param As New MySqlParameter
        Dim Tran As MySqlTransaction
        Dim Cmd As New MySqlCommand

        Try

            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If

            With Cmd
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO auditoria (id,fecha_hora,detalle,valoracion,entidad_id,usuario_id,comunicacion_id) VALUES (?id,?fecha_hora,?detalle,?valoracion,?entidad_id,?usuario_id,?comunicacion_id)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE fecha_hora=?fecha_hora,detalle=?detalle,valoracion=?valoracion,entidad_id=?entidad_id,usuario_id=?usuario_id,comunicacion_id=?comunicacion_id"

                    param = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    If id = 0 Then
                        param.Value = DBNull.Value
                    Else
                        param.Value = id
                    End If
                    param = .Parameters.Add("?fecha_hora", MySqlDbType.DateTime, 0)
                    param.Value = fecha_hora
                    param = .Parameters.Add("?detalle", MySqlDbType.VarString, 250)
                    param.Value = detalle
                    param = .Parameters.Add("?valoracion", MySqlDbType.VarString, 10)
                    If valoracion = "" Then
                        param.Value = DBNull.Value
                    Else
                        param.Value = valoracion
                    End If
                    param = .Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                    If entidad_id = 0 Then
                        param.Value = DBNull.Value
                    Else
                        param.Value = entidad_id
                    End If
                    param = .Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                    param.Value = usuario_id
                    param = .Parameters.Add("?comunicacion_id", MySqlDbType.UInt32, 10)
                    If comunicacion_id = 0 Then
                        param.Value = DBNull.Value
                    Else
                        param.Value = comunicacion_id
                    End If

                    .ExecuteNonQuery()

                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If

                Catch ex As Exception
                    If _tran Is Nothing Then
                        Tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)

                End Try
                ' The generated key is read back only when id was 0. For example, id 0 on a new
                ' row given key 57 returns 57, while id 12 returns 12 whether a row was inserted
                ' or updated.
                If id = 0 Then id = CInt(.LastInsertedId)
                Return id
            End With
        Finally
            If Cmd IsNot Nothing Then
                Cmd.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Deletes the row whose key equals id. Returns True whenever no exception is thrown, even if
    ''' no row matched. The instance and its cached related objects are left as they were.
    ''' </summary>
    Public Overloads Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim param As New MySqlParameter
        Dim Tran As MySqlTransaction
        Dim Cmd As New MySqlCommand

        Try

            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If

            With Cmd
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    .CommandText = "DELETE FROM auditoria WHERE id=?id"

                    param = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    param.Value = id

                    .ExecuteNonQuery()

                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If

                Catch ex As Exception
                    If _tran Is Nothing Then
                        Tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)

                End Try

            End With

        Finally
            If Cmd IsNot Nothing Then
                Cmd.Dispose()
            End If
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Reading this triggers the lazy load of Usuario, so reading it across a list runs one query
    ''' per item whose Usuario is not yet cached.
    ''' </summary>
    Public ReadOnly Property UsuarioAyN As String
        Get
            Return Usuario.vAyN
        End Get
    End Property
    ''' <summary>
    ''' Same as UsuarioAyN, but loads Entidad on first read through the session connection.
    ''' </summary>
    Public ReadOnly Property EntidadAyN As String
        Get
            Return Entidad.vAyN
        End Get
    End Property
    ''' <summary>
    ''' An omitted desde is Nothing, which for Date equals Date.MinValue, so passing Date.MinValue
    ''' also counts as no start date. The branch taken depends only on whether desde is set and
    ''' whether usuario_id is non-zero.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, Optional ByVal desde As Date = Nothing, Optional ByVal hasta As Date = Nothing, Optional ByVal usuario_id As Integer = 0) As List(Of auditoria)
        Using Cmd As New MySqlCommand

            Dim L As New List(Of auditoria)

            With Cmd
                .CommandText = "SELECT id,fecha_hora,detalle,valoracion,entidad_id,usuario_id,comunicacion_id " & vbCrLf &
                    " FROM auditoria a "

                ' Matching compares only month and day, so the year is ignored. With desde 15 Mar
                ' and hasta 20 Apr, every entry dated between 03-15 and 04-20 matches, in any year.
                ' Each entry's day is moved into desde's year and into hasta's year, so a range
                ' that crosses the new year, such as 20 Dec to 10 Jan, keeps both of its ends.
                If desde = Nothing And usuario_id <> 0 Then
                    ' This branch filters only by user, and hasta is not used.
                    .CommandText += "WHERE usuario_id = ?usuario_id"
                    .Parameters.AddWithValue("usuario_id", usuario_id)
                ElseIf desde <> Nothing And usuario_id = 0 Then
                    .CommandText += " WHERE (CONCAT(YEAR(?desde),DATE_FORMAT(a.fecha_hora,'-%m-%d')) BETWEEN DATE(?desde) AND DATE(?hasta) OR CONCAT(YEAR(?hasta),DATE_FORMAT(a.fecha_hora,'-%m-%d')) BETWEEN DATE(?desde) AND DATE(?hasta)) "
                    ' Both bounds are sent as dates without a time part, so whole days are
                    ' compared.
                    .Parameters.AddWithValue("?desde", desde.Date)
                    .Parameters.AddWithValue("?hasta", hasta.Date)
                ElseIf desde <> Nothing And usuario_id <> 0 Then
                    ' This branch adds the user filter to the same month-and-day range test.
                    .CommandText += " WHERE usuario_id = ?usuario_id AND (CONCAT(YEAR(?desde),DATE_FORMAT(a.fecha_hora,'-%m-%d')) BETWEEN DATE(?desde) AND DATE(?hasta) OR CONCAT(YEAR(?hasta),DATE_FORMAT(a.fecha_hora,'-%m-%d')) BETWEEN DATE(?desde) AND DATE(?hasta)) "
                    .Parameters.AddWithValue("?desde", desde.Date)
                    .Parameters.AddWithValue("?hasta", hasta.Date)
                    .Parameters.AddWithValue("usuario_id", usuario_id)
                End If
                ' With neither a start date nor a user, no WHERE clause is added and this limit
                ' alone bounds the result. There is no ORDER BY, so the 1000 rows kept when more
                ' match are not chosen by date.
                .CommandText += " LIMIT 1000"

                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)

                ' Related records are not loaded here. They load one by one when their properties
                ' are first read.
                CargarLista(Dt, L)
            End With

            Return L
        End Using
    End Function

End Class
