' Maps rows of the encuesta_pregunta table to objects and back; each row links an encuesta to a
' pregunta and is identified by the pair of ids. The shared FillList methods build a SELECT from
' CAMPOS, fill a DataTable through a MySqlDataAdapter, and pass it to CargarLista, which turns
' each row into an instance through CargarFila. The instance methods Insert, Update, InsertUpdate
' and Delete write the object's current ids. Each one opens the connection if it is closed, and
' either joins a transaction the caller passes in or begins and commits its own. The Pregunta and
' Encuesta properties load the related objects lazily through the session connection on first
' read.
Imports MySql.Data.MySqlClient
Imports System.Data.Common
Imports System.Data

Public Class encuesta_pregunta
    Public Property encuesta_id As Integer
    Public Property pregunta_id As Integer
    ''' <summary>
    ''' Neither the constructor nor CargarFila sets this, so it keeps the default Char unless a
    ''' caller assigns it; only Clone copies it.
    ''' </summary>
    Public Property EstadoFila As Char

    Private _Pregunta As pregunta
    Public Property Pregunta() As pregunta
        Get
            ' The first read caches the object, so changing pregunta_id later does not reload it.
            ' With an id of 0 or less, the result is an empty pregunta and no query runs.
            If _Pregunta Is Nothing Then
                _Pregunta = New pregunta
                If _pregunta_id > 0 Then _Pregunta.FillBypregunta(_pregunta_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Pregunta
        End Get
        Set(ByVal value As pregunta)
            _Pregunta = value
        End Set
    End Property

    Private _Encuesta As encuesta
    Public Property Encuesta() As encuesta
        Get
            ' Lazy load works as in Pregunta: it runs once, is cached, and queries only when
            ' encuesta_id is positive.
            If _Encuesta Is Nothing Then
                _Encuesta = New encuesta
                If _encuesta_id > 0 Then _Encuesta.FillByencuesta(_encuesta_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Encuesta
        End Get
        Set(ByVal value As encuesta)
            _Encuesta = value
        End Set
    End Property

    ''' <summary>
    ''' The columns carry the alias e, so any query that uses CAMPOS must alias the table as e, as
    ''' every SELECT here does.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "e.encuesta_id,e.pregunta_id"
        End Get
    End Property
    ''' <summary>
    ''' Zero ids mean "no related row" to the lazy properties, which then skip the database lookup.
    ''' </summary>
    Public Sub New()
        Me.encuesta_id = 0
        Me.pregunta_id = 0
    End Sub
    ''' <summary>
    ''' Copies the ids and EstadoFila but not the cached related objects, so the clone loads its own
    ''' Pregunta and Encuesta on first access.
    ''' </summary>
    Public Function Clone() As encuesta_pregunta
        Dim P As New encuesta_pregunta
        P.encuesta_id = Me.encuesta_id
        P.pregunta_id = Me.pregunta_id
        P.EstadoFila = Me.EstadoFila
        Return P
    End Function

    ''' <summary>
    ''' Returns every row in the table, or an empty list if the table has none. The data adapter
    ''' opens a closed connection for the fill and closes it again.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of encuesta_pregunta)
        Using Comm As New MySqlCommand
            Dim L As New List(Of encuesta_pregunta), Dt As New DataTable
            Comm.CommandText = "SELECT " & CAMPOS & " FROM encuesta_pregunta e"
            Comm.Connection = _Conexion
            Dim da As New MySqlDataAdapter(Comm)
            da.Fill(Dt)
            CargarLista(Dt, L)
            FillList = L
        End Using
    End Function
    ''' <summary>
    ''' Same flow as FillList, with a parameterised WHERE on pregunta_id; no match gives an empty
    ''' list.
    ''' </summary>
    Public Shared Function FillListByPregunta(pregunta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of encuesta_pregunta)
        Using Comm As New MySqlCommand
            Dim L As New List(Of encuesta_pregunta), Dt As New DataTable
            Comm.CommandText = "SELECT " & CAMPOS & " FROM encuesta_pregunta e" & vbCrLf
            With Comm
                .CommandText &= "WHERE pregunta_id = ?pregunta_id"
                .Parameters.AddWithValue("?pregunta_id", pregunta_id)
                .Connection = _Conexion
            End With
            Dim da As New MySqlDataAdapter(Comm)
            da.Fill(Dt)
            CargarLista(Dt, L)
            FillListByPregunta = L
        End Using
    End Function
    ''' <summary>
    ''' Mirrors FillListByPregunta but filters on encuesta_id.
    ''' </summary>
    Public Shared Function FillListByEncuesta(encuesta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of encuesta_pregunta)
        Using Comm As New MySqlCommand
            Dim L As New List(Of encuesta_pregunta), Dt As New DataTable
            Comm.CommandText = "SELECT " & CAMPOS & " FROM encuesta_pregunta e" & vbCrLf
            With Comm
                .CommandText &= "WHERE encuesta_id = ?encuesta_id"
                .Parameters.AddWithValue("?encuesta_id", encuesta_id)
                .Connection = _Conexion
            End With
            Dim da As New MySqlDataAdapter(Comm)
            da.Fill(Dt)
            CargarLista(Dt, L)
            FillListByEncuesta = L
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given and does not clear it; a table with no rows leaves the list
    ''' unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of encuesta_pregunta))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim I As New encuesta_pregunta
                CargarFila(Fila, I)
                Lista.Add(I)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As encuesta_pregunta)
        ' A DBNull id becomes 0, which the rest of the class reads the same as an unset id.
        If Fila("encuesta_id") IsNot DBNull.Value Then O.encuesta_id = CInt(Fila("encuesta_id")) Else O.encuesta_id = 0
        If Fila("pregunta_id") IsNot DBNull.Value Then O.pregunta_id = CInt(Fila("pregunta_id")) Else O.pregunta_id = 0
    End Sub

    ''' <summary>
    ''' Loads into this instance only the first matching row. If nothing matches, the object keeps
    ''' whatever ids it already had.
    ''' </summary>
    Public Sub FillByencuesta_pregunta(Id As Integer, Id1 As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            Dim Dt As New DataTable
            Comm.CommandText = "SELECT " & CAMPOS & " FROM encuesta_pregunta e WHERE encuesta_id=?encuesta_id AND pregunta_id=?pregunta_id"
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("?encuesta_id", Id)
            Comm.Parameters.AddWithValue("?pregunta_id", Id1)
            Dim dataAdapter As New MySqlDataAdapter(Comm)
            dataAdapter.Fill(Dt)
            If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
        End Using
    End Sub
    ''' <summary>
    ''' Returns the command's LastInsertedId converted to Integer. When the caller supplies a
    ''' transaction, this method neither commits nor rolls back, so the caller must finish it. Any
    ''' failure is rethrown as a plain Exception carrying only the original message.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _input_parameter As New MySqlParameter
        Using MyComm As New MySqlCommand
            Dim Tran As MySqlTransaction
            ' The connection is opened here if closed and left open afterwards, so the caller owns
            ' closing it.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            With MyComm
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO encuesta_pregunta (encuesta_id,pregunta_id) VALUES (?encuesta_id,?pregunta_id)"
                    .Parameters.Add("?encuesta_id", MySqlDbType.UInt24, 5).Value = encuesta_id
                    .Parameters.Add("?pregunta_id", MySqlDbType.Int24, 6).Value = pregunta_id
                    .ExecuteNonQuery()
                    ' Commits only a transaction this method began; a caller's transaction stays
                    ' pending so several writes can be grouped.
                    If _tran Is Nothing Then Tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then
                        ' Rollback is likewise limited to the method's own transaction, leaving
                        ' the caller to decide about theirs.
                        Tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                Return CInt(.LastInsertedId)
            End With
        End Using
    End Function
    ''' <summary>
    ''' Returns True whenever ExecuteNonQuery does not throw, whether or not any row matched the
    ''' WHERE.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _input_parameter As New MySqlParameter
        Using MyComm As New MySqlCommand
            Dim Tran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            With MyComm
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    .CommandText = "UPDATE encuesta_pregunta SET encuesta_id=?encuesta_id,pregunta_id=?pregunta_id WHERE encuesta_id=?encuesta_id AND pregunta_id=?pregunta_id"
                    .Parameters.Add("?encuesta_id", MySqlDbType.UInt24, 5).Value = encuesta_id
                    .Parameters.Add("?pregunta_id", MySqlDbType.Int24, 6).Value = pregunta_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then
                        Tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        End Using
    End Function
    ''' <summary>
    ''' Uses MySQL's INSERT ... ON DUPLICATE KEY UPDATE, so an existing key does not raise a
    ''' duplicate-key error. Transaction handling and error rethrow follow Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _input_parameter As New MySqlParameter
        Using MyComm As New MySqlCommand
            Dim Tran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            With MyComm
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO encuesta_pregunta (encuesta_id,pregunta_id) VALUES (?encuesta_id,?pregunta_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE encuesta_id=?encuesta_id,pregunta_id=?pregunta_id"
                    .Parameters.Add("?encuesta_id", MySqlDbType.UInt24, 5).Value = encuesta_id
                    .Parameters.Add("?pregunta_id", MySqlDbType.Int24, 6).Value = pregunta_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then
                        Tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                If .LastInsertedId > 0 Then encuesta_id = CInt(.LastInsertedId)
                Return CInt(.LastInsertedId)
            End With
        End Using
    End Function
    ''' <summary>
    ''' Deletes only the row matching both current ids and returns True even when none matched. It
    ''' follows the same rules as Insert for opening the connection and committing.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _input_parameter As New MySqlParameter
        Using MyComm As New MySqlCommand
            Dim Tran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            With MyComm
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    .CommandText = "DELETE FROM encuesta_pregunta WHERE encuesta_id=?encuesta_id AND pregunta_id=?pregunta_id"
                    .Parameters.Add("?encuesta_id", MySqlDbType.UInt24, 5).Value = encuesta_id
                    .Parameters.Add("?pregunta_id", MySqlDbType.Int24, 6).Value = pregunta_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then
                        Tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        End Using
    End Function
    ''' <summary>
    ''' Reading this triggers the lazy Encuesta load, so the first access may query the database
    ''' through the session connection.
    ''' </summary>
    Public ReadOnly Property vEncuestaNombre As String
        Get
            Return Me.Encuesta.nombre
        End Get
    End Property
    ''' <summary>
    ''' Triggers the lazy Pregunta load in the same way and returns that object's pregunta text.
    ''' </summary>
    Public ReadOnly Property vPreguntaNombre As String
        Get
            Return Me.Pregunta.pregunta
        End Get
    End Property
End Class
