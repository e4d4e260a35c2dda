' Maps rows of usuario_pto_vta, keyed by the pair pto_vta_id and usuario_id and holding a baja
' bit, to objects and persists them with MySQL commands. That pair selects the row in every
' UPDATE, DELETE and single-row SELECT, while baja is the only column Update and the upsert
' change. The FillList variants differ only in their WHERE clause, and all feed rows through
' CargarLista and CargarFila. Writes use the caller's transaction if given, otherwise they begin
' and commit or roll back their own. Usuario and Pto_vta load related records lazily over the
' session connection.
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports System.Math

Public Class usuario_pto_vta
    Private _pto_vta_id As Integer
    Public Property pto_vta_id() As Integer
        Get
            Return _pto_vta_id
        End Get
        Set(ByVal value As Integer)
            _pto_vta_id = value
        End Set
    End Property

    Private _usuario_id As Integer
    Public Property usuario_id() As Integer
        Get
            Return _usuario_id
        End Get
        Set(ByVal value As Integer)
            _usuario_id = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as a one-bit column and the only non-key value; FillListByBaja filters on it.
    ''' </summary>
    Private _baja As Boolean
    Public Property baja() As Boolean
        Get
            Return _baja
        End Get
        Set(ByVal value As Boolean)
            _baja = value
        End Set
    End Property

    ''' <summary>
    ''' Not touched by any query here; only Clone copies it.
    ''' </summary>
    Private _EstadoFila As Char
    Property EstadoFila() As Char
        Get
            Return _EstadoFila

        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' Filled on first get through FillByUsuario over the shared session connection, then cached.
    ''' With usuario_id 0 it stays a blank usuario and no query runs. Changing usuario_id afterwards
    ''' does not reload it.
    ''' </summary>
    Private _Usuario As usuario
    Public Property Usuario() As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If Me._usuario_id > 0 Then
                    _Usuario.FillByUsuario(_usuario_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Usuario
        End Get
        Set(ByVal value As usuario)
            _Usuario = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy pattern as Usuario: one FillBypto_vta call on first get when pto_vta_id is
    ''' positive, then the cached object is returned.
    ''' </summary>
    Private _Pto_vta As pto_vta
    Public Property Pto_vta() As pto_vta
        Get
            If _Pto_vta Is Nothing Then
                _Pto_vta = New pto_vta
                If Me._pto_vta_id > 0 Then
                    _Pto_vta.FillBypto_vta(_pto_vta_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Pto_vta
        End Get
        Set(ByVal value As pto_vta)
            _Pto_vta = value
        End Set
    End Property

    ''' <summary>
    ''' Columns carry the alias u, matching the FROM usuario_pto_vta u used by every SELECT in this
    ''' class.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "u.pto_vta_id,u.usuario_id,u.baja"
        End Get
    End Property
    Public Sub New()
        pto_vta_id = 0
        usuario_id = 0
        baja = False
    End Sub
    Public Function Clone() As usuario_pto_vta
        Dim _Clon As New usuario_pto_vta
        With Me
            _Clon.pto_vta_id = .pto_vta_id
            _Clon.usuario_id = .usuario_id
            _Clon.baja = .baja
            _Clon.EstadoFila = .EstadoFila

        End With
        Return _Clon
    End Function

    ''' <summary>
    ''' Reads all rows unfiltered and returns a new list, empty when the table has no rows.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of usuario_pto_vta)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of usuario_pto_vta)
            Cmd.CommandText = "SELECT " & usuario_pto_vta.CAMPOS & " FROM usuario_pto_vta u"
            Cmd.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            usuario_pto_vta.CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns every row for one user. The result is empty, never Nothing, when none match, because
    ''' the list is created before the query runs.
    ''' </summary>
    Public Shared Function FillListByUsuario(usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of usuario_pto_vta)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of usuario_pto_vta)
            ' The trailing vbCrLf keeps the alias u separate from the WHERE appended next; without
            ' it the two strings would run together into invalid SQL.
            Cmd.CommandText = "SELECT " & usuario_pto_vta.CAMPOS & " FROM usuario_pto_vta u" & vbCrLf
            Cmd.CommandText += "WHERE usuario_id = ?usuario_id"
            Cmd.Parameters.AddWithValue("?usuario_id", usuario_id)
            Cmd.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            usuario_pto_vta.CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Filters on the bit column. For example, passing False returns only the rows whose baja is 0.
    ''' </summary>
    Public Shared Function FillListByBaja(baja As Boolean, ByRef _Conexion As MySqlConnection) As List(Of usuario_pto_vta)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of usuario_pto_vta)
            Cmd.CommandText = "SELECT " & usuario_pto_vta.CAMPOS & " FROM usuario_pto_vta u" & vbCrLf
            Cmd.CommandText += "WHERE baja = ?baja"
            Cmd.Parameters.AddWithValue("?baja", baja)
            Cmd.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            usuario_pto_vta.CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns every row for one point of sale, with the same empty-list behaviour as
    ''' FillListByUsuario.
    ''' </summary>
    Public Shared Function FillListByPto_vta(pto_vta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of usuario_pto_vta)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of usuario_pto_vta)
            Cmd.CommandText = "SELECT " & usuario_pto_vta.CAMPOS & " FROM usuario_pto_vta u" & vbCrLf
            Cmd.CommandText += "WHERE pto_vta_id = ?pto_vta_id"
            Cmd.Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
            Cmd.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            usuario_pto_vta.CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Adds one object per row to the caller's list, keeping any existing entries.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of usuario_pto_vta))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New usuario_pto_vta
                usuario_pto_vta.CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' NULL columns become 0 for the ids and False for baja. Other values are converted implicitly
    ''' from Object to the property types.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As usuario_pto_vta)
        If Fila("pto_vta_id") IsNot DBNull.Value Then O.pto_vta_id = Fila("pto_vta_id") Else O.pto_vta_id = 0
        If Fila("usuario_id") IsNot DBNull.Value Then O.usuario_id = Fila("usuario_id") Else O.usuario_id = 0
        If Fila("baja") IsNot DBNull.Value Then O.baja = Fila("baja") Else O.baja = False
    End Sub
    ''' <summary>
    ''' The WHERE values come from this object's own pto_vta_id and usuario_id, so both must be set
    ''' before the call. When no row matches, the instance is left unchanged.
    ''' </summary>
    Public Sub FillByusuario_pto_vta(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            Cmd.CommandText = "SELECT " & usuario_pto_vta.CAMPOS & " FROM usuario_pto_vta u WHERE pto_vta_id=?pto_vta_id AND usuario_id=?usuario_id"
            Cmd.Connection = _Conexion
            Cmd.Parameters.AddWithValue("pto_vta_id", pto_vta_id)
            Cmd.Parameters.AddWithValue("usuario_id", usuario_id)
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                usuario_pto_vta.CargarFila(Fila, Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Writes all three columns, so both key parts must be set first. The return value is whatever
    ''' LastInsertedId the driver reports; unlike the other class, it is not stored on this object.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Err As New MySqlParameter
        Using Cmd As New MySqlCommand
            ' Opened here if closed and left open afterwards, so closing it is the caller's job.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            Cmd.Transaction = tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "INSERT INTO usuario_pto_vta (pto_vta_id,usuario_id,baja) VALUES (?pto_vta_id,?usuario_id,?baja)"
                Cmd.Parameters.Add("?pto_vta_id", MySqlDbType.UInt16, 3).Value = pto_vta_id
                Cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10).Value = usuario_id
                Cmd.Parameters.Add("?baja", MySqlDbType.Bit, 1).Value = baja
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' After any owned transaction is rolled back, the error resurfaces as a plain
                ' Exception holding only the original message.
                Throw New Exception(ex.Message)
            End Try
            Return Cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Changes only baja for the current pair. A pair with no row updates nothing yet still returns
    ''' True, since the affected count is ignored.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Err As New MySqlParameter
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            Cmd.Transaction = tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "UPDATE usuario_pto_vta SET baja=?baja WHERE pto_vta_id=?pto_vta_id AND usuario_id=?usuario_id"
                Cmd.Parameters.Add("?pto_vta_id", MySqlDbType.UInt16, 3).Value = pto_vta_id
                Cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10).Value = usuario_id
                Cmd.Parameters.Add("?baja", MySqlDbType.Bit, 1).Value = baja
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Inserts the pair, or sets only baja when the insert hits a duplicate key. For example, if
    ''' (3,12) already exists with baja 0, calling with baja True changes that row to 1 without
    ''' adding a second row. pto_vta_id is overwritten only when LastInsertedId is positive, and
    ''' that value is returned.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Err As New MySqlParameter
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            Cmd.Transaction = tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "INSERT INTO usuario_pto_vta (pto_vta_id,usuario_id,baja) VALUES (?pto_vta_id,?usuario_id,?baja)" & vbCrLf &
                              " ON DUPLICATE KEY UPDATE baja=?baja"

                Cmd.Parameters.Add("?pto_vta_id", MySqlDbType.UInt16, 3).Value = pto_vta_id
                Cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10).Value = usuario_id
                Cmd.Parameters.Add("?baja", MySqlDbType.Bit, 1).Value = baja

                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()

                Throw New Exception(ex.Message)
            End Try
            If Cmd.LastInsertedId > 0 Then pto_vta_id = Cmd.LastInsertedId
            Return Cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Deletes the row matching both key parts. It returns True even when no row matched; errors
    ''' reach the caller as exceptions after any owned transaction is rolled back.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Err As New MySqlParameter
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            Cmd.Transaction = tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "DELETE FROM usuario_pto_vta WHERE pto_vta_id=?pto_vta_id AND usuario_id=?usuario_id"
                Cmd.Parameters.Add("?pto_vta_id", MySqlDbType.UInt16, 3).Value = pto_vta_id
                Cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10).Value = usuario_id

                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()

                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

End Class
