' Maps rows of the trabajo_fornitura table, each pairing a trabajo_precio_id with a fornitura_id,
' to objects over MySQL and writes them back. The shared FillList readers build a SELECT from
' CAMPOS, fill a DataTable through MySqlDataAdapter and pass it to CargarLista, which makes one
' object per row through CargarFila. FillBytrabajo_fornitura reuses CargarFila to load the current
' instance. The Fornitura and Trabajo_precio properties load their related records lazily, through
' the session connection, the first time they are read. Insert, Update, InsertUpdate and Delete
' share one pattern: open the connection if it is closed, run in the caller's transaction or in
' their own, and rethrow failures after rolling back their own transaction.
Imports MySql.Data.MySqlClient

Public Class trabajo_fornitura

    ''' <summary>
    ''' Reads through the Fornitura property, so the first call may query the database through the
    ''' lazy loader below. An empty string is returned only when that property yields Nothing.
    ''' </summary>
    Public ReadOnly Property v_FornituraDescripcion As String
        Get
            If Fornitura IsNot Nothing Then
                Return Fornitura.descripcion
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Like v_FornituraDescripcion, this goes through the lazily loaded Fornitura. When
    ''' fornitura_id is 0, it reads from a new fornitura that was never filled from the database.
    ''' </summary>
    Public ReadOnly Property v_FornituraCosto As Decimal
        Get
            If Fornitura IsNot Nothing Then
                Return Fornitura.costo
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property v_FornituraPrecio As Decimal
        Get
            If Fornitura IsNot Nothing Then
                Return Fornitura.precio
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Loads every row whose trabajo_precio_id is in the given list with a single query. An empty
    ''' list returns an empty result without touching the database. A Nothing list fails at the
    ''' Count check.
    ''' </summary>
    Public Shared Function FillListByTrabajoIds(TrabajoPrecioIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of trabajo_fornitura)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of trabajo_fornitura)
            If TrabajoPrecioIDs.Count > 0 Then
                With cmd
                    ' The ids are joined into the SQL text rather than bound as parameters, so {3,
                    ' 7} gives the clause IN (3,7).
                    Dim idsStr As String = String.Join(",", TrabajoPrecioIDs)
                    .CommandText = "SELECT " & CAMPOS & vbCrLf &
        " FROM trabajo_fornitura t " & vbCrLf &
        " WHERE trabajo_precio_id IN (" & idsStr & ")"

                    .Connection = _Conexion
                    ' Fill opens a closed connection itself and closes it again afterward, so
                    ' callers may pass the connection in either state.
                    Dim Adaptador = New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    Adaptador.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function
    Public Property trabajo_precio_id() As Integer
    Public Property fornitura_id() As Integer
    Public Property EstadoFila() As Char
    Private _Fornitura As fornitura
    ''' <summary>
    ''' Created on first read: a new fornitura is cached every time, but it is filled from the
    ''' session connection only when fornitura_id is positive. The cached object stays even if
    ''' fornitura_id changes later. Assigning Nothing makes the next read load it again.
    ''' </summary>
    Public Property Fornitura() As fornitura
        Get
            If _Fornitura Is Nothing Then
                _Fornitura = New fornitura
                ' _fornitura_id is the backing field of the fornitura_id auto-property, so this
                ' tests the same value.
                If Me._fornitura_id > 0 Then
                    _Fornitura.FillByfornitura(Me._fornitura_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return Me._Fornitura
        End Get
        Set(value As fornitura)
            Me._Fornitura = value
        End Set
    End Property
    Private _Trabajo_precio As trabajo_precio
    ''' <summary>
    ''' Works like Fornitura: it caches a new trabajo_precio and fills it only for a positive
    ''' trabajo_precio_id. It is not refreshed when that id changes unless Nothing is assigned
    ''' first.
    ''' </summary>
    Public Property Trabajo_precio() As trabajo_precio
        Get
            If _Trabajo_precio Is Nothing Then
                _Trabajo_precio = New trabajo_precio
                If Me._trabajo_precio_id > 0 Then
                    _Trabajo_precio.FillBytrabajo_precio(Me._trabajo_precio_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return Me._Trabajo_precio
        End Get
        Set(value As trabajo_precio)
            Me._Trabajo_precio = value
        End Set
    End Property


    ''' <summary>
    ''' Column list shared by every SELECT here. It must name the columns CargarFila reads, and its
    ''' t alias must match the FROM clauses that use it.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "t.trabajo_precio_id,t.fornitura_id"
        End Get
    End Property

    ''' <summary>
    ''' Both ids start at 0, which the lazy loaders treat as having no related record to fetch.
    ''' </summary>
    Sub New()
        Me.trabajo_precio_id = 0
        Me.fornitura_id = 0
    End Sub
    ''' <summary>
    ''' Returns all rows in the table, with no filter or ordering.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of trabajo_fornitura)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of trabajo_fornitura)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM trabajo_fornitura t"
                .Connection = _Conexion
                Dim Adaptador = New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

  
    ''' <summary>
    ''' Returns every pairing for one fornitura, with the id bound as a parameter.
    ''' </summary>
    Public Shared Function FillListByFornitura(ByVal fornitura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of trabajo_fornitura)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of trabajo_fornitura)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM trabajo_fornitura t" & vbCrLf
                .CommandText += "WHERE fornitura_id = ?fornitura_id"
                .Parameters.AddWithValue("?fornitura_id", fornitura_id)
                .Connection = _Conexion
                Dim Adaptador = New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns every pairing for one trabajo_precio, with the id bound as a parameter.
    ''' </summary>
    Public Shared Function FillListByTrabajo_precio(ByVal trabajo_precio_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of trabajo_fornitura)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of trabajo_fornitura)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM trabajo_fornitura t" & vbCrLf
                .CommandText += "WHERE trabajo_precio_id = ?trabajo_precio_id"
                .Parameters.AddWithValue("?trabajo_precio_id", trabajo_precio_id)
                .Connection = _Conexion
                Dim Adaptador = New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends one new object per row to the caller's list, so a list that already has items is
    ''' added to, not replaced. An empty table leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of trabajo_fornitura))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New trabajo_fornitura
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies the two key columns into O and maps DBNull to 0, so a row (12, NULL) gives
    ''' trabajo_precio_id 12 and fornitura_id 0. EstadoFila and the cached related objects are not
    ''' touched.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As trabajo_fornitura)
        If Fila.Item("trabajo_precio_id") IsNot DBNull.Value Then
            O.trabajo_precio_id = CInt(Fila.Item("trabajo_precio_id"))
        Else
            O.trabajo_precio_id = 0
        End If
        If Fila.Item("fornitura_id") IsNot DBNull.Value Then
            O.fornitura_id = CInt(Fila.Item("fornitura_id"))
        Else
            O.fornitura_id = 0
        End If

    End Sub

    ''' <summary>
    ''' Loads the row that matches both keys into this instance. When no row matches, its properties
    ''' keep their current values.
    ''' </summary>
    Public Sub FillBytrabajo_fornitura(ByVal trabajo_precio_id As Integer, ByVal fornitura_id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM trabajo_fornitura t WHERE trabajo_precio_id=?trabajo_precio_id AND fornitura_id=?fornitura_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("trabajo_precio_id", trabajo_precio_id)
                .Parameters.AddWithValue("fornitura_id", fornitura_id)
                Dim Adaptador = New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Copies the two ids and EstadoFila into a new object. The cached Fornitura and Trabajo_precio
    ''' are not copied, so the clone loads its own on first read.
    ''' </summary>
    Public Function Clone() As trabajo_fornitura
        Dim N As New trabajo_fornitura
        With N
            .trabajo_precio_id = Me.trabajo_precio_id
            .fornitura_id = Me.fornitura_id
            .EstadoFila = Me.EstadoFila
        End With
        Return N
    End Function

    ''' <summary>
    ''' Writes both ids as a new row and returns fornitura_id. When _tran is Nothing, the method
    ''' owns a transaction and commits or rolls it back itself. Otherwise it uses the caller's
    ''' transaction and leaves it for the caller to finish.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Parameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand
            ' The connection is opened here when closed and is not closed by this method, so the
            ' caller owns its lifetime.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion

            Try

                cmd.CommandText = "INSERT INTO trabajo_fornitura (trabajo_precio_id,fornitura_id) VALUES (?trabajo_precio_id,?fornitura_id)"
                _Parameter = cmd.Parameters.Add("?trabajo_precio_id", MySqlDbType.UInt32, 10)
                _Parameter.Value = trabajo_precio_id
                _Parameter = cmd.Parameters.Add("?fornitura_id", MySqlDbType.UInt32, 10)
                _Parameter.Value = fornitura_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                ' Only the message is carried into the new exception; the original exception's
                ' type is not kept.
                Throw New Exception(ex.Message)
            End Try
            Return Me.fornitura_id
        End Using

    End Function

    ''' <summary>
    ''' Follows the same connection and transaction rules as Insert. It returns True whenever the
    ''' command runs without an exception, whatever the number of rows affected.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Parameter As New MySqlParameter

        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "UPDATE trabajo_fornitura SET trabajo_precio_id=?trabajo_precio_id WHERE trabajo_precio_id=?trabajo_precio_id"
                _Parameter = cmd.Parameters.Add("?trabajo_precio_id", MySqlDbType.UInt32, 10)
                _Parameter.Value = trabajo_precio_id
                _Parameter = cmd.Parameters.Add("?fornitura_id", MySqlDbType.UInt32, 10)
                _Parameter.Value = fornitura_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserts the pair. If the insert hits a duplicate key, the no-op update
    ''' fornitura_id=fornitura_id runs instead, so the existing row is left as it was rather than
    ''' raising an error. Unlike Insert, this returns trabajo_precio_id.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Parameter As New MySqlParameter

        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "INSERT INTO trabajo_fornitura (trabajo_precio_id,fornitura_id) VALUES (?trabajo_precio_id,?fornitura_id)" & vbCrLf &
                " ON DUPLICATE KEY UPDATE fornitura_id=fornitura_id"
                _Parameter = cmd.Parameters.Add("?trabajo_precio_id", MySqlDbType.UInt32, 10)
                _Parameter.Value = trabajo_precio_id
                _Parameter = cmd.Parameters.Add("?fornitura_id", MySqlDbType.UInt32, 10)
                _Parameter.Value = fornitura_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return Me.trabajo_precio_id
        End Using
    End Function

    ''' <summary>
    ''' Removes the row that matches both ids. It returns True even when no row matched, and uses
    ''' the same transaction handling as Insert.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Parameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM trabajo_fornitura WHERE trabajo_precio_id=?trabajo_precio_id AND fornitura_id=?fornitura_id"
                _Parameter = cmd.Parameters.Add("?trabajo_precio_id", MySqlDbType.UInt32, 10)
                _Parameter.Value = trabajo_precio_id
                _Parameter = cmd.Parameters.Add("?fornitura_id", MySqlDbType.UInt32, 10)
                _Parameter.Value = fornitura_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
End Class
