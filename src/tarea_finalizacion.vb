' Maps rows of the tarea_finalizacion table to objects and writes them back through MySQL. Reads
' go through FillList or FillBytarea_finalizacion; both fill a DataTable and hand each row to
' CargarFila, the one place where columns are copied into fields. The write methods (Insert,
' Update, InsertUpdate and Delete) share one pattern. Each opens the connection if it is closed,
' joins the caller's transaction or starts its own, runs one statement, and commits or rolls back
' only a transaction it started itself. The Tarea_categoria property loads its related object
' lazily, through the session connection, the first time it is read.
Imports MySql.Data.MySqlClient
Public Class tarea_finalizacion
    Public Property id As Integer
    Public Property descripcion As String
    Public Property tarea_categoria_id As Integer

    Public Property EstadoFila As Char

    Private _Tarea_categoria As tarea_categoria
    ''' <summary>
    ''' Loaded on first read from the value tarea_categoria_id has at that moment. Changing
    ''' tarea_categoria_id afterwards does not reload it, and the setter replaces the cached object
    ''' without touching tarea_categoria_id.
    ''' </summary>
    Public Property Tarea_categoria As tarea_categoria
        Get
            If _Tarea_categoria Is Nothing Then
                _Tarea_categoria = New tarea_categoria
                _Tarea_categoria.FillBytarea_categoria(_tarea_categoria_id,
                          ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Tarea_categoria
        End Get
        Set(value As tarea_categoria)
            _Tarea_categoria = value
        End Set
    End Property

    ''' <summary>
    ''' CargarFila leaves these defaults in place for any column that comes back NULL. An id of 0 is
    ''' also what makes InsertUpdate send NULL for the key.
    ''' </summary>
    Public Sub New()

        id = 0
        descripcion = ""
        tarea_categoria_id = 0
    End Sub


    ''' <summary>
    ''' Returns every row of the table, with no filter or ordering; an empty table gives an empty
    ''' list, not Nothing. Fill opens the connection itself if it is closed and closes it again
    ''' afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarea_finalizacion)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of tarea_finalizacion)
            Cmd.CommandText = "SELECT id,descripcion,tarea_categoria_id FROM tarea_finalizacion"
            Cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(Cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using

    End Function
    ''' <summary>
    ''' Adds one new object per row and appends it to whatever Lista already holds; the row-count
    ''' check only skips the loop.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable,
                                   ByRef Lista As List(Of tarea_finalizacion))
        If Dt.Rows.Count > 0 Then
            For Each Dr As DataRow In Dt.Rows
                Dim O As New tarea_finalizacion
                CargarFila(Dr, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column is copied only when it is not DBNull, so a row with a NULL descripcion keeps the
    ''' constructor's empty string. Values are converted implicitly to the property types.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow,
                                  ByRef O As tarea_finalizacion)
        If Fila.Item("id") IsNot DBNull.Value Then O.id = Fila.Item("id")
        If Fila.Item("descripcion") IsNot DBNull.Value Then O.descripcion = Fila.Item("descripcion")
        If Fila.Item("tarea_categoria_id") IsNot DBNull.Value Then O.tarea_categoria_id = Fila.Item("tarea_categoria_id")
    End Sub
    ''' <summary>
    ''' Fills the current instance in place instead of returning a new one. If no row has the given
    ''' id, every field keeps its previous value and nothing signals the miss.
    ''' </summary>
    Public Sub FillBytarea_finalizacion(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            Cmd.CommandText = "SELECT id,descripcion,tarea_categoria_id FROM tarea_finalizacion WHERE id=?id"
            Cmd.Connection = _Conexion
            Cmd.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(Cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                CargarFila(dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Copies only the three column values. EstadoFila and any cached Tarea_categoria are not
    ''' carried over, so the copy loads its category again on first read.
    ''' </summary>
    Public Function Clone() As tarea_finalizacion

        Dim O As New tarea_finalizacion
        O.id = Me.id
        O.descripcion = Me.descripcion
        O.tarea_categoria_id = Me.tarea_categoria_id
        Return O
    End Function
    ''' <summary>
    ''' Inserts without an id so the server decides it, then stores and returns the id the server
    ''' reports. When _tran is supplied, the caller must commit or roll back; without it, the method
    ''' commits its own transaction. A connection opened here is left open.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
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
                Cmd.CommandText = "INSERT INTO tarea_finalizacion (descripcion,tarea_categoria_id) VALUES (?descripcion,?tarea_categoria_id)"
                Cmd.Parameters.Add("?descripcion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 60).Value = Me.descripcion
                Cmd.Parameters.Add("?tarea_categoria_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 4).Value = Me.tarea_categoria_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    ObjTrans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    ObjTrans.Rollback()
                End If
                ' Callers receive a plain Exception that holds only the original message; the
                ' original exception type is not preserved.
                Throw New Exception(ex.Message)
            End Try
            ' Reached only after a successful execute, so a failed insert never changes id.
            Me.id = Cmd.LastInsertedId
            Return Cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Writes descripcion and tarea_categoria_id to the row whose key is the current id. It returns
    ''' True whenever no exception is thrown, even if no row matched.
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
                Cmd.CommandText = "UPDATE tarea_finalizacion SET descripcion=?descripcion,tarea_categoria_id=?tarea_categoria_id WHERE id=?id"
                Cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 5).Value = Me.id
                Cmd.Parameters.Add("?descripcion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 60).Value = Me.descripcion
                Cmd.Parameters.Add("?tarea_categoria_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 4).Value = Me.tarea_categoria_id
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
    ''' Inserts a row or, when the key already exists, overwrites descripcion and
    ''' tarea_categoria_id. Example: with id 7 and row 7 present, that row is updated in place.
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
                Cmd.CommandText = "INSERT INTO tarea_finalizacion (id,descripcion,tarea_categoria_id) VALUES (?id,?descripcion,?tarea_categoria_id)
 ON DUPLICATE KEY UPDATE descripcion=?descripcion,tarea_categoria_id=?tarea_categoria_id"
                param = Cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 5)
                ' With id 0, NULL is sent instead of a key value, leaving the server to decide the
                ' key of the new row.
                If Me.id = 0 Then param.Value = DBNull.Value Else param.Value = Me.id

                param = Cmd.Parameters.Add("?descripcion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 60)
                param.Value = Me.descripcion

                param = Cmd.Parameters.Add("?tarea_categoria_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 4)
                param.Value = Me.tarea_categoria_id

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
            ' Overwrites id only with a positive id the server reports, so an updated row keeps it.
            If Cmd.LastInsertedId > 0 Then Me.id = Cmd.LastInsertedId
            Return Me.id
        End Using
    End Function
    ''' <summary>
    ''' Removes the row with the current id and returns True whenever no exception occurs, whether
    ''' or not a row existed. The instance's fields stay as they were.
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
                Cmd.CommandText = "DELETE FROM tarea_finalizacion WHERE id=?id"
                Cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 5).Value = Me.id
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
