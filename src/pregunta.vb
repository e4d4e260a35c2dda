' Maps rows of the pregunta table to objects of this class and writes them back through MySql
' Connector/NET. Reads fill a DataTable with a MySqlDataAdapter, then CargarLista and CargarFila
' copy each row's columns into a fresh object, with defaults where a column is DBNull. Insert,
' Update, InsertUpdate and Delete share one pattern: open the connection if it is closed, use the
' caller's transaction or start their own, bind parameters from the current property values, then
' commit or roll back only a transaction they started themselves. The CAMPOS column list is shared
' by all three SELECT queries.
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports System.Windows.Forms
Public Class pregunta

    ''' <summary>
    ''' Primary key of the row; Update and Delete use it to find the row, and the constructor sets
    ''' it to 0.
    ''' </summary>
    Private _id As Integer
    Private _pregunta As String

    Private _tipo As String
    Private _observacion As Boolean

    Private _baja As Boolean
    ''' <summary>
    ''' Only Clone copies this value; no query in this class reads or writes it.
    ''' </summary>
    Private _EstadoFila As Char
    ''' <summary>
    ''' Neither list is filled by any query here, and Clone does not copy either one.
    ''' </summary>
    Private _lstEncuestaPregunta As List(Of encuesta_pregunta)
    Private _lstEncuestaRespuesta As List(Of encuesta_respuesta)
    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property

    Public Property pregunta As String
        Get
            Return _pregunta
        End Get
        Set(value As String)
            _pregunta = value
        End Set
    End Property

    Public Property tipo As String
        Get
            Return _tipo
        End Get
        Set(value As String)
            _tipo = value
        End Set
    End Property

    Public Property observacion As Boolean
        Get
            Return _observacion
        End Get
        Set(value As Boolean)
            _observacion = value
        End Set
    End Property

    Public Property baja As Boolean
        Get
            Return _baja
        End Get
        Set(value As Boolean)
            _baja = value
        End Set
    End Property

    Public Property EstadoFila As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(value As Char)
            Me._EstadoFila = value
        End Set
    End Property
    Public Property lstEncuestaPregunta() As List(Of encuesta_pregunta)
        Get
            ' The getter creates the list on demand, so it never returns Nothing, even after the
            ' setter was given Nothing.
            If _lstEncuestaPregunta Is Nothing Then
                _lstEncuestaPregunta = New List(Of encuesta_pregunta)
            End If
            Return _lstEncuestaPregunta
        End Get
        Set(value As List(Of encuesta_pregunta))
            _lstEncuestaPregunta = value
        End Set
    End Property
    Public Property lstEncuestaRespuesta() As List(Of encuesta_respuesta)
        Get
            If _lstEncuestaRespuesta Is Nothing Then
                _lstEncuestaRespuesta = New List(Of encuesta_respuesta)
            End If
            Return _lstEncuestaRespuesta
        End Get
        Set(value As List(Of encuesta_respuesta))
            _lstEncuestaRespuesta = value
        End Set
    End Property
    ''' <summary>
    ''' The columns carry the alias p, so every query that uses this list must alias the table as p.
    ''' The column names must also match the names CargarFila reads from each row.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "p.id,p.pregunta,p.tipo,p.observacion,p.baja"
        End Get

    End Property
    ''' <summary>
    ''' Setting observacion and baja to 0 converts them to False.
    ''' </summary>
    Public Sub New()
        id = 0
        pregunta = ""
        tipo = ""
        observacion = 0
        baja = 0
    End Sub
    ''' <summary>
    ''' Only the scalar fields are copied. The clone's two lists start empty through their getters
    ''' rather than sharing this object's lists.
    ''' </summary>
    Public Function Clone() As pregunta
        Dim _clon As New pregunta
        _clon.id = id
        _clon.pregunta = pregunta
        _clon.tipo = tipo
        _clon.observacion = observacion
        _clon.baja = baja
        _clon.EstadoFila = EstadoFila
        Return _clon
    End Function

    ''' <summary>
    ''' If the connection is closed, DataAdapter.Fill opens it and closes it again. A table with no
    ''' rows gives an empty list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of pregunta)

        Using _Cmd As New MySqlCommand
            Dim _Lista As New List(Of pregunta)
            _Cmd.CommandText = "SELECT " & CAMPOS & " FROM pregunta p"

            _Cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(_Cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, _Lista)
            Return _Lista

        End Using
    End Function
    ''' <summary>
    ''' Objects are appended, so any entries already in Lista are kept.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of pregunta))
        If Dt.Rows.Count > 0 Then
            For Each _row As DataRow In Dt.Rows
                Dim _Obj As New pregunta
                CargarFila(_row, _Obj)
                Lista.Add(_Obj)
            Next
        End If
    End Sub
    ''' <summary>
    ''' The column values are converted implicitly to the property types. On DBNull, id becomes 0
    ''' (Nothing for an Integer), the strings become "" and the flags become False.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As pregunta)
        If Fila("id") IsNot DBNull.Value Then O.id = Fila("id") Else O.id = Nothing
        If Fila("pregunta") IsNot DBNull.Value Then O.pregunta = Fila("pregunta") Else O.pregunta = ""
        If Fila("tipo") IsNot DBNull.Value Then O.tipo = Fila("tipo") Else O.tipo = ""
        If Fila("observacion") IsNot DBNull.Value Then O.observacion = Fila("observacion") Else O.observacion = Nothing
        If Fila("baja") IsNot DBNull.Value Then O.baja = Fila("baja") Else O.baja = Nothing

    End Sub

    ''' <summary>
    ''' Loads into this same object. If no row has the id, the object keeps every value it already
    ''' had, so a missing row can only be detected by checking the fields.
    ''' </summary>
    Public Sub FillBypregunta(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Cmd As New MySqlCommand
            _Cmd.CommandText = "SELECT " & CAMPOS & " FROM pregunta p WHERE id=?id"
            _Cmd.Connection = _Conexion
            _Cmd.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(_Cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using


    End Sub


    ''' <summary>
    ''' Sends Me.id explicitly. After execution, Me.id is overwritten with the connector's
    ''' LastInsertedId, and that value is also returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _MysqlParameter As New MySqlParameter

        Using _Cmd As New MySqlCommand
            ' A connection opened here is left open when the method returns.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim _miTran As MySqlTransaction
            ' With no caller transaction, this method owns its own transaction and commits or
            ' rolls it back itself. With a caller transaction, it never commits or rolls back, and
            ' that is left to the caller.
            If _tran Is Nothing Then
                _miTran = _Conexion.BeginTransaction
            Else
                _miTran = _tran
            End If
            _Cmd.Transaction = _miTran
            _Cmd.Connection = _Conexion
            Try
                _Cmd.CommandText = "INSERT INTO pregunta (id,pregunta,tipo,observacion,baja) VALUES (?id,?pregunta,?tipo,?observacion,?baja)"
                _Cmd.Parameters.Add("?id", MySqlDbType.Int24, 6).Value = Me.id
                _Cmd.Parameters.Add("?pregunta", MySqlDbType.VarChar, 250).Value = Me.pregunta
                ' Sent as an enum with size 0, so tipo must match one of the values the column
                ' accepts, or the server rejects the insert.
                _Cmd.Parameters.Add("?tipo", MySqlDbType.Enum, 0).Value = Me.tipo
                _Cmd.Parameters.Add("?observacion", MySqlDbType.Bit, 1).Value = Me.observacion
                _Cmd.Parameters.Add("?baja", MySqlDbType.Bit, 1).Value = Me.baja

                _Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    _miTran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    _miTran.Rollback()
                End If

                ' Rethrowing as a plain Exception keeps only the message. Callers that catch
                ' MySqlException will not match it, and the original stack trace is lost.
                Throw New Exception(ex.Message)

            End Try
            ' This runs even when the caller's transaction is rolled back later, so Me.id can then
            ' hold an id that was never kept.
            Me.id = _Cmd.LastInsertedId
            Return _Cmd.LastInsertedId()
        End Using

    End Function
    ''' <summary>
    ''' The number of affected rows is not checked, so an id with no matching row still returns
    ''' True. Failures surface only as exceptions.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _MysqlParameter As New MySqlParameter

        Using _Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim _miTran As MySqlTransaction
            If _tran Is Nothing Then
                _miTran = _Conexion.BeginTransaction
            Else
                _miTran = _tran
            End If
            _Cmd.Transaction = _miTran
            _Cmd.Connection = _Conexion
            Try
                _Cmd.CommandText = "UPDATE pregunta SET pregunta=?pregunta,tipo=?tipo,observacion=?observacion,baja=?baja WHERE id=?id"
                ' Parameters are matched by name, so adding ?id before the others does not
                ' conflict with its place at the end of the SQL text.
                _Cmd.Parameters.Add("?id", MySqlDbType.Int24, 6).Value = Me.id
                _Cmd.Parameters.Add("?pregunta", MySqlDbType.VarChar, 250).Value = Me.pregunta
                _Cmd.Parameters.Add("?tipo", MySqlDbType.Enum, 0).Value = Me.tipo
                _Cmd.Parameters.Add("?observacion", MySqlDbType.Bit, 1).Value = Me.observacion
                _Cmd.Parameters.Add("?baja", MySqlDbType.Bit, 1).Value = Me.baja

                _Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    _miTran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _miTran.Rollback()
                End If

                Throw New Exception(ex.Message)

            End Try
            ' The box waits until the user closes it. It is shown only after a commit made here, and
            ' only when a user is present to close it.
            If _tran Is Nothing AndAlso Environment.UserInteractive Then
                MessageBox.Show("actualizado")
            End If
            Return True
        End Using

    End Function
    ''' <summary>
    ''' Inserts a new row, or updates the existing row when the id (or another unique key) already
    ''' exists.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _MysqlParameter As New MySqlParameter

        Using _Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim _miTran As MySqlTransaction
            If _tran Is Nothing Then
                _miTran = _Conexion.BeginTransaction
            Else
                _miTran = _tran
            End If
            _Cmd.Transaction = _miTran
            _Cmd.Connection = _Conexion
            Try
                ' The ?id value is used only on insert; on a key clash, only the four data columns
                ' are overwritten.
                _Cmd.CommandText = "INSERT INTO pregunta (id,pregunta,tipo,observacion,baja) VALUES (?id,?pregunta,?tipo,?observacion,?baja)
 ON DUPLICATE KEY UPDATE pregunta=?pregunta,tipo=?tipo,observacion=?observacion,baja=?baja"
                _Cmd.Parameters.Add("?id", MySqlDbType.Int24, 6).Value = Me.id
                _Cmd.Parameters.Add("?pregunta", MySqlDbType.VarChar, 250).Value = Me.pregunta
                _Cmd.Parameters.Add("?tipo", MySqlDbType.Enum, 0).Value = Me.tipo
                _Cmd.Parameters.Add("?observacion", MySqlDbType.Bit, 1).Value = Me.observacion
                _Cmd.Parameters.Add("?baja", MySqlDbType.Bit, 1).Value = Me.baja

                _Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    _miTran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    _miTran.Rollback()
                End If

                Throw New Exception(ex.Message)

            End Try
            ' Me.id is replaced only when the reported id is positive. A zero leaves the id that
            ' was sent, and that same zero is returned.
            If _Cmd.LastInsertedId > 0 Then Me.id = _Cmd.LastInsertedId
            Return _Cmd.LastInsertedId

        End Using

    End Function


    ''' <summary>
    ''' Deletes by Me.id and returns True whether or not a row existed. The object's fields are left
    ''' unchanged.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection,
    Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _MysqlParameter As New MySqlParameter
        Using _Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim _miTran As MySqlTransaction
            If _tran Is Nothing Then
                _miTran = _Conexion.BeginTransaction
            Else
                _miTran = _tran
            End If
            _Cmd.Transaction = _miTran
            _Cmd.Connection = _Conexion
            Try
                _Cmd.CommandText = "DELETE FROM pregunta WHERE id=?id"
                _Cmd.Parameters.Add("?id", MySqlDbType.Int24, 6).Value = Me.id

                _Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    _miTran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    _miTran.Rollback()
                End If

                Throw New Exception(ex.Message)

            End Try

            Return True

        End Using

    End Function
    ''' <summary>
    ''' Same mapping as FillList, limited to rows whose baja flag is 0.
    ''' </summary>
    Public Shared Function FillPreguntasActivas(ByRef _Conexion As MySqlConnection) As List(Of pregunta)

        Using _Cmd As New MySqlCommand
            Dim _Lista As New List(Of pregunta)
            _Cmd.CommandText = "SELECT " & CAMPOS & " FROM pregunta p"
            _Cmd.CommandText &= " WHERE p.baja=0"

            _Cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(_Cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, _Lista)
            Return _Lista

        End Using

    End Function

End Class
