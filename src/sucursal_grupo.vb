' Maps rows of the sucursal_grupo table to objects and writes them back through MySQL commands.
' FillList and FillBysucursal_grupo run a SELECT over the CAMPOS column list and pass each DataRow
' to CargarFila, which turns NULLs into 0 or an empty string. Insert, Update, InsertUpdate and
' Delete share one transaction pattern. Each opens the connection if it is closed and uses the
' caller's transaction when one is passed; otherwise it begins its own and commits or rolls it
' back. The Sucursal and lstSucursal properties resolve related branches lazily from the in-memory
' list in ClsEnumerados.Instancia, not from the database.
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports System.Math

Public Class sucursal_grupo
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property

    Private _sucursal_id As Integer
    Public Property sucursal_id() As Integer
        Get
            Return _sucursal_id
        End Get
        Set(ByVal value As Integer)
            _sucursal_id = value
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

    ''' <summary>
    ''' No query in this class reads or writes this value; only Clone copies it, so it exists purely
    ''' as in-memory state for callers.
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
    ''' Cached after the first get, so later changes to sucursal_id do not refresh it until the
    ''' property is set back to Nothing.
    ''' </summary>
    Private _Sucursal As sucursal
    Public Property Sucursal() As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                ' With no sucursal_id the getter returns the blank sucursal created above.
                ' Otherwise that placeholder is replaced by the lookup result, which is Nothing
                ' when no entry in lst_Sucursal has a matching id.
                If Me._sucursal_id > 0 Then
                    _Sucursal = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = sucursal_id)
                End If
            End If
            Return _Sucursal
        End Get
        Set(ByVal value As sucursal)
            _Sucursal = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the branches whose sucursal_grupo_id equals this group's id. It is built once and
    ''' cached, so if it is read while id is still 0 it stays empty even after Insert later assigns
    ''' an id.
    ''' </summary>
    Private _lstSucursal As List(Of sucursal)
    Public Property lstSucursal() As List(Of sucursal)
        Get

            If _lstSucursal Is Nothing Then
                _lstSucursal = New List(Of sucursal)
                If Me.id > 0 Then
                    Dim lst As List(Of sucursal) = ClsEnumerados.Instancia.lst_Sucursal.FindAll(Function(x) x.sucursal_grupo_id = Me.id)
                    If lst IsNot Nothing Then
                        _lstSucursal = lst
                    End If
                End If
            End If
            Return _lstSucursal
        End Get
        Set(ByVal value As List(Of sucursal))
            _lstSucursal = value
        End Set
    End Property

    ''' <summary>
    ''' Every column carries the alias s, and every SELECT here appends FROM sucursal_grupo s, so
    ''' the alias and those queries must change together.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "s.id,s.sucursal_id,s.nombre"
        End Get
    End Property
    Public Sub New()
        id = id
        sucursal_id = 0
        nombre = ""
    End Sub
    Public Function Clone() As sucursal_grupo
        Dim _Clon As New sucursal_grupo
        With Me
            _Clon.id = .id
            _Clon.sucursal_id = .sucursal_id
            _Clon.nombre = .nombre
            _Clon.EstadoFila = .EstadoFila

        End With
        Return _Clon
    End Function

    ''' <summary>
    ''' Reads every row with no filter. The data adapter opens the connection itself if it finds it
    ''' closed, and returns it to closed afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of sucursal_grupo)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of sucursal_grupo)
            Cmd.CommandText = "SELECT " & sucursal_grupo.CAMPOS & " FROM sucursal_grupo s"
            Cmd.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            sucursal_grupo.CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends one object per row to the caller's list without clearing what is already there; an
    ''' empty table adds nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sucursal_grupo))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New sucursal_grupo
                sucursal_grupo.CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column falls back to a default when the database returns NULL: 0 for the two ids and an
    ''' empty string for nombre. Values are converted from Object by Visual Basic's implicit
    ''' conversion, so a non-numeric id would throw here.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As sucursal_grupo)
        If Fila("id") IsNot DBNull.Value Then O.id = Fila("id") Else O.id = 0
        If Fila("sucursal_id") IsNot DBNull.Value Then O.sucursal_id = Fila("sucursal_id") Else O.sucursal_id = 0
        If Fila("nombre") IsNot DBNull.Value Then O.nombre = Fila("nombre") Else O.nombre = ""
    End Sub
    ''' <summary>
    ''' Loads into this instance. When no row has the given id, every field keeps its current value.
    ''' </summary>
    Public Sub FillBysucursal_grupo(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            Cmd.CommandText = "SELECT " & sucursal_grupo.CAMPOS & " FROM sucursal_grupo s WHERE id=?id"
            Cmd.Connection = _Conexion
            Cmd.Parameters.AddWithValue("id", Id)
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                sucursal_grupo.CargarFila(Fila, Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Only nombre is written, so the new id comes from the table's own key generation. It is read
    ''' back through LastInsertedId into both Me.id and the return value. Without a caller
    ''' transaction the insert commits by itself; with one, commit and rollback are left to the
    ''' caller.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Err As New MySqlParameter
        Using Cmd As New MySqlCommand
            ' The connection is opened here when closed but never closed by this method, so its
            ' lifetime stays with the caller.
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
                Cmd.CommandText = "INSERT INTO sucursal_grupo (nombre) VALUES (?nombre)"
                Cmd.Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5).Value = sucursal_id
                Cmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 80).Value = nombre

                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()

                ' The error is rethrown as a plain Exception carrying only the message, so callers
                ' cannot catch MySqlException specifically after this point.
                Throw New Exception(ex.Message)
            End Try
            Me.id = Cmd.LastInsertedId
            Return Cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Renames the group matched by id. A nonexistent id changes no row but still returns True,
    ''' because the affected-row count is not checked.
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
                Cmd.CommandText = "UPDATE sucursal_grupo SET nombre=?nombre WHERE id=?id"
                Cmd.Parameters.Add("?id", MySqlDbType.UInt16, 3).Value = id

                Cmd.Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5).Value = sucursal_id
                Cmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 80).Value = nombre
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
    ''' Inserts with an explicit id, or renames the row on a duplicate key. For example, with id 7
    ''' already stored, row 7 gets the new nombre and id stays 7. id is replaced only when the
    ''' driver reports a positive LastInsertedId, and the resulting id is returned.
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
                Cmd.CommandText = "INSERT INTO sucursal_grupo (id,nombre) VALUES (?id,?nombre)" & vbCrLf &
                              " ON DUPLICATE KEY UPDATE nombre=?nombre"

                Cmd.Parameters.Add("?id", MySqlDbType.UInt16, 3).Value = id

                Cmd.Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5).Value = sucursal_id
                Cmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 80).Value = nombre
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()

                Throw New Exception(ex.Message)
            End Try
            If Cmd.LastInsertedId > 0 Then id = Cmd.LastInsertedId
            Return id
        End Using
    End Function
    ''' <summary>
    ''' Removes the row keyed by id. Like Update, it returns True whether or not a row was deleted;
    ''' failures surface only as exceptions.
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
                Cmd.CommandText = "DELETE FROM sucursal_grupo WHERE id=?id"
                Cmd.Parameters.Add("?id", MySqlDbType.UInt16, 3).Value = id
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
