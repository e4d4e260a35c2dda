' Maps rows of the comision_sucursal table, each pairing a comision id with a sucursal id, to
' objects and back. Reads go through one of the FillList methods, which fill a DataTable using the
' shared CAMPOS column list and pass it to CargarLista, which builds one object per row through
' CargarFila. Each write runs a single statement inside either the caller's transaction or one
' opened here, and commits or rolls back only a transaction it started itself. The Sucursal and
' Comision properties resolve the ids lazily against the cached lists in ClsEnumerados.Instancia,
' so they only find entries present in those lists.
Imports MySql.Data.MySqlClient
Imports MySql.Data.Types
Imports System.Security.Cryptography

Public Class comision_sucursal
    Private _comision_id As Integer
    Public Property comision_id() As Integer
        Get
            Return _comision_id
        End Get
        Set(ByVal _Val As Integer)
            _comision_id = _Val
        End Set
    End Property
    Private _sucursal_id As Integer
    Public Property sucursal_id() As Integer
        Get
            Return _sucursal_id
        End Get
        Set(ByVal _Val As Integer)
            _sucursal_id = _Val
        End Set
    End Property
    ''' <summary>
    ''' EstadoFila is never written to or read from the database here; Clone is the only method in
    ''' this class that copies it.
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
    ''' <summary>
    ''' Every SELECT here uses this list with table alias c, while CargarFila reads the columns by
    ''' their bare names comision_id and sucursal_id, so a column added here also needs reading
    ''' there.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "c.comision_id,c.sucursal_id"
        End Get
    End Property
    Private _Sucursal As sucursal
    Public Property Sucursal() As sucursal
        Get
            ' The lookup runs only while nothing is cached: the getter first stores a new empty
            ' sucursal, then swaps in the list entry whose id matches sucursal_id. It therefore
            ' never returns Nothing, even after the setter assigns Nothing, and changing
            ' sucursal_id after the first read does not refresh the cached object.
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                If sucursal_id > 0 Then
                    Dim Lista As sucursal = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = sucursal_id)
                    If Lista IsNot Nothing Then
                        _Sucursal = Lista
                    End If
                End If
            End If
            Return _Sucursal
        End Get
        Set(ByVal Val As sucursal)
            _Sucursal = Val
        End Set
    End Property

    Private _Comision As comision
    Public Property Comision() As comision
        Get
            ' Unlike Sucursal, no placeholder is created, so this returns Nothing when comision_id
            ' is 0 or has no match, and the search repeats on every read until a match is cached.
            If _Comision Is Nothing Then
                If comision_id > 0 Then
                    Dim Lista As comision = ClsEnumerados.Instancia.lstComision.Find(Function(x) x.id = comision_id)
                    If Lista IsNot Nothing Then
                        _Comision = Lista
                    End If
                End If
            End If
            Return _Comision
        End Get
        Set(ByVal Val As comision)
            _Comision = Val
        End Set
    End Property

    Public Sub New()
        comision_id = 0
        sucursal_id = 0
    End Sub
    ''' <summary>
    ''' Copies only the two ids and EstadoFila; the cached Sucursal and Comision objects are not
    ''' carried over, so the copy resolves them again on first access.
    ''' </summary>
    Public Function Clone() As comision_sucursal
        Dim p As New comision_sucursal
        p.comision_id = comision_id
        p.sucursal_id = sucursal_id
        p.EstadoFila = EstadoFila
        Return p
    End Function
    ''' <summary>
    ''' Loads every row of the table. The data adapter opens the connection itself if it is closed,
    ''' and an empty table yields an empty list rather than Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of comision_sucursal)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of comision_sucursal)
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM comision_sucursal c"
            Cmd.Connection = _Conexion

            Dim da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)

            CargarLista(Dt, Lista)

            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list passed in rather than creating one, so callers must supply an existing
    ''' list; rows are added in the table's order.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of comision_sucursal))
        If Dt.Rows.Count > 0 Then
            For Each Rw As DataRow In Dt.Rows
                Dim c As New comision_sucursal
                CargarFila(Rw, c)
                Lista.Add(c)
            Next
        End If
    End Sub
    ''' <summary>
    ''' A NULL in either column becomes 0, which the Sucursal and Comision getters treat as no
    ''' lookup. Non-null values go through CInt, so a value outside the Integer range throws.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As comision_sucursal)

        If Fila.Item("comision_id") IsNot DBNull.Value Then
            O.comision_id = CInt(Fila.Item("comision_id"))
        Else
            O.comision_id = 0
        End If
        If Fila.Item("sucursal_id") IsNot DBNull.Value Then
            O.sucursal_id = CInt(Fila.Item("sucursal_id"))
        Else
            O.sucursal_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Filters by the comision_id and sucursal_id already set on this object. If no row matches,
    ''' the fields keep their current values; otherwise the first row is copied back into this
    ''' instance.
    ''' </summary>
    Public Sub FillBycomision_sucursal(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM comision_sucursal c WHERE comision_id=?comision_id AND sucursal_id=?sucursal_id"
            Cmd.Connection = _Conexion
            Cmd.Parameters.AddWithValue("comision_id", comision_id)
            Cmd.Parameters.AddWithValue("sucursal_id", sucursal_id)
            Dim da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    Public Shared Function FillListBySucursal(ByVal sucursal_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comision_sucursal)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of comision_sucursal)
            ' The literal ends with a line break, which keeps the appended WHERE from running into
            ' the alias; without it the text would read "comision_sucursal cWHERE".
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM comision_sucursal c
"
            Cmd.CommandText &= "WHERE sucursal_id=?sucursal_id"
            Cmd.Parameters.AddWithValue("?sucursal_id", sucursal_id)
            Cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)

            CargarLista(Dt, Lista)

            Return Lista
        End Using
    End Function
    Public Shared Function FillListByComision(ByVal comision_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comision_sucursal)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of comision_sucursal)
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM comision_sucursal c
"
            Cmd.CommandText &= "WHERE  comision_id=?comision_id"
            Cmd.Parameters.AddWithValue("?comision_id", comision_id)
            Cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)

            CargarLista(Dt, Lista)

            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Opens the connection if needed and leaves it open afterwards. Returns cmd.LastInsertedId
    ''' converted with CInt once the statement has run.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim par As New MySqlParameter
        Using cmd As New MySqlCommand
            Dim tran As MySqlTransaction

            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If

            ' When the caller passes a transaction, this method neither commits nor rolls it back,
            ' so several writes can be grouped and the caller decides the outcome; otherwise a
            ' private transaction wraps just this statement.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try

                cmd.CommandText = "INSERT INTO comision_sucursal (comision_id,sucursal_id) VALUES (?comision_id,?sucursal_id)"

                cmd.Parameters.Add("?comision_id", MySqlDbType.UInt16, 3).Value = comision_id

                cmd.Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5).Value = sucursal_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                ' The caught exception is replaced by a plain Exception carrying only its message,
                ' so callers cannot catch by driver error type here.
                Throw New Exception(ex.Message)
            End Try
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Follows the same open, transaction and error pattern as Insert and returns True whenever no
    ''' exception is raised, regardless of how many rows were affected.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim par As New MySqlParameter
        Using cmd As New MySqlCommand
            Dim tran As MySqlTransaction

            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "UPDATE comision_sucursal SET comision_id=?comision_id, sucursal_id=?sucursal_id WHERE comision_id=?comision_id AND sucursal_id=?sucursal_id"

                cmd.Parameters.Add("?comision_id", MySqlDbType.UInt16, 3).Value = comision_id

                cmd.Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5).Value = sucursal_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function


    ''' <summary>
    ''' On a duplicate key, MySQL sets sucursal_id to the inserted value instead of failing, so
    ''' calling this for an existing pair does not throw.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim par As New MySqlParameter
        Using cmd As New MySqlCommand
            Dim tran As MySqlTransaction

            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "INSERT INTO comision_sucursal (comision_id,sucursal_id) VALUES (?comision_id,?sucursal_id)
 ON DUPLICATE KEY UPDATE sucursal_id=VALUES(sucursal_id)"

                cmd.Parameters.Add("?comision_id", MySqlDbType.UInt16, 3).Value = comision_id

                cmd.Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5).Value = sucursal_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' A positive LastInsertedId is copied into comision_id, overwriting the value used in
            ' the statement; a 0 leaves comision_id unchanged. Either way the value is returned.
            If cmd.LastInsertedId > 0 Then
                comision_id = CInt(cmd.LastInsertedId)
            End If
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Removes only the row matching both current ids; like Update, it returns True even when no
    ''' row matched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim par As New MySqlParameter
        Using cmd As New MySqlCommand
            Dim tran As MySqlTransaction

            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "DELETE FROM comision_sucursal WHERE comision_id=?comision_id AND sucursal_id=?sucursal_id"

                cmd.Parameters.Add("?comision_id", MySqlDbType.UInt16, 3).Value = comision_id

                cmd.Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5).Value = sucursal_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Reads nombre through the Sucursal property, which never returns Nothing, so an unresolved
    ''' sucursal_id yields the nombre of a newly created sucursal instead of an error.
    ''' </summary>
    Public ReadOnly Property v_SucursalNombre As String
        Get
            Dim ItemCliente As sucursal = Sucursal
            Return ItemCliente.nombre
        End Get
    End Property
End Class
