' Maps rows of the MySQL table producto_stk_conversion to objects, each linking two producto_stk
' records by id: an alta side and a baja side. Read methods build a SELECT over CAMPOS and fill a
' DataTable. CargarLista then creates one instance per row, and CargarFila copies each column,
' replacing DBNull with 0 or the 1900-01-01 sentinel date. The write methods all follow one
' pattern: open the connection if it is closed, and use the caller's transaction or start their
' own. They commit or roll back only a transaction they started. The two related producto_stk
' objects load lazily, through the session connection, on first access.
Imports modFunciones
Imports MySql.Data.MySqlClient

Public Class producto_stk_conversion
    Private _id As Integer
    Private _fechahora As Date
    Private _producto_stk_alta_id As Integer
    Private _producto_stk_baja_id As Integer

        Private _EstadoFila As Char


    ''' <summary>
    ''' Cache for the related producto_stk objects. It stays Nothing until the matching getter first
    ''' runs or a caller assigns a value.
    ''' </summary>
    Private _Producto_stk_alta As producto_stk
    Private _Producto_stk_baja As producto_stk

    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property

    Public Property fechahora() As Date
        Get
            Return _fechahora
        End Get
        Set(ByVal Value As Date)
            _fechahora = Value
        End Set
    End Property

    Public Property producto_stk_alta_id() As Integer
        Get
            Return _producto_stk_alta_id
        End Get
        Set(ByVal Value As Integer)
            _producto_stk_alta_id = Value
        End Set
    End Property

    Public Property producto_stk_baja_id() As Integer
        Get
            Return _producto_stk_baja_id
        End Get
        Set(ByVal Value As Integer)
            _producto_stk_baja_id = Value
        End Set
    End Property

        Public Property EstadoFila() As Char
            Get
                Return _EstadoFila
            End Get
            Set(ByVal Value As Char)
                _EstadoFila = Value
            End Set
        End Property


        ''' <summary>
        ''' On first read, this creates an empty producto_stk and fills it from the database only
        ''' when producto_stk_alta_id is positive, using the session connection rather than any
        ''' connection passed to this class. The result is cached, so changing producto_stk_alta_id
        ''' later does not reload it. Assigning Nothing through the setter makes the next read load
        ''' again from the current id.
        ''' </summary>
        Public Property Producto_stk_alta As producto_stk
        Get
            If _Producto_stk_alta Is Nothing Then
            _Producto_stk_alta = New producto_stk()
            If _producto_stk_alta_id > 0 Then
                _Producto_stk_alta.FillByproducto_stk(_producto_stk_alta_id, ClsVariablesSesion.Instancia.getConn)
            End If

            End If

            Return _Producto_stk_alta
        End Get
        Set(ByVal Value As producto_stk)
            _Producto_stk_alta = Value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy load-and-cache rule as Producto_stk_alta, keyed on producto_stk_baja_id. An id of
    ''' 0 or less leaves an empty, unfilled producto_stk.
    ''' </summary>
    Public Property Producto_stk_baja As producto_stk
        Get
            If _Producto_stk_baja Is Nothing Then
            _Producto_stk_baja = New producto_stk()
            If _producto_stk_baja_id > 0 Then
                _Producto_stk_baja.FillByproducto_stk(_producto_stk_baja_id, ClsVariablesSesion.Instancia.getConn)
            End If

            End If

            Return _Producto_stk_baja
        End Get
        Set(ByVal Value As producto_stk)
            _Producto_stk_baja = Value
        End Set
    End Property


    ''' <summary>
    ''' Every SELECT in this class aliases the table as p to match these prefixes. CargarFila reads
    ''' the result columns by the unprefixed names, so any column added here also needs handling
    ''' there.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "p.id,p.fechahora,p.producto_stk_alta_id,p.producto_stk_baja_id"
        End Get
    End Property

    ''' <summary>
    ''' Defaults double as markers. id 0 means the row is not yet stored, and the 1900-01-01 date
    ''' means no date, which the write methods send as NULL.
    ''' </summary>
    Public Sub New()
        id = 0
        fechahora = "1900-01-01 00:00:00"
        producto_stk_alta_id = 0
        producto_stk_baja_id = 0
    End Sub

    ''' <summary>
    ''' Copies the scalar fields and EstadoFila but not the cached related objects, so the clone's
    ''' Producto_stk_alta and Producto_stk_baja getters load again from the copied ids.
    ''' </summary>
    Public Function Clone() As producto_stk_conversion
        Dim _Inst As New producto_stk_conversion()
        _Inst.id = id
        _Inst.fechahora = fechahora
        _Inst.producto_stk_alta_id = producto_stk_alta_id
        _Inst.producto_stk_baja_id = producto_stk_baja_id

        _Inst.EstadoFila = EstadoFila

        Return _Inst
    End Function
        ''' <summary>
        ''' Returns every row of the table. With no rows the list comes back empty, never Nothing.
        ''' </summary>
        Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of producto_stk_conversion)
            Using Comm As New MySqlCommand()
                Dim Lista As New List(Of producto_stk_conversion)
                Comm.CommandText = "SELECT " & CAMPOS & " FROM producto_stk_conversion p"
                Comm.Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable()
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End Using
        End Function
        Public Shared Function FillListByProducto_stk_baja(ByVal producto_stk_baja_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of producto_stk_conversion)
            Using Comm As New MySqlCommand()
                Dim Lista As New List(Of producto_stk_conversion)
                ' The literal ends with a line break, which separates the table alias from the
                ' WHERE text appended below. Without it the SQL would read "pWHERE".
                Comm.CommandText = "SELECT " & CAMPOS & " FROM producto_stk_conversion p
"
                ' Adding the parameter before the WHERE text is appended is harmless, because
                ' parameters are bound by name only when the command executes.
                Comm.Parameters.AddWithValue("?producto_stk_baja_id", producto_stk_baja_id)
                Comm.CommandText += "WHERE producto_stk_baja_id = ?producto_stk_baja_id"
                Comm.Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable()
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End Using
        End Function

        ''' <summary>
        ''' Mirror of FillListByProducto_stk_baja, filtering on the alta id instead. It returns an
        ''' empty list when nothing matches.
        ''' </summary>
        Public Shared Function FillListByProducto_stk_alta(ByVal producto_stk_alta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of producto_stk_conversion)
            Using Comm As New MySqlCommand()
                Dim Lista As New List(Of producto_stk_conversion)
                Comm.CommandText = "SELECT " & CAMPOS & " FROM producto_stk_conversion p
"
                Comm.Parameters.AddWithValue("?producto_stk_alta_id", producto_stk_alta_id)
                Comm.CommandText += "WHERE producto_stk_alta_id = ?producto_stk_alta_id"
                Comm.Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable()
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End Using
        End Function

        ''' <summary>
        ''' Builds the IN list by joining the integers with commas. For example, ids {3, 7} become
        ''' "IN (3,7)". The values are Integers, so no quoting is needed. An empty input list skips
        ''' the query entirely, which avoids sending an invalid "IN ()", and returns an empty list.
        ''' </summary>
        Public Shared Function FillListByProducto_stk_alta_ids(ByVal producto_stk_alta_ids As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of producto_stk_conversion)
            Using Comm As New MySqlCommand()
                Dim Lista As New List(Of producto_stk_conversion)
                If producto_stk_alta_ids.Count > 0 Then
                    Dim strIds As String = ""
                    For Each IdAlta As Integer In producto_stk_alta_ids
                        strIds = strIds & IdAlta & ","
                    Next
                    ' Removes the trailing comma left by the loop: "3,7," becomes "3,7". Inside
                    ' the Count > 0 branch the string is never empty, so the length check always
                    ' passes.
                    If strIds.Length > 0 Then strIds = strIds.Remove(strIds.Length - 1)

                    With Comm
                        .CommandText = "
SELECT " & CAMPOS & "
FROM producto_stk_conversion p 
WHERE p.producto_stk_alta_id IN (" & strIds & ") "
                        .Connection = _Conexion
                        Dim Da5 As New MySqlDataAdapter(Comm)
                        Dim Dt5 As New DataTable()
                        Da5.Fill(Dt5)
                        CargarLista(Dt5, Lista)
                    End With
                End If
                Return Lista
            End Using
        End Function

        ''' <summary>
        ''' Appends to the caller's list rather than replacing it, one fresh instance per DataTable
        ''' row, in row order.
        ''' </summary>
        Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of producto_stk_conversion))
            If Dt.Rows.Count > 0 Then
                For Each Fila As DataRow In Dt.Rows
                    Dim O As New producto_stk_conversion()
                    producto_stk_conversion.CargarFila(Fila, O)
                    Lista.Add(O)
                Next
            End If
        End Sub


        ''' <summary>
        ''' Each column is mapped independently. A NULL becomes the same default the constructor
        ''' uses, so a NULL-dated row reads back as the 1900-01-01 sentinel. fechahora is converted
        ''' by formatting the value to text and parsing it back with the current culture.
        ''' </summary>
        Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As producto_stk_conversion)
            If Fila("id") IsNot DBNull.Value Then
                O.id = CInt(Fila("id"))
            Else
                O.id = 0
            End If

            If Fila("fechahora") IsNot DBNull.Value Then
                O.fechahora = Date.Parse(Fila("fechahora").ToString())
            Else
                O.fechahora = "1900-01-01 00:00:00"
            End If

            If Fila("producto_stk_alta_id") IsNot DBNull.Value Then
                O.producto_stk_alta_id = CInt(Fila("producto_stk_alta_id"))
            Else
                O.producto_stk_alta_id = 0
            End If

            If Fila("producto_stk_baja_id") IsNot DBNull.Value Then
                O.producto_stk_baja_id = CInt(Fila("producto_stk_baja_id"))
            Else
                O.producto_stk_baja_id = 0
            End If

        End Sub

        ''' <summary>
        ''' Loads the row with the given Id into this instance. If no row matches, nothing is
        ''' assigned and the object keeps its previous field values, including its old id.
        ''' </summary>
        Public Sub FillByproducto_stk_conversion(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
            Using Comm As New MySqlCommand()
                With Comm
                    .CommandText = "SELECT " & CAMPOS & " FROM producto_stk_conversion p WHERE id=?id"
                    .Connection = _Conexion
                    .Parameters.AddWithValue("id", Id)
                    Dim Da1 As New MySqlDataAdapter(Comm)
                    Dim Dt1 As New DataTable()
                    Da1.Fill(Dt1)
                    If Dt1.Rows.Count > 0 Then
                        Dim Fila As DataRow = Dt1.Rows(0)
                        producto_stk_conversion.CargarFila(Fila, Me)
                    End If
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Inserts a new row and lets the database assign the key, since id is not in the column
        ''' list. On success the generated key is stored in id and returned.
        ''' </summary>
        Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
            Dim Param As New MySqlParameter
            Dim Tran As MySqlTransaction
            Using Comm As New MySqlCommand()
                If _Conexion.State = ConnectionState.Closed Then
                    _Conexion.Open()
                End If

                ' Transaction ownership: when the caller passes _tran, this method neither commits
                ' nor rolls back, leaving that to the caller. Only a transaction begun here is
                ' finished here. The connection is opened if needed but never closed by this
                ' method.
                If _tran Is Nothing Then
                    Tran = _Conexion.BeginTransaction()
                Else
                    Tran = _tran
                End If
                Comm.Transaction = Tran

                Comm.Connection = _Conexion
                Try
                    Comm.CommandText = "INSERT INTO producto_stk_conversion (fechahora,producto_stk_alta_id,producto_stk_baja_id) VALUES (?fechahora,?producto_stk_alta_id,?producto_stk_baja_id)"
                    Param = Comm.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                    ' The sentinel date is written as NULL, so a record built with the default
                    ' constructor stores no date rather than 1900-01-01.
                    If fechahora = "1900-01-01 00:00:00" Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = fechahora
                    End If

                    ' UInt32 matches an unsigned key column. A negative id in the object would not
                    ' fit this type.
                    Param = Comm.Parameters.Add("?producto_stk_alta_id", MySqlDbType.UInt32, 10)
                    Param.Value = producto_stk_alta_id

                    Param = Comm.Parameters.Add("?producto_stk_baja_id", MySqlDbType.UInt32, 10)
                    Param.Value = producto_stk_baja_id

                    Comm.ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If
                Catch Ex As Exception
                    If _tran Is Nothing Then
                        Tran.Rollback()
                    End If
                    ' Callers receive a plain Exception carrying only the original message, so
                    ' code catching MySqlException or inspecting an inner exception will not see
                    ' the driver's error here.
                    Throw New Exception(Ex.Message)
                End Try
                ' Reached only after a successful execute, because every failure path above
                ' rethrows. id is therefore updated only when the row was actually inserted.
                id = CInt(Comm.LastInsertedId)
                Return id
            End Using
        End Function

        ''' <summary>
        ''' Writes every field to the row whose key equals id. It returns True whenever no exception
        ''' occurs, including when no row has that id and nothing changes.
        ''' </summary>
        Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
            Dim Param As New MySqlParameter
            Dim Tran As MySqlTransaction
            Using Comm As New MySqlCommand()
                If _Conexion.State = ConnectionState.Closed Then
                    _Conexion.Open()
                End If

                If _tran Is Nothing Then
                    Tran = _Conexion.BeginTransaction()
                Else
                    Tran = _tran
                End If
                Comm.Transaction = Tran

                Comm.Connection = _Conexion
                Try
                    Comm.CommandText = "UPDATE producto_stk_conversion SET fechahora=?fechahora,producto_stk_alta_id=?producto_stk_alta_id,producto_stk_baja_id=?producto_stk_baja_id WHERE id=?id"
                    Param = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    Param.Value = id

                    Param = Comm.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                    ' Same sentinel rule as Insert: 1900-01-01 clears the stored date to NULL.
                    If fechahora = "1900-01-01 00:00:00" Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = fechahora
                    End If

                    Param = Comm.Parameters.Add("?producto_stk_alta_id", MySqlDbType.UInt32, 10)
                    Param.Value = producto_stk_alta_id

                    Param = Comm.Parameters.Add("?producto_stk_baja_id", MySqlDbType.UInt32, 10)
                    Param.Value = producto_stk_baja_id

                    Comm.ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If
                Catch Ex As Exception
                    If _tran Is Nothing Then
                        Tran.Rollback()
                    End If
                    Throw New Exception(Ex.Message)
                End Try
                Return True
            End Using
        End Function

        ''' <summary>
        ''' Upsert. An id of 0 is sent as NULL so auto-increment assigns a new key. A nonzero id
        ''' inserts with that key, or, if the key already exists, the ON DUPLICATE KEY clause
        ''' updates that row's other three columns.
        ''' </summary>
        Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
            Dim Param As New MySqlParameter
            Dim Tran As MySqlTransaction
            Using Comm As New MySqlCommand()
                If _Conexion.State = ConnectionState.Closed Then
                    _Conexion.Open()
                End If

                If _tran Is Nothing Then
                    Tran = _Conexion.BeginTransaction()
                Else
                    Tran = _tran
                End If
                Comm.Transaction = Tran

                Comm.Connection = _Conexion
                Try
                    Comm.CommandText = "INSERT INTO producto_stk_conversion (id,fechahora,producto_stk_alta_id,producto_stk_baja_id) VALUES (?id,?fechahora,?producto_stk_alta_id,?producto_stk_baja_id)
 ON DUPLICATE KEY UPDATE fechahora=?fechahora,producto_stk_alta_id=?producto_stk_alta_id,producto_stk_baja_id=?producto_stk_baja_id"
                    Param = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    ' Sending NULL rather than 0 is what makes a new, unsaved object get a
                    ' generated key instead of inserting or colliding with key 0.
                    If id = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = id
                    End If

                    Param = Comm.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                    If fechahora = "1900-01-01 00:00:00" Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = fechahora
                    End If

                    Param = Comm.Parameters.Add("?producto_stk_alta_id", MySqlDbType.UInt32, 10)
                    Param.Value = producto_stk_alta_id

                    Param = Comm.Parameters.Add("?producto_stk_baja_id", MySqlDbType.UInt32, 10)
                    Param.Value = producto_stk_baja_id

                    Comm.ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If
                Catch Ex As Exception
                    If _tran Is Nothing Then
                        Tran.Rollback()
                    End If
                    Throw New Exception(Ex.Message)
                End Try
                ' id is replaced only when the driver reports a positive inserted id. Otherwise
                ' the current id is kept and returned unchanged.
                If Comm.LastInsertedId > 0 Then
                    id = CInt(Comm.LastInsertedId)
                End If
                Return id
            End Using
        End Function


        ''' <summary>
        ''' Deletes the row whose key equals id. It returns True whenever no exception occurs, even
        ''' if no row matched. The in-memory object, including its id, is left as it was.
        ''' </summary>
        Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
            Dim Param As New MySqlParameter
            Dim Tran As MySqlTransaction
            Using Comm As New MySqlCommand()
                If _Conexion.State = ConnectionState.Closed Then
                    _Conexion.Open()
                End If

                If _tran Is Nothing Then
                    Tran = _Conexion.BeginTransaction()
                Else
                    Tran = _tran
                End If
                Comm.Transaction = Tran

                Comm.Connection = _Conexion
                Try
                    Comm.CommandText = "DELETE FROM producto_stk_conversion WHERE id=?id"
                    ' Bound as UInt32 like the other key parameters. With id 0 the statement
                    ' matches nothing, unless a row with key 0 exists.
                    Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id

                    Comm.ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If
                Catch Ex As Exception
                    If _tran Is Nothing Then
                        Tran.Rollback()
                    End If
                    Throw New Exception(Ex.Message)
                End Try
                Return True
            End Using
        End Function

End Class
