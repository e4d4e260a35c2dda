' Maps rows of the tarjeta_comercio_posnet MySQL table, each pairing a posnet id with a
' tarjeta_comercio id, to objects and writes them back. The shared FillList functions build a
' SELECT from CAMPOS, fill a DataTable through a MySqlDataAdapter and hand it to CargarLista,
' which builds one object per row through CargarFila. FillBytarjeta_comercio_posnet reuses
' CargarFila to load a single row into the current instance. Insert, Update, InsertUpdate and
' Delete share one pattern: open the connection if needed, use the caller's transaction or start
' their own, and commit or roll back only a transaction they started themselves. The Posnet and
' Tarjeta_comercio properties load their related objects lazily through the session connection.
Imports MySql.Data
Imports MySql.Data.MySqlClient

Public Class tarjeta_comercio_posnet
    ' -------------- Campos de la tabla
    Public Property posnet_id As Integer

    Public Property tarjeta_comercio_id As Integer

    ''' <summary>
    ''' Row state flag that no query here reads or writes; only Clone copies it.
    ''' </summary>
    Public Property EstadoFila As Char

    ' -------------- Objetos de campos de la tabla
    Private _Tarjeta_comercio As tarjeta_comercio
    ''' <summary>
    ''' Lazy getter: the first read creates the object and caches it, so a later change to
    ''' tarjeta_comercio_id does not reload it unless the property is first set to Nothing.
    ''' </summary>
    Public Property Tarjeta_comercio As tarjeta_comercio
        Get
            If _Tarjeta_comercio Is Nothing Then
                _Tarjeta_comercio = New tarjeta_comercio
                ' _tarjeta_comercio_id is the backing field of the auto-property; an id of 0, the
                ' constructor default, returns an empty tarjeta_comercio without touching the
                ' database.
                If _tarjeta_comercio_id > 0 Then _Tarjeta_comercio.FillBytarjeta_comercio(_tarjeta_comercio_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Tarjeta_comercio
        End Get
        Set(value As tarjeta_comercio)
            _Tarjeta_comercio = value
        End Set
    End Property

    Private _Posnet As posnet
    Public Property Posnet As posnet
        Get
            If _Posnet Is Nothing Then
                _Posnet = New posnet
                ' Same rule as Tarjeta_comercio: posnet_id 0 yields an unfilled posnet, and the
                ' result stays cached after the first read.
                If _posnet_id > 0 Then _Posnet.FillByposnet(_posnet_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Posnet
        End Get
        Set(value As posnet)
            _Posnet = value
        End Set
    End Property


    ' ----------------------------------------------
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            ' The columns carry the alias t, so every SELECT built from CAMPOS must alias the
            ' table as t; CargarFila then reads them back by their bare column names.
            Return "t.posnet_id,t.tarjeta_comercio_id"
        End Get
    End Property

    ''' <summary>
    ''' Both ids start at 0, which the lazy getters treat as nothing to load.
    ''' </summary>
    Public Sub New()
        posnet_id = 0
        tarjeta_comercio_id = 0
    End Sub
    ' ----------------------------------------------
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_comercio_posnet)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of tarjeta_comercio_posnet)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_comercio_posnet t"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                Call CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByTarjeta_comercio(ByVal tarjeta_comercio_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_comercio_posnet)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of tarjeta_comercio_posnet)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_comercio_posnet t" & vbCrLf
                .CommandText &= "WHERE tarjeta_comercio_id = ?tarjeta_comercio_id"
                ' The id is bound as a parameter rather than concatenated into the SQL text.
                .Parameters.AddWithValue("?tarjeta_comercio_id", tarjeta_comercio_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                Call CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByPosnet(ByVal posnet_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_comercio_posnet)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of tarjeta_comercio_posnet)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_comercio_posnet t" & vbCrLf
                .CommandText &= "WHERE posnet_id = ?posnet_id"
                .Parameters.AddWithValue("?posnet_id", posnet_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                Call CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Lista is only appended to, never cleared, so a caller's existing items stay; zero rows leave
    ''' it unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_comercio_posnet))
        If Dt.Rows.Count > 0 Then
            For Each Dr As DataRow In Dt.Rows
                Dim O As New tarjeta_comercio_posnet
                Call CargarFila(Dr, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_comercio_posnet)
        ' Assigning Nothing to an Integer stores 0, so a NULL column loads as 0, indistinguishable
        ' from the unloaded default.
        If Fila("posnet_id") IsNot DBNull.Value Then O.posnet_id = Fila("posnet_id") Else O.posnet_id = Nothing
        If Fila("tarjeta_comercio_id") IsNot DBNull.Value Then O.tarjeta_comercio_id = Fila("tarjeta_comercio_id") Else O.tarjeta_comercio_id = Nothing
    End Sub

    ''' <summary>
    ''' Matches the given Id against posnet_id and copies only the first row into Me; when no row
    ''' matches, the current field values are left as they were.
    ''' </summary>
    Public Sub FillBytarjeta_comercio_posnet(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_comercio_posnet t WHERE posnet_id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Dr As DataRow = Dt.Rows(0)
                    Call CargarFila(Dr, Me)
                End If
            End With
        End Using
    End Sub
    ' -------------------------------------------------------------
    Public Function Clone() As tarjeta_comercio_posnet
        Dim O As New tarjeta_comercio_posnet
        With O
            .posnet_id = posnet_id
            .tarjeta_comercio_id = tarjeta_comercio_id
            .EstadoFila = EstadoFila
        End With
        Return O
    End Function
    ' -------------------------------------------------------------
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim oParam As New MySqlParameter
        Dim otran As MySqlTransaction
        Using Comm As New MySqlCommand
            ' The connection is opened here if it is closed, and it is left open afterwards.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' With a caller-supplied transaction the caller owns commit and rollback; otherwise
            ' this method starts its own transaction and finishes it below.
            If _tran Is Nothing Then otran = _Conexion.BeginTransaction Else otran = _tran
            Comm.Transaction = otran
            Comm.Connection = _Conexion

            Try
                Comm.CommandText = "INSERT INTO tarjeta_comercio_posnet (posnet_id,tarjeta_comercio_id) VALUES (?posnet_id,?tarjeta_comercio_id)"
                oParam = Comm.Parameters.Add("?posnet_id", MySqlDbType.UInt24, 5)
                oParam.Value = posnet_id
                oParam = Comm.Parameters.Add("?tarjeta_comercio_id", MySqlDbType.UInt24, 5)
                oParam.Value = tarjeta_comercio_id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then otran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then otran.Rollback()
                ' Callers receive a plain Exception carrying the original message, after any
                ' rollback of a transaction started here.
                Throw New Exception(ex.Message)
            End Try
            ' posnet_id is overwritten only when LastInsertedId is positive; a result of 0 leaves
            ' it as it was, and the same value is returned converted to Integer.
            If Comm.LastInsertedId > 0 Then posnet_id = Comm.LastInsertedId
            Return Comm.LastInsertedId
        End Using
    End Function
    ' -------------------------------------------------------------
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim oParam As New MySqlParameter
        Dim otran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then otran = _Conexion.BeginTransaction Else otran = _tran
            Comm.Transaction = otran
            Comm.Connection = _Conexion

            Try
                ' Both ids are bound as unsigned 24-bit parameters, but the statement text refers
                ' only to ?posnet_id.
                Comm.CommandText = "UPDATE tarjeta_comercio_posnet SET posnet_id=?posnet_id WHERE posnet_id=?posnet_id"
                oParam = Comm.Parameters.Add("?posnet_id", MySqlDbType.UInt24, 5)
                oParam.Value = posnet_id
                oParam = Comm.Parameters.Add("?tarjeta_comercio_id", MySqlDbType.UInt24, 5)
                oParam.Value = tarjeta_comercio_id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then otran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then otran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Returns True whenever no exception occurs, without checking how many rows were
            ' affected.
            Return True
        End Using
    End Function
    ' -------------------------------------------------------------
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim oParam As New MySqlParameter
        Dim otran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then otran = _Conexion.BeginTransaction Else otran = _tran
            Comm.Transaction = otran
            Comm.Connection = _Conexion

            Try
                ' When the insert collides with an existing key, MySQL instead updates that row's
                ' tarjeta_comercio_id, so one call covers both the new-row and existing-row cases.
                Comm.CommandText = "INSERT INTO tarjeta_comercio_posnet (posnet_id,tarjeta_comercio_id) VALUES (?posnet_id,?tarjeta_comercio_id)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE tarjeta_comercio_id=?tarjeta_comercio_id"
                oParam = Comm.Parameters.Add("?posnet_id", MySqlDbType.UInt24, 5)
                oParam.Value = posnet_id
                oParam = Comm.Parameters.Add("?tarjeta_comercio_id", MySqlDbType.UInt24, 5)
                oParam.Value = tarjeta_comercio_id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then otran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then otran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Same rule as Insert: posnet_id changes only when the server reports a positive
            ' inserted id.
            If Comm.LastInsertedId > 0 Then posnet_id = Comm.LastInsertedId
            Return Comm.LastInsertedId
        End Using
    End Function
    '------------------------------------------------------------------------------------
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim oParam As New MySqlParameter
        Dim otran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then otran = _Conexion.BeginTransaction Else otran = _tran
            Comm.Transaction = otran
            Comm.Connection = _Conexion

            Try
                ' Both ids must match, so only that exact pairing is removed; when no row matches,
                ' nothing is deleted and True is still returned.
                Comm.CommandText = "DELETE FROM tarjeta_comercio_posnet WHERE posnet_id=?posnet_id AND tarjeta_comercio_id=?tarjeta_comercio_id"
                oParam = Comm.Parameters.Add("?posnet_id", MySqlDbType.UInt24, 5)
                oParam.Value = posnet_id
                oParam = Comm.Parameters.Add("?tarjeta_comercio_id", MySqlDbType.UInt24, 5)
                oParam.Value = tarjeta_comercio_id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then otran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then otran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    '------------------------------------------------------------------------------------
End Class
