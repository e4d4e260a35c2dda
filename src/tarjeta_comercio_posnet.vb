' Maps rows of the tarjeta_comercio_posnet table, each pairing a posnet_id with a
' tarjeta_comercio_id, to objects and back. The shared FillList methods run a SELECT built from
' CAMPOS, fill a DataTable and pass it to CargarLista, which turns each row into an object through
' CargarFila. The instance methods Insert, Update, InsertUpdate and Delete each write one object.
' The Tarjeta_comercio and Posnet properties load their related objects lazily, using the two ids
' and the session connection. All write methods follow one transaction pattern: they join a
' transaction the caller passes in, or open and finish their own.
Imports MySql.Data.MySqlClient

Public Class tarjeta_comercio_posnet

    Private _posnet_id As Int32
    Public Property posnet_id() As Int32
        Get
            Return Me._posnet_id
        End Get
        Set(ByVal value As Int32)
            Me._posnet_id = value
        End Set
    End Property

    Private _tarjeta_comercio_id As Int32
    Public Property tarjeta_comercio_id() As Int32
        Get
            Return Me._tarjeta_comercio_id
        End Get
        Set(ByVal value As Int32)
            Me._tarjeta_comercio_id = value
        End Set
    End Property

    ''' <summary>
    ''' EstadoFila is never read from or written to the database here. Only callers set it, and
    ''' Clone copies it.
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

    Private _Tarjeta_comercio As tarjeta_comercio
    Public Property Tarjeta_comercio() As tarjeta_comercio
        Get
            If Me._Tarjeta_comercio Is Nothing Then
                Me._Tarjeta_comercio = New tarjeta_comercio
                ' An id of 0 is the default for "no value" in the constructor and in CargarFila.
                ' In that case the getter returns an empty tarjeta_comercio without querying. Once
                ' cached, the object is not reloaded if tarjeta_comercio_id changes later.
                ' Assigning Nothing makes the next read rebuild it, so this getter never returns
                ' Nothing.
                If Me._tarjeta_comercio_id > 0 Then
                    Me._Tarjeta_comercio.FillBytarjeta_comercio(Me._tarjeta_comercio_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return Me._Tarjeta_comercio
        End Get
        Set(value As tarjeta_comercio)
            Me._Tarjeta_comercio = value
        End Set
    End Property

    Private _Posnet As posnet
    Public Property Posnet() As posnet
        Get
            If Me._Posnet Is Nothing Then
                Me._Posnet = New posnet
                ' This follows the same rule as Tarjeta_comercio: a posnet_id of 0 gives an empty
                ' posnet with no query, and the cached object is kept until Nothing is assigned.
                If Me._posnet_id > 0 Then
                    Me._Posnet.FillByposnet(Me._posnet_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return Me._Posnet
        End Get
        Set(value As posnet)
            Me._Posnet = value
        End Set
    End Property

    Public Sub New()
        ' Zero ids mark the object as unlinked, so the lazy getters skip database lookups until
        ' real ids are set.
        Me.posnet_id = 0
        Me.tarjeta_comercio_id = 0
    End Sub

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_comercio_posnet)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of tarjeta_comercio_posnet)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_comercio_posnet t"
            cmd.Connection = _Conexion

            Dim tbl As New DataTable
            ' The data adapter opens a closed connection itself and closes it again afterwards.
            ' Reads therefore work on a closed connection, unlike the write methods, which open it
            ' and leave it open.
            Dim Adaptador As New MySqlDataAdapter(cmd)
            Adaptador.Fill(tbl)

            CargarLista(tbl, Lista)
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByTarjeta_comercio(ByVal tarjeta_comercio_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_comercio_posnet)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of tarjeta_comercio_posnet)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_comercio_posnet t" & vbCrLf
            ' The id is bound as a parameter rather than joined into the SQL text. The WHERE
            ' clause is appended after the vbCrLf, so it starts on its own line.
            cmd.Parameters.AddWithValue("?tarjeta_comercio_id", tarjeta_comercio_id)

            cmd.CommandText &= "WHERE tarjeta_comercio_id = ?tarjeta_comercio_id"

            cmd.Connection = _Conexion

            Dim tbl As New DataTable
            Dim Adaptador As New MySqlDataAdapter(cmd)
            Adaptador.Fill(tbl)

            CargarLista(tbl, Lista)
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByPosnet(ByVal posnet_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_comercio_posnet)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of tarjeta_comercio_posnet)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_comercio_posnet t" & vbCrLf
            ' This mirrors FillListByTarjeta_comercio but filters on posnet_id, so one posnet can
            ' yield several rows.
            cmd.Parameters.AddWithValue("?posnet_id", posnet_id)

            cmd.CommandText &= "WHERE posnet_id = ?posnet_id"

            cmd.Connection = _Conexion

            Dim tbl As New DataTable
            Dim Adaptador As New MySqlDataAdapter(cmd)
            Adaptador.Fill(tbl)

            CargarLista(tbl, Lista)
            Return Lista
        End Using
    End Function


    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_comercio_posnet))
        ' An empty table leaves Lista unchanged, so callers get an empty list, never Nothing.
        If (Dt.Rows.Count > 0) Then
            For Each Fila As DataRow In Dt.Rows
                Dim tarjeta_comercio_posnet As New tarjeta_comercio_posnet
                CargarFila(Fila, tarjeta_comercio_posnet)
                Lista.Add(tarjeta_comercio_posnet)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_comercio_posnet)
        ' A DBNull column becomes 0, the same "unset" value the lazy getters test for. The
        ' assignment relies on implicit conversion from the row's Object value to Int32.
        If Fila("posnet_id") IsNot DBNull.Value Then
            O.posnet_id = Fila("posnet_id")
        Else
            O.posnet_id = 0
        End If
        If Fila("tarjeta_comercio_id") IsNot DBNull.Value Then
            O.tarjeta_comercio_id = Fila("tarjeta_comercio_id")
        Else
            O.tarjeta_comercio_id = 0
        End If
    End Sub

    Public Sub FillBytarjeta_comercio_posnet(ByVal Id As Int32, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            ' The query filters by posnet_id only, and only the first returned row is copied onto
            ' this object. When nothing matches, the current field values stay as they are.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_comercio_posnet t WHERE posnet_id=?id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("id", Id)
            Dim tbl As New DataTable
            Dim Adaptador As New MySqlDataAdapter(cmd)
            Adaptador.Fill(tbl)
            If tbl.Rows.Count > 0 Then
                CargarFila(tbl.Rows(0), Me)
            End If

        End Using
    End Sub

    ''' <summary>
    ''' The copy covers only the three scalar fields. Cached Tarjeta_comercio and Posnet objects are
    ''' not carried over, so the clone loads its own on first access.
    ''' </summary>
    Public Function Clone() As tarjeta_comercio_posnet
        Dim Varclon As New tarjeta_comercio_posnet
        Varclon.posnet_id = Me.posnet_id
        Varclon.tarjeta_comercio_id = Me.tarjeta_comercio_id
        Varclon.EstadoFila = Me.EstadoFila
        Return Varclon
    End Function

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim parameters As New MySqlParameter
        Using cmd As New MySqlCommand
            Dim LastTransaction As MySqlTransaction
            ' A closed connection is opened here and is still open when the method returns.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' With no caller transaction, the method begins, commits or rolls back its own. When a
            ' transaction is passed in, commit and rollback are left to the caller, so several
            ' writes can succeed or fail together.
            If _tran Is Nothing Then
                LastTransaction = _Conexion.BeginTransaction
            Else
                LastTransaction = _tran
            End If
            cmd.Transaction = LastTransaction
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO tarjeta_comercio_posnet (posnet_id,tarjeta_comercio_id) VALUES (?posnet_id,?tarjeta_comercio_id)"
                ' UInt24 parameters accept values from 0 to 16,777,215.
                cmd.Parameters.Add("?posnet_id", MySqlDbType.UInt24, 5).Value = Me.posnet_id
                cmd.Parameters.Add("?tarjeta_comercio_id", MySqlDbType.UInt24, 5).Value = Me.tarjeta_comercio_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then LastTransaction.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then LastTransaction.Rollback()
                ' The new exception carries only the original message, not the original exception
                ' type.
                Throw New Exception(ex.Message)
            End Try
            ' When the server reports a generated id, it replaces posnet_id; otherwise
            ' LastInsertedId is 0. For example, with posnet_id 7 and no generated id, posnet_id
            ' stays 7 and the method returns 0.
            If cmd.LastInsertedId > 0 Then Me.posnet_id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim parameters As New MySqlParameter
        Using cmd As New MySqlCommand
            Dim LastTransaction As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                LastTransaction = _Conexion.BeginTransaction
            Else
                LastTransaction = _tran
            End If
            cmd.Transaction = LastTransaction
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE tarjeta_comercio_posnet SET posnet_id=?posnet_id WHERE posnet_id=?posnet_id"
                cmd.Parameters.Add("?posnet_id", MySqlDbType.UInt24, 5).Value = Me.posnet_id
                cmd.Parameters.Add("?tarjeta_comercio_id", MySqlDbType.UInt24, 5).Value = Me.tarjeta_comercio_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then LastTransaction.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then LastTransaction.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The method returns True whenever the statement runs without error, however many rows
            ' matched. Failures surface only as exceptions.
            Return True
        End Using
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim parameters As New MySqlParameter
        Using cmd As New MySqlCommand
            Dim LastTransaction As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                LastTransaction = _Conexion.BeginTransaction
            Else
                LastTransaction = _tran
            End If
            cmd.Transaction = LastTransaction
            cmd.Connection = _Conexion
            Try
                ' On a duplicate key, the existing row's tarjeta_comercio_id is overwritten with
                ' this object's value instead of the insert failing.
                cmd.CommandText = "INSERT INTO tarjeta_comercio_posnet (posnet_id,tarjeta_comercio_id) VALUES (?posnet_id,?tarjeta_comercio_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE tarjeta_comercio_id=?tarjeta_comercio_id"
                cmd.Parameters.Add("?posnet_id", MySqlDbType.UInt24, 5).Value = Me.posnet_id
                cmd.Parameters.Add("?tarjeta_comercio_id", MySqlDbType.UInt24, 5).Value = Me.tarjeta_comercio_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then LastTransaction.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then LastTransaction.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The same rule as in Insert applies: posnet_id changes only when the server reports a
            ' positive generated id.
            If cmd.LastInsertedId > 0 Then Me.posnet_id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim parameters As New MySqlParameter
        Using cmd As New MySqlCommand
            Dim LastTransaction As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                LastTransaction = _Conexion.BeginTransaction
            Else
                LastTransaction = _tran
            End If
            cmd.Transaction = LastTransaction
            cmd.Connection = _Conexion
            Try
                ' Both ids must match, so only this exact pairing is removed. Other rows for the
                ' same posnet or tarjeta_comercio stay.
                cmd.CommandText = "DELETE FROM tarjeta_comercio_posnet WHERE posnet_id=?posnet_id AND tarjeta_comercio_id=?tarjeta_comercio_id"
                cmd.Parameters.Add("?posnet_id", MySqlDbType.UInt24, 5).Value = Me.posnet_id
                cmd.Parameters.Add("?tarjeta_comercio_id", MySqlDbType.UInt24, 5).Value = Me.tarjeta_comercio_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then LastTransaction.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then LastTransaction.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The method returns True even when no row matched the two ids.
            Return True
        End Using
    End Function

    Public Shared ReadOnly Property CAMPOS() As String
        Get
            ' Every SELECT in this class aliases the table as t, so these names must keep the t.
            ' prefix. CargarFila reads columns by name, so a new column must be added both here
            ' and there.
            Return "t.posnet_id,t.tarjeta_comercio_id"
        End Get
    End Property

End Class
