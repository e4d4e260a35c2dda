' Maps rows of the estado_enlace table (id, descripcion, estado) to objects and persists them
' through MySQL. Reads select CAMPOS into a DataTable and copy each row with CargarFila, which
' turns NULL into 0 or an empty string. Writes open the connection only when it is Closed. They
' run in either the caller's transaction or one they start, commit and roll back themselves.
' InsertUpdate lets one call create or modify a row, depending on whether id is 0.
Option Explicit On
Imports System.Data.SqlClient
Imports MySql.Data
Imports MySql.Data.MySqlClient

Public Class estado_enlace
    Private _id As Int32
    Public Property id As Int32
        Get
            Return _id
        End Get
        Set(value As Int32)
            _id = value
        End Set
    End Property
    Private _descripcion As String
    Public Property descripcion As String
        Get
            Return _descripcion
        End Get
        Set(value As String)
            _descripcion = value
        End Set
    End Property
    Private _estado As String
    Public Property estado As String
        Get
            Return _estado
        End Get
        Set(value As String)
            _estado = value
        End Set
    End Property
    Private _EstadoFila As Char
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property
    ''' <summary>
    ''' Created empty on first read and cached. No method in this class fills it, so its contents
    ''' come from callers.
    ''' </summary>
    Private _lstAcceso As List(Of acceso)
    Public Property lstAcceso As List(Of acceso)
        Get
            If _lstAcceso Is Nothing Then
                _lstAcceso = New List(Of acceso)
            End If
            Return _lstAcceso
        End Get
        Set(value As List(Of acceso))
            _lstAcceso = value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy empty-list behaviour as lstAcceso.
    ''' </summary>
    Private _lstNodo As List(Of nodo)
    Public Property lstNodo As List(Of nodo)
        Get
            If _lstNodo Is Nothing Then
                _lstNodo = New List(Of nodo)
            End If
            Return _lstNodo
        End Get
        Set(value As List(Of nodo))
            _lstNodo = value
        End Set
    End Property
    ''' <summary>
    ''' The e prefix requires every query to alias estado_enlace as e.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "e.id,e.descripcion,e.estado"
        End Get
    End Property
    ''' <summary>
    ''' These defaults match what CargarFila assigns for NULL columns: id 0 and empty strings.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.descripcion = ""
        Me.estado = ""
    End Sub
    ''' <summary>
    ''' Returns every row; an empty table yields an empty list. The adapter opens and closes a
    ''' closed connection around the fill.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of estado_enlace)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of estado_enlace)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM estado_enlace e"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Appends a new object for each returned row to the caller's list.
    ''' </summary>
    Private Overloads Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of estado_enlace))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim o As New estado_enlace
                CargarFila(Fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column is checked for NULL separately. A NULL id becomes 0, and a NULL descripcion or
    ''' estado becomes an empty string, so readers never see Nothing from a loaded row.
    ''' </summary>
    Private Overloads Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As estado_enlace)
        If Fila.Item("id") IsNot DBNull.Value Then
            O.id = CType(Fila.Item("id"), Int32)
        Else
            O.id = 0
        End If
        If Fila.Item("descripcion") IsNot DBNull.Value Then
            O.descripcion = CType(Fila.Item("descripcion"), String)
        Else
            O.descripcion = ""
        End If
        If Fila.Item("estado") IsNot DBNull.Value Then
            O.estado = CType(Fila.Item("estado"), String)
        Else
            O.estado = ""
        End If
    End Sub

    ''' <summary>
    ''' Loads the row with the given id into this instance. When none matches, the fields keep their
    ''' current values.
    ''' </summary>
    Public Overloads Sub FillByestado_enlace(ByVal Id As Int32, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM estado_enlace e WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Copies the scalar fields and EstadoFila but not lstAcceso or lstNodo. The copy therefore
    ''' starts with empty lists when they are first read.
    ''' </summary>
    Public Function Clone() As estado_enlace
        Dim Nuevo As New estado_enlace
        With Nuevo
            .id = Me.id
            .descripcion = Me.descripcion
            .estado = Me.estado
            .EstadoFila = Me.EstadoFila
        End With
        Return Nuevo
    End Function

    ''' <summary>
    ''' id is not part of the INSERT, so the database supplies it. The driver's last-insert id is
    ''' then stored in id and returned.
    ''' </summary>
    Public Overloads Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim param As New MySqlParameter
        Dim Transaccion As MySqlTransaction
        Using comm As New MySqlCommand
            ' Only a Closed connection is opened; a connection in any other state is used as it
            ' is.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            ' With no _tran, this method owns the transaction and commits or rolls it back. A
            ' supplied _tran is left for the caller to finish.
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            comm.Transaction = Transaccion
            comm.Connection = _Conexion
            Try
                comm.CommandText = "INSERT INTO estado_enlace " & _
                "(descripcion,estado) " & _
                "VALUES (?descripcion,?estado)"
                param = comm.Parameters.Add("?descripcion", MySqlDbType.VarChar, 120)
                param.Value = Me.descripcion
                param = comm.Parameters.Add("?estado", MySqlDbType.VarChar, 1)
                param.Value = Me.estado


                comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If

            Catch ex As Exception
                ' Only a transaction started here is rolled back. The rethrown Exception keeps the
                ' message but not the original exception type.
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Me.id = comm.LastInsertedId
            Return comm.LastInsertedId
        End Using

    End Function

    ''' <summary>
    ''' Updates descripcion and estado by id. It returns True whenever no exception occurs, even if
    ''' no row has that id.
    ''' </summary>
    Public Overloads Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim Transaccion As MySqlTransaction
        Using comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            comm.Transaction = Transaccion
            comm.Connection = _Conexion
            Try
                comm.CommandText = "UPDATE estado_enlace SET " & _
                "descripcion=?descripcion,estado=?estado WHERE id=?id"
                param = comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                param.Value = Me.id
                param = comm.Parameters.Add("?descripcion", MySqlDbType.VarChar, 120)
                param.Value = Me.descripcion
                param = comm.Parameters.Add("?estado", MySqlDbType.VarChar, 1)
                param.Value = Me.estado
                comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using

    End Function
    ''' <summary>
    ''' A single statement either inserts a row or, when the key exists, updates descripcion and
    ''' estado in place, under the same transaction rules as Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim param As New MySqlParameter
        Dim Transaccion As MySqlTransaction
        Using comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            comm.Transaction = Transaccion
            comm.Connection = _Conexion
            Try
                comm.CommandText = "INSERT INTO estado_enlace " & _
                "(id,descripcion,estado) " & _
                "VALUES (?id,?descripcion,?estado)" & vbCrLf & _
                " ON DUPLICATE KEY UPDATE descripcion=?descripcion,estado=?estado"
                param = comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' An id of 0 is sent as NULL, so the call requests a new row rather than targeting
                ' key 0.
                If Me.id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.id
                End If
                param = comm.Parameters.Add("?descripcion", MySqlDbType.VarChar, 120)
                param.Value = Me.descripcion
                param = comm.Parameters.Add("?estado", MySqlDbType.VarChar, 1)
                param.Value = Me.estado

                comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Only a new row takes the driver's last-insert id. For example, id 0 inserted and
            ' assigned 15 returns 15, while id 7 updated in place keeps and returns 7.
            If Me.id = 0 Then
                Me.id = comm.LastInsertedId
            End If
            Return Me.id
        End Using

    End Function
    ''' <summary>
    ''' Deletes by id alone and returns True even when no row matched. Transaction and error
    ''' handling follow the same rules as Insert.
    ''' </summary>
    Public Overloads Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim Transaccion As MySqlTransaction
        Using comm As New MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            comm.Transaction = Transaccion
            comm.Connection = _Conexion
            Try
                comm.CommandText = "DELETE FROM estado_enlace WHERE id=?id"
                param = comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                param.Value = Me.id
                comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using

    End Function
End Class
