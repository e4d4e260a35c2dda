' Maps rows of the orden_extraordinaria table to objects that tie an order line to an optional
' work order and an optional material record, and writes them back. The shared FillList methods
' build a SELECT over the CAMPOS column list, fill a DataTable, and pass it to CargarLista, which
' turns each row into an object through CargarFila. The instance methods Insert, Update,
' InsertUpdate and Delete share one pattern: open the connection if needed, use the caller's
' transaction or start their own, run one parameterized statement, and commit or roll back only
' the transaction they started. The related order line, work order and material objects are loaded
' lazily on first access through the session connection.
Imports MySql.Data.MySqlClient
Public Class orden_extraordinaria
    ''' <summary>
    ''' Returns every row whose orden_linea_id is in the given list, in a single query. An empty
    ''' list returns an empty list without touching the database.
    ''' </summary>
    Public Shared Function FillListByOrdenLineaIds(OrdenLineaIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_extraordinaria)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of orden_extraordinaria)
            ' This guard matters: with no ids, sqlIds stays empty, so Remove(-1) would throw and
            ' "IN ()" would not be valid SQL.
            If OrdenLineaIDs.Count > 0 Then
                With Comm
                    Dim sqlIds As String
                    sqlIds = ""
                    ' Builds a comma-separated id list. For example, {3, 7, 12} gives "3,7,12,",
                    ' and the next step trims the trailing comma to "3,7,12".
                    For Each OrdenLineaID As Integer In OrdenLineaIDs
                        sqlIds = sqlIds & OrdenLineaID & ","
                    Next
                    sqlIds = sqlIds.Remove(sqlIds.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM orden_extraordinaria o
 WHERE orden_linea_id IN (" & sqlIds & ")"
                    .Connection = _Conexion
                    Dim DAd As New MySqlDataAdapter(Comm)
                    Dim Dt As New DataTable
                    DAd.Fill(Dt)
                    ' CargarLista appends to Lista, which is new here, so the result holds only
                    ' this query's rows.
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns the rows that belong to any of the given orders. It reaches them through orden_linea
    ''' to orden, because orden_extraordinaria stores only the line id. A proveedor_id of 0 means no
    ''' supplier filter.
    ''' </summary>
    Public Shared Function FillListByOrdenIds(ByRef _Conexion As MySqlConnection, OrdenIDs As List(Of Integer),
                                              Optional proveedor_id As Integer = 0) As List(Of orden_extraordinaria)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of orden_extraordinaria)
            ' With an empty OrdenIDs, the method returns an empty list and runs no query, which
            ' avoids trimming an empty string and emitting "IN ()".
            If OrdenIDs.Count > 0 Then
                With Comm
                    Dim sqlIds As String
                    sqlIds = ""
                    For Each OrdenID As Integer In OrdenIDs
                        sqlIds = sqlIds & OrdenID & ","
                    Next
                    sqlIds = sqlIds.Remove(sqlIds.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & "
 FROM orden_extraordinaria o
 JOIN orden_linea ol ON ol.id=o.orden_linea_id
 JOIN orden ord ON ord.id=ol.orden_id
 WHERE ord.id IN (" & sqlIds & ")"
                    ' The supplier condition is appended after the IN list, so it is combined with
                    ' it by AND. Only a nonzero proveedor_id adds the condition and its parameter.
                    If proveedor_id <> 0 Then
                        .CommandText &= " AND o.proveedor_id=?proveedor_id"
                        .Parameters.AddWithValue("?proveedor_id", proveedor_id)
                    End If

                    .Connection = _Conexion
                    Dim DAd As New MySqlDataAdapter(Comm)
                    Dim Dt As New DataTable
                    DAd.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Backing fields for the table columns. A value of 0 stands for "no reference", matching the
    ''' NULL-to-0 mapping in CargarFila and the 0-to-NULL mapping in the write methods.
    ''' </summary>
    Private _id As Integer
    Private _orden_linea_id As Integer
    Private _orden_trabajo_id As Integer
    Private _orden_material_id As Integer
    ''' <summary>
    ''' EstadoFila is not part of CAMPOS and is never read from or written to the database. It
    ''' starts as Chr(0) and is only carried in memory and copied by Clone.
    ''' </summary>
    Private _EstadoFila As Char

    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property

    Public Property orden_linea_id() As Integer
        Get
            Return _orden_linea_id
        End Get
        Set(value As Integer)
            _orden_linea_id = value
        End Set
    End Property

    Public Property orden_trabajo_id() As Integer
        Get
            Return _orden_trabajo_id
        End Get
        Set(value As Integer)
            _orden_trabajo_id = value
        End Set
    End Property

    Public Property orden_material_id() As Integer
        Get
            Return _orden_material_id
        End Get
        Set(value As Integer)
            _orden_material_id = value
        End Set
    End Property

    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' Cached work order for orden_trabajo_id, created on first read.
    ''' </summary>
    Private _Orden_trabajo As orden_trabajo
    Public Property Orden_trabajo() As orden_trabajo
        Get
            ' The first read always creates an object. It queries the database only when
            ' orden_trabajo_id is positive, so an id of 0 yields an empty orden_trabajo rather
            ' than Nothing. Later reads return the cached instance even if orden_trabajo_id has
            ' since changed; assigning Nothing forces a reload.
            If _Orden_trabajo Is Nothing Then
                _Orden_trabajo = New orden_trabajo
                ' This uses the session connection, not any connection passed to the Fill or write
                ' methods of this class.
                If _orden_trabajo_id > 0 Then _Orden_trabajo.FillByOrden_trabajo(_orden_trabajo_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Orden_trabajo
        End Get
        Set(value As orden_trabajo)
            _Orden_trabajo = value
        End Set
    End Property

    Private _Orden_linea As orden_linea
    Public Property Orden_linea() As orden_linea
        Get
            ' Same lazy pattern as Orden_trabajo: create an empty orden_linea and fill it only for
            ' a positive orden_linea_id, then cache it.
            If _Orden_linea Is Nothing Then
                _Orden_linea = New orden_linea
                If _orden_linea_id > 0 Then _Orden_linea.FillByOrden_linea(_orden_linea_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Orden_linea
        End Get
        Set(value As orden_linea)
            _Orden_linea = value
        End Set
    End Property

    Private _Orden_material As orden_material
    Public Property Orden_material() As orden_material
        Get
            ' Same lazy pattern for the material record: an empty object when orden_material_id is
            ' 0 or negative, otherwise filled once and then cached.
            If _Orden_material Is Nothing Then
                _Orden_material = New orden_material
                If _orden_material_id > 0 Then _Orden_material.FillByorden_material(_orden_material_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Orden_material
        End Get
        Set(value As orden_material)
            _Orden_material = value
        End Set
    End Property

    ''' <summary>
    ''' Column list shared by every SELECT in this class. It uses the alias "o", so each query must
    ''' name the table as "orden_extraordinaria o". The names must match the column keys that
    ''' CargarFila reads.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "o.id,o.orden_linea_id,o.orden_trabajo_id,o.orden_material_id"
        End Get
    End Property

    ''' <summary>
    ''' All ids start at 0, which the write methods treat as "no reference" for the work order and
    ''' material columns.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.orden_linea_id = 0
        Me.orden_trabajo_id = 0
        Me.orden_material_id = 0
        Me.EstadoFila = Chr(0)
    End Sub

    ''' <summary>
    ''' Loads the whole table with no filter and no ordering.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of orden_extraordinaria)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of orden_extraordinaria)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM orden_extraordinaria o"
                .Connection = _Conexion
                Dim DAd As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                DAd.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns the rows that point to one work order. A missing match gives an empty list.
    ''' </summary>
    Public Shared Function FillListByOrden_trabajo(ByVal orden_trabajo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_extraordinaria)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of orden_extraordinaria)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM orden_extraordinaria o
"
                ' The newline inside the previous string literal is the only whitespace between
                ' the alias "o" and WHERE. Removing it would produce "oWHERE".
                .CommandText &= "WHERE orden_trabajo_id = ?orden_trabajo_id"
                .Parameters.AddWithValue("?orden_trabajo_id", orden_trabajo_id)
                .Connection = _Conexion
                Dim DAd As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                DAd.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns the rows for a single order line. It is the one-id form of FillListByOrdenLineaIds,
    ''' but passes the id as a parameter.
    ''' </summary>
    Public Shared Function FillListByOrden_linea(ByVal orden_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_extraordinaria)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of orden_extraordinaria)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM orden_extraordinaria o
"
                .CommandText &= "WHERE orden_linea_id = ?orden_linea_id"
                .Parameters.AddWithValue("?orden_linea_id", orden_linea_id)
                .Connection = _Conexion
                Dim DAd As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                DAd.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns the rows that point to one material record. A material id of 0 will not match rows
    ''' stored with NULL, because the write methods store 0 as NULL.
    ''' </summary>
    Public Shared Function FillListByOrden_material(ByVal orden_material_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_extraordinaria)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of orden_extraordinaria)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM orden_extraordinaria o
"
                .CommandText &= "WHERE orden_material_id = ?orden_material_id"
                .Parameters.AddWithValue("?orden_material_id", orden_material_id)
                .Connection = _Conexion
                Dim DAd As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                DAd.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends one new object per DataRow, in the table's row order. An empty table leaves Lista
    ''' unchanged, and existing entries are never removed.
    ''' </summary>
    Private Overloads Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of orden_extraordinaria))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim o As New orden_extraordinaria
                CargarFila(Fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies the four id columns from a row into O, turning DBNull into 0. So a NULL work order or
    ''' material reference written by Insert reads back as 0, and Insert, Update and InsertUpdate
    ''' turn that 0 back into NULL. EstadoFila and the cached related objects are not touched.
    ''' </summary>
    Private Overloads Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As orden_extraordinaria)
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
    ''' Loads one row by primary key into this instance. If no row has that id, every field keeps
    ''' its current value, so callers cannot tell "not found" from an unchanged object by the return
    ''' alone.
    ''' </summary>
    Public Sub FillByorden_extraordinaria(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM orden_extraordinaria o WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim DAd As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                DAd.Fill(Dt)
                ' Only the first row is used; id is the key, so at most one row is expected.
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Copies the scalar fields, including EstadoFila, into a new instance. The cached related
    ''' objects are not copied, so the clone reloads them lazily on first access.
    ''' </summary>
    Public Function Clone() As orden_extraordinaria
        Dim o As New orden_extraordinaria
        With o
            .id = Me.id
            .orden_linea_id = Me.orden_linea_id
            .orden_trabajo_id = Me.orden_trabajo_id
            .orden_material_id = Me.orden_material_id
            .EstadoFila = Me.EstadoFila
        End With
        Return o
    End Function

    ''' <summary>
    ''' Inserts a new row and stores the generated key in id, which is also returned. The id field
    ''' itself is not written; the database assigns the key. If _tran is supplied, the caller owns
    ''' commit and rollback; otherwise a local transaction is committed here. The connection is
    ''' opened if needed but never closed.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection,
                           Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Parameter As New MySqlParameter
        Using Comm As New MySqlCommand
            Try
                If _Conexion.State <> ConnectionState.Open Then
                    _Conexion.Open()
                End If
                Dim Tran As MySqlTransaction
                If _tran Is Nothing Then
                    Tran = _Conexion.BeginTransaction
                Else
                    Tran = _tran
                End If
                With Comm
                    .Transaction = Tran
                    .Connection = _Conexion
                    Try
                        .CommandText = "INSERT INTO orden_extraordinaria (orden_linea_id,orden_trabajo_id,orden_material_id) VALUES (?orden_linea_id,?orden_trabajo_id,?orden_material_id)"
                        Parameter = .Parameters.Add("?orden_linea_id", MySqlDbType.Int32, 11)
                        Parameter.Value = orden_linea_id
                        Parameter = .Parameters.Add("?orden_trabajo_id", MySqlDbType.UInt32, 10)
                        ' A work order id of 0 is written as NULL, so rows without a work order
                        ' hold NULL, not 0. orden_linea_id has no such mapping and is written as
                        ' is, including 0.
                        If orden_trabajo_id = 0 Then
                            Parameter.Value = DBNull.Value
                        Else
                            Parameter.Value = orden_trabajo_id
                        End If
                        Parameter = .Parameters.Add("?orden_material_id", MySqlDbType.Int32, 11)
                        If orden_material_id = 0 Then
                            Parameter.Value = DBNull.Value
                        Else
                            Parameter.Value = orden_material_id
                        End If
                        .ExecuteNonQuery()
                        If _tran Is Nothing Then
                            Tran.Commit()
                        End If
                    Catch ex As Exception
                        ' Only a transaction started by this method is rolled back. A caller's
                        ' transaction is left open so the caller can decide, and the error is
                        ' rethrown either way.
                        If _tran Is Nothing Then
                            Tran.Rollback()
                        End If
                        Throw New Exception(ex.Message)
                    End Try
                    ' This line is reached only after a successful ExecuteNonQuery, because every
                    ' failure above rethrows. LastInsertedId is read from the same command that
                    ' ran the insert.
                    id = .LastInsertedId
                    Return .LastInsertedId
                End With
            Finally
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Overwrites the three reference columns of the row whose key equals id. It returns True
    ''' whenever the statement runs, whether or not a row matched; failures surface as exceptions,
    ''' not as False.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection,
                           Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Parameter As New MySqlParameter
        Using Comm As New MySqlCommand
            Try
                If _Conexion.State <> ConnectionState.Open Then
                    _Conexion.Open()
                End If
                Dim Tran As MySqlTransaction
                If _tran Is Nothing Then
                    Tran = _Conexion.BeginTransaction
                Else
                    Tran = _tran
                End If
                With Comm
                    .Transaction = Tran
                    .Connection = _Conexion
                    Try
                        .CommandText = "UPDATE orden_extraordinaria SET orden_linea_id=?orden_linea_id,orden_trabajo_id=?orden_trabajo_id,orden_material_id=?orden_material_id WHERE id=?id"
                        Parameter = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                        Parameter.Value = id
                        Parameter = .Parameters.Add("?orden_linea_id", MySqlDbType.Int32, 11)
                        Parameter.Value = orden_linea_id
                        Parameter = .Parameters.Add("?orden_trabajo_id", MySqlDbType.UInt32, 10)
                        ' The same 0-to-NULL mapping as in Insert keeps updated rows consistent
                        ' with inserted ones and with CargarFila's NULL-to-0 read.
                        If orden_trabajo_id = 0 Then
                            Parameter.Value = DBNull.Value
                        Else
                            Parameter.Value = orden_trabajo_id
                        End If
                        Parameter = .Parameters.Add("?orden_material_id", MySqlDbType.Int32, 11)
                        If orden_material_id = 0 Then
                            Parameter.Value = DBNull.Value
                        Else
                            Parameter.Value = orden_material_id
                        End If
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
            Finally
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Writes this object as an upsert. If a row with this id already exists, its three reference
    ''' columns are overwritten; otherwise a new row is inserted with the given id. The transaction
    ''' and connection rules are the same as in Insert.
    ''' </summary>
    Public Overloads Function InsertUpdate(ByRef _Conexion As MySqlConnection,
                                           Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim Parameter As New MySqlParameter
        Using Comm As New MySqlCommand
            Try
                If _Conexion.State <> ConnectionState.Open Then
                    _Conexion.Open()
                End If
                Dim Tran As MySqlTransaction
                If _tran Is Nothing Then
                    Tran = _Conexion.BeginTransaction
                Else
                    Tran = _tran
                End If
                With Comm
                    .Transaction = Tran
                    .Connection = _Conexion
                    Try
                        .CommandText = "INSERT INTO orden_extraordinaria (id,orden_linea_id,orden_trabajo_id,orden_material_id) VALUES (?id,?orden_linea_id,?orden_trabajo_id,?orden_material_id)
 ON DUPLICATE KEY UPDATE orden_linea_id=?orden_linea_id,orden_trabajo_id=?orden_trabajo_id,orden_material_id=?orden_material_id"
                        ' Unlike Insert, the key is sent explicitly, because the ON DUPLICATE KEY
                        ' clause needs it to find an existing row.
                        Parameter = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                        Parameter.Value = id
                        Parameter = .Parameters.Add("?orden_linea_id", MySqlDbType.Int32, 11)
                        Parameter.Value = orden_linea_id
                        Parameter = .Parameters.Add("?orden_trabajo_id", MySqlDbType.UInt32, 10)
                        If orden_trabajo_id = 0 Then
                            Parameter.Value = DBNull.Value
                        Else
                            Parameter.Value = orden_trabajo_id
                        End If
                        Parameter = .Parameters.Add("?orden_material_id", MySqlDbType.Int32, 11)
                        If orden_material_id = 0 Then
                            Parameter.Value = DBNull.Value
                        Else
                            Parameter.Value = orden_material_id
                        End If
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
                    ' Only a positive LastInsertedId replaces id. When the statement reports no
                    ' new key, the current id is kept and returned, so the result is the row's key
                    ' in both the insert and the update case.
                    If .LastInsertedId > 0 Then
                        id = .LastInsertedId
                    End If
                    Return id
                End With
            Finally
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Deletes the row whose key equals this object's id. The in-memory fields, including id, are
    ''' left as they were. True is returned whenever the statement runs; errors are rethrown after
    ''' rolling back any transaction this method started.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection,
                           Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Parameter As New MySqlParameter
        Using Comm As New MySqlCommand
            Try
                If _Conexion.State <> ConnectionState.Open Then
                    _Conexion.Open()
                End If
                Dim Tran As MySqlTransaction
                If _tran Is Nothing Then
                    Tran = _Conexion.BeginTransaction
                Else
                    Tran = _tran
                End If
                With Comm
                    .Transaction = Tran
                    .Connection = _Conexion
                    Try
                        .CommandText = "DELETE FROM orden_extraordinaria WHERE id=?id"
                        Parameter = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                        Parameter.Value = id
                        .ExecuteNonQuery()
                        ' Commit only when the transaction was created here. When the caller
                        ' passes _tran, the delete stays pending inside the caller's transaction
                        ' until the caller commits it.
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
            Finally
            End Try
        End Using
    End Function
End Class
