' Maps the tarea_tarea_finalizacion link table, where each row pairs a tarea_id with a
' tarea_finalizacion_id, to objects and writes them back through MySQL. FillList and
' FillListByTarea load rows into a DataTable and pass each row through CargarLista to CargarFila.
' The write methods handle connections and transactions the same way as tarea_finalizacion: they
' open the connection if it is closed, use the caller's transaction or their own, and commit or
' roll back only their own. The Tarea and Tarea_finalizacion properties each load their related
' object lazily, on first read, through the session connection.
Imports MySql.Data.MySqlClient
Public Class tarea_tarea_finalizacion
    Public Property tarea_id As Integer
    Public Property tarea_finalizacion_id As Integer

    Public Property EstadoFila As Char

    Private _Tarea As tarea
    ''' <summary>
    ''' Loaded once, from tarea_id as it stands on first read; later changes to tarea_id do not
    ''' refresh it.
    ''' </summary>
    Public Property Tarea As tarea
        Get
            If _Tarea Is Nothing Then
                _Tarea = New tarea
                _Tarea.FillBytarea(_tarea_id,
                          ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Tarea
        End Get
        Set(value As tarea)
            _Tarea = value
        End Set
    End Property

    Private _Tarea_finalizacion As tarea_finalizacion
    ''' <summary>
    ''' Same lazy load as Tarea, through tarea_finalizacion.FillBytarea_finalizacion. If no such row
    ''' exists, the returned object keeps its defaults: id 0 and an empty descripcion.
    ''' </summary>
    Public Property Tarea_finalizacion As tarea_finalizacion
        Get
            If _Tarea_finalizacion Is Nothing Then
                _Tarea_finalizacion = New tarea_finalizacion
                _Tarea_finalizacion.FillBytarea_finalizacion(_tarea_finalizacion_id,
                          ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Tarea_finalizacion
        End Get
        Set(value As tarea_finalizacion)
            _Tarea_finalizacion = value
        End Set
    End Property

    ''' <summary>
    ''' Both keys start at 0, and CargarFila keeps that value for any NULL column.
    ''' </summary>
    Public Sub New()

        tarea_id = 0
        tarea_finalizacion_id = 0
    End Sub


    ''' <summary>
    ''' Returns all link rows without a filter; an empty table gives an empty list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarea_tarea_finalizacion)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of tarea_tarea_finalizacion)
            Cmd.CommandText = "SELECT tarea_id,tarea_finalizacion_id FROM tarea_tarea_finalizacion"
            Cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(Cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends one new object per row to Lista without clearing it first.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable,
                                   ByRef Lista As List(Of tarea_tarea_finalizacion))
        If Dt.Rows.Count > 0 Then
            For Each Dr As DataRow In Dt.Rows
                Dim O As New tarea_tarea_finalizacion
                CargarFila(Dr, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' A column that is DBNull leaves its key at 0.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow,
                                  ByRef O As tarea_tarea_finalizacion)
        If Fila.Item("tarea_id") IsNot DBNull.Value Then O.tarea_id = Fila.Item("tarea_id")
        If Fila.Item("tarea_finalizacion_id") IsNot DBNull.Value Then O.tarea_finalizacion_id = Fila.Item("tarea_finalizacion_id")
    End Sub
    ''' <summary>
    ''' Returns the links for one tarea. For example, Id 5 returns every row with tarea_id 5, one
    ''' object per tarea_finalizacion_id; no match gives an empty list.
    ''' </summary>
    Public Shared Function FillListByTarea(Id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarea_tarea_finalizacion)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of tarea_tarea_finalizacion)
            Cmd.CommandText = "SELECT tarea_id,tarea_finalizacion_id FROM tarea_tarea_finalizacion WHERE tarea_id=?id"
            Cmd.Connection = _Conexion
            Cmd.Parameters.AddWithValue("?id", Id)
            Dim da As New MySqlDataAdapter(Cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                CargarLista(dt, Lista)
            End If
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Unlike tarea_finalizacion.Clone, this also copies EstadoFila. Cached Tarea and
    ''' Tarea_finalizacion objects are not copied and load again on first read.
    ''' </summary>
    Public Function Clone() As tarea_tarea_finalizacion

        Dim O As New tarea_tarea_finalizacion
        O.tarea_id = Me.tarea_id
        O.tarea_finalizacion_id = Me.tarea_finalizacion_id
        O.EstadoFila = Me.EstadoFila
        Return O
    End Function
    ''' <summary>
    ''' Writes both keys exactly as the caller set them. The id the server reports is returned but
    ''' not stored on the instance.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim ObjTrans As MySqlTransaction
            If _tran Is Nothing Then
                ' A transaction begun here belongs to this call: it commits on success and rolls
                ' back on failure. A passed-in _tran is left for the caller to finish.
                ObjTrans = _Conexion.BeginTransaction
            Else
                ObjTrans = _tran
            End If
            Cmd.Transaction = ObjTrans
            Cmd.Connection = _Conexion

            Try
                Cmd.CommandText = "INSERT INTO tarea_tarea_finalizacion (tarea_id,tarea_finalizacion_id) VALUES (?tarea_id,?tarea_finalizacion_id)"
                Cmd.Parameters.Add("?tarea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.tarea_id
                Cmd.Parameters.Add("?tarea_finalizacion_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 5).Value = Me.tarea_finalizacion_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    ObjTrans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    ObjTrans.Rollback()
                End If
                ' Only the original message reaches the caller, wrapped in a plain Exception.
                Throw New Exception(ex.Message)
            End Try
            Return Cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Returns True whenever no exception is thrown, whether or not any row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim ObjTrans As MySqlTransaction
            If _tran Is Nothing Then
                ObjTrans = _Conexion.BeginTransaction
            Else
                ObjTrans = _tran
            End If
            Cmd.Transaction = ObjTrans
            Cmd.Connection = _Conexion

            Try
                Cmd.CommandText = "UPDATE tarea_tarea_finalizacion SET tarea_id=?tarea_id WHERE tarea_id=?tarea_id"
                Cmd.Parameters.Add("?tarea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.tarea_id
                Cmd.Parameters.Add("?tarea_finalizacion_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 5).Value = Me.tarea_finalizacion_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    ObjTrans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    ObjTrans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using
    End Function
    ''' <summary>
    ''' Inserts the pair or, on a duplicate key, sets tarea_finalizacion_id to the given value. Runs
    ''' inside the caller's transaction when one is passed.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim ObjTrans As MySqlTransaction
            If _tran Is Nothing Then
                ObjTrans = _Conexion.BeginTransaction
            Else
                ObjTrans = _tran
            End If
            Cmd.Transaction = ObjTrans
            Cmd.Connection = _Conexion

            Try
                Cmd.CommandText = "INSERT INTO tarea_tarea_finalizacion (tarea_id,tarea_finalizacion_id) VALUES (?tarea_id,?tarea_finalizacion_id)
 ON DUPLICATE KEY UPDATE tarea_finalizacion_id=?tarea_finalizacion_id"
                Cmd.Parameters.Add("?tarea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.tarea_id
                Cmd.Parameters.Add("?tarea_finalizacion_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 5).Value = Me.tarea_finalizacion_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    ObjTrans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    ObjTrans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' tarea_id is replaced by any positive id the server reports, and the resulting
            ' tarea_id is what the method returns.
            If Cmd.LastInsertedId > 0 Then Me.tarea_id = Cmd.LastInsertedId
            Return Me.tarea_id
        End Using
    End Function
    ''' <summary>
    ''' Deletes only the row that matches both tarea_id and tarea_finalizacion_id, so other links of
    ''' the same tarea stay. Returns True whenever no exception occurs, even if nothing matched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim ObjTrans As MySqlTransaction
            If _tran Is Nothing Then
                ObjTrans = _Conexion.BeginTransaction
            Else
                ObjTrans = _tran
            End If
            Cmd.Transaction = ObjTrans
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "DELETE FROM tarea_tarea_finalizacion WHERE tarea_id=?tarea_id AND tarea_finalizacion_id=?tarea_finalizacion_id"
                Cmd.Parameters.Add("?tarea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.tarea_id
                Cmd.Parameters.Add("?tarea_finalizacion_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 5).Value = Me.tarea_finalizacion_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    ObjTrans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    ObjTrans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
End Class
