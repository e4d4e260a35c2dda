' Maps rows of the cliente_hobbie table, each pairing an entity id with a hobbie id, to objects
' and writes them back through MySQL commands. The shared loaders run a query into a DataTable and
' pass it to CargarLista, which builds one object per row. Instance methods load, clone, insert,
' update or delete a single pair. The Hobbie and Cliente properties resolve their related objects
' from the ids on first read and then cache them. Every write method follows one pattern: it opens
' the connection if needed, uses the caller's transaction or starts its own, and rethrows
' failures.
Imports MySql.Data.MySqlClient

Public Class cliente_hobbie
    Private _entidad_id As Integer
    Public Property entidad_id() As Integer
        Get
            Return _entidad_id
        End Get
        Set(ByVal value As Integer)
            _entidad_id = value
        End Set
    End Property
    Private _hobbie_id As Integer
    Public Property hobbie_id() As Integer
        Get
            Return _hobbie_id
        End Get
        Set(ByVal value As Integer)
            _hobbie_id = value
        End Set
    End Property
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
    ''' Cached related hobbie, filled on first read, so hobbie_id must be set before that read;
    ''' later changes to hobbie_id do not refresh it unless the setter replaces it.
    ''' </summary>
    Private _Hobbie As hobbie
    Public Property Hobbie() As hobbie
        Get
            If _Hobbie Is Nothing Then
                ' Takes the first hobbie whose id equals hobbie_id; if none matches, indexing the
                ' empty list throws ArgumentOutOfRangeException, including for the default
                ' hobbie_id 0 when no hobbie has id 0.
                _Hobbie = (From h In ClsEnumerados.Instancia.Hobbies Where h.id = hobbie_id).ToList()(0)
            End If
            Return _Hobbie
        End Get
        Set(ByVal value As hobbie)
            _Hobbie = value
        End Set
    End Property
    Private _Cliente As cliente
    Public Property Cliente() As cliente
        Get
            ' Loads the client by _entidad_id through the session connection on the first read
            ' only; the cached object stays even if entidad_id changes afterwards.
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                _Cliente.FillBycliente(_entidad_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Cliente
        End Get
        Set(ByVal value As cliente)
            _Cliente = value
        End Set
    End Property

    ''' <summary>
    ''' Both ids start at 0, and CargarLista and FillBycliente_hobbie leave that 0 in place when a
    ''' column is NULL.
    ''' </summary>
    Public Sub New()
        entidad_id = 0
        hobbie_id = 0

    End Sub
    ''' <summary>
    ''' Returns every pair in the table; an empty table gives an empty list rather than Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cliente_hobbie)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of cliente_hobbie)
            Comm.CommandText = "SELECT entidad_id,hobbie_id FROM cliente_hobbie"
            Comm.Connection = _Conexion
            Dim Ad As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Ad.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByCliente(ByVal IdCliente As Integer, ByRef _Conexion As MySqlConnection) As List(Of cliente_hobbie)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of cliente_hobbie)
            Comm.CommandText = "SELECT entidad_id,hobbie_id FROM cliente_hobbie WHERE entidad_id=?entidad_id "
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("entidad_id", IdCliente)
            Dim Ad As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Ad.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given, creating one object per row; an empty table leaves the list
    ''' unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cliente_hobbie))
        If Dt.Rows.Count > 0 Then
            For Each Dr As DataRow In Dt.Rows
                Dim e As New cliente_hobbie
                If (Not Dr("entidad_id") Is DBNull.Value) Then
                    e.entidad_id = CInt(Dr("entidad_id"))
                End If
                If (Not Dr("hobbie_id") Is DBNull.Value) Then
                    e.hobbie_id = CInt(Dr("hobbie_id"))
                End If
                Lista.Add(e)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Filters by entity only and reads just the first returned row, so other hobbies of the same
    ''' entity are ignored; with no rows, Rows(0) throws.
    ''' </summary>
    Public Sub FillBycliente_hobbie(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            Comm.CommandText = "SELECT entidad_id,hobbie_id FROM cliente_hobbie WHERE entidad_id=?id"
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("id", Id)
            Dim Ad As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Ad.Fill(Dt)
            Dim Dr As DataRow = Dt.Rows(0)
            If (Not Dr("entidad_id") Is DBNull.Value) Then
                Me.entidad_id = CInt(Dr("entidad_id"))
            End If
            If (Not Dr("hobbie_id") Is DBNull.Value) Then
                Me.hobbie_id = CInt(Dr("hobbie_id"))
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Copies only the two ids; EstadoFila and the cached Hobbie and Cliente are not copied, so the
    ''' clone resolves those again on first read.
    ''' </summary>
    Public Function Clone() As cliente_hobbie
        Dim cliente_hobbie As New cliente_hobbie
        cliente_hobbie.entidad_id = Me.entidad_id
        cliente_hobbie.hobbie_id = Me.hobbie_id
        Return cliente_hobbie
    End Function
    ''' <summary>
    ''' Returns the driver's LastInsertedId after the insert; the connection opened here is left
    ''' open for the caller.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim codigo As Integer
        Dim Par As New MySqlParameter
        Using Comm As New MySqlCommand
            Dim tran As MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            ' When no transaction is passed in, this method begins, commits and rolls back its
            ' own; with a caller's transaction it only executes, leaving commit and rollback to
            ' the caller, even on failure.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try

                Comm.CommandText = "INSERT INTO cliente_hobbie (entidad_id,hobbie_id) VALUES (?entidad_id,?hobbie_id)"
                Comm.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10).Value = Me.entidad_id
                Comm.Parameters.Add("?hobbie_id", MySqlDbType.UInt32, 10).Value = Me.hobbie_id
                Comm.ExecuteNonQuery()
                ' Commits only a transaction that this method began.
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                ' Only the message is carried into the new Exception, so callers see the original
                ' text but not its type or stack trace.
                Throw New Exception(ex.Message)
            End Try
            ' Reached only when the insert did not throw, because the catch always rethrows.
            codigo = CInt(Comm.LastInsertedId)
        End Using
        Return codigo
    End Function
    ''' <summary>
    ''' Returns True whenever no exception occurs, whatever number of rows matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Par As New MySqlParameter
        Using Comm As New MySqlCommand
            Dim tran As MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            'ACTUALIZA LA CABECERA
            Try

                Comm.CommandText = "UPDATE cliente_hobbie SET hobbie_id=?hobbie_id WHERE entidad_id=?entidad_id AND hobbie_id=?hobbie_id"
                Comm.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10).Value = Me.entidad_id
                Comm.Parameters.Add("?hobbie_id", MySqlDbType.UInt32, 10).Value = Me.hobbie_id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Removes the row matching both ids of this object; returns True even when no row matched,
    ''' because the count from ExecuteNonQuery is not checked.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Par As New MySqlParameter
        Using Comm As New MySqlCommand
            Dim tran As MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "DELETE FROM cliente_hobbie WHERE entidad_id=?entidad_id AND hobbie_id=?hobbie_id"
                Comm.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10).Value = Me.entidad_id
                Comm.Parameters.Add("?hobbie_id", MySqlDbType.UInt32, 10).Value = Me.hobbie_id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                ' A caller-supplied transaction is left open here, so the caller decides whether
                ' to roll back the wider unit of work.
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
End Class
