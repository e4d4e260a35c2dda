''' <summary>
''' Maps rows of the MySQL table via to objects holding an id, a name and a type, plus lazily
''' created lists of caso and caso_linea objects that no method here fills. Reads go through a
''' DataTable: FillList loads every row into new objects and FillByvia loads one row into the
''' current object, both handing each DataRow to CargarFila. Insert, Update, InsertUpdate and Delete
''' each open the connection if it is not open and run one parameterized statement. That statement
''' runs either inside a transaction the caller passes in or in one the method starts and then
''' commits or rolls back itself. The shared CAMPOS list prefixes columns with the alias v, so any
''' query built from it must alias the table as v.
''' </summary>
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
    ''' Copied by Clone, but no database method here reads or sets it.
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
    Private _lstCaso As List(Of caso)
    Public Property lstCaso() As List(Of caso)
        Get
            ' A list is created on first read, so a Nothing assigned through the setter is
            ' replaced by a fresh empty list on the next read.
            If _lstCaso Is Nothing Then
                _lstCaso = New List(Of caso)
            End If
            Return _lstCaso
        End Get
        Set(ByVal value As List(Of caso))
            _lstCaso = value
        End Set
    End Property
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
    ''' The result columns come back unprefixed as id, nombre and tipo, which are the names
    ''' CargarFila looks up.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "v.id,v.nombre,v.tipo"
        End Get
    End Property

    ''' <summary>
    ''' These defaults match the fallbacks CargarFila uses for DBNull, so a new object and a row of
    ''' nulls look alike; EstadoFila keeps the Char default.
    ''' </summary>
    Public Sub New()
        id = 0
        nombre = ""
        tipo = ""
    End Sub

    ''' <summary>
    ''' The data adapter opens a closed connection for the fill and closes it again afterwards; an
    ''' empty table yields an empty list, never Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of via)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Salida As New List(Of via)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM via v"
                .Connection = _Conexion
            End With
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, _Salida)
            Return _Salida
        End Using
    End Function


    Private Shared Sub CargarLista(ByRef Dt As DataTable,
                                   ByRef Lista As List(Of via))
        ' With zero rows the list passed in is left as it was.
        If Dt.Rows.Count > 0 Then
            For Each Dr As DataRow In Dt.Rows
                Dim Temp As New via
                CargarFila(Dr, Temp)
                Lista.Add(Temp)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow,
                                  ByRef O As via)

        ' Each column falls back to the constructor's default when the database returns NULL.
        If Fila("id") IsNot System.DBNull.Value Then O.id = Fila("id") Else O.id = 0
        If Fila("nombre") IsNot System.DBNull.Value Then O.nombre = Fila("nombre") Else O.nombre = ""
        If Fila("tipo") IsNot System.DBNull.Value Then O.tipo = Fila("tipo") Else O.tipo = ""
    End Sub

    ''' <summary>
    ''' Loads into this object; when no row has the given id, every property keeps its previous
    ''' value, including id.
    ''' </summary>
    Public Sub FillByvia(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM via v WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
            End With
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
        End Using
    End Sub

    ''' <summary>
    ''' Only the four scalar properties are copied; the clone's lists start empty on first read.
    ''' </summary>
    Public Function Clone() As via
        Dim Nuevo As New via
        With Nuevo
            .id = id
            .nombre = nombre
            .tipo = tipo
            .EstadoFila = EstadoFila
        End With
        Return Nuevo
    End Function

    ''' <summary>
    ''' The id column is left out so the database assigns it. The new id is then stored in this
    ''' object and returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                           Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim Pare As New MySql.Data.MySqlClient.MySqlParameter
        Dim T_ As MySql.Data.MySqlClient.MySqlTransaction
        Using CMD As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' When the caller supplies a transaction, this method neither commits nor rolls it
            ' back; ending it stays with the caller.
            If _tran Is Nothing Then T_ = _Conexion.BeginTransaction() Else T_ = _tran
            CMD.Transaction = T_
            CMD.Connection = _Conexion
            Try
                CMD.CommandText = "INSERT INTO via (nombre,tipo) VALUES (?nombre,?tipo)"
                Pare = CMD.Parameters.Add("?nombre", MySql.Data.MySqlClient.MySqlDbType.VarChar, 80)
                Pare.Value = Me.nombre
                Pare = CMD.Parameters.Add("?tipo", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                Pare.Value = Me.tipo
                CMD.ExecuteNonQuery()
                If _tran Is Nothing Then T_.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then T_.Rollback()
                ' The rethrown exception is a plain Exception carrying only the original message,
                ' so callers cannot catch by the driver's exception type.
                Throw New Exception(ex.Message)
            End Try
            ' Reached only after a successful execute; on failure id keeps its old value.
            Me.id = CMD.LastInsertedId
            Return CMD.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Matches the row by id and returns True whenever no exception occurs, even when no row had
    ''' that id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                           Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Pare As New MySql.Data.MySqlClient.MySqlParameter
        Dim T_ As MySql.Data.MySqlClient.MySqlTransaction
        Using CMD As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then T_ = _Conexion.BeginTransaction() Else T_ = _tran
            CMD.Transaction = T_
            CMD.Connection = _Conexion
            Try
                CMD.CommandText = "UPDATE via SET nombre=?nombre,tipo=?tipo WHERE id=?id"
                Pare = CMD.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                Pare.Value = Me.id
                Pare = CMD.Parameters.Add("?nombre", MySql.Data.MySqlClient.MySqlDbType.VarChar, 80)
                Pare.Value = Me.nombre
                Pare = CMD.Parameters.Add("?tipo", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                Pare.Value = Me.tipo
                CMD.ExecuteNonQuery()
                If _tran Is Nothing Then T_.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then T_.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserts when the id is new and updates nombre and tipo when the id already exists as a key.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                                 Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim Pare As New MySql.Data.MySqlClient.MySqlParameter
        Dim T_ As MySql.Data.MySqlClient.MySqlTransaction
        Using CMD As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then T_ = _Conexion.BeginTransaction() Else T_ = _tran
            CMD.Transaction = T_
            CMD.Connection = _Conexion
            Try
                CMD.CommandText = "INSERT INTO via (id,nombre,tipo) VALUES (?id,?nombre,?tipo)
 ON DUPLICATE KEY UPDATE nombre=?nombre,tipo=?tipo"
                Pare = CMD.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                ' An id of 0 is sent as NULL so the database assigns a new id; for example, a new
                ' object with id 0 becomes an inserted row, and a returned id of 15 is stored back
                ' into id.
                If Me.id = 0 Then
                    Pare.Value = System.DBNull.Value
                Else
                    Pare.Value = Me.id
                End If

                Pare = CMD.Parameters.Add("?nombre", MySql.Data.MySqlClient.MySqlDbType.VarChar, 80)
                Pare.Value = Me.nombre
                Pare = CMD.Parameters.Add("?tipo", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                Pare.Value = Me.tipo
                CMD.ExecuteNonQuery()
                If _tran Is Nothing Then T_.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then T_.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The guard keeps the current id when the command reports 0, and that 0 is then what
            ' the caller gets back.
            If CMD.LastInsertedId > 0 Then Me.id = CMD.LastInsertedId
            Return CMD.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Returns True whenever no exception occurs, including when no row had this id; the object's
    ''' properties are left unchanged after the delete.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Pare As New MySql.Data.MySqlClient.MySqlParameter
        Dim T_ As MySql.Data.MySqlClient.MySqlTransaction
        Using CMD As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then T_ = _Conexion.BeginTransaction() Else T_ = _tran
            CMD.Transaction = T_
            CMD.Connection = _Conexion
            Try
                CMD.CommandText = "DELETE FROM via WHERE id=?id"
                Pare = CMD.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                Pare.Value = Me.id
                CMD.ExecuteNonQuery()
                If _tran Is Nothing Then T_.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then T_.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function


End Class
