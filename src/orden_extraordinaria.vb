' Maps rows of the orden_extraordinaria table, which link an order line to an optional work order
' and an optional material order, to objects and back over MySQL. Shared Fill methods build a
' SELECT from the CAMPOS column list, load it into a DataTable and turn each row into an object
' through CargarLista and CargarFila. Instance methods Insert, Update, InsertUpdate and Delete
' write one object, running inside a caller's transaction when one is passed and otherwise opening
' and settling their own. The Orden_trabajo, Orden_linea and Orden_material properties load their
' related object the first time they are read and cache it.
Imports MySql.Data.MySqlClient
Public Class orden_extraordinaria
    ''' <summary>
    ''' Returns every row whose orden_linea_id is in the given list, using one IN query rather than
    ''' one query per id. The list must not be Nothing, because its Count is read first.
    ''' </summary>
    Public Shared Function FillListByOrdenLineaIds(ByVal OrdenLineaIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_extraordinaria)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of orden_extraordinaria)
            Dim ids As String
            ' An empty list skips the query, so the caller gets an empty list and the database is
            ' never contacted.
            If OrdenLineaIDs.Count > 0 Then
                With Comando
                    For Each OrdenLineaID As Integer In OrdenLineaIDs
                        ids = ids & OrdenLineaID & ","
                    Next
                    ' The loop leaves a trailing comma, which is dropped here; for ids 3 and 7 the
                    ' text builds up as "3,7," and becomes "3,7". The ids are Integers, so the
                    ' joined text holds only digits and commas.
                    ids = ids.Remove(ids.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM orden_extraordinaria o" & vbCrLf &
                        " WHERE orden_linea_id IN (" & ids & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(Comando)
                    Dim Dt As New DataTable
                    da.Fill(Dt)

                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Finds extraordinary rows through their order line's parent order, joining orden_linea and
    ''' orden, so callers can fetch by order id rather than by line id. The comma-joined id list and
    ''' the empty-list shortcut work as in FillListByOrdenLineaIds.
    ''' </summary>
    Public Shared Function FillListByOrdenIds(ByRef _Conexion As MySqlConnection, ByVal OrdenIDs As List(Of Integer), _
                                          Optional proveedor_id As Integer = 0) As List(Of orden_extraordinaria)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of orden_extraordinaria)
            Dim ids As String
            If OrdenIDs.Count > 0 Then
                With Comando
                    For Each OrdenID As Integer In OrdenIDs
                        ids = ids & OrdenID & ","
                    Next
                    ids = ids.Remove(ids.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & vbCrLf &
                        " FROM orden_extraordinaria o" & vbCrLf &
                        " JOIN orden_linea ol ON ol.id=o.orden_linea_id" & vbCrLf &
                        " JOIN orden ord ON ord.id=ol.orden_id" & vbCrLf &
                        " WHERE ord.id IN (" & ids & ")"
                    ' A proveedor_id of 0, the default, means no supplier filter; any other value
                    ' adds an AND condition bound as a parameter.
                    If proveedor_id <> 0 Then
                        .CommandText &= " AND o.proveedor_id=?proveedor_id"
                        .Parameters.AddWithValue("?proveedor_id", proveedor_id)
                    End If
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(Comando)
                    Dim Dt As New DataTable
                    da.Fill(Dt)

                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    Public Property id As Integer
    Public Property orden_linea_id As Integer
    Public Property orden_trabajo_id As Integer
    Public Property orden_material_id As Integer
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Lazily loaded and cached in _Orden_trabajo. If orden_trabajo_id is 0, the getter returns a
    ''' new, empty orden_trabajo without querying. After a load, changing orden_trabajo_id has no
    ''' effect until the property is set to Nothing again. Loading uses the session connection, not
    ''' a connection passed by the caller.
    ''' </summary>
    Public Property Orden_trabajo As orden_trabajo
        Get
            If _Orden_trabajo Is Nothing Then
                _Orden_trabajo = New orden_trabajo
                If _orden_trabajo_id > 0 Then
                    _Orden_trabajo.FillByOrden_trabajo(_orden_trabajo_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Orden_trabajo
        End Get
        Set(value As orden_trabajo)
            _Orden_trabajo = value
        End Set
    End Property
    Dim _Orden_trabajo As orden_trabajo
    ''' <summary>
    ''' Works like Orden_trabajo: cached in _Orden_linea, empty when orden_linea_id is 0, and loaded
    ''' once from the session connection.
    ''' </summary>
    Public Property Orden_linea As orden_linea
        Get
            If _Orden_linea Is Nothing Then
                _Orden_linea = New orden_linea
                If _orden_linea_id > 0 Then
                    _Orden_linea.FillByOrden_linea(_orden_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Orden_linea
        End Get
        Set(value As orden_linea)
            _Orden_linea = value
        End Set
    End Property
    Dim _Orden_linea As orden_linea
    ''' <summary>
    ''' Works like Orden_trabajo: cached in _Orden_material, empty when orden_material_id is 0, and
    ''' loaded once from the session connection.
    ''' </summary>
    Public Property Orden_material As orden_material
        Get
            If _Orden_material Is Nothing Then
                _Orden_material = New orden_material
                If _orden_material_id > 0 Then
                    _Orden_material.FillByorden_material(_orden_material_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Orden_material
        End Get
        Set(value As orden_material)
            _Orden_material = value
        End Set
    End Property
    Dim _Orden_material As orden_material
    ''' <summary>
    ''' Column list shared by every SELECT in this class. Each name is qualified with the alias o,
    ''' so every query must alias the table as o, and CargarFila reads the same four column names
    ''' back.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "o.id,o.orden_linea_id,o.orden_trabajo_id,o.orden_material_id"
        End Get
    End Property
    ''' <summary>
    ''' Zero is used throughout as "no value": the write methods store 0 in orden_trabajo_id or
    ''' orden_material_id as NULL, and CargarFila turns NULL back into 0.
    ''' </summary>
    Public Sub New()
        id = 0
        orden_linea_id = 0
        orden_trabajo_id = 0
        orden_material_id = 0
        EstadoFila = ""
    End Sub
    ''' <summary>
    ''' Loads every row of the table with no filter.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of orden_extraordinaria)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of orden_extraordinaria)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM orden_extraordinaria o"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                da.Fill(Dt)

                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns the rows for one work order, binding the id as a parameter; an id with no rows gives
    ''' an empty list.
    ''' </summary>
    Public Shared Function FillListByOrden_trabajo(ByVal orden_trabajo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_extraordinaria)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of orden_extraordinaria)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM orden_extraordinaria o" & vbCrLf &
                    "WHERE orden_trabajo_id = ?orden_trabajo_id"
                .Parameters.AddWithValue("?orden_trabajo_id", orden_trabajo_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                da.Fill(Dt)

                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns the rows for one order line, binding the id as a parameter; an id with no rows gives
    ''' an empty list.
    ''' </summary>
    Public Shared Function FillListByOrden_linea(ByVal orden_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_extraordinaria)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of orden_extraordinaria)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM orden_extraordinaria o" & vbCrLf &
                    "WHERE orden_linea_id = ?orden_linea_id"
                .Parameters.AddWithValue("?orden_linea_id", orden_linea_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                da.Fill(Dt)

                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns the rows for one material order, binding the id as a parameter; an id with no rows
    ''' gives an empty list.
    ''' </summary>
    Public Shared Function FillListByOrden_material(ByVal orden_material_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_extraordinaria)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of orden_extraordinaria)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM orden_extraordinaria o" & vbCrLf &
                    "WHERE orden_material_id = ?orden_material_id"
                .Parameters.AddWithValue("?orden_material_id", orden_material_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                da.Fill(Dt)

                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Builds one new object per DataTable row and appends it to the caller's list in row order. An
    ''' empty table leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of orden_extraordinaria))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim Buffer As New orden_extraordinaria
                CargarFila(Fila, Buffer)
                Lista.Add(Buffer)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies the four columns into O, turning each database NULL into 0 so that the Integer
    ''' properties always hold a number. EstadoFila is not touched here.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As orden_extraordinaria)
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Fila("orden_linea_id") IsNot DBNull.Value Then
            O.orden_linea_id = Fila("orden_linea_id")
        Else
            O.orden_linea_id = 0
        End If
        If Fila("orden_trabajo_id") IsNot DBNull.Value Then
            O.orden_trabajo_id = Fila("orden_trabajo_id")
        Else
            O.orden_trabajo_id = 0
        End If
        If Fila("orden_material_id") IsNot DBNull.Value Then
            O.orden_material_id = Fila("orden_material_id")
        Else
            O.orden_material_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Fills this instance in place from the row with the given id. When no row matches, the
    ''' current property values are left as they were, so callers cannot tell "not found" from a
    ''' prior state unless they check id.
    ''' </summary>
    Public Sub FillByorden_extraordinaria(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comando As New MySqlCommand
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM orden_extraordinaria o WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Makes a field-by-field copy of the stored values and EstadoFila. The cached related objects
    ''' are not copied, so the clone reloads them lazily on first access.
    ''' </summary>
    Public Function Clone() As orden_extraordinaria
        Dim Buffer As New orden_extraordinaria
        Buffer.id = id
        Buffer.orden_linea_id = orden_linea_id
        Buffer.orden_trabajo_id = orden_trabajo_id
        Buffer.orden_material_id = orden_material_id
        Buffer.EstadoFila = EstadoFila
        Return Buffer
    End Function

    ''' <summary>
    ''' Inserts a new row and lets the database assign its id. The id property is not sent. The new
    ''' id is returned and stored back into id.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        'Devuelve el ID Insertado
        Dim Param As New MySqlParameter
        Dim vTrans As MySqlTransaction
        Using Comando As New MySqlCommand

            ' The connection is opened if it is closed but is never closed here, so the caller
            ' keeps responsibility for it.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            ' Transaction ownership: with no _tran, this method begins, commits and rolls back its
            ' own transaction; with a caller's _tran, it only enlists the command and leaves
            ' commit or rollback to the caller.
            If _tran Is Nothing Then
                vTrans = _Conexion.BeginTransaction
            Else
                vTrans = _tran
            End If

            With Comando
                .Transaction = vTrans
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO orden_extraordinaria " &
                                     "(orden_linea_id,orden_trabajo_id,orden_material_id) VALUES " &
                                     "(?orden_linea_id,?orden_trabajo_id,?orden_material_id)"
                    ' orden_linea_id is written as given, even when it is 0, while the two columns
                    ' below send NULL for 0.
                    Param = .Parameters.Add("?orden_linea_id", MySqlDbType.Int32, 11)
                    Param.Value = orden_linea_id

                    Param = .Parameters.Add("?orden_trabajo_id", MySqlDbType.UInt32, 10)
                    If orden_trabajo_id = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = orden_trabajo_id
                    End If

                    Param = .Parameters.Add("?orden_material_id", MySqlDbType.Int32, 11)
                    If orden_material_id = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = orden_material_id
                    End If

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        vTrans.Commit()
                    End If

                Catch ex As Exception
                    ' On failure, only a transaction this method began is rolled back. The error
                    ' is then rethrown as a new Exception carrying just the original message.
                    If _tran Is Nothing Then
                        vTrans.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                ' LastInsertedId is read after the commit and written to the backing field of id,
                ' so the object now holds the database identity of its row.
                _id = .LastInsertedId
                Return .LastInsertedId
            End With
        End Using
    End Function

    ''' <summary>
    ''' Overwrites the three link columns of the row matching id, with the same 0-to-NULL rule as
    ''' Insert. It returns True whenever no exception is raised, even if no row has that id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Dim vTrans As MySqlTransaction
        Using Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                vTrans = _Conexion.BeginTransaction
            Else
                vTrans = _tran
            End If

            With Comando
                .Transaction = vTrans
                .Connection = _Conexion
                Try
                    .CommandText = "UPDATE orden_extraordinaria" &
                                    " SET orden_linea_id=?orden_linea_id," &
                                    "orden_trabajo_id=?orden_trabajo_id," &
                                    "orden_material_id=?orden_material_id" &
                                    " WHERE id=?id"
                    Param = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    Param.Value = id

                    Param = .Parameters.Add("?orden_linea_id", MySqlDbType.Int32, 11)
                    Param.Value = orden_linea_id

                    Param = .Parameters.Add("?orden_trabajo_id", MySqlDbType.UInt32, 10)
                    If orden_trabajo_id = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = orden_trabajo_id
                    End If

                    Param = .Parameters.Add("?orden_material_id", MySqlDbType.Int32, 11)
                    If orden_material_id = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = orden_material_id
                    End If

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        vTrans.Commit()
                    End If

                Catch ex As Exception
                    If _tran Is Nothing Then
                        vTrans.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try

                Return True
            End With
        End Using
    End Function

    ''' <summary>
    ''' Upsert. It sends id along with the other columns, and if a row with that key already exists,
    ''' ON DUPLICATE KEY UPDATE rewrites the three link columns instead of failing. Transactions and
    ''' NULL mapping work as in Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        'Devuelve el ID Insertado
        Dim Param As New MySqlParameter
        Dim vTrans As MySqlTransaction
        Using Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                vTrans = _Conexion.BeginTransaction
            Else
                vTrans = _tran
            End If

            With Comando
                .Transaction = vTrans
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO orden_extraordinaria " &
                                     "(id,orden_linea_id,orden_trabajo_id,orden_material_id) VALUES " &
                                     "(?id,?orden_linea_id,?orden_trabajo_id,?orden_material_id)" & vbCrLf &
                                     " ON DUPLICATE KEY UPDATE orden_linea_id=?orden_linea_id,orden_trabajo_id=?orden_trabajo_id,orden_material_id=?orden_material_id"
                    Param = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    Param.Value = id

                    Param = .Parameters.Add("?orden_linea_id", MySqlDbType.Int32, 11)
                    Param.Value = orden_linea_id

                    Param = .Parameters.Add("?orden_trabajo_id", MySqlDbType.UInt32, 10)
                    If orden_trabajo_id = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = orden_trabajo_id
                    End If

                    Param = .Parameters.Add("?orden_material_id", MySqlDbType.Int32, 11)
                    If orden_material_id = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = orden_material_id
                    End If

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        vTrans.Commit()
                    End If

                Catch ex As Exception
                    If _tran Is Nothing Then
                        vTrans.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try

                ' id is replaced only when the command reports a positive LastInsertedId.
                ' Otherwise the id already on the object is kept and returned.
                If .LastInsertedId > 0 Then
                    id = .LastInsertedId
                End If

                Return id
            End With
        End Using
    End Function

    ''' <summary>
    ''' Deletes the row whose key equals id. Transactions work as in Insert. It returns True unless
    ''' an exception occurs, whether or not a row was removed. The object itself, including its id,
    ''' is left unchanged.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Dim vTrans As MySqlTransaction
        Using Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                vTrans = _Conexion.BeginTransaction
            Else
                vTrans = _tran
            End If

            With Comando
                .Transaction = vTrans
                .Connection = _Conexion
                Try
                    .CommandText = "DELETE FROM orden_extraordinaria" &
                                    " WHERE id=?id"
                    .Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        vTrans.Commit()
                    End If

                Catch ex As Exception
                    If _tran Is Nothing Then
                        vTrans.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try

                Return True
            End With
        End Using
    End Function

End Class
