' Maps rows of the cliente_hobbie table, each pairing an entity id with a hobby id, to objects of
' this class and writes them back. FillList and FillListByCliente run a SELECT into a DataTable
' and pass it to CargarLista, which builds one object per row, while FillBycliente_hobbie loads a
' single row into an existing instance. Insert, Update and Delete share one pattern: open the
' connection if it is closed, run inside the caller's transaction or one they start, and commit or
' roll back only a transaction they started. The Hobbie and Cliente properties are resolved from
' the stored ids on first read and cached.
Imports MySql.Data.MySqlClient
Imports modFunciones
Public Class cliente_hobbie


    ''' <summary>
    ''' Delete matches a row on entidad_id and hobbie_id together.
    ''' </summary>
    Public Property entidad_id As Int32
    Public Property hobbie_id As Int32
    Public Property EstadoFila As Char
    Private _Hobbie As hobbie
    Public Property Hobbie As hobbie
        Get
            ' The lookup runs once and is cached, so a later change to hobbie_id is not reflected
            ' until Hobbie is set again. If no hobby has that id, indexing the empty list throws.
            If _Hobbie Is Nothing Then
                _Hobbie = (From h In clsEnumerados.Instancia.Hobbies Where h.id = Me.hobbie_id).ToList()(0)
            End If
            Return _Hobbie
        End Get
        Set(value As hobbie)
            _Hobbie = value
        End Set
    End Property

    Private _Cliente As Cliente
    Public Property Cliente As Cliente
        Get
            ' The Cliente is loaded on first read using the session connection and whatever
            ' entidad_id holds at that moment. It is cached afterwards, so later changes to
            ' entidad_id do not reload it.
            If _Cliente Is Nothing Then
                _Cliente = New Cliente
                _Cliente.FillBycliente(Me.entidad_id, clsVariablesSesion.Instancia.getConn)
            End If
            Return _Cliente
        End Get
        Set(value As Cliente)
            _Cliente = value
        End Set
    End Property

    Public Sub New()
        Me.entidad_id = 0
        Me.hobbie_id = 0
    End Sub

    ''' <summary>
    ''' No filter is applied, so every row in the table becomes one object in the returned list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cliente_hobbie)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of cliente_hobbie)
            With cmd
                .CommandText = "SELECT entidad_id,hobbie_id FROM cliente_hobbie"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Only rows whose entidad_id equals IdCliente are returned, one object per hobby of that
    ''' entity.
    ''' </summary>
    Public Shared Function FillListByCliente(ByVal IdCliente As Integer, ByRef _Conexion As MySqlConnection) As List(Of cliente_hobbie)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of cliente_hobbie)
            With cmd
                .CommandText = "SELECT entidad_id,hobbie_id FROM cliente_hobbie WHERE entidad_id=?entidad_id "
                .Connection = _Conexion
                .Parameters.AddWithValue("entidad_id", IdCliente)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' An empty table leaves the list unchanged. A null column keeps the constructor's 0 for that
    ''' id. Objects are appended, so existing items in Lista are kept.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cliente_hobbie))
        If Dt.Rows.Count > 0 Then
            For Each dr As DataRow In Dt.Rows
                Dim novo As New cliente_hobbie
                If Not dr.Item("entidad_id") Is DBNull.Value Then novo.entidad_id = CType(dr.Item("entidad_id"), Int32)
                If Not dr.Item("hobbie_id") Is DBNull.Value Then novo.hobbie_id = CType(dr.Item("hobbie_id"), Int32)
                Lista.Add(novo)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The query filters on entidad_id alone and copies the first row returned. When an entity has
    ''' several hobbies, only that one is loaded. With no rows, dt.Rows(0) throws.
    ''' </summary>
    Public Sub FillBycliente_hobbie(ByVal Id As Int32, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT entidad_id,hobbie_id FROM cliente_hobbie WHERE entidad_id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                With dt.Rows(0)
                    If Not .Item("entidad_id") Is DBNull.Value Then Me.entidad_id = CType(.Item("entidad_id"), Int32)
                    If Not .Item("hobbie_id") Is DBNull.Value Then Me.hobbie_id = CType(.Item("hobbie_id"), Int32)
                End With
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Only the two ids are copied. The clone's Hobbie and Cliente start empty and are resolved
    ''' again on first read.
    ''' </summary>
    Public Function Clone() As cliente_hobbie
        Dim nuevo As New cliente_hobbie
        With nuevo
            .entidad_id = Me.entidad_id
            .hobbie_id = Me.hobbie_id
        End With
        Return nuevo
    End Function

    ''' <summary>
    ''' A closed connection is opened and left open. When _tran is supplied, the caller must commit
    ''' it. Otherwise a local transaction is committed here after the insert, or rolled back on any
    ''' error.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim param As New MySqlParameter
        Dim tr As MySqlTransaction
        Using cmd As MySqlCommand = New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tr = _Conexion.BeginTransaction Else tr = _tran
            cmd.Transaction = tr
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO cliente_hobbie (entidad_id,hobbie_id) VALUES (?entidad_id,?hobbie_id)"
                param = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                param.Value = Me.entidad_id
                param = cmd.Parameters.Add("?hobbie_id", MySqlDbType.UInt32, 10)
                param.Value = Me.hobbie_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tr.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then tr.Rollback()
                ' The new exception carries only the original message.
                Throw New Exception(ex.Message)
            End Try
            ' The result is cmd.LastInsertedId converted with CInt.
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function
    ''' <summary>
    ''' Both parameters take the object's current values, and the statement runs under the same
    ''' transaction rules as Insert.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim tr As MySqlTransaction
        Using cmd As MySqlCommand = New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tr = _Conexion.BeginTransaction Else tr = _tran
            cmd.Transaction = tr
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE cliente_hobbie SET hobbie_id=?hobbie_id WHERE entidad_id=?entidad_id AND hobbie_id=?hobbie_id"
                param = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                param.Value = Me.entidad_id
                param = cmd.Parameters.Add("?hobbie_id", MySqlDbType.UInt32, 10)
                param.Value = Me.hobbie_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tr.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then tr.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' True is returned whenever no exception occurs, whether or not a row matched both ids.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim tr As MySqlTransaction
        Using cmd As MySqlCommand = New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tr = _Conexion.BeginTransaction Else tr = _tran
            cmd.Transaction = tr
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM cliente_hobbie WHERE entidad_id=?entidad_id AND hobbie_id=?hobbie_id"
                param = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                param.Value = Me.entidad_id
                param = cmd.Parameters.Add("?hobbie_id", MySqlDbType.UInt32, 10)
                param.Value = Me.hobbie_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tr.Commit()
                End If
            Catch ex As Exception
                ' A transaction the caller passed in is not rolled back here, so the caller must
                ' decide its outcome.
                If _tran Is Nothing Then tr.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
End Class
