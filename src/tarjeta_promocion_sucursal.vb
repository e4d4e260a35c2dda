' Maps rows of the MySQL table tarjeta_promocion_sucursal, each pairing a sucursal_id with a
' tarjeta_promocion_id, to objects of this class and writes them back. The read methods build a
' SELECT from CAMPOS, fill a DataTable through a MySqlDataAdapter, and hand it to CargarLista,
' which makes one object per row through CargarFila. Insert, Update, InsertUpdate and Delete
' follow one pattern: open the connection if it is closed, use the caller's transaction or start
' their own, and commit or roll back only a transaction they started. The related sucursal and
' tarjeta_promocion objects load lazily on first access, using the session connection.
Imports MySql.Data.MySqlClient

Public Class tarjeta_promocion_sucursal

    Public Property sucursal_id As Integer

    Public Property tarjeta_promocion_id As Integer


    ''' <summary>
    ''' EstadoFila is not read or written by any database method here; only Clone copies it.
    ''' </summary>
    Public Property EstadoFila As Char


    ''' <summary>
    ''' Cache for the related sucursal, filled on the first Get unless a value is assigned first
    ''' through Set.
    ''' </summary>
    Dim _Sucursal As sucursal
    Public Property Sucursal() As sucursal
        Get

            ' The first Get creates an empty sucursal and loads it only when sucursal_id > 0. That
            ' instance is cached either way, so with id 0 an empty object is kept, and a later
            ' change to sucursal_id (say 0 to 4) does not reload it.
            If IsNothing(_Sucursal) Then
                _Sucursal = New sucursal
                If Me._sucursal_id > 0 Then
                    _Sucursal.FillBysucursal(Me._sucursal_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Sucursal
        End Get
        Set(value As sucursal)
            _Sucursal = value
        End Set
    End Property

    Dim _Tarjeta_promocion As tarjeta_promocion
    Public Property Tarjeta_promocion() As tarjeta_promocion
        Get

            ' Same lazy rule as Sucursal: it loads only for an id > 0 and caches the result, so a
            ' later id change is not reflected until a new instance is set.
            If IsNothing(_Tarjeta_promocion) Then
                _Tarjeta_promocion = New tarjeta_promocion
                If Me._tarjeta_promocion_id > 0 Then
                    _Tarjeta_promocion.FillBytarjeta_promocion(Me._tarjeta_promocion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Tarjeta_promocion
        End Get
        Set(value As tarjeta_promocion)
            _Tarjeta_promocion = value
        End Set
    End Property

    ''' <summary>
    ''' Both ids start at 0, which the lazy getters treat as "nothing to load".
    ''' </summary>
    Sub New()

        Me.sucursal_id = 0

        Me.tarjeta_promocion_id = 0


    End Sub
    ''' <summary>
    ''' The columns are prefixed with alias t, so every query using CAMPOS must alias the table as
    ''' t.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get

            Return "t.sucursal_id,t.tarjeta_promocion_id"
        End Get
    End Property

    ''' <summary>
    ''' Returns every row in the table; an empty table gives an empty list, never Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_promocion_sucursal)
        Using Comm As New MySqlCommand
            Dim _Retorno As New List(Of tarjeta_promocion_sucursal)
            Comm.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_promocion_sucursal t"
            Comm.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, _Retorno)
            FillList = _Retorno
        End Using
    End Function
    Public Shared Function FillListBySucursal(ByVal sucursal_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_promocion_sucursal)
        Using Comm As New MySqlCommand
            Dim _Retorno As New List(Of tarjeta_promocion_sucursal)
            ' The literal ends in a line break, which separates the alias t from the appended
            ' WHERE; without it the text would read "tWHERE".
            Comm.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_promocion_sucursal t
"
            Comm.CommandText += "WHERE sucursal_id = ?sucursal_id"
            ' The id is bound as a parameter rather than concatenated into the SQL text.
            Comm.Parameters.AddWithValue("?sucursal_id", sucursal_id)
            Comm.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, _Retorno)
            FillListBySucursal = _Retorno
        End Using
    End Function
    ''' <summary>
    ''' Same flow as FillListBySucursal, filtered on the promotion id instead.
    ''' </summary>
    Public Shared Function FillListByTarjeta_promocion(ByVal tarjeta_promocion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_promocion_sucursal)
        Using Comm As New MySqlCommand
            Dim _Retorno As New List(Of tarjeta_promocion_sucursal)
            Comm.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_promocion_sucursal t
"
            Comm.CommandText += "WHERE tarjeta_promocion_id = ?tarjeta_promocion_id"
            Comm.Parameters.AddWithValue("?tarjeta_promocion_id", tarjeta_promocion_id)
            Comm.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, _Retorno)
            FillListByTarjeta_promocion = _Retorno
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given and does not clear it first, so rows add to whatever the
    ''' caller's list already holds.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_promocion_sucursal))
        If Dt.Rows.Count > 0 Then
            Dim tr As DataRow
            For Each tr In Dt.Rows
                Dim NuevoTarjeta_promocion_Sucursal As New tarjeta_promocion_sucursal
                CargarFila(tr, NuevoTarjeta_promocion_Sucursal)
                Lista.Add(NuevoTarjeta_promocion_Sucursal)
            Next
        End If

    End Sub
    ''' <summary>
    ''' A DBNull column becomes 0, matching the "not set" value the constructor uses; non-null
    ''' values convert implicitly to Integer on assignment.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_promocion_sucursal)

        If Fila("sucursal_id") IsNot DBNull.Value Then
            O.sucursal_id = Fila("sucursal_id")
        Else
            O.sucursal_id = 0
        End If
        If Fila("tarjeta_promocion_id") IsNot DBNull.Value Then
            O.tarjeta_promocion_id = Fila("tarjeta_promocion_id")
        Else
            O.tarjeta_promocion_id = 0
        End If

    End Sub


    ''' <summary>
    ''' Filters on sucursal_id only and loads the first row returned. With no match the object keeps
    ''' its current values, and with several matches the query has no ORDER BY to fix which row
    ''' comes first.
    ''' </summary>
    Public Sub FillBytarjeta_promocion_sucursal(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            Comm.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_promocion_sucursal t WHERE sucursal_id=?id"
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("id", Id)
            Dim Da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using

    End Sub


    ''' <summary>
    ''' Copies the ids and EstadoFila but not the cached related objects, so the clone loads its own
    ''' on first access.
    ''' </summary>
    Public Function Clone() As tarjeta_promocion_sucursal
        Clone = New tarjeta_promocion_sucursal
        Clone.sucursal_id = Me.sucursal_id
        Clone.tarjeta_promocion_id = Me.tarjeta_promocion_id

        Clone.EstadoFila = Me.EstadoFila
    End Function

    ''' <summary>
    ''' Opens the connection when it is closed but does not close it, so the connection stays owned
    ''' by the caller.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim max As New MySqlParameter
        Using Comm As New MySqlCommand
            Dim tran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            ' Without a caller transaction the method starts and finishes its own; with one,
            ' commit and rollback are left to the caller.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "INSERT INTO tarjeta_promocion_sucursal (sucursal_id,tarjeta_promocion_id) VALUES (?sucursal_id,?tarjeta_promocion_id)"
                Comm.Parameters.Add("?sucursal_id", MySqlDbType.Int32, 5).Value = Me.sucursal_id
                Comm.Parameters.Add("?tarjeta_promocion_id", MySqlDbType.Int32, 5).Value = Me.tarjeta_promocion_id

                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                ' Callers receive a plain Exception carrying only the original message, not the
                ' original exception type.
                Throw New Exception(ex.Message)
            End Try

            ' When the connector reports a positive last inserted id, it overwrites sucursal_id.
            ' The return value is that id as reported, so a report of 0 leaves sucursal_id
            ' unchanged and returns 0.
            If Comm.LastInsertedId > 0 Then
                Me.sucursal_id = Comm.LastInsertedId
            End If
            Return Comm.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Returns True whenever no exception is thrown, whether or not any row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim max As New MySqlParameter
        Using Comm As New MySqlCommand
            Dim tran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try
                ' Both the SET and the WHERE of this statement use the sucursal_id parameter.
                Comm.CommandText = "UPDATE tarjeta_promocion_sucursal SET sucursal_id=?sucursal_id WHERE sucursal_id=?sucursal_id"
                Comm.Parameters.Add("?sucursal_id", MySqlDbType.Int32, 5).Value = Me.sucursal_id
                Comm.Parameters.Add("?tarjeta_promocion_id", MySqlDbType.Int32, 5).Value = Me.tarjeta_promocion_id

                Comm.ExecuteNonQuery()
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
    ''' Upsert: when the insert collides with an existing key, that row's tarjeta_promocion_id is
    ''' set to this object's value instead of the insert failing.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim max As New MySqlParameter
        Using Comm As New MySqlCommand
            Dim tran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "INSERT INTO tarjeta_promocion_sucursal (sucursal_id,tarjeta_promocion_id) VALUES (?sucursal_id,?tarjeta_promocion_id)
 ON DUPLICATE KEY UPDATE tarjeta_promocion_id=?tarjeta_promocion_id"
                Comm.Parameters.Add("?sucursal_id", MySqlDbType.Int32, 5).Value = Me.sucursal_id
                Comm.Parameters.Add("?tarjeta_promocion_id", MySqlDbType.Int32, 5).Value = Me.tarjeta_promocion_id

                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            ' Same id handling as Insert: a positive last inserted id replaces sucursal_id and is
            ' returned.
            If Comm.LastInsertedId > 0 Then
                Me.sucursal_id = Comm.LastInsertedId
            End If
            Return Comm.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Deletes only the row matching both ids, and returns True even when no row matched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim max As New MySqlParameter
        Using Comm As New MySqlCommand
            Dim tran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "DELETE FROM tarjeta_promocion_sucursal WHERE sucursal_id=?sucursal_id AND tarjeta_promocion_id=?tarjeta_promocion_id"
                Comm.Parameters.Add("?sucursal_id", MySqlDbType.Int32, 5).Value = Me.sucursal_id
                Comm.Parameters.Add("?tarjeta_promocion_id", MySqlDbType.Int32, 5).Value = Me.tarjeta_promocion_id

                Comm.ExecuteNonQuery()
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
End Class
