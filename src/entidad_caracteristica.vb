' Maps rows of the entidad_caracteristica table to objects and back, using MySQL commands built on
' the shared CAMPOS column list. Read methods fill a DataTable through a data adapter and pass it
' to CargarLista, which calls CargarFila for each row; the instance Fill methods reuse CargarFila
' on the object itself. Insert, Update, Delete and InsertUpdate follow one pattern: open the
' connection if needed, join the caller's transaction or start their own, and commit or roll back
' only the one they started. A date of 1900-01-01 and an id of 0 stand for missing values; they
' are written as NULL and come back from NULL on read. The related characteristic, entity and user
' objects are looked up on first access and cached in backing fields.
Imports modFunciones
Imports MySql.Data.MySqlClient
Imports System
Imports System.Data

''' <summary>
''' Each instance holds one row's scalar columns plus related objects that are resolved later; every
''' database method reads and writes only the scalar ids and dates.
''' </summary>
Public Class entidad_caracteristica
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property
    ''' <summary>
    ''' Key of the owning entity. The Entidad property loads from the database by this value, and
    ''' FillListByEntidad and FillListByEntidadIds filter on it.
    ''' </summary>
    Private _entidad_id As Integer
    Public Property entidad_id() As Integer
        Get
            Return _entidad_id
        End Get
        Set(value As Integer)
            _entidad_id = value
        End Set
    End Property
    ''' <summary>
    ''' Key looked up in the in-memory characteristic list by the Caracteristica property; a value
    ''' of 0 skips that lookup.
    ''' </summary>
    Private _caracteristica_id As Integer
    Public Property caracteristica_id() As Integer
        Get
            Return _caracteristica_id
        End Get
        Set(value As Integer)
            _caracteristica_id = value
        End Set
    End Property
    ''' <summary>
    ''' Start date. CargarFila reads it back from the row, but Insert ignores it and stores the
    ''' server's NOW(); only Update and the duplicate-key branch of InsertUpdate write it.
    ''' </summary>
    Private _inicio As Date
    Public Property inicio() As Date
        Get
            Return _inicio
        End Get
        Set(value As Date)
            _inicio = value
        End Set
    End Property
    ''' <summary>
    ''' End date; the 1900-01-01 value set by New means no end and is sent as NULL.
    ''' </summary>
    Private _fin As Date
    Public Property fin() As Date
        Get
            Return _fin
        End Get
        Set(value As Date)
            _fin = value
        End Set
    End Property
    ''' <summary>
    ''' Zero means no user. Every write sends 0 as NULL, a NULL column loads back as 0, and
    ''' UsuarioInicio skips the lookup for it.
    ''' </summary>
    Private _usuario_inicio_id As Integer
    Public Property usuario_inicio_id() As Integer
        Get
            Return _usuario_inicio_id
        End Get
        Set(value As Integer)
            _usuario_inicio_id = value
        End Set
    End Property
    Private _usuario_fin_id As Integer
    Public Property usuario_fin_id() As Integer
        Get
            Return _usuario_fin_id
        End Get
        Set(value As Integer)
            _usuario_fin_id = value
        End Set
    End Property
    ''' <summary>
    ''' Row-state flag that Clone copies. New does not set it and no database method here reads or
    ''' writes it, so a new object holds the null character.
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
    Private _Caracteristica As caracteristica
    Public Property Caracteristica() As caracteristica
        Get
            ' The backing field is filled only once. If the lookup fails, an empty caracteristica
            ' is cached, and a later change to caracteristica_id is not reflected until the
            ' property is assigned, for example set to Nothing.
            If _Caracteristica Is Nothing Then
                _Caracteristica = New caracteristica
                If _caracteristica_id > 0 Then
                    ' Searches the in-memory list held by ClsEnumerados.Instancia rather than the
                    ' database, so only characteristics already in that list can be found.
                    Dim O As caracteristica = ClsEnumerados.Instancia.lstCaracteristica.Find(Function(x) x.id = Me._caracteristica_id)
                    If O IsNot Nothing Then
                        _Caracteristica = O
                    End If
                End If
            End If
            Return _Caracteristica
        End Get
        Set(value As caracteristica)
            _Caracteristica = value
        End Set
    End Property
    Private _Entidad As entidad
    Public Property Entidad() As entidad
        Get
            ' Unlike the other related properties, this one queries the database through the
            ' session connection from ClsVariablesSesion on first access. With entidad_id 0 it
            ' caches an unfilled entidad and runs no query.
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                If _entidad_id > 0 Then
                    _Entidad.FillByEntidad(_entidad_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Entidad
        End Get
        Set(value As entidad)
            _Entidad = value
        End Set
    End Property
    Private _UsuarioInicio As usuario
    Public Property UsuarioInicio() As usuario
        Get
            ' Follows the same caching rule as Caracteristica: the first result, whether a found
            ' user or the empty placeholder, is kept until the property is assigned.
            If _UsuarioInicio Is Nothing Then
                _UsuarioInicio = New usuario
                If usuario_inicio_id > 0 Then
                    Dim O As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = Me.usuario_inicio_id)
                    If O IsNot Nothing Then
                        _UsuarioInicio = O
                    End If
                End If
            End If
            Return _UsuarioInicio
        End Get
        Set(value As usuario)
            _UsuarioInicio = value
        End Set
    End Property
    Private _UsuarioFin As usuario
    Public Property UsuarioFin() As usuario
        Get
            ' Resolved from the same cached user list as UsuarioInicio but keyed by
            ' usuario_fin_id, with the same one-time caching.
            If _UsuarioFin Is Nothing Then
                _UsuarioFin = New usuario
                If usuario_fin_id > 0 Then
                    Dim O As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = Me.usuario_fin_id)
                    If O IsNot Nothing Then
                        _UsuarioFin = O
                    End If
                End If
            End If
            Return _UsuarioFin
        End Get
        Set(value As usuario)
            _UsuarioFin = value
        End Set
    End Property
    ''' <summary>
    ''' The columns carry the e alias, so every SELECT that uses this list must name the table e.
    ''' Their order does not matter to CargarFila, which reads columns by name.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "e.id,e.entidad_id,e.caracteristica_id,e.inicio,e.fin,e.usuario_inicio_id,e.usuario_fin_id"
        End Get
    End Property
    ''' <summary>
    ''' Zero ids and the 1900-01-01 date are the empty markers that the write methods turn into
    ''' NULL.
    ''' </summary>
    Public Sub New()
        id = 0
        entidad_id = 0
        caracteristica_id = 0
        inicio = CDate("1900-01-01 00:00:00")
        fin = CDate("1900-01-01 00:00:00")
        usuario_inicio_id = 0
        usuario_fin_id = 0
    End Sub
    ''' <summary>
    ''' Copies the scalar columns and EstadoFila but not the cached related objects, so the copy
    ''' resolves Caracteristica, Entidad and the users again on first access.
    ''' </summary>
    Public Function Clone() As entidad_caracteristica
        Dim NewObj As New entidad_caracteristica
        NewObj.id = Me.id
        NewObj.entidad_id = Me.entidad_id
        NewObj.caracteristica_id = Me.caracteristica_id
        NewObj.inicio = Me.inicio
        NewObj.fin = Me.fin
        NewObj.usuario_inicio_id = Me.usuario_inicio_id
        NewObj.usuario_fin_id = Me.usuario_fin_id
        NewObj.EstadoFila = Me.EstadoFila
        Return NewObj
    End Function
    ''' <summary>
    ''' Loads every row of the table. The data adapter opens and closes the connection itself when
    ''' it is given a closed one.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of entidad_caracteristica)
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of entidad_caracteristica)
            CMD.CommandText = "SELECT " + CAMPOS + " FROM entidad_caracteristica e"
            CMD.Connection = _Conexion

            Dim da As New MySqlDataAdapter(CMD)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns all rows for one characteristic, or an empty list when none match.
    ''' </summary>
    Public Shared Function FillListByCaracteristica(ByVal caracteristica_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of entidad_caracteristica)
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of entidad_caracteristica)
            CMD.CommandText = "SELECT " + CAMPOS + " FROM entidad_caracteristica e" + vbCrLf
            With CMD
                .CommandText += "WHERE caracteristica_id = ?caracteristica_id"
                .Parameters.AddWithValue("?caracteristica_id", caracteristica_id)
                .Connection = _Conexion
            End With

            Dim da As New MySqlDataAdapter(CMD)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns all rows for one entity; FillListByEntidadIds reaches the same rows for several
    ''' entities in one query.
    ''' </summary>
    Public Shared Function FillListByEntidad(ByVal entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of entidad_caracteristica)
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of entidad_caracteristica)
            CMD.CommandText = "SELECT " + CAMPOS + " FROM entidad_caracteristica e" + vbCrLf
            With CMD
                .CommandText += "WHERE entidad_id = ?entidad_id"
                .Parameters.AddWithValue("?entidad_id", entidad_id)
                .Connection = _Conexion
            End With

            Dim da As New MySqlDataAdapter(CMD)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends one new object per row to the list passed in, so items already in it stay; an empty
    ''' table leaves the list untouched.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of entidad_caracteristica))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim ObjT As New entidad_caracteristica
                CargarFila(Fila, ObjT)
                Lista.Add(ObjT)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column falls back to its empty marker on NULL: 0 for ids and 1900-01-01 for dates. This
    ''' mirrors what the write methods send as NULL.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As entidad_caracteristica)
        If Fila.Item("id") IsNot DBNull.Value Then
            O.id = CInt(Fila.Item("id"))
        Else
            O.id = 0
        End If
        If Fila.Item("entidad_id") IsNot DBNull.Value Then
            O.entidad_id = CInt(Fila.Item("entidad_id"))
        Else
            O.entidad_id = 0
        End If
        If Fila.Item("caracteristica_id") IsNot DBNull.Value Then
            O.caracteristica_id = CInt(Fila.Item("caracteristica_id"))
        Else
            O.caracteristica_id = 0
        End If
        If Fila.Item("inicio") IsNot DBNull.Value Then
            ' The value is turned into text and parsed back using the current culture's date
            ' formats.
            O.inicio = DateTime.Parse(Fila.Item("inicio").ToString)
        Else
            O.inicio = CDate("1900-01-01 00:00:00")
        End If
        If Fila.Item("fin") IsNot DBNull.Value Then
            O.fin = DateTime.Parse(Fila.Item("fin").ToString)
        Else
            O.fin = CDate("1900-01-01 00:00:00")
        End If
        If Fila.Item("usuario_inicio_id") IsNot DBNull.Value Then
            O.usuario_inicio_id = CInt(Fila.Item("usuario_inicio_id"))
        Else
            O.usuario_inicio_id = 0
        End If
        If Fila.Item("usuario_fin_id") IsNot DBNull.Value Then
            O.usuario_fin_id = CInt(Fila.Item("usuario_fin_id"))
        Else
            O.usuario_fin_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Matches on the entity and characteristic pair and loads only the first row returned if
    ''' several share that pair. If none match, the object keeps its current values.
    ''' </summary>
    <Obsolete("Usar FillByentidad_caracteristica(id)")>
    Public Sub FillByentidad_caracteristica(ByVal entidad_id As Integer, caracteristica_id As Integer, ByRef _Conexion As MySqlConnection)
        Using CMD As New MySqlCommand
            CMD.CommandText = "SELECT " + CAMPOS + " FROM entidad_caracteristica e WHERE entidad_id=?entidad_id AND caracteristica_id=?caracteristica_id"
            CMD.Connection = _Conexion
            With CMD.Parameters
                .AddWithValue("?entidad_id", entidad_id)
                .AddWithValue("?caracteristica_id", caracteristica_id)

            End With
            Dim da As New MySqlDataAdapter(CMD)
            Dim Dt As New DataTable

            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Loads the row with this key into the current object. When no row has that key the object is
    ''' left as it was, so checking id afterwards only detects a miss on a fresh object.
    ''' </summary>
    Public Sub FillByentidad_caracteristica(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        Using CMD As New MySqlCommand
            CMD.CommandText = "SELECT " + CAMPOS + " FROM entidad_caracteristica e WHERE id=?id "
            CMD.Connection = _Conexion
            CMD.Parameters.AddWithValue("?id", id)
            Dim da As New MySqlDataAdapter(CMD)
            Dim Dt As New DataTable

            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Adds a new row and returns its generated key, which is also stored in id. The start date
    ''' comes from the server's NOW(), and the object's inicio is left unchanged.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim PRM As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using CMD As New MySqlCommand
            ' The connection is opened here and never closed by this method, so closing it is up
            ' to the caller.
            If _Conexion.State <> ConnectionState.Open Then
                Call _Conexion.Open()
            End If
            ' With no transaction passed, the method starts and finishes its own. With one passed,
            ' it only enlists the command and leaves commit or rollback to the caller.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            CMD.Transaction = Tran
            CMD.Connection = _Conexion
            Try
                CMD.CommandText = "INSERT INTO entidad_caracteristica (entidad_id,caracteristica_id,inicio,fin,usuario_inicio_id,usuario_fin_id) VALUES (?entidad_id,?caracteristica_id,NOW(),?fin,?usuario_inicio_id,?usuario_fin_id)"
                PRM = CMD.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                PRM.Value = entidad_id
                PRM = CMD.Parameters.Add("?caracteristica_id", MySqlDbType.UInt24, 5)
                PRM.Value = caracteristica_id
                PRM = CMD.Parameters.Add("?fin", MySqlDbType.DateTime, 0)
                ' The 1900-01-01 marker becomes NULL; any other date is stored as it is.
                If fin = CDate("1900-01-01 00:00:00") Then
                    PRM.Value = DBNull.Value
                Else
                    PRM.Value = fin
                End If
                PRM = CMD.Parameters.Add("?usuario_inicio_id", MySqlDbType.Int32, 10)
                If usuario_inicio_id = 0 Then
                    PRM.Value = DBNull.Value
                Else
                    PRM.Value = usuario_inicio_id
                End If
                PRM = CMD.Parameters.Add("?usuario_fin_id", MySqlDbType.Int32, 10)
                If usuario_fin_id = 0 Then
                    PRM.Value = DBNull.Value
                Else
                    PRM.Value = usuario_fin_id
                End If
                CMD.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                ' Callers receive a plain Exception that carries only the original message.
                Throw New Exception(ex.Message)
            End Try
            ' Read after the commit. When the caller's transaction is used, the key is known here
            ' even though the row is not committed yet.
            id = CInt(CMD.LastInsertedId)
            Return id
        End Using
    End Function
    ''' <summary>
    ''' Unlike Insert, this writes the object's inicio, so a default-constructed object would set
    ''' it to NULL.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim PRM As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using CMD As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                Call _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            CMD.Transaction = Tran
            CMD.Connection = _Conexion
            Try
                ' Every column is overwritten from the object, so fields that were never loaded
                ' send their empty markers and clear the stored values.
                CMD.CommandText = "UPDATE entidad_caracteristica SET entidad_id=?entidad_id,caracteristica_id=?caracteristica_id,inicio=?inicio,fin=?fin,usuario_inicio_id=?usuario_inicio_id,usuario_fin_id=?usuario_fin_id WHERE id=?id"
                PRM = CMD.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                PRM.Value = id
                PRM = CMD.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                PRM.Value = entidad_id
                PRM = CMD.Parameters.Add("?caracteristica_id", MySqlDbType.UInt24, 5)
                PRM.Value = caracteristica_id
                PRM = CMD.Parameters.Add("?inicio", MySqlDbType.DateTime, 0)
                ' A row loaded with a NULL start comes back as 1900-01-01, so updating that object
                ' writes NULL again rather than a date.
                If inicio = CDate("1900-01-01 00:00:00") Then
                    PRM.Value = DBNull.Value
                Else
                    PRM.Value = inicio
                End If
                PRM = CMD.Parameters.Add("?fin", MySqlDbType.DateTime, 0)
                If fin = CDate("1900-01-01 00:00:00") Then
                    PRM.Value = DBNull.Value
                Else
                    PRM.Value = fin
                End If
                PRM = CMD.Parameters.Add("?usuario_inicio_id", MySqlDbType.Int32, 10)
                If usuario_inicio_id = 0 Then
                    PRM.Value = DBNull.Value
                Else
                    PRM.Value = usuario_inicio_id
                End If
                PRM = CMD.Parameters.Add("?usuario_fin_id", MySqlDbType.Int32, 10)
                If usuario_fin_id = 0 Then
                    PRM.Value = DBNull.Value
                Else
                    PRM.Value = usuario_fin_id
                End If
                CMD.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Returns True whenever no exception occurs, including when no row has this id.
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Removes the row by id only. The object keeps its fields, including id, after the delete.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim PRM As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using CMD As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                Call _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            CMD.Transaction = Tran
            CMD.Connection = _Conexion
            Try
                CMD.CommandText = "DELETE FROM entidad_caracteristica WHERE id=?id"
                CMD.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
                CMD.ExecuteNonQuery()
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
    ''' Inserts a row with the object's id or, when that key already exists, updates that row in
    ''' place.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim PRM As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using CMD As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                Call _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            CMD.Transaction = Tran
            CMD.Connection = _Conexion
            Try
                CMD.CommandText = "INSERT INTO entidad_caracteristica (id,entidad_id,caracteristica_id,inicio,fin,usuario_inicio_id,usuario_fin_id)"
                ' The insert branch uses NOW() for the start date, while the update branch writes
                ' the object's inicio. The two outcomes therefore set inicio differently.
                CMD.CommandText += " VALUES (?id,?entidad_id,?caracteristica_id,NOW(),?fin,?usuario_inicio_id,?usuario_fin_id)"
                CMD.CommandText += vbCrLf + " ON DUPLICATE KEY UPDATE entidad_id=?entidad_id,caracteristica_id=?caracteristica_id,inicio=?inicio,fin=?fin,usuario_inicio_id=?usuario_inicio_id,usuario_fin_id=?usuario_fin_id"
                PRM = CMD.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                PRM.Value = id
                PRM = CMD.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                PRM.Value = entidad_id
                PRM = CMD.Parameters.Add("?caracteristica_id", MySqlDbType.UInt24, 5)
                PRM.Value = caracteristica_id
                PRM = CMD.Parameters.Add("?inicio", MySqlDbType.DateTime, 0)
                If inicio = CDate("1900-01-01 00:00:00") Then
                    PRM.Value = DBNull.Value
                Else
                    PRM.Value = inicio
                End If
                PRM = CMD.Parameters.Add("?fin", MySqlDbType.DateTime, 0)
                If fin = CDate("1900-01-01 00:00:00") Then
                    PRM.Value = DBNull.Value
                Else
                    PRM.Value = fin
                End If
                PRM = CMD.Parameters.Add("?usuario_inicio_id", MySqlDbType.Int32, 10)
                If usuario_inicio_id = 0 Then
                    PRM.Value = DBNull.Value
                Else
                    PRM.Value = usuario_inicio_id
                End If
                PRM = CMD.Parameters.Add("?usuario_fin_id", MySqlDbType.Int32, 10)
                If usuario_fin_id = 0 Then
                    PRM.Value = DBNull.Value
                Else
                    PRM.Value = usuario_fin_id
                End If
                CMD.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' id is overwritten only when the driver reports a positive generated key. Otherwise
            ' the object keeps its id and the method returns the reported value of 0 or less.
            If CMD.LastInsertedId > 0 Then
                id = CInt(CMD.LastInsertedId)
            End If
            Return CInt(CMD.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Goes through the lazy Caracteristica lookup, so an unknown or zero caracteristica_id yields
    ''' the descripcion of the empty placeholder.
    ''' </summary>
    Public ReadOnly Property vCaracteristica() As String
        Get
            Return Caracteristica.descripcion
        End Get
    End Property

    ''' <summary>
    ''' Fetches the rows for several entities in one query; an empty id list returns an empty list
    ''' without touching the database.
    ''' </summary>
    Public Shared Function FillListByEntidadIds(ByVal EntidadIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of entidad_caracteristica)
        Using CMD As New MySqlCommand
            Dim Lista As New List(Of entidad_caracteristica)
            If EntidadIds.Count > 0 Then
                ' The integers are joined as text. For example, {3, 8, 15} becomes 3,8,15 and the
                ' clause reads entidad_id IN (3,8,15); duplicates in the input simply repeat in
                ' the list.
                Dim ListIds As String = String.Join(",", EntidadIds.ToArray)
                With CMD
                    .CommandText = "SELECT " + CAMPOS + vbCrLf
                    .CommandText += " FROM entidad_caracteristica e" + vbCrLf
                    .CommandText += " WHERE entidad_id IN (" + ListIds + ")"
                    .Connection = _Conexion
                End With
                Dim da As New MySqlDataAdapter(CMD)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End If
            Return Lista
        End Using
    End Function
End Class
