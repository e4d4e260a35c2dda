' Reads rows of the nota_contenido table into objects and writes them back with MySQL commands.
' Every read runs a SELECT of the same six columns into a DataTable. CargarLista then builds one
' object per row through CargarFila, which replaces database nulls with the property defaults,
' while FillBynota_contenido loads a single row into the current object. Insert, Update,
' InsertUpdate and Delete share one transaction pattern: they open a closed connection, and they
' commit or roll back only a transaction they began themselves. Some queries take their connection
' and branch from the session rather than from arguments, and branch objects are looked up lazily
' from the loaded branch list.
Imports MySql.Data.MySqlClient
Imports modFunciones
Imports modRecursos

Imports Newtonsoft.Json
Public Class nota_contenido
    ''' <summary>
    ''' Cache for the branch objects; Nothing means the lookup has not happened yet, and the setters
    ''' can put Nothing back to force a fresh one.
    ''' </summary>
    Private _Sucursal_Origen As sucursal
    Private _Sucursal_Destino As sucursal

    Public Property Sucursal_Origen As sucursal
        Set(ByVal value As sucursal)
            _Sucursal_Origen = value
        End Set
        Get
            ' The branch is looked up once and cached. Later changes to sucursal_origen_id do not
            ' refresh it; assign Nothing to force a new lookup. An id no loaded branch has
            ' gives an empty sucursal.
            If _Sucursal_Origen Is Nothing Then
                _Sucursal_Origen = New sucursal
                _Sucursal_Origen = If(ClsEnumerados.Instancia.lst_Sucursal.FirstOrDefault(Function(s) s.id = sucursal_origen_id), _Sucursal_Origen)
            End If
            Return _Sucursal_Origen
        End Get
    End Property
    Public Property Sucursal_Destino As sucursal
        Set(ByVal value As sucursal)
            _Sucursal_Destino = value
        End Set
        Get
            ' Same caching as the sending branch: it is kept after sucursal_destino_id changes,
            ' and an id not in the list gives an empty sucursal.
            If _Sucursal_Destino Is Nothing Then
                _Sucursal_Destino = New sucursal
                _Sucursal_Destino = If(ClsEnumerados.Instancia.lst_Sucursal.FirstOrDefault(Function(s) s.id = sucursal_destino_id), _Sucursal_Destino)
            End If
            Return _Sucursal_Destino
        End Get
    End Property
    Public ReadOnly Property EmpresaSucursalOrigen As String
        Get
            ' Comparing an Integer with Nothing compares it with 0, so an unset id returns Nothing
            ' without running the lookup or caching an empty branch.
            If Me.sucursal_origen_id <> Nothing Then
                Return Sucursal_Origen.v_EmpresaSucursal
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property EmpresaSucursalDestino As String
        Get
            If Me.sucursal_destino_id <> Nothing Then
                Return Sucursal_Destino.v_EmpresaSucursal
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns every note whose sending branch is the given id, or an empty list when none exist.
    ''' The data adapter opens a closed connection for the Fill and closes it again.
    ''' </summary>
    Shared Function FillListBySucursalOrigen(ByVal sucursal_origen_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of nota_contenido)
        Using _Command As New MySqlCommand
            Dim Lista As New List(Of nota_contenido)
            ' The vbCrLf keeps the appended WHERE clause apart from the table name; without a
            ' separator the SQL would read nota_contenidoWHERE.
            _Command.CommandText = "SELECT id,numero,fechahora,contenido,sucursal_origen_id,sucursal_destino_id FROM nota_contenido" & vbCrLf
            _Command.CommandText &= "WHERE sucursal_origen_id = ?sucursal_origen_id"
            _Command.Parameters.AddWithValue("?sucursal_origen_id", sucursal_origen_id)
            _Command.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(_Command)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Mirror of FillListBySucursalOrigen, filtering on the receiving branch instead.
    ''' </summary>
    Shared Function FillListBySucursalDestino(ByVal sucursal_destino_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of nota_contenido)
        Using _Command As New MySqlCommand
            Dim Lista As New List(Of nota_contenido)
            _Command.CommandText = "SELECT id,numero,fechahora,contenido,sucursal_origen_id,sucursal_destino_id FROM nota_contenido" & vbCrLf
            _Command.CommandText &= "WHERE sucursal_destino_id = ?sucursal_destino_id"
            _Command.Parameters.AddWithValue("?sucursal_destino_id", sucursal_destino_id)
            _Command.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(_Command)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Computes the next sequence number for the session's branch rather than the last one used. It
    ''' expects numero to hold the branch id in its first four characters and the sequence after the
    ''' first '-'. For example, "0003-0041" gives LOCATE = 5 and LENGTH = 9, so RIGHT takes 4
    ''' characters, "0041", which converts to 41, and 42 is returned. With no notes for the branch,
    ''' MAX is NULL and IFNULL gives 1.
    ''' </summary>
    Function ReturnLastNro() As Integer
        Using _Command As New MySqlCommand
            _Command.Connection = ClsVariablesSesion.Instancia.getConn
            _Command.CommandText = "SELECT IFNULL(MAX(CONVERT(RIGHT(numero, LENGTH(numero) - LOCATE('-', numero)),UNSIGNED INTEGER))+1,1) AS nuevo" & vbCrLf
            _Command.CommandText &= " FROM nota_contenido" & vbCrLf
            _Command.CommandText &= " WHERE (CONVERT(LEFT(numero, 4), unsigned integer) =?IdSuc)"
            _Command.Parameters.AddWithValue("?IdSuc", ClsVariablesSesion.Instancia.Sucursal.id)
            ' ExecuteScalar returns an Object, and the implicit conversion turns it into the
            ' Integer result.
            Return _Command.ExecuteScalar
        End Using
    End Function
    ''' <summary>
    ''' Always limits the result to notes sent by the session's branch and uses the session
    ''' connection. The date filter applies only when both dates are given, since an omitted Date
    ''' stays at its default value. The number filter applies only when num is not empty.
    ''' </summary>
    Shared Function FillListBySucursalOrigen_Parameters(Optional fecha_desde As Date = Nothing, Optional fecha_hasta As Date = Nothing, Optional num As String = "") As List(Of nota_contenido)
        Using _Command As New MySqlCommand
            Dim Lista As New List(Of nota_contenido)
            With _Command
                .CommandText = "SELECT id,numero,fechahora,contenido,sucursal_origen_id,sucursal_destino_id FROM nota_contenido" & vbCrLf
                .CommandText &= "WHERE sucursal_origen_id = ?sucursal_origen_id"
                .Parameters.AddWithValue("?sucursal_origen_id", ClsVariablesSesion.Instancia.Sucursal.id)
                If fecha_desde <> Nothing And fecha_hasta <> Nothing Then
                    ' Only month and day are compared, so notes from every year match. Each day is
                    ' moved into the start's year and into the end's year, so a range that crosses
                    ' the new year keeps both of its ends.
                    .CommandText &= " AND (CONCAT(YEAR(?desde),DATE_FORMAT(fechahora,'-%m-%d')) BETWEEN DATE(?desde) AND DATE(?hasta) OR CONCAT(YEAR(?hasta),DATE_FORMAT(fechahora,'-%m-%d')) BETWEEN DATE(?desde) AND DATE(?hasta)) "
                    ' Each date is added once but used several times in the SQL. In a
                    ' December-to-January range, a December note passes through the first test,
                    ' which moves it into the start's year. A January note fails that test and
                    ' passes only through the second, which moves it into the end's year.
                    .Parameters.AddWithValue("?desde", fecha_desde.Date)
                    .Parameters.AddWithValue("?hasta", fecha_hasta.Date)
                End If
                If num <> "" Then
                    ' An exact match on the whole numero text, so a partial number finds nothing.
                    .CommandText &= " AND numero = ?numero "
                    .Parameters.AddWithValue("?numero", num)
                End If
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim Da As New MySqlDataAdapter(_Command)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' An id of 0 marks a note not yet stored; InsertUpdate sends it as NULL so the database
    ''' assigns one.
    ''' </summary>
    Public Property id As Integer = 0
    Public Property numero As String = ""
    ''' <summary>
    ''' CargarFila uses the same date for a null fechahora, so a loaded note with no date looks like
    ''' a freshly created one.
    ''' </summary>
    Public Property fechahora As Date = CDate("1900-01-01 00:00:00")
    Public Property contenido As String = ""
    Public Property sucursal_origen_id As Integer = 0
    Public Property sucursal_destino_id As Integer = 0

    ''' <summary>
    ''' Kept only in memory: no query here reads or writes it, and Clone copies it.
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
    ''' Loads the whole table with no filter, through the caller's connection.
    ''' </summary>
    Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of nota_contenido)

        Using _Command As New MySqlCommand
            Dim Lista As New List(Of nota_contenido)
            _Command.CommandText = "SELECT id,numero,fechahora,contenido,sucursal_origen_id,sucursal_destino_id FROM nota_contenido"
            _Command.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(_Command)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list it is given, so any items already in it stay ahead of the new ones. The
    ''' Count check only skips the loop for an empty table.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of nota_contenido))
        If Dt.Rows.Count > 0 Then
            For Each miRow As DataRow In Dt.Rows
                Dim O As New nota_contenido
                CargarFila(miRow, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column falls back to the same default as its property initializer when it is DBNull.
    ''' All other values go through implicit conversion from Object, so a column of an incompatible
    ''' type throws here.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As nota_contenido)
        If Fila.Item("id") IsNot DBNull.Value Then
            O.id = Fila.Item("id")
        Else
            O.id = 0
        End If
        If Fila.Item("numero") IsNot DBNull.Value Then
            O.numero = Fila.Item("numero")
        Else
            O.numero = ""
        End If
        If Fila.Item("fechahora") IsNot DBNull.Value Then
            ' The date is turned into text and parsed back, so the value depends on the current
            ' culture reading its own output.
            O.fechahora = Date.Parse(Fila.Item("fechahora").ToString())
        Else
            O.fechahora = CDate("1900-01-01 00:00:00")
        End If
        If Fila.Item("contenido") IsNot DBNull.Value Then
            O.contenido = Fila.Item("contenido")
        Else
            O.contenido = ""
        End If
        If Fila.Item("sucursal_origen_id") IsNot DBNull.Value Then
            O.sucursal_origen_id = Fila.Item("sucursal_origen_id")
        Else
            O.sucursal_origen_id = 0
        End If
        If Fila.Item("sucursal_destino_id") IsNot DBNull.Value Then
            O.sucursal_destino_id = Fila.Item("sucursal_destino_id")
        Else
            O.sucursal_destino_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Fills the current object in place. When no row has the id, every field keeps its previous
    ''' value, so a caller cannot tell a miss from a stale object without checking id. The cached
    ''' branch objects are not reset when the ids change.
    ''' </summary>
    Sub FillBynota_contenido(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)

        Using _Command As New MySqlCommand
            _Command.CommandText = "SELECT id,numero,fechahora,contenido,sucursal_origen_id,sucursal_destino_id FROM nota_contenido WHERE id=?id"
            _Command.Connection = _Conexion
            _Command.Parameters.AddWithValue("id", Id)
            Dim Da As New MySqlDataAdapter(_Command)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Copies the six stored columns and EstadoFila but not the cached branch objects, so the clone
    ''' looks its branches up again from its own ids.
    ''' </summary>
    Function Clone() As nota_contenido
        Dim Cln As New nota_contenido
        Cln.id = Me.id
        Cln.numero = Me.numero
        Cln.fechahora = Me.fechahora
        Cln.contenido = Me.contenido
        Cln.sucursal_origen_id = Me.sucursal_origen_id
        Cln.sucursal_destino_id = Me.sucursal_destino_id
        Cln.EstadoFila = Me.EstadoFila
        Return Cln
    End Function
    ''' <summary>
    ''' Adds a new row and returns the id the database generated, also storing it in id. When _tran
    ''' is Nothing the method begins and commits its own transaction. When a caller passes one, the
    ''' caller owns the commit and the rollback. Either way the connection is left open afterward.
    ''' </summary>
    Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Parameter As New MySqlParameter
        Dim _Transaccion As MySqlTransaction
        Using _Command As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Transaccion = _Conexion.BeginTransaction
            Else
                _Transaccion = _tran
            End If
            _Command.Transaction = _Transaccion
            _Command.Connection = _Conexion
            Try
                _Command.CommandText = "INSERT INTO nota_contenido (numero,fechahora,contenido,sucursal_origen_id,sucursal_destino_id) VALUES (?numero,?fechahora,?contenido,?sucursal_origen_id,?sucursal_destino_id)"
                ' The sizes given here only describe the parameters; longer numero or contenido
                ' text still reaches the server as given.
                _Command.Parameters.Add("?numero", MySqlDbType.VarChar, 20).Value = Me.numero
                _Command.Parameters.Add("?fechahora", MySqlDbType.Date, 0).Value = Me.fechahora
                _Command.Parameters.Add("?contenido", MySqlDbType.VarChar, 250).Value = Me.contenido
                _Command.Parameters.Add("?sucursal_origen_id", MySqlDbType.UInt32, 5).Value = Me.sucursal_origen_id
                _Command.Parameters.Add("?sucursal_destino_id", MySqlDbType.UInt32, 5).Value = Me.sucursal_destino_id
                _Command.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Transaccion.Rollback()
                End If
                ' Callers receive a plain Exception that carries only the message of the original
                ' error, not its type.
                Throw New Exception(ex.Message)
            End Try
            ' Read after the commit; with a caller's transaction the id is set even though that
            ' transaction may later be rolled back.
            Me.id = _Command.LastInsertedId
            Return _Command.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Overwrites every column of the row matching id. Failures throw, so the result is always
    ''' True. An id that matches no row still returns True, because the affected-row count is not
    ''' checked.
    ''' </summary>
    Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Parameter As New MySqlParameter
        Dim _Transaccion As MySqlTransaction
        Using _Command As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Transaccion = _Conexion.BeginTransaction
            Else
                _Transaccion = _tran
            End If
            _Command.Transaction = _Transaccion
            _Command.Connection = _Conexion
            Try
                _Command.CommandText = "UPDATE nota_contenido SET numero=?numero,fechahora=?fechahora,contenido=?contenido,sucursal_origen_id=?sucursal_origen_id,sucursal_destino_id=?sucursal_destino_id WHERE id=?id"
                _Command.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
                _Command.Parameters.Add("?numero", MySqlDbType.VarChar, 20).Value = Me.numero
                _Command.Parameters.Add("?fechahora", MySqlDbType.Date, 0).Value = Me.fechahora
                _Command.Parameters.Add("?contenido", MySqlDbType.VarChar, 250).Value = Me.contenido
                _Command.Parameters.Add("?sucursal_origen_id", MySqlDbType.UInt32, 5).Value = Me.sucursal_origen_id
                _Command.Parameters.Add("?sucursal_destino_id", MySqlDbType.UInt32, 5).Value = Me.sucursal_destino_id
                _Command.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using
    End Function
    ''' <summary>
    ''' Upserts the note: an id of 0 is sent as NULL so the database generates a new row, and any
    ''' other id inserts with that id or updates the existing row through ON DUPLICATE KEY UPDATE.
    ''' It follows the same transaction ownership rule as Insert.
    ''' </summary>
    Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Parameter As New MySqlParameter
        Dim _Transaccion As MySqlTransaction
        Using _Command As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Transaccion = _Conexion.BeginTransaction
            Else
                _Transaccion = _tran
            End If
            _Command.Transaction = _Transaccion
            _Command.Connection = _Conexion
            Try
                _Command.CommandText = "INSERT INTO nota_contenido (id,numero,fechahora,contenido,sucursal_origen_id,sucursal_destino_id) VALUES (?id,?numero,?fechahora,?contenido,?sucursal_origen_id,?sucursal_destino_id)" & vbCrLf
                _Command.CommandText &= " ON DUPLICATE KEY UPDATE numero=?numero,fechahora=?fechahora,contenido=?contenido,sucursal_origen_id=?sucursal_origen_id,sucursal_destino_id=?sucursal_destino_id"
                _Parameter = _Command.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                If Me.id = 0 Then
                    _Parameter.Value = DBNull.Value
                Else
                    _Parameter.Value = Me.id
                End If
                _Parameter = _Command.Parameters.Add("?numero", MySqlDbType.VarChar, 20)
                _Parameter.Value = Me.numero
                _Parameter = _Command.Parameters.Add("?fechahora", MySqlDbType.Date, 0)
                _Parameter.Value = Me.fechahora
                _Parameter = _Command.Parameters.Add("?contenido", MySqlDbType.VarChar, 250)
                _Parameter.Value = Me.contenido
                _Parameter = _Command.Parameters.Add("?sucursal_origen_id", MySqlDbType.UInt32, 5)
                _Parameter.Value = Me.sucursal_origen_id
                _Parameter = _Command.Parameters.Add("?sucursal_destino_id", MySqlDbType.UInt32, 5)
                _Parameter.Value = Me.sucursal_destino_id
                _Command.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Only a positive LastInsertedId replaces the id; when it is 0, the object's own id is
            ' kept and returned.
            If _Command.LastInsertedId > 0 Then Me.id = _Command.LastInsertedId
            Return Me.id
        End Using
    End Function
    ''' <summary>
    ''' Removes the row matching id under the same transaction rule; it returns True even when no
    ''' row had that id, since failures throw instead.
    ''' </summary>
    Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Parameter As New MySqlParameter
        Dim _Transaccion As MySqlTransaction
        Using _Command As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Transaccion = _Conexion.BeginTransaction
            Else
                _Transaccion = _tran
            End If
            _Command.Transaction = _Transaccion
            _Command.Connection = _Conexion
            Try
                _Command.CommandText = "DELETE FROM nota_contenido WHERE id=?id"
                _Command.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
                _Command.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using
    End Function
End Class
