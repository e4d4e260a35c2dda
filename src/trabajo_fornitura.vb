' Maps rows of the trabajo_fornitura table, each pairing a trabajo_precio_id with a fornitura_id,
' to objects and writes them back through MySQL. The shared Fill methods select the CAMPOS
' columns, fill a DataTable through a MySqlDataAdapter and turn each row into an object through
' CargarLista and CargarFila. Insert, Update, InsertUpdate and Delete share one pattern: they open
' a closed connection, then either join the caller's transaction or begin, commit and roll back
' their own. The Fornitura and Trabajo_precio properties load their related records lazily on
' first read, using the session connection rather than one passed in.
Imports MySql.Data.MySqlClient

Public Class trabajo_fornitura
    Private _trabajo_precio_id As Integer
    Private _fornitura_id As Integer
    Private _EstadoFila As Char
    ''' <summary>
    ''' Cache for the lazily loaded related records; Nothing until the first read or an explicit
    ''' set.
    ''' </summary>
    Private _Fornitura As fornitura
    Private _Trabajo_precio As trabajo_precio

    ''' <summary>
    ''' Reads through the Fornitura getter, so the first access can run a database query; with no
    ''' related record it yields an empty string.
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
    ''' Like v_FornituraDescripcion, the first access goes through the lazy Fornitura getter; with
    ''' no related record it yields 0.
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

    Property trabajo_precio_id As Integer
        Set(value As Integer)
            _trabajo_precio_id = value
        End Set
        Get
            Return _trabajo_precio_id
        End Get
    End Property

    Property fornitura_id As Integer
        Set(value As Integer)
            _fornitura_id = value
        End Set
        Get
            Return _fornitura_id
        End Get
    End Property

    ''' <summary>
    ''' Holds a row-state marker set by callers; the constructor leaves it at the default Char, and
    ''' Clone copies it.
    ''' </summary>
    Property EstadoFila As Char
        Set(value As Char)
            _EstadoFila = value
        End Set
        Get
            Return _EstadoFila
        End Get
    End Property

    ''' <summary>
    ''' On the first read with nothing cached, creates a fornitura and fills it only when
    ''' fornitura_id is positive, so an id of 0 gives an empty, cached fornitura. The cache is not
    ''' refreshed when fornitura_id changes later; assigning Nothing makes the next read load again.
    ''' </summary>
    Property Fornitura As fornitura
        Set(value As fornitura)
            _Fornitura = value
        End Set
        Get
            If _Fornitura Is Nothing Then
                _Fornitura = New fornitura
                If _fornitura_id > 0 Then
                    ' Uses the session-wide connection from ClsVariablesSesion, not a connection
                    ' supplied by the caller.
                    _Fornitura.FillByfornitura(_fornitura_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Fornitura
        End Get
    End Property

    ''' <summary>
    ''' Same lazy pattern as Fornitura: a positive trabajo_precio_id triggers FillBytrabajo_precio,
    ''' otherwise an empty trabajo_precio is cached and returned.
    ''' </summary>
    Property Trabajo_precio As trabajo_precio
        Set(value As trabajo_precio)
            _Trabajo_precio = value
        End Set
        Get
            If _Trabajo_precio Is Nothing Then
                _Trabajo_precio = New trabajo_precio
                If _trabajo_precio_id > 0 Then
                    _Trabajo_precio.FillBytrabajo_precio(_trabajo_precio_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Trabajo_precio
        End Get
    End Property

    ''' <summary>
    ''' The columns carry the alias t, so every query that uses CAMPOS must alias the table as t.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "t.trabajo_precio_id,t.fornitura_id"
        End Get
    End Property

    Sub New()

        ' Valores por defecto
        Me.trabajo_precio_id = 0
        Me.fornitura_id = 0

    End Sub

    Public Shared Function FillListByTrabajoIds(ByVal TrabajoPrecioIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of trabajo_fornitura)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of trabajo_fornitura)
            ' An empty id list returns an empty list without running a query, which also keeps the
            ' SQL from ending in an empty "IN ()".
            If TrabajoPrecioIDs.Count > 0 Then
                With cmd
                    ' The ids are joined as text, so {3, 7} gives "3,7" and the clause becomes IN
                    ' (3,7); because the list holds integers, the text holds only digits, minus
                    ' signs and commas.
                    Dim qIds = String.Join(",", TrabajoPrecioIDs)
                    .CommandText =
                "SELECT " & CAMPOS & "
 FROM trabajo_fornitura t 
 WHERE trabajo_precio_id IN (" & qIds & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable()
                    da.Fill(Dt)
                    CargarLista(Dt, lista)
                End With
            End If
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Returns every row of the table with no filter.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of trabajo_fornitura)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of trabajo_fornitura)
            With cmd
                .CommandText =
                "SELECT " & CAMPOS & " FROM trabajo_fornitura t"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function

    Public Shared Function FillListByFornitura(ByVal fornitura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of trabajo_fornitura)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of trabajo_fornitura)
            With cmd
                ' The line break inside the literal keeps the FROM clause apart from the WHERE
                ' clause that is appended next.
                .CommandText = "SELECT " & CAMPOS & " FROM trabajo_fornitura t
"
                .CommandText &= "WHERE fornitura_id = ?fornitura_id"
                .Parameters.AddWithValue("?fornitura_id", fornitura_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function

    Public Shared Function FillListByTrabajo_precio(ByVal trabajo_precio_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of trabajo_fornitura)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of trabajo_fornitura)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM trabajo_fornitura t
"
                .CommandText &= "WHERE trabajo_precio_id = ?trabajo_precio_id"
                .Parameters.AddWithValue("?trabajo_precio_id", trabajo_precio_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list passed in rather than replacing it, so existing items stay; an empty
    ''' table leaves the list as it was.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of trabajo_fornitura))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim OFila As New trabajo_fornitura
                CargarFila(Fila, OFila)
                Lista.Add(OFila)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As trabajo_fornitura)

        ' The DBNull check comes first because CInt throws on DBNull.Value.
        If Fila("trabajo_precio_id") IsNot System.DBNull.Value Then
            O.trabajo_precio_id = CInt(Fila("trabajo_precio_id"))
        Else
            ' Nothing assigned to an Integer becomes 0, so a null id reads as 0, which the lazy
            ' properties treat as having no related record.
            O.trabajo_precio_id = Nothing
        End If
        If Fila("fornitura_id") IsNot System.DBNull.Value Then
            O.fornitura_id = CInt(Fila("fornitura_id"))
        Else
            O.fornitura_id = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Fills this instance from the first row that matches both ids; when no row matches, the
    ''' current field values are kept.
    ''' </summary>
    Sub FillBytrabajo_fornitura(ByVal trabajo_precio_id As Integer, ByVal fornitura_id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM trabajo_fornitura t WHERE trabajo_precio_id=?trabajo_precio_id AND fornitura_id=?fornitura_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("trabajo_precio_id", trabajo_precio_id)
                .Parameters.AddWithValue("fornitura_id", fornitura_id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub


    ''' <summary>
    ''' Copies only the two ids and EstadoFila; the cached related objects are not copied, so the
    ''' clone loads them again lazily on first access.
    ''' </summary>
    Public Function Clone() As trabajo_fornitura
        Dim NuevainstanciaDeClase As New trabajo_fornitura
        NuevainstanciaDeClase.trabajo_precio_id = Me.trabajo_precio_id
        NuevainstanciaDeClase.fornitura_id = Me.fornitura_id
        NuevainstanciaDeClase.EstadoFila = Me.EstadoFila
        Return NuevainstanciaDeClase
    End Function

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim p As New MySqlParameter
        Using cmd As New MySqlCommand
            ' Opens the connection when it is closed and leaves it open afterwards; closing it is
            ' up to the caller.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            Dim tran As MySqlTransaction
            ' With no transaction supplied, this method owns one and settles it itself; with a
            ' supplied one, the caller stays responsible for commit or rollback.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            With cmd
                .Transaction = tran
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO trabajo_fornitura (trabajo_precio_id,fornitura_id) VALUES (?trabajo_precio_id,?fornitura_id)"
                    .Parameters.Add("?trabajo_precio_id", MySqlDbType.UInt32, 10).Value = Me.trabajo_precio_id
                    .Parameters.Add("?fornitura_id", MySqlDbType.UInt32, 10).Value = Me.fornitura_id
                    .ExecuteNonQuery()
                    ' Commits only a transaction begun here, so work inside a caller's transaction
                    ' stays pending until the caller commits.
                    If _tran Is Nothing Then
                        tran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        tran.Rollback()
                    End If
                    ' The error is rethrown as a plain Exception carrying only the message, so
                    ' callers cannot catch it by MySqlException type.
                    Throw New Exception(ex.Message)
                End Try
            End With

            ' Returns this object's fornitura_id as set before the call; the insert itself does
            ' not supply a key.
            Return fornitura_id
        End Using
    End Function

    ''' <summary>
    ''' Uses the same connection and transaction handling as Insert, and returns True whenever no
    ''' exception was thrown.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim p As New MySqlParameter
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            With cmd
                .Transaction = tran
                .Connection = _Conexion
                Try
                    .CommandText = "UPDATE trabajo_fornitura SET trabajo_precio_id=?trabajo_precio_id WHERE trabajo_precio_id=?trabajo_precio_id"
                    .Parameters.Add("?trabajo_precio_id", MySqlDbType.UInt32, 10).Value = Me.trabajo_precio_id
                    .Parameters.Add("?fornitura_id", MySqlDbType.UInt32, 10).Value = Me.fornitura_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        tran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
            End With

            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserts the pair, and when a row with the same key already exists it leaves that row
    ''' unchanged instead of raising a duplicate key error.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim p As New MySqlParameter
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            With cmd
                .Transaction = tran
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO trabajo_fornitura (trabajo_precio_id,fornitura_id) VALUES (?trabajo_precio_id,?fornitura_id)
 ON DUPLICATE KEY UPDATE fornitura_id=fornitura_id"
                    .Parameters.Add("?trabajo_precio_id", MySqlDbType.UInt32, 10).Value = Me.trabajo_precio_id
                    .Parameters.Add("?fornitura_id", MySqlDbType.UInt32, 10).Value = Me.fornitura_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        tran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
            End With

            ' Returns this object's trabajo_precio_id, in both the insert and the duplicate case.
            Return trabajo_precio_id
        End Using
    End Function


    ''' <summary>
    ''' Deletes the row that matches both ids of this object; it uses the same transaction handling
    ''' as Insert.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim p As New MySqlParameter
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            With cmd
                .Transaction = tran
                .Connection = _Conexion
                Try
                    .CommandText = "DELETE FROM trabajo_fornitura WHERE trabajo_precio_id=?trabajo_precio_id AND fornitura_id=?fornitura_id"
                    .Parameters.Add("?trabajo_precio_id", MySqlDbType.UInt32, 10).Value = Me.trabajo_precio_id
                    .Parameters.Add("?fornitura_id", MySqlDbType.UInt32, 10).Value = Me.fornitura_id
                    ' The affected row count is not read, so the method returns True even when no
                    ' row matched.
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        tran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
            End With

            Return True
        End Using
    End Function

End Class
