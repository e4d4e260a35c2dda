' Maps rows of the recurso table to recurso objects and writes them back through MySQL. The read
' paths, FillList and FillByrecurso, run a SELECT built from CAMPOS and fill a DataTable through
' an adapter. CargarLista and CargarFila then copy each row into an object. The write methods,
' Insert, Update, InsertUpdate and Delete, share one pattern. Each opens the connection if it is
' closed and uses the caller's transaction or starts its own. It commits or rolls back only a
' transaction it started itself.
Imports MySql.Data.MySqlClient

Public Class recurso

    Public Property id As Int32
    Public Property nombre As String

    Public Property EstadoFila As Char
    ''' <summary>
    ''' Created empty on first read, so callers never get Nothing unless they assign it. Clone does
    ''' not copy this list.
    ''' </summary>
    Public Property lst_CitaRecurso As List(Of cita_recurso)
        Get
            If _lst_CitaRecurso Is Nothing Then
                _lst_CitaRecurso = New List(Of cita_recurso)()
            End If

            Return _lst_CitaRecurso
        End Get
        Set(value As List(Of cita_recurso))
            _lst_CitaRecurso = value
        End Set
    End Property
    Private _lst_CitaRecurso As List(Of cita_recurso)

    Public Sub New()
        ' An id of 0 marks an unsaved object; InsertUpdate relies on this to send NULL.
        id = 0
        nombre = ""
    End Sub

    ''' <summary>
    ''' The columns carry the alias r, so every query using CAMPOS must name the table as "recurso
    ''' r".
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "r.id,r.nombre"
        End Get
    End Property

    ''' <summary>
    ''' Nothing opens the connection here; the adapter's Fill opens a closed connection itself and
    ''' closes it again afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of recurso)
        Using Cmd As New MySqlCommand
            Dim _List As New List(Of recurso)
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM recurso r"

            Cmd.Connection = _Conexion
            Dim Dta As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable()
            Dta.Fill(Dt)

            CargarLista(Dt, _List)

            Return _List
        End Using
    End Function

    'Llama a CargarFila
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of recurso))
        ' An empty result leaves the list empty rather than returning Nothing.
        If Dt.Rows.Count > 0 Then
            For Each row As DataRow In Dt.Rows
                Dim O As New recurso()
                CargarFila(row, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As recurso)

        ' Database NULLs become the constructor defaults, 0 and "", so loaded objects never hold
        ' DBNull.
        If Fila("id") IsNot DBNull.Value Then O.id = CType(Fila("id"), Int32) Else O.id = 0

        If Fila("nombre") IsNot DBNull.Value Then O.nombre = CType(Fila("nombre"), String) Else O.nombre = ""

    End Sub

    Public Sub FillByrecurso(Id As Int32, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand

            Cmd.CommandText = "SELECT " & CAMPOS & " FROM recurso r WHERE id=?id"

            Cmd.Connection = _Conexion

            Cmd.Parameters.AddWithValue("id", Id)

            Dim Dta As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable()
            Dta.Fill(Dt)


            ' When no row matches, the object keeps its current values and no error is raised.
            If Dt.Rows.Count > 0 Then
                Dim row As DataRow = Dt.Rows(0)
                CargarFila(row, Me)
            End If

        End Using
    End Sub

    Public Function Clone() As recurso
        Dim Copia As New recurso

        Copia.id = id
        Copia.nombre = nombre
        Copia.EstadoFila = EstadoFila

        Return Copia
    End Function

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim Param As New MySqlParameter
        
        Using Cmd As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim tran As MySqlTransaction
            ' A passed transaction lets several writes commit together; otherwise this call owns a
            ' transaction of its own.
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran

            Cmd.Transaction = tran
            Cmd.Connection = _Conexion

            Try

                'Define el query con el que se insertara el objeto
                Cmd.CommandText = "INSERT INTO recurso (nombre) VALUES (?nombre)"

                Param = Cmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 60) : Param.Value = nombre

                Cmd.ExecuteNonQuery()

                ' Only a transaction started here is committed, so the caller keeps control of one
                ' it passed in.
                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' Callers see a plain Exception carrying only the original message.
                Throw New Exception(ex.Message)
            End Try

            ' LastInsertedId is a 64-bit value assigned to the Int32 id.
            Me.id = Cmd.LastInsertedId

            Return Cmd.LastInsertedId

        End Using

    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Using Cmd As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim tran As MySqlTransaction
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran

            Cmd.Transaction = tran
            Cmd.Connection = _Conexion

            Try

                Cmd.CommandText = "UPDATE recurso SET nombre=?nombre WHERE id=?id"

                ' Parameters are matched by name, so the order of these Add calls does not matter.
                Param = Cmd.Parameters.Add("?id", MySqlDbType.Int32, 11) : Param.Value = id
                Param = Cmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 60) : Param.Value = nombre

                Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            ' True only means no exception occurred. It does not mean a row with this id existed.
            Return True
        End Using

    End Function

    ''' <summary>
    ''' Guarda o actualiza(si existe el id) un registro en la tabla recurso
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim Param As New MySqlParameter
        Using Cmd As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim tran As MySqlTransaction
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran

            Cmd.Transaction = tran
            Cmd.Connection = _Conexion

            Try

                'Define el query con el que se editara el objeto
                Cmd.CommandText = "INSERT INTO recurso (id,nombre) VALUES (?id,?nombre)" & vbNewLine &
                    " ON DUPLICATE KEY UPDATE nombre=?nombre"

                Param = Cmd.Parameters.Add("?id", MySqlDbType.Int32, 11)
                ' With id 0, NULL lets the auto-increment column assign a new id. With any other
                ' id, the row is inserted, or its nombre is updated if that key exists.
                If Me.id = 0 Then Param.Value = DBNull.Value Else Param.Value = Me.id
                Param = Cmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 60) : Param.Value = Me.nombre

                Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            ' The id is replaced only when the server reports a positive id. For example,
            ' inserting a new row that gets 15 sets id to 15, while a reported 0 keeps the current
            ' id.
            If Cmd.LastInsertedId > 0 Then Me.id = Cmd.LastInsertedId

            Return Cmd.LastInsertedId
        End Using

    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Using Cmd As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim tran As MySqlTransaction
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran

            Cmd.Transaction = tran

            Cmd.Connection = _Conexion

            Try

                'Define el query con el que se borrar el objeto
                Cmd.CommandText = "DELETE FROM recurso WHERE id=?id"


                Param = Cmd.Parameters.Add("?id", MySqlDbType.Int32, 11) : Param.Value = id
                Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            ' Like Update, this returns True even when no row had this id.
            Return True
        End Using

    End Function

End Class
