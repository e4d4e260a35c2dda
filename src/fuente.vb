' Maps rows of the MySQL table fuente to fuente objects and writes them back. The shared Fill
' functions build a SELECT, fill a DataTable through a MySqlDataAdapter and hand it to
' CargarLista, which turns each row into an object through CargarFila. The instance methods
' Insert, Update, InsertUpdate and Delete share one transaction pattern: they open the connection
' if it is closed, and they commit or roll back only when the caller passed no transaction. Empty
' strings, zero ids and the 1900-01-01 date are written as NULL, and NULL columns are read back as
' those same values.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class fuente
    ''' <summary>
    ''' Sets the default values that the write methods treat as empty, so a new object is saved with
    ''' NULL in every column until its fields are set.
    ''' </summary>
    Sub New()
        id = 0
        nombre = ""
        tipo = ""
        ' The string converts to a Date, and 1900-01-01 00:00:00 is the date that every write
        ' method sends to the database as NULL.
        fecha = "1900-01-01 00:00:00"
        entidad_id = 0
    End Sub
    ''' <summary>
    ''' An empty nombre returns every row. Otherwise the match is a substring match: for example,
    ''' "ana" is bound as "%ana%" and so matches "Mariana" as well as "Ana".
    ''' </summary>
    Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, Optional nombre As String = "") As List(Of fuente)
        Using _Command As New MySqlCommand
            Dim _List As New List(Of fuente)
            With _Command
                ' The trailing vbCrLf separates the table name from the WHERE clause that may be
                ' appended.
                .CommandText = "SELECT id,nombre,tipo,fecha,entidad_id FROM fuente" & vbCrLf
                If nombre <> "" Then
                    .CommandText &= " WHERE nombre LIKE ?nombre "
                    .Parameters.AddWithValue("nombre", "%" & nombre & "%")
                End If
                .Connection = _Conexion
                Dim _Dt As New DataTable
                Dim Da As New MySqlDataAdapter(_Command)
                Da.Fill(_Dt)
                CargarLista(_Dt, _List)
            End With
            Return _List
        End Using
    End Function
    ''' <summary>
    ''' Returns the fuente rows whose entidad_id equals IdEntidad, and an empty list when none
    ''' match.
    ''' </summary>
    Shared Function FillListByFilterEntiID(IdEntidad As Integer, ByRef _Conexion As MySqlConnection) As List(Of fuente)
        Using _Command As New MySqlCommand
            Dim _List As New List(Of fuente)
            With _Command
                .CommandText = "SELECT id,nombre,tipo,fecha,entidad_id FROM fuente" & vbCrLf

                With _Command
                    .CommandText &= "WHERE entidad_id = ?entidad_id"
                    .Parameters.AddWithValue("entidad_id", IdEntidad)
                    .Connection = _Conexion
                    Dim _Dt As New DataTable
                    Dim Da As New MySqlDataAdapter(_Command)
                    Da.Fill(_Dt)
                    CargarLista(_Dt, _List)
                End With
            End With
            Return _List
        End Using
    End Function

    'TABLE
    Public Property id As Integer
    Public Property nombre As String
    Public Property tipo As String
    Public Property fecha As Date
    Public Property entidad_id As Integer
    ''' <summary>
    ''' Row state kept only in memory. No query here reads or writes it, and Clone is the only
    ''' method here that copies it.
    ''' </summary>
    Public Property EstadoFila As Char

    'COMBO O LUPA
    Private _Entidad As entidad
    ''' <summary>
    ''' Loaded lazily and then cached. The first Get creates an empty entidad, and it only queries
    ''' the database, through the session connection, when entidad_id is above 0. Changing
    ''' entidad_id later does not reload it unless the property is set again.
    ''' </summary>
    Public Property Entidad() As entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                ' _entidad_id is the backing field of the entidad_id auto-property, so this reads
                ' the same value as entidad_id.
                If _entidad_id > 0 Then
                    _Entidad.FillByEntidad(_entidad_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Entidad
        End Get
        Set(ByVal value As entidad)
            _Entidad = value
        End Set
    End Property

    Private _lst_Motivacion As List(Of motivacion)
    ''' <summary>
    ''' Never returns Nothing, because a missing list is replaced by an empty one on first read. No
    ''' query in this class fills it.
    ''' </summary>
    Public Property lst_Motivacion() As List(Of motivacion)
        Get
            If _lst_Motivacion Is Nothing Then
                _lst_Motivacion = New List(Of motivacion)
            End If
            Return _lst_Motivacion
        End Get
        Set(ByVal value As List(Of motivacion))
            _lst_Motivacion = value
        End Set
    End Property
    ''' <summary>
    ''' Reading this value can trigger the lazy database load of Entidad. When entidad_id is 0, it
    ''' reads vAyN from an empty entidad.
    ''' </summary>
    ReadOnly Property AyNFuente As String
        Get
            Return Entidad.vAyN.Trim
        End Get
    End Property
#Region "ListFill Funcions"
    ''' <summary>
    ''' Returns every row. It selects the CAMPOS columns under the alias f.
    ''' </summary>
    Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of fuente)
        Using _Command As New MySqlCommand
            Dim _List As New List(Of fuente)
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM fuente f"
                .Connection = _Conexion
                Dim _Dt As New DataTable
                Dim Da As New MySqlDataAdapter(_Command)
                Da.Fill(_Dt)
                CargarLista(_Dt, _List)
            End With
            Return _List
        End Using
    End Function

    ''' <summary>
    ''' Does the same job as FillListByFilterEntiID, but selects through CAMPOS and the f alias.
    ''' </summary>
    Public Shared Function FillListByEntidad(entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of fuente)
        Using _Command As New MySqlCommand
            Dim _List As New List(Of fuente)

            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM fuente f" & vbCrLf
                .CommandText += "WHERE entidad_id = ?entidad_id"
                .Parameters.AddWithValue("?entidad_id", entidad_id)
                .Connection = _Conexion
                Dim _Dt As New DataTable
                Dim Da As New MySqlDataAdapter(_Command)
                Da.Fill(_Dt)
                CargarLista(_Dt, _List)
            End With
            Return _List
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it receives instead of replacing it. An empty table leaves the list
    ''' unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of fuente))
        If Dt.Rows.Count > 0 Then
            For Each Rw As DataRow In Dt.Rows
                ' Each row gets a fresh object, so the list never shares instances between rows.
                Dim _Entidad As New fuente
                CargarFila(Rw, _Entidad)
                Lista.Add(_Entidad)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Maps NULL columns to the same defaults that New sets. An Integer assigned Nothing becomes 0,
    ''' so a NULL id or entidad_id reads back as 0 and is then written as NULL again by the write
    ''' methods.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As fuente)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CInt(Fila("id"))
        Else
            O.id = Nothing
        End If
        If Fila("nombre") IsNot DBNull.Value Then
            O.nombre = CStr(Fila("nombre"))
        Else
            O.nombre = ""
        End If
        If Fila("tipo") IsNot DBNull.Value Then
            O.tipo = CStr(Fila("tipo"))
        Else
            O.tipo = ""
        End If
        If Fila("fecha") IsNot DBNull.Value Then
            ' The value goes through its string form, so parsing follows the current culture's
            ' date format.
            O.fecha = Date.Parse(Fila("fecha").ToString)
        Else
            O.fecha = "1900-01-01 00:00:00"
        End If
        If Fila("entidad_id") IsNot DBNull.Value Then
            O.entidad_id = CInt(Fila("entidad_id"))
        Else
            O.entidad_id = Nothing
        End If
    End Sub

#End Region
#Region "Instance Functions"

    ''' <summary>
    ''' Loads the row with this id into the current object. When no row matches, the object keeps
    ''' its current values, so callers cannot tell "not found" from an unchanged object by the
    ''' return value.
    ''' </summary>
    Sub FillByfuente(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Command As New MySqlCommand
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM fuente f WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim _Dt As New DataTable
                Dim Da As New MySqlDataAdapter(_Command)
                Da.Fill(_Dt)
                If _Dt.Rows.Count > 0 Then
                    ' Only the first row is used, and id is expected to be the table's key.
                    CargarFila(_Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila. The copy does not share the cached Entidad or
    ''' lst_Motivacion, so its Entidad loads again on first use.
    ''' </summary>
    Public Function Clone() As fuente
        Dim _fuente As New fuente
        _fuente.id = id
        _fuente.nombre = nombre
        _fuente.tipo = tipo
        _fuente.fecha = fecha
        _fuente.entidad_id = entidad_id
        _fuente.EstadoFila = EstadoFila
        Return _fuente
    End Function

    ''' <summary>
    ''' Inserts without an id so that the database assigns one, then stores that id in this object
    ''' and returns it.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Paramt As New MySqlParameter
        Using _Command As New MySqlCommand
            ' Leaves the connection open afterwards, so the caller owns closing it.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim _MySqlTran As MySqlTransaction
            ' When the caller supplies a transaction, the caller also owns the commit or rollback.
            ' This method only enlists its command in that transaction.
            If _tran Is Nothing Then _MySqlTran = _Conexion.BeginTransaction() Else _MySqlTran = _tran
            With _Command
                .Transaction = _MySqlTran
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO fuente (nombre,tipo,fecha,entidad_id) VALUES (?nombre,?tipo,?fecha,?entidad_id)"
                    _Paramt = .Parameters.Add("?nombre", MySqlDbType.VarChar, 50)
                    If nombre = "" Then _Paramt.Value = DBNull.Value Else _Paramt.Value = nombre
                    _Paramt = .Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                    If tipo = "" Then _Paramt.Value = DBNull.Value Else _Paramt.Value = tipo
                    _Paramt = .Parameters.Add("?fecha", MySqlDbType.DateTime, 0)
                    If fecha = "1900-01-01 00:00:00" Then _Paramt.Value = DBNull.Value Else _Paramt.Value = fecha
                    _Paramt = .Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                    If entidad_id = 0 Then _Paramt.Value = DBNull.Value Else _Paramt.Value = entidad_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then _MySqlTran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then _MySqlTran.Rollback()
                    ' Callers see a plain Exception that carries the original message, after any
                    ' transaction owned by this method has been rolled back.
                    Throw New Exception(ex.Message)
                End Try
                ' Read after the commit, so the id stays set even when the surrounding transaction
                ' is the caller's and has not yet been committed.
                id = .LastInsertedId
                Return .LastInsertedId
            End With
        End Using
    End Function
    
    ''' <summary>
    ''' Updates the row whose key equals id. It returns True whenever no exception occurs, including
    ''' when no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Paramt As New MySqlParameter
        Using _Command As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim _MySqlTran As MySqlTransaction
            If _tran Is Nothing Then _MySqlTran = _Conexion.BeginTransaction() Else _MySqlTran = _tran
            With _Command
                .Transaction = _MySqlTran
                .Connection = _Conexion
                Try
                    .CommandText = "UPDATE fuente SET nombre=?nombre,tipo=?tipo,fecha=?fecha,entidad_id=?entidad_id WHERE id=?id"
                    _Paramt = .Parameters.Add("?id", MySqlDbType.Int32, 11)
                    _Paramt.Value = id
                    _Paramt = .Parameters.Add("?nombre", MySqlDbType.VarChar, 50)
                    If nombre = "" Then _Paramt.Value = DBNull.Value Else _Paramt.Value = nombre
                    _Paramt = .Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                    If tipo = "" Then _Paramt.Value = DBNull.Value Else _Paramt.Value = tipo
                    _Paramt = .Parameters.Add("?fecha", MySqlDbType.DateTime, 0)
                    If fecha = "1900-01-01 00:00:00" Then _Paramt.Value = DBNull.Value Else _Paramt.Value = fecha
                    _Paramt = .Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                    If entidad_id = 0 Then _Paramt.Value = DBNull.Value Else _Paramt.Value = entidad_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then _MySqlTran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then _MySqlTran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End With
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Upsert. An id of 0 is sent as NULL, so the database assigns a new key. A nonzero id either
    ''' inserts with that key or, on a duplicate key, updates the existing row.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Paramt As New MySqlParameter
        Using _Command As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim _MySqlTran As MySqlTransaction
            If _tran Is Nothing Then _MySqlTran = _Conexion.BeginTransaction() Else _MySqlTran = _tran
            With _Command
                .Transaction = _MySqlTran
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO fuente (id,nombre,tipo,fecha,entidad_id) VALUES (?id,?nombre,?tipo,?fecha,?entidad_id)" & vbCrLf &
                                   " ON DUPLICATE KEY UPDATE nombre=?nombre,tipo=?tipo,fecha=?fecha,entidad_id=?entidad_id"
                    _Paramt = .Parameters.Add("?id", MySqlDbType.Int32, 11)
                    If id = 0 Then _Paramt.Value = DBNull.Value Else _Paramt.Value = id
                    _Paramt = .Parameters.Add("?nombre", MySqlDbType.VarChar, 50)
                    If nombre = "" Then _Paramt.Value = DBNull.Value Else _Paramt.Value = nombre
                    _Paramt = .Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                    If tipo = "" Then _Paramt.Value = DBNull.Value Else _Paramt.Value = tipo
                    _Paramt = .Parameters.Add("?fecha", MySqlDbType.DateTime, 0)
                    If fecha = "1900-01-01 00:00:00" Then _Paramt.Value = DBNull.Value Else _Paramt.Value = fecha
                    _Paramt = .Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                    If entidad_id = 0 Then _Paramt.Value = DBNull.Value Else _Paramt.Value = entidad_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then _MySqlTran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then _MySqlTran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' id is only overwritten when LastInsertedId is positive, so a zero there does not
                ' clear an id already set.
                If .LastInsertedId > 0 Then
                    id = .LastInsertedId
                End If
                Return .LastInsertedId
            End With
        End Using
    End Function

    ''' <summary>
    ''' Removes the row with this id. It returns True whenever no exception occurs, whether or not a
    ''' row existed, and the object keeps its field values afterwards.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Paramt As New MySqlParameter
        Using _Command As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim _MySqlTran As MySqlTransaction
            If _tran Is Nothing Then _MySqlTran = _Conexion.BeginTransaction() Else _MySqlTran = _tran
            With _Command
                .Transaction = _MySqlTran
                .Connection = _Conexion
                Try
                    .CommandText = "DELETE FROM fuente WHERE id=?id"
                    _Paramt = .Parameters.Add("?id", MySqlDbType.Int32, 11)
                    _Paramt.Value = id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then _MySqlTran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then _MySqlTran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End With
            Return True
        End Using
    End Function

#End Region
#Region "Custom Code"
    ''' <summary>
    ''' The column list carries the f alias, so it only works in queries that name the table "fuente
    ''' f". Its columns must include every column that CargarFila reads.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "f.id,f.nombre,f.tipo,f.fecha,f.entidad_id"
        End Get
    End Property
#End Region
End Class
