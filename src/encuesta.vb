''' <summary>
''' Maps rows of the encuesta table to objects and writes them back through MySQL commands. Reads go
''' through FillList, FillListByActivas or FillByencuesta, which all select the CAMPOS columns and
''' pass each row to CargarFila, so null columns become the same defaults the properties start with.
''' Insert, Update, InsertUpdate and Delete share one transaction pattern: when the caller passes a
''' transaction they only run inside it, otherwise they open, commit or roll back their own. The
''' question and answer lists load lazily on first read, keyed by the current id and the session
''' connection.
''' </summary>
Public Class encuesta
    Public Property id As Int32 = 0
    Public Property nombre As String = ""
    Public Property descripcion As String = ""
    ''' <summary>
    ''' The string is converted to a DateTime, and 1900-01-01 00:00:00 acts as the "no date" marker
    ''' that CargarFila and the write methods compare against.
    ''' </summary>
    Public Property inicio As DateTime = "1900-01-01 00:00:00"
    Public Property fin As DateTime = "1900-01-01 00:00:00"
    Public Property EstadoFila As Char
    Private _lstEncuestaPregunta As List(Of encuesta_pregunta)
    Public Property lstEncuestaPregunta() As List(Of encuesta_pregunta)
        Get
            ' The first read queries by the current id and caches the result. Reading before id is
            ' set loads the list for id 0, and that list stays cached until the setter replaces it
            ' or sets it to Nothing.
            If _lstEncuestaPregunta Is Nothing Then
                _lstEncuestaPregunta = encuesta_pregunta.FillListByEncuesta(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstEncuestaPregunta
        End Get
        Set(value As List(Of encuesta_pregunta))
            _lstEncuestaPregunta = value
        End Set
    End Property
    Private _lstEncuestaRespuesta As List(Of encuesta_respuesta)
    Public Property lstEncuestaRespuesta() As List(Of encuesta_respuesta)
        Get
            ' Same lazy load as the question list, with the same dependence on id being set before
            ' the first read.
            If _lstEncuestaRespuesta Is Nothing Then
                _lstEncuestaRespuesta = encuesta_respuesta.FillListByEncuesta(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstEncuestaRespuesta
        End Get
        Set(value As List(Of encuesta_respuesta))
            _lstEncuestaRespuesta = value
        End Set
    End Property

    Private _EncuestaPregunta As encuesta_pregunta
    Public Property EncuestaPregunta As encuesta_pregunta
        Get
            ' Never returns Nothing; a blank encuesta_pregunta is created on first access and
            ' kept.
            If _EncuestaPregunta Is Nothing Then
                _EncuestaPregunta = New encuesta_pregunta
            End If
            Return _EncuestaPregunta
        End Get
        Set(value As encuesta_pregunta)
            _EncuestaPregunta = value
        End Set
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            ' Every query in this class aliases the table as e, so these column names only work in
            ' a FROM clause that uses that alias.
            Return "e.id,e.nombre,e.descripcion,e.inicio,e.fin"
        End Get
    End Property

    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila. The lazily loaded lists and EncuestaPregunta
    ''' are not carried over, so the clone reloads them from the database when they are read.
    ''' </summary>
    Public Function Clone() As encuesta
        Dim encuesta As New encuesta
        encuesta.id = Me.id
        encuesta.nombre = Me.nombre
        encuesta.descripcion = Me.descripcion
        encuesta.inicio = Me.inicio
        encuesta.fin = Me.fin
        encuesta.EstadoFila = Me.EstadoFila
        Return encuesta
    End Function
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of encuesta)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of encuesta)
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM encuesta e "

            Cmd.Connection = _Conexion
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            ' The data adapter opens and closes the connection itself if it is closed, so no
            ' explicit Open is needed here.
            Da.Fill(Dt)

            CargarLista(Dt, Lista)

            Return Lista
        End Using
    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of encuesta))
        ' An empty result leaves Lista unchanged rather than replacing it, so callers get an empty
        ' list, not Nothing.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows

                Dim O As New encuesta
                CargarFila(Fila, O)
                Lista.Add(O)

            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As encuesta)

        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            ' Nothing assigned to an Int32 stores 0. InsertUpdate later reads 0 as "no id yet".
            O.id = Nothing
        End If
        If Fila("nombre") IsNot DBNull.Value Then
            O.nombre = Fila("nombre")
        Else
            O.nombre = ""
        End If
        If Fila("descripcion") IsNot DBNull.Value Then
            O.descripcion = Fila("descripcion")
        Else
            O.descripcion = ""
        End If
        If Fila("inicio") IsNot DBNull.Value Then
            ' The value is turned into text and parsed back, so the round trip relies on the
            ' current culture reading the text it wrote.
            O.inicio = DateTime.Parse(Fila("inicio").ToString())
        Else
            ' A null date gets the sentinel back, so an encuesta saved with a null fin keeps its
            ' "no end" meaning when written again.
            O.inicio = "1900-01-01 00:00:00"
        End If
        If Fila("fin") IsNot DBNull.Value Then
            O.fin = DateTime.Parse(Fila("fin").ToString())
        Else
            O.fin = "1900-01-01 00:00:00"
        End If
    End Sub
    Public Sub FillByencuesta(ByVal Id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)

        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM encuesta e WHERE id=?id"
            Cmd.Connection = _Conexion
            Cmd.Parameters.AddWithValue("id", Id)
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            ' When no row matches, the object keeps whatever values it already had; nothing
            ' signals that the id was not found.
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If

        End Using
    End Sub
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim Pa As New MySql.Data.MySqlClient.MySqlParameter
        Dim Transaccion As MySql.Data.MySqlClient.MySqlTransaction
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            ' The connection is opened here and left open, because a transaction can only begin on
            ' an open connection.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' A transaction from the caller is only borrowed: this method neither commits nor
            ' rolls it back, leaving the outcome to the owner.
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            Cmd.Transaction = Transaccion
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "INSERT INTO encuesta (nombre,descripcion,inicio,fin) VALUES (?nombre,?descripcion,?inicio,?fin)"
                Pa = Cmd.Parameters.Add("?nombre", MySql.Data.MySqlClient.MySqlDbType.VarChar, 120)
                Pa.Value = nombre
                Pa = Cmd.Parameters.Add("?descripcion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 500)
                Pa.Value = descripcion
                Pa = Cmd.Parameters.Add("?inicio", MySql.Data.MySqlClient.MySqlDbType.Date, 0)

                ' Unlike fin, inicio is sent as is, so the 1900 sentinel is stored as a real date.
                Pa.Value = inicio
                Pa = Cmd.Parameters.Add("?fin", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                ' fin equal to the sentinel is written as NULL, and FillListByActivas treats NULL
                ' as an open-ended survey.
                If fin = "1900-01-01 00:00:00" Then
                    Pa.Value = DBNull.Value
                Else
                    Pa.Value = fin
                End If

                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If
            Catch ex As Exception
                'si occurrio un error y la transaccion no la controlamos en otro lado, hacemos rollback
                If _tran Is Nothing Then Transaccion.Rollback()
                ' The rethrown exception keeps only the message; the original exception type and
                ' stack trace are not passed on.
                Throw New Exception(ex.Message)
            End Try
            ' The generated key is read after the commit and stored in id, so later Update or
            ' Delete calls on this object address the new row.
            id = Cmd.LastInsertedId
            Return Cmd.LastInsertedId

        End Using

    End Function
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Pa As New MySql.Data.MySqlClient.MySqlParameter
        Dim Transaccion As MySql.Data.MySqlClient.MySqlTransaction
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            Cmd.Transaction = Transaccion
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "UPDATE encuesta SET nombre=?nombre,descripcion=?descripcion,inicio=?inicio,fin=?fin WHERE id=?id"
                ' The id is bound as an unsigned 24-bit value, which caps it at 16,777,215.
                Pa = Cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                Pa.Value = id
                Pa = Cmd.Parameters.Add("?nombre", MySql.Data.MySqlClient.MySqlDbType.VarChar, 120)
                Pa.Value = nombre
                Pa = Cmd.Parameters.Add("?descripcion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 500)
                Pa.Value = descripcion
                Pa = Cmd.Parameters.Add("?inicio", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                Pa.Value = inicio
                Pa = Cmd.Parameters.Add("?fin", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                If fin = "1900-01-01 00:00:00" Then
                    Pa.Value = DBNull.Value
                Else
                    Pa.Value = fin
                End If
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If
            Catch ex As Exception
                'si occurrio un error y la transaccion no la controlamos en otro lado, hacemos rollback
                If _tran Is Nothing Then Transaccion.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Returns True whenever no exception is raised, even if the WHERE matched no row and
            ' nothing changed.
            Return True
        End Using

    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim Pa As New MySql.Data.MySqlClient.MySqlParameter
        Dim Transaccion As MySql.Data.MySqlClient.MySqlTransaction
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            Cmd.Transaction = Transaccion
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "INSERT INTO encuesta (id,nombre,descripcion,inicio,fin) VALUES (?id,?nombre,?descripcion,?inicio,?fin)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE nombre=?nombre,descripcion=?descripcion,inicio=?inicio,fin=?fin"
                Pa = Cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                ' An id of 0 is sent as NULL so the table assigns a new key. Any other id either
                ' inserts with that key or, if the key exists, updates that row.
                If id = Nothing Then Pa.Value = DBNull.Value Else Pa.Value = id
                Pa = Cmd.Parameters.Add("?nombre", MySql.Data.MySqlClient.MySqlDbType.VarChar, 120)
                Pa.Value = nombre
                Pa = Cmd.Parameters.Add("?descripcion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 500)
                Pa.Value = descripcion
                Pa = Cmd.Parameters.Add("?inicio", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                Pa.Value = inicio
                Pa = Cmd.Parameters.Add("?fin", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                If fin = "1900-01-01 00:00:00" Then
                    Pa.Value = DBNull.Value
                Else
                    Pa.Value = fin
                End If
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If
            Catch ex As Exception
                'si occurrio un error y la transaccion no la controlamos en otro lado, hacemos rollback
                If _tran Is Nothing Then Transaccion.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' After a pure update, LastInsertedId is 0, so the guard keeps the existing id. A new
            ' row from the insert branch replaces it with the generated key.
            If Cmd.LastInsertedId > 0 Then id = Cmd.LastInsertedId
            ' Callers can tell the cases apart by the return value: 0 after an update, the new key
            ' after an insert.
            Return Cmd.LastInsertedId
        End Using
    End Function
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Pa As New MySql.Data.MySqlClient.MySqlParameter
        Dim Transaccion As MySql.Data.MySqlClient.MySqlTransaction
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            Cmd.Transaction = Transaccion
            Cmd.Connection = _Conexion

            Try
                Cmd.CommandText = "DELETE FROM encuesta WHERE id=?id"
                ' Only this row is deleted by the command here; rows for its questions or answers
                ' are not touched.
                Cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5).Value = id

                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If
            Catch ex As Exception
                'si occurrio un error y la transaccion no la controlamos en otro lado, hacemos rollback
                If _tran Is Nothing Then Transaccion.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Like Update, True only means no exception occurred, not that a row was actually
            ' removed.
            Return True
        End Using
    End Function

    Public Shared Function FillListByActivas(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of encuesta)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of encuesta)
            ' A survey counts as active when it has no end date or ends after today. For example,
            ' with a current date of the 10th, fin on the 10th is excluded and fin on the 11th is
            ' included. inicio is not checked, so surveys that have not started yet are included.
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM encuesta e" & vbCrLf &
                " WHERE ISNULL(fin) OR fin > CURRENT_DATE()    "

            Cmd.Connection = _Conexion
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)

            CargarLista(Dt, Lista)

            Return Lista
        End Using
    End Function

End Class
