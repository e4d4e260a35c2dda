' Maps rows of the MySQL table pregunta to pregunta objects and writes them back. Reads build a
' SELECT from CAMPOS, fill a DataTable through a MySqlDataAdapter and pass each DataRow to
' CargarFila, which copies the columns into properties. CargarFila replaces DBNull with the same
' defaults the constructor sets. Insert, Update, InsertUpdate and Delete share one pattern: open
' the connection if it is closed, use the caller's transaction or start their own, bind the
' instance properties as parameters, and commit or roll back only a transaction they started. No
' query here fills the two list properties.
Imports MySql.Data.MySqlClient
Imports modFunciones
Imports System.Windows.Forms
Partial Public Class pregunta

    Public Sub New()
        ' These defaults match the values CargarFila uses for DBNull columns, so a new object and
        ' a row full of nulls look the same. EstadoFila is not set here and keeps the Char
        ' default.
        id = 0
        pregunta = ""
        tipo = ""
        observacion = False
        baja = False
    End Sub

    ''' <summary>
    ''' Copies the five column properties and EstadoFila. lstEncuestaPregunta and
    ''' lstEncuestaRespuesta are not copied, so the clone does not share those lists with the
    ''' source.
    ''' </summary>
    Public Function Clone() As pregunta
        Dim Cloned As New pregunta
        With Cloned
            .id = Me.id
            .pregunta = Me.pregunta
            .tipo = Me.tipo
            .observacion = Me.observacion
            .baja = Me.baja
            .EstadoFila = Me.EstadoFila
        End With
        Return Cloned
    End Function

    Public Property id() As Int32
        Get
            Return _id
        End Get
        Set(value As Int32)
            _id = value
        End Set
    End Property

    Public Property pregunta() As String
        Get
            Return _pregunta
        End Get
        Set(value As String)
            _pregunta = value
        End Set
    End Property

    Public Property tipo() As String
        Get
            Return _tipo
        End Get
        Set(value As String)
            _tipo = Value
        End Set
    End Property

    Public Property observacion() As Boolean
        Get
            Return _observacion
        End Get
        Set(value As Boolean)
            _observacion = value
        End Set
    End Property

    Public Property baja() As [Boolean]
        Get
            Return _baja
        End Get
        Set(value As [Boolean])
            _baja = value
        End Set
    End Property

    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    Public Property lstEncuestaPregunta() As List(Of encuesta_pregunta)
        Get
            ' Created on first read, so the getter never returns Nothing, even after the setter
            ' was given Nothing.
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
            ' Same lazy creation as lstEncuestaPregunta: reading after the setter was given
            ' Nothing yields a new empty list.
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
    ''' Every column carries the alias p, so any query that uses this text must name the table as
    ''' "pregunta p". The DataTable columns still come back as id, pregunta and so on, which are the
    ''' names CargarFila reads.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "p.id," _
             & "p.pregunta," _
             & "p.tipo," _
             & "p.observacion," _
             & "p.baja"
        End Get
    End Property

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of pregunta)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of pregunta)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM pregunta p"
                .Connection = _Conexion
                ' The adapter opens the connection for the fill if it is closed and closes it
                ' again. An already open connection is left open.
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of pregunta))
        ' An empty result leaves Lista unchanged, so the callers return an empty list, not
        ' Nothing.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New pregunta
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The DataRow must contain all five columns named in CAMPOS, or the indexer throws. Each
    ''' column is tested for DBNull on its own, so a row with only some nulls still loads.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As pregunta)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CType(Fila("id"), Int32)
        Else
            O.id = 0
        End If

        If Fila("pregunta") IsNot DBNull.Value Then
            O.pregunta = CType(Fila("pregunta"), String)
        Else
            O.pregunta = ""
        End If

        If Fila("tipo") IsNot DBNull.Value Then
            O.tipo = CType(Fila("tipo"), String)
        Else
            O.tipo = ""
        End If

        If Fila("observacion") IsNot DBNull.Value Then
            O.observacion = CType(Fila("observacion"), Boolean)
        Else
            O.observacion = False
        End If

        If Fila("baja") IsNot DBNull.Value Then
            O.baja = CType(Fila("baja"), Boolean)
        Else
            O.baja = False
        End If

    End Sub

    ''' <summary>
    ''' Loads into the current instance, not a new one. If no row matches Id, every property keeps
    ''' its earlier value, so a caller cannot tell a miss from a hit by this call alone.
    ''' </summary>
    Public Sub FillBypregunta(ByVal Id As Int32, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM pregunta p WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If (Dt.Rows.Count > 0) Then
                    ' The id column is the row key, so only the first row is read.
                    CargarFila(Dt.Rows(0), Me)
                End If

            End With
        End Using
    End Sub

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            ' The connection is opened here but never closed by this method, so it stays open
            ' after the call.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' When the caller passes a transaction, this method only runs its statement inside it.
            ' Commit and rollback are then the caller's job.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO pregunta (id,pregunta,tipo,observacion,baja) VALUES (?id,?pregunta,?tipo,?observacion,?baja)"
                param = cmd.Parameters.Add("?id", MySqlDbType.Int24, 6)
                ' The current id is sent as given. After the insert, id is replaced by whatever
                ' LastInsertedId reports.
                param.Value = id
                param = cmd.Parameters.Add("?pregunta", MySqlDbType.VarChar, 250)
                param.Value = pregunta
                param = cmd.Parameters.Add("?tipo", MySqlDbType.[Enum], 0)
                param.Value = tipo
                param = cmd.Parameters.Add("?observacion", MySqlDbType.Bit, 1)
                param.Value = observacion
                param = cmd.Parameters.Add("?baja", MySqlDbType.Bit, 1)
                param.Value = baja
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' Callers get a plain Exception that carries only the original message text.
                Throw New Exception(ex.Message)
            End Try
            ' Example: if the server assigns key 15, both id and the return value become 15.
            id = CInt(cmd.LastInsertedId)
            Return CInt(cmd.LastInsertedId)
        End Using

    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE pregunta SET pregunta=?pregunta,tipo=?tipo,observacion=?observacion,baja=?baja WHERE id=?id"
                ' Parameters are looked up by name, so adding ?id before the others still binds it
                ' to the WHERE clause.
                param = cmd.Parameters.Add("?id", MySqlDbType.Int24, 6)
                param.Value = id
                param = cmd.Parameters.Add("?pregunta", MySqlDbType.VarChar, 250)
                param.Value = pregunta
                param = cmd.Parameters.Add("?tipo", MySqlDbType.[Enum], 0)
                param.Value = tipo
                param = cmd.Parameters.Add("?observacion", MySqlDbType.Bit, 1)
                param.Value = observacion
                param = cmd.Parameters.Add("?baja", MySqlDbType.Bit, 1)
                param.Value = baja
                ' The affected row count is not read, so the True returned below means only that
                ' no exception was raised.
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Waits until the user closes the box. Shown only after a commit made here, and only
            ' when a user is present to close it.
            If _tran Is Nothing AndAlso Environment.UserInteractive Then
                MessageBox.Show("actualizado")
            End If
            Return True
        End Using

    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                ' One statement covers both cases: a new id inserts a row, and an existing key
                ' updates that row's four other columns in place.
                cmd.CommandText = "INSERT INTO pregunta (id,pregunta,tipo,observacion,baja) VALUES (?id,?pregunta,?tipo,?observacion,?baja)" & vbNewLine &
                            " ON DUPLICATE KEY UPDATE pregunta=?pregunta,tipo=?tipo,observacion=?observacion,baja=?baja"
                param = cmd.Parameters.Add("?id", MySqlDbType.Int24, 6)
                param.Value = id
                param = cmd.Parameters.Add("?pregunta", MySqlDbType.VarChar, 250)
                param.Value = pregunta
                param = cmd.Parameters.Add("?tipo", MySqlDbType.[Enum], 0)
                param.Value = tipo
                param = cmd.Parameters.Add("?observacion", MySqlDbType.Bit, 1)
                param.Value = observacion
                param = cmd.Parameters.Add("?baja", MySqlDbType.Bit, 1)
                param.Value = baja
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The guard keeps the current id when the reported value is 0 or less. The return
            ' value is passed through without the guard, so a caller can receive 0 while id still
            ' holds the key.
            If cmd.LastInsertedId > 0 Then
                id = CInt(cmd.LastInsertedId)
            End If
            Return CInt(cmd.LastInsertedId)
        End Using

    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                ' This is a hard delete of the row with the current id. Setting baja and calling
                ' Update is the other way to retire a row, and FillPreguntasActivas honors that
                ' flag.
                cmd.CommandText = "DELETE FROM pregunta WHERE id=?id"
                param = cmd.Parameters.Add("?id", MySqlDbType.Int24, 6)
                param.Value = id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' True is returned whether or not a row matched the id, as long as no exception was
            ' raised.
            Return True
        End Using

    End Function

#Region "FillList"

    Public Shared Function FillPreguntasActivas(ByRef _Conexion As MySqlConnection) As List(Of pregunta)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of pregunta)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM pregunta p"
                ' Keeps only rows whose baja flag is 0. Rows with a NULL baja are excluded here,
                ' although CargarFila would load them with baja set to False.
                .CommandText &= " WHERE p.baja=0"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function


#End Region

End Class
