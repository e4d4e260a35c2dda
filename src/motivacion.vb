' Maps rows of the motivacion table to objects, with shared read methods and instance write
' methods. The shared Fill methods run a SELECT over CAMPOS into a DataTable, and CargarLista
' turns each row into an object through CargarFila. Insert, Update, InsertUpdate and Delete all
' open the connection if it is closed. Each uses the caller's transaction when one is passed;
' otherwise it starts, commits and rolls back its own. The related cliente and fuente objects are
' loaded lazily on first access through the session connection, and NombreFuente and vTipo read
' through Fuente.
Imports MySql.Data
Imports MySql.Data.MySqlClient

Public Class motivacion
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property
    Private _fecha_alta As DateTime
    Public Property fecha_alta() As DateTime
        Get
            Return _fecha_alta
        End Get
        Set(value As DateTime)
            _fecha_alta = value
        End Set
    End Property
    Private _entidad_id As Integer
    Public Property entidad_id() As Integer
        Get
            Return _entidad_id
        End Get
        Set(value As Integer)
            _entidad_id = value
        End Set
    End Property
    Private _fuente_id As Integer
    Public Property fuente_id() As Integer
        Get
            Return _fuente_id
        End Get
        Set(value As Integer)
            _fuente_id = value
        End Set
    End Property

    ''' <summary>
    ''' No query or write method here reads or sets this value; only Clone copies it, so it lives in
    ''' memory only.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    Private _Cliente As cliente
    Public Property Cliente As cliente
        Get
            ' The cliente is created on first read and cached. If entidad_id is 0 or less, it
            ' stays an empty cliente and no query runs. Changing entidad_id later does not reload
            ' it unless the property is first set to Nothing.
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                If _entidad_id > 0 Then
                    _Cliente.FillBycliente(_entidad_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cliente
        End Get
        Set(value As cliente)
            _Cliente = value
        End Set
    End Property
    Public ReadOnly Property NombreFuente() As String
        Get
            ' Reading Fuente may query the database. A fuente with entidad_id 0 supplies its own
            ' nombre; otherwise the name comes from vAyN of its linked Entidad.
            If Fuente.entidad_id = 0 Then
                Return Fuente.nombre
            Else
                Return Fuente.Entidad.vAyN
            End If
        End Get
    End Property
    Public ReadOnly Property vTipo() As String
        Get
            Return Fuente.tipo
        End Get
    End Property

    Private _Fuente As fuente
    Public Property Fuente As fuente
        Get
            ' This follows the same lazy, cached load as Cliente, keyed on fuente_id. A fuente_id
            ' of 0 or less yields an empty fuente without a query.
            If _Fuente Is Nothing Then
                _Fuente = New fuente
                If _fuente_id > 0 Then
                    _Fuente.FillByfuente(_fuente_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Fuente
        End Get
        Set(value As fuente)
            _Fuente = value
        End Set
    End Property
    ' propiedades readonly
    ' propiedades para filtros de campos para consultas

    Public Shared ReadOnly Property CAMPOS() As String
        Get
            ' Every SELECT here aliases the table as m to match this list. CargarFila reads these
            ' four column names, so a new column must be added both here and there.
            Return "m.id,m.fecha_alta,m.entidad_id,m.fuente_id"
        End Get
    End Property

    ''' <summary>
    ''' funcion constructora que inicia todos los campos en valores por defecto
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' The date 1900-01-01 00:00:00 marks "no date". Update and InsertUpdate send NULL instead
        ' of it, and CargarFila puts it back when the column is NULL.
        id = 0
        fecha_alta = "1900-01-01 00:00:00"
        entidad_id = 0
        fuente_id = 0
    End Sub

    ''' <summary>
    ''' funcion que obtiene una lista de objetos sin ningun filtro y con las propiedades atributo que se llenaron en el select
    ''' </summary>
    ''' <param name="_Conexion">variable de conexion a la base de datos</param>
    ''' <returns>devuelve una lista de objetos del tipo motivacion</returns>
    ''' <remarks></remarks>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of motivacion)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of motivacion)
            ' There is no filter, so every row of the table is loaded into memory.
            cmd.CommandText = "SELECT " + CAMPOS + " FROM motivacion m"
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByCliente(entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of motivacion)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of motivacion)
            ' The literal ends in a line break, so the appended WHERE clause stays separated from
            ' the table alias.
            cmd.CommandText = "SELECT " + CAMPOS + " FROM motivacion m
"
            cmd.CommandText += "WHERE entidad_id = ?entidad_id"
            ' Passing the value as a parameter keeps entidad_id out of the SQL text.
            cmd.Parameters.AddWithValue("?entidad_id", entidad_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByFuente(fuente_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of motivacion)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of motivacion)
            cmd.CommandText = "SELECT " + CAMPOS + " FROM motivacion m
"
            ' This mirrors FillListByCliente but filters on fuente_id.
            cmd.CommandText += "WHERE fuente_id = ?fuente_id"
            cmd.Parameters.AddWithValue("?fuente_id", fuente_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of motivacion))
        ' An empty result leaves the list empty rather than Nothing. Rows are appended to the list
        ' as given, without clearing it first.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New motivacion
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As motivacion)
        ' Each NULL column falls back to the constructor default: 0 for the ids and the 1900
        ' marker for fecha_alta.
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Fila("fecha_alta") IsNot DBNull.Value Then
            ' The date goes through its text form and DateTime.Parse instead of a direct cast.
            O.fecha_alta = DateTime.Parse(Fila("fecha_alta").ToString)
        Else
            O.fecha_alta = "1900-01-01 00:00:00"
        End If
        If Fila("entidad_id") IsNot DBNull.Value Then
            O.entidad_id = Fila("entidad_id")
        Else
            O.entidad_id = 0
        End If
        If Fila("fuente_id") IsNot DBNull.Value Then
            O.fuente_id = Fila("fuente_id")
        Else
            O.fuente_id = 0
        End If
    End Sub

    Public Sub FillBymotivacion(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            ' Only the first returned row is used. If no row matches, this object keeps its
            ' current values instead of being reset.
            cmd.CommandText = "SELECT " + CAMPOS + " FROM motivacion m WHERE id=?id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow
                Fila = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Only the scalar fields are copied. The cached Cliente and Fuente are not, so the copy loads
    ''' its own on first access.
    ''' </summary>
    Public Function Clone() As motivacion
        Dim O As New motivacion
        O.id = Me.id
        O.fecha_alta = Me.fecha_alta
        O.entidad_id = Me.entidad_id
        O.fuente_id = Me.fuente_id
        O.EstadoFila = Me.EstadoFila
        Return O
    End Function

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Error As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            Try
                ' The transaction is committed or rolled back here only when this method created
                ' it. When the caller passes a transaction, the caller must finish it.
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then
                    tran = _Conexion.BeginTransaction()
                Else
                    tran = _tran
                End If
                cmd.Transaction = tran
                cmd.Connection = _Conexion
                Try
                    ' The server sets fecha_alta with NOW() and ignores the property, and the
                    ' table assigns id.
                    cmd.CommandText = "INSERT INTO motivacion (fecha_alta,entidad_id,fuente_id) VALUES (NOW(),?entidad_id,?fuente_id)"
                    cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10).Value = entidad_id
                    cmd.Parameters.Add("?fuente_id", MySqlDbType.Int32, 11).Value = fuente_id
                    cmd.ExecuteNonQuery()
                    If _tran Is Nothing Then tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then tran.Rollback()
                    ' Callers receive a plain Exception that carries only the original message,
                    ' not the original exception type.
                    Throw New Exception(ex.Message)
                End Try

                ' The new auto-increment id is stored, then the row is read back so fecha_alta
                ' holds the server's timestamp.
                id = cmd.LastInsertedId
                FillBymotivacion(id, _Conexion)
                Return id
            Finally
            End Try
        End Using
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Error As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            Try
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then
                    tran = _Conexion.BeginTransaction()
                Else
                    tran = _tran
                End If
                cmd.Transaction = tran
                cmd.Connection = _Conexion
                Try
                    ' Every column is rewritten for the row matching id. True is returned whenever
                    ' no exception occurs, even if no row matched.
                    cmd.CommandText = "UPDATE motivacion SET fecha_alta=?fecha_alta,entidad_id=?entidad_id,fuente_id=?fuente_id WHERE id=?id"
                    _Error = cmd.Parameters.Add("?id", MySqlDbType.Int32, 11)
                    _Error.Value = id
                    _Error = cmd.Parameters.Add("?fecha_alta", MySqlDbType.DateTime, 0)
                    ' The 1900 marker is written as NULL, so a row loaded with a NULL date keeps
                    ' it NULL.
                    If fecha_alta = "1900-01-01 00:00:00" Then _Error.Value = DBNull.Value Else _Error.Value = fecha_alta
                    _Error = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                    _Error.Value = entidad_id
                    _Error = cmd.Parameters.Add("?fuente_id", MySqlDbType.Int32, 11)
                    _Error.Value = fuente_id

                    cmd.ExecuteNonQuery()
                    If _tran Is Nothing Then tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            Finally
            End Try
        End Using
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Error As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            Try
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then
                    tran = _Conexion.BeginTransaction()
                Else
                    tran = _tran
                End If
                cmd.Transaction = tran
                cmd.Connection = _Conexion
                Try
                    ' With id 0, NULL is sent and the table assigns a new id, so the row is
                    ' inserted. With an existing id such as 5, the duplicate key turns this into
                    ' an update of row 5. Unlike Insert, fecha_alta comes from the property and
                    ' the row is not read back.
                    cmd.CommandText = "INSERT INTO motivacion (id,fecha_alta,entidad_id,fuente_id) VALUES (?id,?fecha_alta,?entidad_id,?fuente_id)
 ON DUPLICATE KEY UPDATE fecha_alta=?fecha_alta,entidad_id=?entidad_id,fuente_id=?fuente_id"
                    _Error = cmd.Parameters.Add("?id", MySqlDbType.Int32, 11)
                    If id = 0 Then _Error.Value = DBNull.Value Else _Error.Value = id
                    _Error = cmd.Parameters.Add("?fecha_alta", MySqlDbType.DateTime, 0)
                    If fecha_alta = "1900-01-01 00:00:00" Then _Error.Value = DBNull.Value Else _Error.Value = fecha_alta
                    _Error = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                    _Error.Value = entidad_id
                    _Error = cmd.Parameters.Add("?fuente_id", MySqlDbType.Int32, 11)
                    _Error.Value = fuente_id

                    cmd.ExecuteNonQuery()
                    If _tran Is Nothing Then tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' id is replaced only when a positive inserted id is reported; otherwise the
                ' current id is returned unchanged.
                If cmd.LastInsertedId() > 0 Then
                    id = cmd.LastInsertedId()
                End If
                Return id
            Finally
            End Try
        End Using
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Error As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            Try
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then
                    tran = _Conexion.BeginTransaction()
                Else
                    tran = _tran
                End If
                cmd.Transaction = tran
                cmd.Connection = _Conexion
                Try
                    ' The row is deleted by id alone, and True is returned even when no row
                    ' matched. This object's fields are left as they were.
                    cmd.CommandText = "DELETE FROM motivacion WHERE id=?id"
                    cmd.Parameters.Add("?id", MySqlDbType.Int32, 11).Value = id
                    cmd.ExecuteNonQuery()
                    If _tran Is Nothing Then tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            Finally
            End Try
        End Using
    End Function


End Class
