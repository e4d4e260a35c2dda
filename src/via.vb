' Maps rows of the MySQL table via to objects and writes them back. FillList and FillByvia run a
' SELECT built from CAMPOS, fill a DataTable and pass each row to CargarFila, which turns DBNull
' into 0 or an empty string. Insert, Update, InsertUpdate and Delete each open the connection if
' it is closed and run one parameterized statement. They either join the caller's transaction or
' start, commit and roll back their own, and on failure they throw a new Exception carrying only
' the original message.
Imports modRecursos
Imports MySql.Data.MySqlClient
Public Class via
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
    Private _tipo As String
    Public Property tipo() As String
        Get
            Return _tipo
        End Get
        Set(ByVal value As String)
            _tipo = value
        End Set
    End Property
    ''' <summary>
    ''' Row-state marker that no SQL here reads or writes; only Clone copies it, and New leaves it
    ''' at the default Char.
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
    ''' Created on first read so callers can Add without a null check; no query in this class fills
    ''' it and Clone does not copy it.
    ''' </summary>
    Private _lstCaso As List(Of caso)
    Public Property lstCaso() As List(Of caso)
        Get
            If _lstCaso Is Nothing Then
                _lstCaso = New List(Of caso)
            End If
            Return _lstCaso
        End Get
        Set(ByVal value As List(Of caso))
            _lstCaso = value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy creation as lstCaso, and likewise never loaded or copied here.
    ''' </summary>
    Private _lstCasoLinea As List(Of caso_linea)
    Public Property lstCasoLinea() As List(Of caso_linea)
        Get
            If _lstCasoLinea Is Nothing Then
                _lstCasoLinea = New List(Of caso_linea)
            End If
            Return _lstCasoLinea
        End Get
        Set(ByVal value As List(Of caso_linea))
            _lstCasoLinea = value
        End Set
    End Property
    ''' <summary>
    ''' The v alias means any query using this string must name the table as via v; CargarFila reads
    ''' the same three column names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        'Cadena concatenada con los campos de la tabla via, para hacer consultas
        Get
            Return _
                "v.id," & _
                "v.nombre," & _
                "v.tipo"
        End Get
    End Property

    ''' <summary>
    ''' An id of 0 marks an object not yet stored, which InsertUpdate turns into a NULL id.
    ''' </summary>
    Public Sub New()
        id = 0
        nombre = ""
        tipo = ""
    End Sub


    ''' <summary>
    ''' Returns an empty list when the table has no rows; the data adapter opens a closed connection
    ''' for the fill and closes it again.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of via)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of via)
            Comando.CommandText = "SELECT " & CAMPOS & " FROM via v"
            Comando.Connection = _Conexion
            Dim Adaptador As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Adaptador.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Appends to Lista without clearing it, so a list passed in with items keeps them ahead of the
    ''' new rows.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of via))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New via
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each column falls back to the same value New sets, so a NULL column looks like a fresh
    ''' object.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As via)
        If Fila("id") IsNot DBNull.Value Then O.id = CInt(Fila("id")) Else O.id = 0
        If Fila("nombre") IsNot DBNull.Value Then O.nombre = CStr(Fila("nombre")) Else O.nombre = ""
        If Fila("tipo") IsNot DBNull.Value Then O.tipo = CStr(Fila("tipo")) Else O.tipo = ""
    End Sub

    ''' <summary>
    ''' Loads into the current instance; if no row matches Id, every property keeps its previous
    ''' value, and only the first row returned is used.
    ''' </summary>
    Public Sub FillByvia(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comando As New MySqlCommand
            Comando.CommandText = "SELECT " & CAMPOS & " FROM via v WHERE id=?id"
            Comando.Connection = _Conexion
            Comando.Parameters.AddWithValue("id", Id)
            Dim Adaptador As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Adaptador.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow
                Fila = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Copies only the four scalar fields; the clone's lstCaso and lstCasoLinea start empty on
    ''' first access.
    ''' </summary>
    Public Function Clone() As via
        Dim O As New via
        O.id = Me.id
        O.nombre = Me.nombre
        O.tipo = Me.tipo
        O.EstadoFila = Me.EstadoFila
        Return O
    End Function

    ''' <summary>
    ''' The id is not sent, so the database must generate it; the returned value is also stored in
    ''' Me.id.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _lastInsertid As Integer
        Dim P As New MySqlParameter
        Using Comando As New MySqlCommand
            Dim Tran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' With no caller transaction this method owns one and commits or rolls it back; with
            ' _tran given, committing is left to the caller.
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            Comando.Transaction = Tran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "INSERT INTO via (nombre,tipo) VALUES (?nombre,?tipo)"
                P = Comando.Parameters.Add("?nombre", MySqlDbType.VarChar, 80) : P.Value = Me.nombre
                P = Comando.Parameters.Add("?tipo", MySqlDbType.Enum, 0) : P.Value = Me.tipo
                Comando.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                ' Callers receive a plain Exception with the driver's message, not the original
                ' exception type.
                Throw New Exception(ex.Message)
            End Try
            ' Reached only after a successful execute and commit, since the Catch always throws.
            Me.id = CInt(Comando.LastInsertedId)
            _lastInsertid = CInt(Comando.LastInsertedId)
        End Using
        Return _lastInsertid
    End Function
    ''' <summary>
    ''' Returns True whenever no exception occurs, including when no row has the given id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim P As New MySqlParameter
        Using Comando As New MySqlCommand
            Dim Tran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            Comando.Transaction = Tran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "UPDATE via SET nombre=?nombre,tipo=?tipo WHERE id=?id"
                P = Comando.Parameters.Add("?id", MySqlDbType.UInt24, 5) : P.Value = Me.id
                P = Comando.Parameters.Add("?nombre", MySqlDbType.VarChar, 80) : P.Value = Me.nombre
                P = Comando.Parameters.Add("?tipo", MySqlDbType.Enum, 0) : P.Value = Me.tipo
                Comando.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Upsert: with id 0 a NULL id is sent so the database assigns one; with an existing id the
    ''' duplicate key turns the insert into an update of nombre and tipo.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim P As New MySqlParameter
        Using Comando As New MySqlCommand
            Dim Tran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            Comando.Transaction = Tran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "INSERT INTO via (id,nombre,tipo) VALUES (?id,?nombre,?tipo)" & vbCrLf & _
                    " ON DUPLICATE KEY UPDATE nombre=?nombre,tipo=?tipo"
                P = Comando.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                If Me.id = 0 Then P.Value = DBNull.Value Else P.Value = Me.id
                P = Comando.Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                P.Value = Me.nombre
                P = Comando.Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                P.Value = Me.tipo
                Comando.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Me.id is only overwritten when the driver reports a positive id, so a report of 0
            ' keeps the current id, while the return value can still be 0.
            If Comando.LastInsertedId > 0 Then Me.id = CInt(Comando.LastInsertedId)
            Return CInt(Comando.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Returns True whenever no exception occurs, even if no row was deleted; the object's fields
    ''' are left unchanged.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim P As New MySqlParameter
        Using Comando As New MySqlCommand
            Dim Tran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            Comando.Transaction = Tran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "DELETE FROM via WHERE id=?id"
                P = Comando.Parameters.Add("?id", MySqlDbType.UInt24, 5) : P.Value = Me.id
                Comando.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

End Class
