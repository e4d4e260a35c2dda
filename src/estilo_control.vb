' Maps rows of the estilo_control table to objects and writes them back through MySQL commands.
' Reads run a SELECT into a DataTable, and each row is passed to CargarFila, the single place
' where column values become property values. Insert, Update, InsertUpdate and Delete each either
' join a transaction the caller passes in or open, commit and roll back their own. The related
' estilo_propiedad list is not queried here. It is filtered lazily from
' ClsEnumerados.Instancia.lst_estilo_propiedad by matching estilo_control_id to this id, so that
' shared list must already be filled.
Imports MySql.Data.MySqlClient

Public Class estilo_control
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Private _nombre As String
    Public Property nombre() As String
        Get
            Return _nombre
        End Get
        Set(ByVal value As String)
            _nombre = value
        End Set
    End Property
    ''' <summary>
    ''' No query here reads or writes EstadoFila. Clone copies it, and the constructor leaves it at
    ''' the default Char value.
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
    Private _lst_EstiloPropiedad As List(Of estilo_propiedad)
    Public Property lst_EstiloPropiedad As List(Of estilo_propiedad)
        Get
            ' The list loads only once. If id is 0 on first read, the empty list is kept, and
            ' because the field is then no longer Nothing, a later id change (for example by
            ' Insert) does not reload it until the setter assigns Nothing. Example: with id 3, the
            ' result holds every shared entry whose estilo_control_id is 3.
            If _lst_EstiloPropiedad Is Nothing Then
                _lst_EstiloPropiedad = New List(Of estilo_propiedad)
                If Me.id > 0 Then
                    _lst_EstiloPropiedad = ClsEnumerados.Instancia.lst_estilo_propiedad.Where(Function(ep) ep.estilo_control_id = Me.id).ToList
                End If
            End If
            Return _lst_EstiloPropiedad
        End Get
        Set(ByVal value As List(Of estilo_propiedad))
            _lst_EstiloPropiedad = value
        End Set
    End Property

    Public Sub New()
        id = 0
        nombre = ""
    End Sub
    ''' <summary>
    ''' The columns carry the alias e, so every query that concatenates CAMPOS must alias its table
    ''' as e.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "e.id,e.nombre"
        End Get
    End Property
    ''' <summary>
    ''' The adapter's Fill opens a closed connection and closes it again, so the caller may pass the
    ''' connection open or closed. An empty table gives an empty list, never Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of estilo_control)
        Using ocmd As New MySqlCommand
            Dim Lista As New List(Of estilo_control)
            With ocmd
                .CommandText = "SELECT " & CAMPOS & " FROM estilo_control e"
                .Connection = _Conexion
                Dim Dap As New MySqlDataAdapter(ocmd)
                Dim Dt As New DataTable
                Dap.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Lista is filled in place, with objects in the order the rows came back.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of estilo_control))
        If Dt.Rows.Count > 0 Then
            For Each Drow As DataRow In Dt.Rows
                Dim O As New estilo_control
                CargarFila(Drow, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' NULL columns become 0 and "", the same values the constructor sets, so a loaded object never
    ''' holds Nothing for nombre.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As estilo_control)
        If Fila("id") IsNot DBNull.Value Then O.id = CInt(Fila("id")) Else O.id = 0
        If Fila("nombre") IsNot DBNull.Value Then O.nombre = CStr(Fila("nombre")) Else O.nombre = ""
    End Sub
    ''' <summary>
    ''' Loads into this instance. When no row has that id, every property keeps its previous value
    ''' instead of being reset.
    ''' </summary>
    Public Sub FillByestilo_control(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using ocmd As New MySqlCommand
            ocmd.CommandText = "SELECT " & CAMPOS & " FROM estilo_control e WHERE id=?id"
            ocmd.Connection = _Conexion
            ocmd.Parameters.AddWithValue("id", Id)
            Dim Dap As New MySqlDataAdapter(ocmd)
            Dim Dt As New DataTable
            Dap.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Drow As DataRow = Dt.Rows(0)
                CargarFila(Drow, Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' The property list is not copied, so the clone loads its own list lazily from the shared list
    ''' on first access.
    ''' </summary>
    Public Function Clone() As estilo_control
        Dim o As New estilo_control()
        o.id = id
        o.nombre = nombre
        o.EstadoFila = EstadoFila
        Return o
    End Function
    ''' <summary>
    ''' Only nombre is sent, so the table assigns the id. After the command succeeds, id is set from
    ''' the driver's LastInsertedId and the same value is returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim par As New MySqlParameter
        Using ocmd As New MySqlCommand
            ' The connection is opened if needed and stays open afterwards, because nothing in
            ' this method closes it.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            Dim Mytran As MySqlTransaction
            ' With no transaction passed in, this method owns one and commits or rolls it back
            ' itself. A transaction passed in is only used, so committing it stays the caller's
            ' job.
            If _tran Is Nothing Then
                Mytran = _Conexion.BeginTransaction
            Else
                Mytran = _tran
            End If
            With ocmd
                .Transaction = Mytran
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO estilo_control (nombre) VALUES (?nombre)"
                    .Parameters.Add("?nombre", MySqlDbType.VarString, 80).Value = nombre
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Mytran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Mytran.Rollback()
                    ' Only the message is carried into the new exception; the original exception
                    ' type and inner exception are not kept.
                    Throw New Exception(ex.Message)
                End Try
                id = CInt(.LastInsertedId)
                Return CInt(.LastInsertedId)
            End With
        End Using
    End Function
    ''' <summary>
    ''' The row is matched on id. True is returned whenever no exception is raised, including when
    ''' no row has that id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim par As New MySqlParameter
        Using ocmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            Dim Mytran As MySqlTransaction
            If _tran Is Nothing Then
                Mytran = _Conexion.BeginTransaction
            Else
                Mytran = _tran
            End If
            With ocmd
                .Transaction = Mytran
                .Connection = _Conexion
                Try
                    .CommandText = "UPDATE estilo_control SET nombre=?nombre WHERE id=?id"
                    .Parameters.Add("?id", MySqlDbType.Int24, 6).Value = id
                    .Parameters.Add("?nombre", MySqlDbType.VarString, 80).Value = nombre
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Mytran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Mytran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        End Using
    End Function
    ''' <summary>
    ''' Sending NULL for an id of 0 makes the server assign a new id. Any other id either updates
    ''' nombre on the existing row or inserts a row with that id. Example: id 0 with the server
    ''' assigning 12 gives LastInsertedId 12, so id becomes 12 and 12 is returned.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim par As New MySqlParameter
        Using ocmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            Dim Mytran As MySqlTransaction
            If _tran Is Nothing Then
                Mytran = _Conexion.BeginTransaction
            Else
                Mytran = _tran
            End If
            With ocmd
                .Transaction = Mytran
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO estilo_control (id,nombre) VALUES (?id,?nombre)" & vbCrLf & _
                 " ON DUPLICATE KEY UPDATE nombre=?nombre"
                    par = .Parameters.Add("?id", MySqlDbType.Int24, 6)
                    If id = 0 Then par.Value = DBNull.Value Else par.Value = id
                    par = .Parameters.Add("?nombre", MySqlDbType.VarString, 80)
                    par.Value = nombre
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Mytran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Mytran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' id is replaced only when the driver reports a positive value. Otherwise the
                ' existing id is returned, so updating row 5 returns 5.
                If .LastInsertedId > 0 Then id = CInt(.LastInsertedId)
                Return id
            End With
        End Using
    End Function
    ''' <summary>
    ''' Deletes by id only and returns True even when nothing matched. The object keeps its values
    ''' afterwards, so it can still be passed to Insert.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim par As New MySqlParameter
        Using ocmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            Dim Mytran As MySqlTransaction
            If _tran Is Nothing Then
                Mytran = _Conexion.BeginTransaction
            Else
                Mytran = _tran
            End If
            With ocmd
                .Transaction = Mytran
                .Connection = _Conexion
                Try
                    .CommandText = "DELETE FROM estilo_control WHERE id=?id"
                    .Parameters.Add("?id", MySqlDbType.Int24, 6).Value = id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Mytran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Mytran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        End Using
    End Function
End Class
