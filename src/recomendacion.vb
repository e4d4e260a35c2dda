' Maps rows of the MySQL table recomendacion to objects and writes them back. Reads run a SELECT
' over the CAMPOS column list, fill a DataTable through a data adapter, and pass it to CargarLista
' and CargarFila, which build one instance per row and turn DBNull into 0 or "". Insert, Update,
' InsertUpdate and Delete open the connection if it is closed, then either join the caller's
' transaction or start their own. Only a transaction they started themselves is committed or
' rolled back inside them. The related caso_categoria is loaded lazily, on first access, from
' caso_categoria_id through the session connection.
Imports MySql.Data.MySqlClient

Public Class recomendacion
    Private _id As Integer
    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property
    Private _descripcion As String
    Public Property descripcion As String
        Get
            Return _descripcion
        End Get
        Set(ByVal Value As String)
            _descripcion = Value
        End Set
    End Property
    Private _caso_categoria_id As Integer
    Public Property caso_categoria_id As Integer
        Get
            Return _caso_categoria_id
        End Get
        Set(ByVal Value As Integer)
            _caso_categoria_id = Value
        End Set
    End Property
    ''' <summary>
    ''' Neither the constructor nor CargarFila sets this, so it keeps the Char default unless a
    ''' caller assigns it; Clone is the only method here that copies it.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property
    ''' <summary>
    ''' The first read creates an empty caso_categoria and queries it only when caso_categoria_id is
    ''' above 0, so an id of 0 yields an unfilled object. The result is cached, so changing
    ''' caso_categoria_id afterwards does not reload it; assigning through the setter replaces the
    ''' cache.
    ''' </summary>
    Private _Caso_categoria As caso_categoria
    Public Property Caso_categoria As caso_categoria
        Get
            If _Caso_categoria Is Nothing Then
                _Caso_categoria = New caso_categoria
                If _caso_categoria_id > 0 Then _Caso_categoria.FillBycaso_categoria(_caso_categoria_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Caso_categoria
        End Get
        Set(ByVal value As caso_categoria)
            _Caso_categoria = value
        End Set
    End Property
    ''' <summary>
    ''' The columns carry the alias r, so every SELECT that uses this list must alias the table as
    ''' r.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "r.id,r.descripcion,r.caso_categoria_id"
        End Get
    End Property
    Public Sub New()
        Me.id = 0
        Me.descripcion = ""
        Me.caso_categoria_id = 0
    End Sub
    ''' <summary>
    ''' Returns every row of the table, and an empty list when there are none. Fill opens and closes
    ''' the connection itself when it is closed.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of recomendacion)
        Using _Cmd As New MySqlCommand
            Dim _Lista As New List(Of recomendacion)
            _Cmd.CommandText = "SELECT " & Campos & " FROM recomendacion r"
            _Cmd.Connection = _Conexion
            Dim _Da As New MySqlDataAdapter(_Cmd)
            Dim _Dt As New DataTable
            _Da.Fill(_Dt)
            CargarLista(_Dt, _Lista)
            FillList = _Lista
        End Using
    End Function
    ''' <summary>
    ''' The category id is passed as a parameter rather than concatenated into the SQL; a category
    ''' with no recommendations gives an empty list.
    ''' </summary>
    Public Shared Function FillListByCaso_categoria(caso_categoria_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of recomendacion)
        Using _Cmd As New MySqlCommand
            Dim _Lista As New List(Of recomendacion)
            _Cmd.CommandText = "SELECT " & Campos & " FROM recomendacion r" & vbCrLf
            _Cmd.CommandText += "WHERE caso_categoria_id = ?caso_categoria_id"
            _Cmd.Parameters.AddWithValue("?caso_categoria_id", caso_categoria_id)
            _Cmd.Connection = _Conexion
            Dim _Da As New MySqlDataAdapter(_Cmd)
            Dim _Dt As New DataTable
            _Da.Fill(_Dt)
            CargarLista(_Dt, _Lista)
            FillListByCaso_categoria = _Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the caller's list rather than replacing it, one new instance per row, in the
    ''' order the rows were returned.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of recomendacion))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim pRecomendacion As New recomendacion
                CargarFila(Fila, pRecomendacion)
                Lista.Add(pRecomendacion)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column is checked for DBNull before assignment, so a NULL descripcion becomes "" and a
    ''' NULL id becomes 0 instead of failing the conversion.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As recomendacion)
        If Fila("id") IsNot DBNull.Value Then O.id = Fila("id") Else O.id = 0
        If Fila("descripcion") IsNot DBNull.Value Then O.descripcion = Fila("descripcion") Else O.descripcion = ""
        If Fila("caso_categoria_id") IsNot DBNull.Value Then O.caso_categoria_id = Fila("caso_categoria_id") Else O.caso_categoria_id = 0
    End Sub
    ''' <summary>
    ''' Loads into the current instance. When no row matches, the object keeps its previous values,
    ''' so callers cannot tell a miss from a hit by the return.
    ''' </summary>
    Public Sub FillByrecomendacion(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Cmd As New MySqlCommand
            _Cmd.CommandText = "SELECT " & Campos & " FROM recomendacion r WHERE id=?id"
            _Cmd.Connection = _Conexion
            _Cmd.Parameters.AddWithValue("id", Id)
            Dim _Da As New MySqlDataAdapter(_Cmd)
            Dim _Dt As New DataTable
            _Da.Fill(_Dt)
            If _Dt.Rows.Count > 0 Then CargarFila(_Dt.Rows(0), Me)
        End Using
    End Sub
    ''' <summary>
    ''' The cached Caso_categoria is not copied; the clone loads its own on first access.
    ''' </summary>
    Public Function Clone() As recomendacion
        Dim cln As New recomendacion
        cln.id = id
        cln.descripcion = descripcion
        cln.caso_categoria_id = caso_categoria_id
        cln.EstadoFila = EstadoFila
        Return cln
    End Function
    ''' <summary>
    ''' id is left out of the INSERT so the database assigns it, and afterwards this instance's id
    ''' is set to the generated key, which is also the return value.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Paramtr As New MySqlParameter
        Dim _Transaccion As MySqlTransaction
        Using _Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' With no transaction passed in, the method owns a new one and must finish it; with
            ' one passed in, committing or rolling back is left to the caller.
            If _tran Is Nothing Then _Transaccion = _Conexion.BeginTransaction Else _Transaccion = _tran
            _Cmd.Transaction = _Transaccion
            _Cmd.Connection = _Conexion
            Try
                _Cmd.CommandText = "INSERT INTO recomendacion (descripcion,caso_categoria_id) VALUES (?descripcion,?caso_categoria_id)"
                _Paramtr = _Cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 200)
                ' An empty descripcion is stored as NULL, which CargarFila reads back as "", so ""
                ' and NULL round-trip to the same value.
                If descripcion = "" Then _Paramtr.Value = DBNull.Value Else _Paramtr.Value = descripcion
                _Paramtr = _Cmd.Parameters.Add("?caso_categoria_id", MySqlDbType.UInt24, 5)
                _Paramtr.Value = caso_categoria_id
                _Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _Transaccion.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _Transaccion.Rollback()
                ' The caller receives a plain Exception carrying only the original message, after
                ' any self-started transaction has been rolled back.
                Throw New Exception(ex.Message)
            End Try
            Me.id = _Cmd.LastInsertedId
            Return _Cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Returns True whenever the statement runs without an exception, including when no row has
    ''' this id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Paramtr As New MySqlParameter
        Dim _Transaccion As MySqlTransaction
        Using _Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then _Transaccion = _Conexion.BeginTransaction Else _Transaccion = _tran
            _Cmd.Transaction = _Transaccion
            _Cmd.Connection = _Conexion
            Try
                _Cmd.CommandText = "UPDATE recomendacion SET descripcion=?descripcion,caso_categoria_id=?caso_categoria_id WHERE id=?id"
                _Paramtr = _Cmd.Parameters.Add("?id", MySqlDbType.Int32, 11)
                _Paramtr.Value = Me.id
                _Paramtr = _Cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 200)
                If descripcion = "" Then _Paramtr.Value = DBNull.Value Else _Paramtr.Value = descripcion
                _Paramtr = _Cmd.Parameters.Add("?caso_categoria_id", MySqlDbType.UInt24, 5)
                _Paramtr.Value = caso_categoria_id
                _Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _Transaccion.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _Transaccion.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Works as an upsert. An id of 0 is sent as NULL so the database assigns a new key, while a
    ''' non-zero id that already exists turns the insert into an update of descripcion and
    ''' caso_categoria_id.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Paramtr As New MySqlParameter
        Dim _Transaccion As MySqlTransaction
        Using _Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then _Transaccion = _Conexion.BeginTransaction Else _Transaccion = _tran
            _Cmd.Transaction = _Transaccion
            _Cmd.Connection = _Conexion
            Try
                _Cmd.CommandText = "INSERT INTO recomendacion (id,descripcion,caso_categoria_id) VALUES (?id,?descripcion,?caso_categoria_id)" & vbCrLf _
                    & " ON DUPLICATE KEY UPDATE descripcion=?descripcion,caso_categoria_id=?caso_categoria_id"
                _Paramtr = _Cmd.Parameters.Add("?id", MySqlDbType.Int32, 11)
                If Me.id = 0 Then _Paramtr.Value = DBNull.Value Else _Paramtr.Value = Me.id
                _Paramtr = _Cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 200)
                If descripcion = "" Then _Paramtr.Value = DBNull.Value Else _Paramtr.Value = descripcion
                _Paramtr = _Cmd.Parameters.Add("?caso_categoria_id", MySqlDbType.UInt24, 5)
                _Paramtr.Value = caso_categoria_id
                _Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _Transaccion.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _Transaccion.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id is overwritten only when the driver reports a positive key. For example, if an
            ' upsert of id 7 reports 0, the object keeps 7, although the method still returns 0.
            If _Cmd.LastInsertedId > 0 Then Me.id = _Cmd.LastInsertedId
            Return _Cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Deletes by the current id and returns True even when no row matched; the object's own fields
    ''' are left unchanged.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Paramtr As New MySqlParameter
        Dim _Transaccion As MySqlTransaction
        Using _Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then _Transaccion = _Conexion.BeginTransaction Else _Transaccion = _tran
            _Cmd.Transaction = _Transaccion
            _Cmd.Connection = _Conexion
            Try
                _Cmd.CommandText = "DELETE FROM recomendacion WHERE id=?id"
                ' An id of 0 is sent as-is, so it affects only a row whose key is 0.
                _Cmd.Parameters.Add("?id", MySqlDbType.Int32, 11).Value = id
                _Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _Transaccion.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _Transaccion.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
End Class
