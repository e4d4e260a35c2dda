' Maps rows of the MySQL table recomendacion to objects and writes them back. The shared methods
' FillList and FillListByCaso_categoria run a SELECT built from CAMPOS, fill a DataTable and hand
' it to CargarLista, which builds one object per row through CargarFila. FillByrecomendacion
' reuses CargarFila to load a single row into an existing instance. Insert, Update, InsertUpdate
' and Delete share one transaction pattern: they open the connection if it is closed, and they
' commit or roll back only a transaction they started themselves.
Imports MySql.Data.MySqlClient
Public Class recomendacion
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
    Private _caso_categoria_id As Integer
    Public Property caso_categoria_id() As Integer
        Get
            Return _caso_categoria_id
        End Get
        Set(ByVal value As Integer)
            _caso_categoria_id = value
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


    'campos para relaciones
    Private _Caso_categoria As caso_categoria
    ''' <summary>
    ''' Lazy-loaded related category, built on first read and cached afterwards. If
    ''' caso_categoria_id is 0 or less, an empty caso_categoria is returned without touching the
    ''' database. Changing caso_categoria_id later does not refresh an already cached object.
    ''' </summary>
    Public Property Caso_categoria() As caso_categoria
        Get
            If _Caso_categoria Is Nothing Then
                _Caso_categoria = New caso_categoria
                If Me._caso_categoria_id > 0 Then
                    ' The lookup uses the session connection rather than one passed by the caller.
                    With ClsVariablesSesion.Instancia
                        _Caso_categoria.FillBycaso_categoria(Me._caso_categoria_id, .getConn)
                    End With
                End If
            End If
            Return _Caso_categoria
        End Get
        Set(ByVal value As caso_categoria)
            _Caso_categoria = value
        End Set
    End Property

    ''' <summary>
    ''' Every query that uses this list must alias the table as r, because each column is prefixed
    ''' with "r.".
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "r.id,r.descripcion,r.caso_categoria_id"
        End Get
    End Property


    ''' <summary>
    ''' EstadoFila is not set here, so it keeps the default Char value.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.descripcion = ""
        Me.caso_categoria_id = 0
    End Sub
    ''' <summary>
    ''' Returns every row with no filter. An empty table gives an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of recomendacion)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of recomendacion)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM recomendacion r"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByCaso_categoria(ByVal caso_categoria_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of recomendacion)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of recomendacion)
            With Cmd
                ' vbCrLf keeps the WHERE clause separated from the table alias when the two pieces
                ' are joined.
                .CommandText = "SELECT " & CAMPOS & " FROM recomendacion r" & vbCrLf
                .CommandText &= "WHERE caso_categoria_id = ?caso_categoria_id"
                .Parameters.AddWithValue("?caso_categoria_id", caso_categoria_id)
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
    ''' Appends to the list passed in rather than replacing it. The row-count check only skips the
    ''' loop when the table is empty.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of recomendacion))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim OBJ As New recomendacion
                CargarFila(Fila, OBJ)
                Lista.Add(OBJ)
            Next
        End If
    End Sub
    ''' <summary>
    ''' DBNull is mapped to the same defaults the constructor uses: 0 for the numeric columns and ""
    ''' for descripcion. A stored NULL description therefore reads back as "", which Insert and
    ''' Update turn back into NULL.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As recomendacion)
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Fila("descripcion") IsNot DBNull.Value Then
            O.descripcion = Fila("descripcion")
        Else
            O.descripcion = ""
        End If
        If Fila("caso_categoria_id") IsNot DBNull.Value Then
            O.caso_categoria_id = Fila("caso_categoria_id")
        Else
            O.caso_categoria_id = 0
        End If

    End Sub

    ''' <summary>
    ''' Loads only the first matching row into this instance. If no row matches, the current field
    ''' values are left unchanged.
    ''' </summary>
    Public Sub FillByrecomendacion(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM recomendacion r WHERE id=?id"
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
    ''' Copies the four plain fields but not the cached Caso_categoria, so the clone loads its own
    ''' related object when it is first read.
    ''' </summary>
    Public Function Clone() As recomendacion
        Dim _Clone As New recomendacion
        With _Clone
            .id = Me.id
            .descripcion = Me.descripcion
            .caso_categoria_id = Me.caso_categoria_id
            .EstadoFila = Me.EstadoFila
        End With
        Return _Clone
    End Function
    ''' <summary>
    ''' Returns the new auto-increment id and also stores it in id. The id column is not sent, so
    ''' any id already set on the object is ignored by the INSERT.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Param As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            ' The connection is opened here because BeginTransaction requires an open connection.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' When the caller passes a transaction, commit and rollback are left to the caller.
            ' Only a transaction created here is finished inside this method.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion
            Try
                With Cmd
                    .CommandText = "INSERT INTO recomendacion (descripcion,caso_categoria_id) VALUES (?descripcion,?caso_categoria_id)"
                    ' An empty description is written as NULL, not as an empty string.
                    Param = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 200) : If Me.descripcion = "" Then Param.Value = DBNull.Value Else Param.Value = Me.descripcion
                    Param = .Parameters.Add("?caso_categoria_id", MySqlDbType.UInt24, 5) : Param.Value = Me.caso_categoria_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran.Commit()
                End With
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                ' The original error is rethrown as a plain Exception that carries only its
                ' message.
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is read after the commit and still reflects the executed INSERT.
            Me.id = Cmd.LastInsertedId
            Return Cmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Returns True whenever no exception occurs, even if no row has the given id and nothing
    ''' changes.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion
            Try
                With Cmd
                    .CommandText = "UPDATE recomendacion SET descripcion=?descripcion,caso_categoria_id=?caso_categoria_id WHERE id=?id"
                    Param = .Parameters.Add("?id", MySqlDbType.Int32, 11) : Param.Value = Me.id
                    Param = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 200) : If Me.descripcion = "" Then Param.Value = DBNull.Value Else Param.Value = Me.descripcion
                    Param = .Parameters.Add("?caso_categoria_id", MySqlDbType.UInt24, 5) : Param.Value = Me.caso_categoria_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran.Commit()
                End With
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Upsert keyed on id. For example, with id = 0 the parameter becomes NULL, so MySQL assigns a
    ''' new auto-increment id and a plain insert happens. With id = 7 and a row 7 already present,
    ''' the ON DUPLICATE KEY branch updates descripcion and caso_categoria_id instead.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Param As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion
            Try
                With Cmd
                    .CommandText = "INSERT INTO recomendacion (id,descripcion,caso_categoria_id) VALUES (?id,?descripcion,?caso_categoria_id)" & vbCrLf
                    ' The update branch reuses the parameters already bound for the insert values.
                    .CommandText &= " ON DUPLICATE KEY UPDATE descripcion=?descripcion,caso_categoria_id=?caso_categoria_id"
                    Param = .Parameters.Add("?id", MySqlDbType.Int32, 11) : If Me.id = 0 Then Param.Value = DBNull.Value Else Param.Value = Me.id
                    Param = .Parameters.Add("?descripcion", MySqlDbType.VarChar, 200) : If Me.descripcion = "" Then Param.Value = DBNull.Value Else Param.Value = Me.descripcion
                    Param = .Parameters.Add("?caso_categoria_id", MySqlDbType.UInt24, 5) : Param.Value = Me.caso_categoria_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran.Commit()
                End With
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id is overwritten only when the driver reports a positive id. Otherwise the object
            ' keeps its current id, while the method still returns the reported value.
            If Cmd.LastInsertedId > 0 Then Me.id = Cmd.LastInsertedId
            Return Cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Deletes by the current id and returns True whenever no exception occurs, whether or not a
    ''' row was removed. The object's fields are left as they were.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion
            Try
                With Cmd
                    .CommandText = "DELETE FROM recomendacion WHERE id=?id"
                    Param = .Parameters.Add("?id", MySqlDbType.Int32, 11) : Param.Value = Me.id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran.Commit()
                End With
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
End Class
