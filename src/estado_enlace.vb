' Maps rows of the estado_enlace table (id, descripcion, estado) to objects and writes them back
' through MySQL commands. Reads build a SELECT from CAMPOS, fill a DataTable and convert each row
' with CargarLista and CargarFila. Insert, Update, InsertUpdate and Delete open a closed
' connection, join the caller's transaction or start their own, and commit or roll back only a
' transaction they started, rethrowing failures as plain exceptions. The lstAcceso and lstNodo
' properties hold related lists that are created empty on first access.
Imports MySql.Data.MySqlClient

Public Class estado_enlace
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Private _descripcion As String
    Public Property descripcion() As String
        Get
            Return _descripcion
        End Get
        Set(ByVal value As String)
            _descripcion = value
        End Set
    End Property
    ''' <summary>
    ''' Write methods send this as a VarChar parameter of size 1.
    ''' </summary>
    Private _estado As String
    Public Property estado() As String
        Get
            Return _estado
        End Get
        Set(ByVal value As String)
            _estado = value
        End Set
    End Property
    ''' <summary>
    ''' Not set by the constructor or CargarFila; only Clone copies it, so loaded objects hold
    ''' ChrW(0).
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' Prefixed with alias e, so every SELECT using this list must alias the table as e.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "e.id,e.descripcion,e.estado"
        End Get
    End Property
    ''' <summary>
    ''' id 0 is what InsertUpdate turns into NULL, so a freshly built object is treated as new
    ''' there.
    ''' </summary>
    Public Sub New()
        id = 0
        descripcion = ""
        estado = ""
    End Sub

    ''' <summary>
    ''' Reads every row with no filter or ordering; an empty table produces an empty list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of estado_enlace)
        Using comm As New MySqlCommand()
            Dim lista As New List(Of estado_enlace)
            comm.CommandText = "SELECT " & CAMPOS & " FROM estado_enlace e"
            comm.Connection = _Conexion
            Dim da As New MySqlDataAdapter(comm)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of estado_enlace))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New estado_enlace
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' NULL columns become 0 or an empty string, so callers never see DBNull in these properties.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As estado_enlace)
        If (Fila("id") IsNot DBNull.Value) Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If (Fila("descripcion") IsNot DBNull.Value) Then
            O.descripcion = Fila("descripcion")
        Else
            O.descripcion = ""
        End If
        If (Fila("estado") IsNot DBNull.Value) Then
            O.estado = Fila("estado")
        Else
            O.estado = ""
        End If
    End Sub

    ''' <summary>
    ''' With no matching id, the object keeps whatever values it already had.
    ''' </summary>
    Public Sub FillByestado_enlace(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using comm As New MySqlCommand
            comm.CommandText = "SELECT " & CAMPOS & " FROM estado_enlace e WHERE id=?id"
            comm.Connection = _Conexion
            comm.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(comm)
            Dim Dt As New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Copies the scalar fields only; lstAcceso and lstNodo are not carried over, so the clone
    ''' starts with empty lists.
    ''' </summary>
    Public Function Clone() As estado_enlace
        Dim O As New estado_enlace
        O.id = Me.id
        O.descripcion = Me.descripcion
        O.estado = Me.estado
        O.EstadoFila = Me.EstadoFila
        Return O
    End Function

    ''' <summary>
    ''' The id column is left out of the INSERT, and the value read back through LastInsertedId is
    ''' stored in Me.id.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim p As New MySqlParameter
        Using Comm As New MySqlCommand
            Dim T As MySqlTransaction
            ' Only a Closed connection is opened here; the connection is left open after the
            ' method returns.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                T = _Conexion.BeginTransaction()
            Else
                T = _tran
            End If
            Comm.Transaction = T
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "INSERT INTO estado_enlace (descripcion,estado) VALUES (?descripcion,?estado)"
                Comm.Parameters.Add("?descripcion", MySqlDbType.VarChar, 120).Value = Me.descripcion
                Comm.Parameters.Add("?estado", MySqlDbType.VarChar, 1).Value = Me.estado
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    T.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    T.Rollback()
                End If
                ' Only the message survives in the rethrown exception; its type and stack trace
                ' are lost.
                Throw New Exception(ex.Message)
            End Try
            Me.id = Comm.LastInsertedId
            Return Comm.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Returns True whenever the command runs without error, even if no row has that id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim p As New MySqlParameter
        Using Comm As New MySqlCommand
            Dim T As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                T = _Conexion.BeginTransaction()
            Else
                T = _tran
            End If
            Comm.Transaction = T
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "UPDATE estado_enlace SET descripcion=?descripcion,estado=?estado WHERE id=?id"
                Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
                Comm.Parameters.Add("?descripcion", MySqlDbType.VarChar, 120).Value = Me.descripcion
                Comm.Parameters.Add("?estado", MySqlDbType.VarChar, 1).Value = Me.estado
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    T.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    T.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserts the row or, on a duplicate key, overwrites descripcion and estado. Example: id 7
    ''' with an existing row 7 updates that row and keeps Me.id at 7; id 0 is sent as NULL so the
    ''' row is inserted without an explicit id.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim p As New MySqlParameter
        Using Comm As New MySqlCommand
            Dim T As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                T = _Conexion.BeginTransaction()
            Else
                T = _tran
            End If
            Comm.Transaction = T
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "INSERT INTO estado_enlace (id,descripcion,estado) VALUES (?id,?descripcion,?estado)" & vbCrLf
                Comm.CommandText &= " ON DUPLICATE KEY UPDATE descripcion=?descripcion,estado=?estado"
                p = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' Sending NULL instead of 0 keeps a new object from trying to insert with id 0.
                If Me.id = 0 Then
                    p.Value = DBNull.Value
                Else
                    p.Value = Me.id
                End If
                p = Comm.Parameters.Add("?descripcion", MySqlDbType.VarChar, 120)
                p.Value = Me.descripcion
                p = Comm.Parameters.Add("?estado", MySqlDbType.VarChar, 1)
                p.Value = Me.estado
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    T.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    T.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' After an update path LastInsertedId can be 0; the guard keeps the known id, and the
            ' method returns Me.id rather than the raw value.
            If Comm.LastInsertedId > 0 Then Me.id = Comm.LastInsertedId
            Return Me.id
        End Using
    End Function

    ''' <summary>
    ''' Deletes by id alone; the affected-row count is ignored, so the result is True even when
    ''' nothing was removed.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _Tran As MySqlTransaction = Nothing) As Boolean
        Dim P As New MySqlParameter
        Using comm As New MySqlCommand
            Dim T As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _Tran Is Nothing Then
                T = _Conexion.BeginTransaction
            Else
                T = _Tran
            End If
            comm.Transaction = T
            comm.Connection = _Conexion
            Try
                comm.CommandText = "DELETE FROM estado_enlace WHERE id=?id"
                comm.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
                comm.ExecuteNonQuery()
                If _Tran Is Nothing Then
                    T.Commit()
                End If
            Catch ex As Exception
                If _Tran Is Nothing Then
                    T.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

'INICIO DE DATOS DE RELACIONES 
    Private _lstAcceso As List(Of acceso)
    ''' <summary>
    ''' Created empty on first read and never filled by this class's reads, so it holds only what
    ''' callers assign or add.
    ''' </summary>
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
    Private _lstNodo As List(Of nodo)
    ''' <summary>
    ''' Same lazy pattern as lstAcceso: an empty list is created on first access, and only callers
    ''' populate it.
    ''' </summary>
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

End Class
