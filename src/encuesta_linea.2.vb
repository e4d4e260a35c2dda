' Maps rows of the encuesta_linea table, keyed by the pair encuesta_id and nro_pregunta, to and
' from objects of this class over MySQL. The shared Fill methods run a SELECT over the CAMPOS
' column list into a DataTable and hand it to CargarLista, which builds one object per row through
' CargarFila; FillByencuesta_linea loads a single row into the current instance the same way.
' Insert, Update, InsertUpdate and Delete send the instance's fields as typed parameters, open the
' connection if it is closed, and either join the caller's transaction or run in one of their own.
' The Encuesta property lazily loads the parent record for encuesta_id.
Imports MySql.Data.MySqlClient
Public Class encuesta_linea
    Public Property encuesta_id As Integer
    Public Property nro_pregunta As Integer
    Public Property pregunta As String
    Public Property tipo As String
    Public Property observacion As Boolean

    ''' <summary>
    ''' Neither the constructor nor CargarFila sets this; Clone is the only member here that copies
    ''' it.
    ''' </summary>
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Cache behind the Encuesta property; stays Nothing until first read or an explicit set.
    ''' </summary>
    Private _Encuesta As encuesta
    Public Property Encuesta() As encuesta
        Get
            If _Encuesta Is Nothing Then
                _Encuesta = New encuesta
                ' A zero encuesta_id, as the constructor leaves it, yields an empty encuesta that
                ' is never filled. Once created the object is cached, so changing encuesta_id
                ' later does not reload it unless Encuesta is set back to Nothing.
                If _encuesta_id > 0 Then
                    _Encuesta.FillByencuesta(_encuesta_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Encuesta
        End Get
        Set(value As encuesta)
            _Encuesta = value
        End Set
    End Property

    ''' <summary>
    ''' Every column carries the alias e, so any query using this list must alias encuesta_linea as
    ''' e; CargarFila then reads the result by the bare column names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "e.encuesta_id,e.nro_pregunta,e.pregunta,e.tipo,e.observacion"
        End Get
    End Property
    ''' <summary>
    ''' These defaults match the values CargarFila assigns for DBNull columns, so a new object and a
    ''' row of nulls look the same.
    ''' </summary>
    Public Sub New()
        encuesta_id = 0
        nro_pregunta = 0
        pregunta = ""
        tipo = ""
        observacion = False
    End Sub

    ''' <summary>
    ''' Copies the scalar fields and EstadoFila; the cached Encuesta is not carried over, so the
    ''' clone loads its own on first access.
    ''' </summary>
    Public Function Clone() As encuesta_linea
        Dim O As New encuesta_linea
        With O
            .encuesta_id = encuesta_id
            .nro_pregunta = nro_pregunta
            .pregunta = pregunta
            .tipo = tipo
            .observacion = observacion
            .EstadoFila = EstadoFila
        End With
        Return O
    End Function

    ''' <summary>
    ''' Reads every row with no filter or ORDER BY, so list order is whatever the server returns; an
    ''' empty table gives an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of encuesta_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of encuesta_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM encuesta_linea e"

                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable

                da.Fill(Dt)

                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByEncuesta(encuesta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of encuesta_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of encuesta_linea)
            With cmd
                ' The vbCrLf separates the FROM clause from the WHERE clause appended on the next
                ' line.
                .CommandText = "SELECT " & CAMPOS & " FROM encuesta_linea e" & vbCrLf
                .CommandText += "WHERE encuesta_id = ?encuesta_id"
                .Parameters.AddWithValue("?encuesta_id", encuesta_id)

                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable

                da.Fill(Dt)

                ' Only lines whose encuesta_id equals the argument are returned, for example all
                ' questions of survey 7 when encuesta_id is 7.
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to Lista without clearing it, one object per DataTable row in row order.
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
    ''' Each column is tested for DBNull before conversion, and a null falls back to 0, an empty
    ''' string or False, matching the constructor.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As encuesta_linea)

        If Not Fila("encuesta_id") Is DBNull.Value Then
            O.encuesta_id = CInt(Fila("encuesta_id"))
        Else
            O.encuesta_id = 0
        End If
        If Not Fila("nro_pregunta") Is DBNull.Value Then
            O.nro_pregunta = CInt(Fila("nro_pregunta"))
        Else
            O.nro_pregunta = 0
        End If
        If Not Fila("pregunta") Is DBNull.Value Then
            O.pregunta = CStr(Fila("pregunta"))
        Else
            O.pregunta = ""
        End If
        If Not Fila("tipo") Is DBNull.Value Then
            O.tipo = CStr(Fila("tipo"))
        Else
            O.tipo = ""
        End If
        If Not Fila("observacion") Is DBNull.Value Then
            O.observacion = CBool(Fila("observacion"))
        Else
            O.observacion = False
        End If

    End Sub

    ''' <summary>
    ''' The lookup uses this instance's own encuesta_id and nro_pregunta, which must be set before
    ''' the call. Only the first matching row is loaded; if none matches, the object keeps its
    ''' current values.
    ''' </summary>
    Public Sub FillByencuesta_linea(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM encuesta_linea e WHERE encuesta_id=?encuesta_id AND nro_pregunta=?nro_pregunta"
                .Connection = _Conexion
                .Parameters.AddWithValue("encuesta_id", encuesta_id)
                .Parameters.AddWithValue("nro_pregunta", nro_pregunta)
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            ' The connection is opened here when closed but never closed by this method, so the
            ' caller owns its lifetime.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            ' When the caller passes a transaction, this method neither commits nor rolls back;
            ' the caller decides. Without one, a local transaction is begun and finished below.
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try

                cmd.CommandText = "INSERT INTO encuesta_linea (encuesta_id,nro_pregunta,pregunta,tipo,observacion) VALUES (?encuesta_id,?nro_pregunta,?pregunta,?tipo,?observacion)"

                param = cmd.Parameters.Add("?encuesta_id", MySqlDbType.UInt24, 5)
                param.Value = encuesta_id
                param = cmd.Parameters.Add("?nro_pregunta", MySqlDbType.UInt16, 3)
                param.Value = nro_pregunta
                param = cmd.Parameters.Add("?pregunta", MySqlDbType.VarChar, 250)
                param.Value = pregunta
                param = cmd.Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                param.Value = tipo
                param = cmd.Parameters.Add("?observacion", MySqlDbType.Bit, 1)
                param.Value = observacion

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' The rethrown exception keeps only the message, so the original exception type
                ' and stack trace do not reach the caller.
                Throw New Exception(ex.Message)
            End Try
            ' The return value is the LastInsertedId the driver reports for this INSERT.
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran
            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try

                ' The key columns appear only in the WHERE clause, so Update can change pregunta,
                ' tipo and observacion but never move a line to another key.
                cmd.CommandText = "UPDATE encuesta_linea SET pregunta=?pregunta,tipo=?tipo,observacion=?observacion WHERE encuesta_id=?encuesta_id AND nro_pregunta=?nro_pregunta"

                param = cmd.Parameters.Add("?encuesta_id", MySqlDbType.UInt24, 5)
                param.Value = encuesta_id
                param = cmd.Parameters.Add("?nro_pregunta", MySqlDbType.UInt16, 3)
                param.Value = nro_pregunta
                param = cmd.Parameters.Add("?pregunta", MySqlDbType.VarChar, 250)
                param.Value = pregunta
                param = cmd.Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                param.Value = tipo
                param = cmd.Parameters.Add("?observacion", MySqlDbType.Bit, 1)
                param.Value = observacion

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' True is returned whenever no exception occurred, even if no row matched the key.
            Return True
        End Using
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try

                ' When the key pair already exists, the row's pregunta, tipo and observacion are
                ' overwritten and the key columns stay as they are.
                cmd.CommandText = "INSERT INTO encuesta_linea (encuesta_id,nro_pregunta,pregunta,tipo,observacion) VALUES (?encuesta_id,?nro_pregunta,?pregunta,?tipo,?observacion)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE pregunta=?pregunta,tipo=?tipo,observacion=?observacion"

                param = cmd.Parameters.Add("?encuesta_id", MySqlDbType.UInt24, 5)
                param.Value = encuesta_id
                param = cmd.Parameters.Add("?nro_pregunta", MySqlDbType.UInt16, 3)
                param.Value = nro_pregunta
                param = cmd.Parameters.Add("?pregunta", MySqlDbType.VarChar, 250)
                param.Value = pregunta
                param = cmd.Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                param.Value = tipo
                param = cmd.Parameters.Add("?observacion", MySqlDbType.Bit, 1)
                param.Value = observacion

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' A positive LastInsertedId replaces encuesta_id on this object; otherwise encuesta_id
            ' keeps the value that was sent.
            If cmd.LastInsertedId > 0 Then encuesta_id = CInt(cmd.LastInsertedId)
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran
            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try

                ' Removes at most the single row matching both key columns; other lines of the
                ' same survey are untouched.
                cmd.CommandText = "DELETE FROM encuesta_linea WHERE encuesta_id=?encuesta_id AND nro_pregunta=?nro_pregunta"

                param = cmd.Parameters.Add("?encuesta_id", MySqlDbType.UInt24, 5)
                param.Value = encuesta_id
                param = cmd.Parameters.Add("?nro_pregunta", MySqlDbType.UInt16, 3)
                param.Value = nro_pregunta
                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Returns True after any successful execution, whether or not a row was actually
            ' deleted.
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Runs the same unfiltered SELECT as FillList and builds the list the same way.
    ''' </summary>
    Public Shared Function FillListByEncuestaLinea(ByRef _Conexion As MySqlConnection) As List(Of encuesta_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of encuesta_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM encuesta_linea e"

                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable

                da.Fill(Dt)

                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

End Class
