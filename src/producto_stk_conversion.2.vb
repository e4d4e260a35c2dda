' Maps rows of the producto_stk_conversion table to objects and writes them back, with each object
' pairing an alta stock record and a baja stock record by their ids. The shared FillList methods
' run a SELECT over the CAMPOS columns, fill a DataTable and hand it to CargarLista, which builds
' one object per row through CargarFila. The instance methods Insert, Update, InsertUpdate and
' Delete share one pattern: open the connection if it is closed, then either use the caller's
' transaction or start and finish their own. The date 1900-01-01 00:00:00 stands for "no date": it
' is written to the database as NULL, and CargarFila turns NULL back into it.
Imports MySql.Data.MySqlClient
Public Class producto_stk_conversion
    Public Property id As Integer
    Public Property fechahora As Date
    Public Property producto_stk_alta_id As Integer
    Public Property producto_stk_baja_id As Integer

    ''' <summary>
    ''' Row-state marker that is never read from or written to the database. Only Clone copies it.
    ''' </summary>
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Cache for the lazily loaded alta record. Once filled it is not reloaded, so changing
    ''' producto_stk_alta_id afterwards has no effect on it until the property is set to Nothing.
    ''' </summary>
    Private _Producto_stk_alta As producto_stk
    Public Property Producto_stk_alta() As producto_stk
        Get
            ' _producto_stk_alta_id is the compiler-generated backing field of
            ' producto_stk_alta_id. An id of 0 or less yields an empty producto_stk with no
            ' database query.
            If _Producto_stk_alta Is Nothing Then
                _Producto_stk_alta = New producto_stk
                If _producto_stk_alta_id > 0 Then
                    ' Reads the record through the session's shared connection, not through any
                    ' connection passed to this class's other methods.
                    _Producto_stk_alta.FillByproducto_stk(_producto_stk_alta_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If

            Return _Producto_stk_alta
        End Get
        Set(ByVal value As producto_stk)
            _Producto_stk_alta = value
        End Set
    End Property
    Private _Producto_stk_baja As producto_stk
    Public Property Producto_stk_baja() As producto_stk
        Get
            ' Same lazy pattern as Producto_stk_alta, keyed by producto_stk_baja_id.
            If _Producto_stk_baja Is Nothing Then
                _Producto_stk_baja = New producto_stk
                If _producto_stk_baja_id > 0 Then
                    _Producto_stk_baja.FillByproducto_stk(_producto_stk_baja_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If

            Return _Producto_stk_baja
        End Get
        Set(ByVal value As producto_stk)
            _Producto_stk_baja = value
        End Set
    End Property

    Public Sub New()
        id = 0
        ' This sentinel is compared against in Insert, Update and InsertUpdate to send NULL, so a
        ' new object with no date set stores a NULL fechahora.
        fechahora = "1900-01-01 00:00:00"
        producto_stk_alta_id = 0
        producto_stk_baja_id = 0
    End Sub

    ''' <summary>
    ''' The columns are qualified with the alias p, so every query that uses this list must name the
    ''' table as p.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "p.id,p.fechahora,p.producto_stk_alta_id,p.producto_stk_baja_id"
        End Get
    End Property

    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila. The cached related objects are not copied, so
    ''' the clone loads them again on first access.
    ''' </summary>
    Public Function Clone() As producto_stk_conversion
        Dim Nuevo As New producto_stk_conversion
        With Nuevo
            .id = id
            .fechahora = fechahora
            .producto_stk_alta_id = producto_stk_alta_id
            .producto_stk_baja_id = producto_stk_baja_id
            .EstadoFila = EstadoFila
        End With
        Return Nuevo
    End Function

    ''' <summary>
    ''' Returns every row of the table with no filter. An empty table gives an empty list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of producto_stk_conversion)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of producto_stk_conversion)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & _
                                " FROM producto_stk_conversion p"

                .Connection = _Conexion

                Dim Dt As New DataTable
                Dim Da As New MySqlDataAdapter(Cmd)
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByProducto_stk_baja(ByVal producto_stk_baja_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of producto_stk_conversion)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of producto_stk_conversion)
            With Cmd
                ' The vbCrLf is the only separator before the appended WHERE, which has no leading
                ' space. Without it the table alias and WHERE would run together.
                .CommandText = "SELECT " & CAMPOS & _
                " FROM producto_stk_conversion p" & _
                vbCrLf
                .CommandText &= "WHERE producto_stk_baja_id = ?producto_stk_baja_id"
                .Parameters.AddWithValue("?producto_stk_baja_id", producto_stk_baja_id)
                .Connection = _Conexion

                Dim Dt As New DataTable
                Dim Da As New MySqlDataAdapter(Cmd)
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByProducto_stk_alta(ByVal producto_stk_alta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of producto_stk_conversion)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of producto_stk_conversion)
            With Cmd
                ' Same shape as FillListByProducto_stk_baja, with the filter on the alta id
                ' instead.
                .CommandText = "SELECT " & CAMPOS & _
                " FROM producto_stk_conversion p" & _
                vbCrLf
                .CommandText &= "WHERE producto_stk_alta_id = ?producto_stk_alta_id"
                .Parameters.AddWithValue("?producto_stk_alta_id", producto_stk_alta_id)
                .Connection = _Conexion

                Dim Dt As New DataTable
                Dim Da As New MySqlDataAdapter(Cmd)
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Matches any of several alta ids with a single IN query. An empty list returns an empty
    ''' result without touching the database.
    ''' </summary>
    Public Shared Function FillListByProducto_stk_alta_ids(ByVal producto_stk_alta_ids As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of producto_stk_conversion)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of producto_stk_conversion)
            If producto_stk_alta_ids.Count > 0 Then
                Dim CadIn As String = ""
                ' The ids are integers, so the list is written straight into the SQL text rather
                ' than passed as parameters. For example, {3, 7} builds "3,7," and the trailing
                ' comma is then removed to give "IN (3,7)".
                For Each IdAlta As Integer In producto_stk_alta_ids
                    CadIn &= IdAlta & ","
                Next
                If CadIn.Length > 0 Then CadIn = CadIn.Remove(CadIn.Length - 1)
                With Cmd
                    .CommandText = vbCrLf & "SELECT " & CAMPOS & vbCrLf & _
                                    "FROM producto_stk_conversion p " & vbCrLf & _
                                    "WHERE p.producto_stk_alta_id IN (" & CadIn & ") "

                    .Connection = _Conexion

                    Dim Dt As New DataTable
                    Dim Da As New MySqlDataAdapter(Cmd)
                    Da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list it is given rather than replacing it, one object per row in table order.
    ''' A table with no rows leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of producto_stk_conversion))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New producto_stk_conversion
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Fills O from one row, turning each DBNull into the same defaults the constructor uses: 0 for
    ''' ids and the 1900 sentinel for fechahora. Save methods later treat that sentinel as NULL
    ''' again.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As producto_stk_conversion)
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Fila("fechahora") IsNot DBNull.Value Then
            ' The value is converted to text and then parsed back, so the result depends on
            ' Date.Parse reading the provider's text form of the date.
            O.fechahora = Date.Parse(Fila("fechahora").ToString)
        Else
            O.fechahora = "1900-01-01 00:00:00"
        End If
        If Fila("producto_stk_alta_id") IsNot DBNull.Value Then
            O.producto_stk_alta_id = Fila("producto_stk_alta_id")
        Else
            O.producto_stk_alta_id = 0
        End If
        If Fila("producto_stk_baja_id") IsNot DBNull.Value Then
            O.producto_stk_baja_id = Fila("producto_stk_baja_id")
        Else
            O.producto_stk_baja_id = 0
        End If

    End Sub

    ''' <summary>
    ''' Loads a single row into this instance by id. When no row matches, every field keeps its
    ''' current value.
    ''' </summary>
    Public Sub FillByproducto_stk_conversion(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & _
                    " FROM producto_stk_conversion p WHERE id=?id"
                .Connection = _Conexion
                ' The parameter is added as "id" without the ? prefix, while the SQL refers to
                ' ?id.
                .Parameters.AddWithValue("id", Id)
                Dim Dt As New DataTable
                Dim Da As New MySqlDataAdapter(Cmd)
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Returns the new auto-increment id and also stores it in id. When the caller passes a
    ''' transaction, this method neither commits nor rolls back, so the caller must finish it.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim P As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            ' A closed connection is opened here and is not closed by this method. It stays open
            ' for the caller.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            With Cmd
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO producto_stk_conversion (fechahora,producto_stk_alta_id,producto_stk_baja_id) VALUES (?fechahora,?producto_stk_alta_id,?producto_stk_baja_id)"

                    ' id is left out of the column list so the database assigns it.
                    P = .Parameters.Add("?fechahora", MySqlDbType.Datetime, 0)
                    If fechahora = "1900-01-01 00:00:00" Then
                        P.Value = DBNull.Value
                    Else
                        P.Value = fechahora
                    End If
                    P = .Parameters.Add("?producto_stk_alta_id", MySqlDbType.UInt32, 10)
                    P.Value = producto_stk_alta_id
                    P = .Parameters.Add("?producto_stk_baja_id", MySqlDbType.UInt32, 10)
                    P.Value = producto_stk_baja_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        Tran.Rollback()
                    End If
                    ' Only the message of the original error is rethrown, and only after the
                    ' method's own transaction, if any, has been rolled back.
                    Throw New Exception(ex.Message)
                End Try
                ' Read after the Try block, so this runs only when the insert succeeded.
                id = .LastInsertedId
                Return id
            End With
        End Using
    End Function
    ''' <summary>
    ''' Overwrites all three columns of the row whose key equals id. It returns True whenever no
    ''' exception occurs, even if no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim P As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            With Cmd
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    .CommandText = "UPDATE producto_stk_conversion SET fechahora=?fechahora,producto_stk_alta_id=?producto_stk_alta_id,producto_stk_baja_id=?producto_stk_baja_id WHERE id=?id"
                    P = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    P.Value = id
                    P = .Parameters.Add("?fechahora", MySqlDbType.Datetime, 0)
                    If fechahora = "1900-01-01 00:00:00" Then
                        P.Value = DBNull.Value
                    Else
                        P.Value = fechahora
                    End If
                    P = .Parameters.Add("?producto_stk_alta_id", MySqlDbType.UInt32, 10)
                    P.Value = producto_stk_alta_id
                    P = .Parameters.Add("?producto_stk_baja_id", MySqlDbType.UInt32, 10)
                    P.Value = producto_stk_baja_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If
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
    ''' Upsert by primary key. With id = 0 it sends NULL, which lets the database assign a new id.
    ''' With a nonzero id it inserts that id, or, if that id already exists, updates its three
    ''' columns.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim P As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            With Cmd
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO producto_stk_conversion (id,fechahora,producto_stk_alta_id,producto_stk_baja_id) VALUES (?id,?fechahora,?producto_stk_alta_id,?producto_stk_baja_id)" & vbCrLf & _
                     " ON DUPLICATE KEY UPDATE fechahora=?fechahora,producto_stk_alta_id=?producto_stk_alta_id,producto_stk_baja_id=?producto_stk_baja_id"
                    P = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    If id = 0 Then
                        P.Value = DBNull.Value
                    Else
                        P.Value = id
                    End If
                    P = .Parameters.Add("?fechahora", MySqlDbType.Datetime, 0)
                    If fechahora = "1900-01-01 00:00:00" Then
                        P.Value = DBNull.Value
                    Else
                        P.Value = fechahora
                    End If
                    P = .Parameters.Add("?producto_stk_alta_id", MySqlDbType.UInt32, 10)
                    P.Value = producto_stk_alta_id
                    P = .Parameters.Add("?producto_stk_baja_id", MySqlDbType.UInt32, 10)
                    P.Value = producto_stk_baja_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        Tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                ' LastInsertedId is only taken when positive. If the row already existed and was
                ' only updated, id keeps its value. For example, id 12 stays 12 after updating row
                ' 12.
                If .LastInsertedId > 0 Then
                    id = .LastInsertedId
                End If
                Return id
            End With
        End Using
    End Function
    ''' <summary>
    ''' Deletes the row whose key equals id and returns True unless the command throws. The object's
    ''' fields, including id, are left as they were.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim P As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            With Cmd
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    .CommandText = "DELETE FROM producto_stk_conversion WHERE id=?id"
                    P = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    P.Value = id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If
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
End Class
