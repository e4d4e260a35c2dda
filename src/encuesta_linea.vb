' Maps rows of the encuesta_linea table to encuesta_linea objects and writes them back through
' MySQL commands. Reads fill a DataTable with a data adapter, then CargarLista and CargarFila turn
' each row into an object and replace database nulls with defaults. The write methods (Insert,
' Update, InsertUpdate and Delete) share one pattern. Each opens the connection if needed and
' either joins the caller's transaction or runs in its own, and it commits or rolls back only a
' transaction it started. A row is identified by the pair encuesta_id and nro_pregunta, and the
' parent encuesta is loaded lazily on first access.
Imports MySql.Data.MySqlClient
Public Class encuesta_linea
    Public Property encuesta_id As Integer
    Public Property nro_pregunta As Integer
    Public Property pregunta As String
    Public Property tipo As String
    Public Property observacion As Boolean
    ''' <summary>
    ''' Neither the constructor nor CargarFila sets this, and no SQL statement stores it. Only Clone
    ''' copies it, so it holds whatever the caller assigns.
    ''' </summary>
    Public Property EstadoFila As Char
    Private _Encuesta As encuesta
    ''' <summary>
    ''' Lazy accessor. On first read it creates an encuesta and queries it only when encuesta_id is
    ''' positive. The result is cached, so changing encuesta_id later does not reload it unless this
    ''' property is set to Nothing first.
    ''' </summary>
    Public Property Encuesta() As encuesta
        Get
            If _Encuesta Is Nothing Then
                _Encuesta = New encuesta
                If encuesta_id > 0 Then
                    _Encuesta.FillByencuesta(encuesta_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Encuesta
        End Get
        Set(ByVal value As encuesta)
            _Encuesta = value
        End Set
    End Property

    ''' <summary>
    ''' The column list assumes the table alias e, so every query that uses it must write FROM
    ''' encuesta_linea e. Its column order matches the names that CargarFila reads.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "e.encuesta_id,e.nro_pregunta,e.pregunta,e.tipo,e.observacion"
        End Get
    End Property
    Sub New()
        encuesta_id = 0
        nro_pregunta = 0
        pregunta = ""
        tipo = ""
        ' Assigning Nothing to a Boolean in VB gives False, so a new object starts with
        ' observacion = False.
        observacion = Nothing
    End Sub

    ''' <summary>
    ''' Shallow copy of the scalar fields, including EstadoFila. The cached _Encuesta is not copied,
    ''' so the clone loads its own parent on first access.
    ''' </summary>
    Public Function Clone() As encuesta_linea
        Dim O As New encuesta_linea
        O.encuesta_id = encuesta_id
        O.nro_pregunta = nro_pregunta
        O.pregunta = pregunta
        O.tipo = tipo
        O.observacion = observacion
        O.EstadoFila = EstadoFila
        Return O
    End Function
    ''' <summary>
    ''' Returns every row with no filter. The command is disposed on exit, but the connection is
    ''' left in whatever state the caller gave it.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of encuesta_linea)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of encuesta_linea)
            Comm.CommandText = "SELECT " & CAMPOS & " FROM encuesta_linea e"
            Comm.Connection = _Conexion
            Dim Adp As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Adp.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' The id is bound as a parameter rather than concatenated. An id with no matching rows yields
    ''' an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillListByEncuesta(ByVal encuesta_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of encuesta_linea)
        Using Comm As New MySqlCommand()
            Dim Lista As New List(Of encuesta_linea)
            Comm.CommandText = "SELECT " & CAMPOS & " FROM encuesta_linea e" & vbCrLf
            Comm.CommandText += "WHERE encuesta_id = ?encuesta_id"
            Comm.Parameters.AddWithValue("?encuesta_id", encuesta_id)

            Comm.Connection = _Conexion
            Dim Adp As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Adp.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list it is given rather than making a new one. An empty table leaves the list
    ''' unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of encuesta_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New encuesta_linea
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each database null becomes a default: 0 for the ids, an empty string for the text fields,
    ''' and False for observacion. For example, a row (7, 3, NULL, 'abierta', NULL) loads as
    ''' pregunta = "" and observacion = False.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As encuesta_linea)
        If Fila("encuesta_id") IsNot DBNull.Value Then O.encuesta_id = Fila("encuesta_id") Else O.encuesta_id = 0
        If Fila("nro_pregunta") IsNot DBNull.Value Then O.nro_pregunta = Fila("nro_pregunta") Else O.nro_pregunta = 0
        If Fila("pregunta") IsNot DBNull.Value Then O.pregunta = Fila("pregunta") Else O.pregunta = ""
        If Fila("tipo") IsNot DBNull.Value Then O.tipo = Fila("tipo") Else O.tipo = ""
        If Fila("observacion") IsNot DBNull.Value Then O.observacion = Fila("observacion") Else O.observacion = Nothing
    End Sub
    ''' <summary>
    ''' The lookup keys on this object's own encuesta_id and nro_pregunta, so both must be set
    ''' before the call. If no row matches, the object keeps its current values.
    ''' </summary>
    Public Sub FillByencuesta_linea(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Comm As New MySqlCommand
            Comm.CommandText = "SELECT " & CAMPOS & " FROM encuesta_linea e WHERE encuesta_id=?encuesta_id AND nro_pregunta=?nro_pregunta"
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("?encuesta_id", Me.encuesta_id)
            Comm.Parameters.AddWithValue("?nro_pregunta", Me.nro_pregunta)
            Dim Adp As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Adp.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Returns LastInsertedId as reported by the driver for this command. That value is read after
    ''' a commit or rollback, and when the insert fails the exception leaves before it is returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Param As New MySqlParameter
        Using Comm As New MySqlCommand
            Dim tran As MySqlTransaction
            ' The connection is opened here but never closed, so the caller keeps ownership of its
            ' lifetime.
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            ' With no transaction passed in, the method starts one and is responsible for ending
            ' it. A passed transaction is left for the caller to commit or roll back.
            If (_tran Is Nothing) Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion

            Try
                Comm.CommandText = "INSERT INTO encuesta_linea (encuesta_id,nro_pregunta,pregunta,tipo,observacion) VALUES (?encuesta_id,?nro_pregunta,?pregunta,?tipo,?observacion)"
                Comm.Parameters.Add("?encuesta_id", MySqlDbType.Int32, 5).Value = Me.encuesta_id
                Comm.Parameters.Add("?nro_pregunta", MySqlDbType.Int16, 3).Value = Me.nro_pregunta
                Comm.Parameters.Add("?pregunta", MySqlDbType.String, 250).Value = Me.pregunta
                Comm.Parameters.Add("?tipo", MySqlDbType.VarChar, 0).Value = Me.tipo
                Comm.Parameters.Add("?observacion", MySqlDbType.Bit, 1).Value = Me.observacion

                Comm.ExecuteNonQuery()
                If (_tran Is Nothing) Then tran.Commit()
            Catch ex As Exception
                If (_tran Is Nothing) Then tran.Rollback()
                ' The new exception carries only the original message, so callers see a plain
                ' Exception whatever the driver raised.
                Throw New Exception(ex.Message)
            End Try
            Return Comm.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Only pregunta, tipo and observacion are written. The key pair selects the row and cannot be
    ''' changed through this method. It returns True even when no row matched, because the
    ''' affected-row count is not checked.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Using Comm As New MySqlCommand
            Dim tran As MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If (_tran Is Nothing) Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion

            Try
                Comm.CommandText = "UPDATE encuesta_linea SET pregunta=?pregunta,tipo=?tipo,observacion=?observacion WHERE encuesta_id=?encuesta_id AND nro_pregunta=?nro_pregunta"
                Comm.Parameters.Add("?encuesta_id", MySqlDbType.Int32, 5).Value = Me.encuesta_id
                Comm.Parameters.Add("?nro_pregunta", MySqlDbType.Int16, 3).Value = Me.nro_pregunta
                Comm.Parameters.Add("?pregunta", MySqlDbType.String, 250).Value = Me.pregunta
                Comm.Parameters.Add("?tipo", MySqlDbType.VarChar, 0).Value = Me.tipo
                Comm.Parameters.Add("?observacion", MySqlDbType.Bit, 1).Value = Me.observacion
                Comm.ExecuteNonQuery()
                If (_tran Is Nothing) Then tran.Commit()
            Catch ex As Exception
                If (_tran Is Nothing) Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Upsert keyed on the table's unique key. A new pair inserts a row, and an existing pair
    ''' rewrites the three value columns with the same parameters.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Param As New MySqlParameter
        Using Comm As New MySqlCommand
            Dim tran As MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If (_tran Is Nothing) Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion

            Try
                Comm.CommandText = "INSERT INTO encuesta_linea (encuesta_id,nro_pregunta,pregunta,tipo,observacion) VALUES (?encuesta_id,?nro_pregunta,?pregunta,?tipo,?observacion)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE pregunta=?pregunta,tipo=?tipo,observacion=?observacion"
                Comm.Parameters.Add("?encuesta_id", MySqlDbType.Int32, 5).Value = Me.encuesta_id
                Comm.Parameters.Add("?nro_pregunta", MySqlDbType.Int16, 3).Value = Me.nro_pregunta
                Comm.Parameters.Add("?pregunta", MySqlDbType.String, 250).Value = Me.pregunta
                Comm.Parameters.Add("?tipo", MySqlDbType.VarChar, 0).Value = Me.tipo
                Comm.Parameters.Add("?observacion", MySqlDbType.Bit, 1).Value = Me.observacion

                Comm.ExecuteNonQuery()
                If (_tran Is Nothing) Then tran.Commit()
            Catch ex As Exception
                If (_tran Is Nothing) Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The key is overwritten only when the driver reports a positive id. With a zero id,
            ' such as after an update of an existing row, encuesta_id keeps the value the caller
            ' set.
            If Comm.LastInsertedId > 0 Then encuesta_id = Comm.LastInsertedId
            Return Comm.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Deletes the one row matching the key pair. It returns True even when nothing was deleted,
    ''' and errors reach the caller as exceptions instead.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Using Comm As New MySqlCommand
            Dim tran As MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If (_tran Is Nothing) Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion

            Try
                Comm.CommandText = "DELETE FROM encuesta_linea WHERE encuesta_id=?encuesta_id AND nro_pregunta=?nro_pregunta"
                Comm.Parameters.Add("?encuesta_id", MySqlDbType.Int32, 5).Value = Me.encuesta_id
                Comm.Parameters.Add("?nro_pregunta", MySqlDbType.Int16, 3).Value = Me.nro_pregunta
                Comm.ExecuteNonQuery()
                If (_tran Is Nothing) Then tran.Commit()
            Catch ex As Exception
                If (_tran Is Nothing) Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Runs the same unfiltered query as FillList and returns every row of the table.
    ''' </summary>
    Public Shared Function FillListByEncuestaLinea(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of encuesta_linea)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of encuesta_linea)
            Comm.CommandText = "SELECT " & CAMPOS & " FROM encuesta_linea e"
            Comm.Connection = _Conexion
            Dim Adp As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Adp.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

End Class
