' Maps rows of the MySQL table tarjeta_liquidacion_gastos to objects that hold an amount, a
' formula text and two foreign key ids, and writes those objects back. The shared FillList
' functions run a SELECT over the CAMPOS column list into a DataTable. CargarLista then builds one
' object per row through CargarFila, which turns DBNull into 0 or "". Insert, Update, InsertUpdate
' and Delete share one pattern: open the connection if it is closed, use the caller's transaction
' or start their own, and rethrow any failure as a plain Exception. The two navigation properties
' load their related objects lazily on first read, one from a shared in-memory list and the other
' with a query on the session connection.
Imports MySql.Data.MySqlClient
Imports modFunciones
Imports modRecursos
Public Class tarjeta_liquidacion_gastos
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal value As Integer)
            Me._id = value
        End Set
    End Property
    Private _importe As Decimal
    Public Property importe() As Decimal
        Get
            Return Me._importe
        End Get
        Set(ByVal value As Decimal)
            Me._importe = value
        End Set
    End Property
    Private _formula As String
    Public Property formula() As String
        Get
            Return Me._formula
        End Get
        Set(ByVal value As String)
            Me._formula = value
        End Set
    End Property
    Private _tarjeta_liquidacion_id As Integer
    Public Property tarjeta_liquidacion_id() As Integer
        Get
            Return Me._tarjeta_liquidacion_id
        End Get
        Set(ByVal value As Integer)
            Me._tarjeta_liquidacion_id = value
        End Set
    End Property
    Private _tarjeta_percepcion_id As Integer
    Public Property tarjeta_percepcion_id() As Integer
        Get
            Return Me._tarjeta_percepcion_id
        End Get
        Set(ByVal value As Integer)
            Me._tarjeta_percepcion_id = value
        End Set
    End Property
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(ByVal value As Char)
            Me._EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' Lazy link to the related tarjeta_percepcion. On first read it creates an empty object, then,
    ''' only if tarjeta_percepcion_id is above 0, searches the shared list in
    ''' ClsEnumerados.Instancia and uses the match if one exists. The result is cached either way,
    ''' so if the id is 0 the empty object sticks, and changing tarjeta_percepcion_id later has no
    ''' effect until the setter clears or replaces the cached object.
    ''' </summary>
    Private _Tarjeta_percepcion As tarjeta_percepcion
    Public Property Tarjeta_percepcion As tarjeta_percepcion
        Get
            If Me._Tarjeta_percepcion Is Nothing Then
                Me._Tarjeta_percepcion = New tarjeta_percepcion
                If Me._tarjeta_percepcion_id > 0 Then
                    Dim obj = ClsEnumerados.Instancia.lst_tarjeta_percepcion.Find(Function(x) x.id = _tarjeta_percepcion_id)
                    If obj IsNot Nothing Then
                        Me._Tarjeta_percepcion = obj
                    End If
                End If
            End If
            Return Me._Tarjeta_percepcion
        End Get
        Set(value As tarjeta_percepcion)
            Me._Tarjeta_percepcion = value
        End Set
    End Property
    ''' <summary>
    ''' Lazy link to the parent tarjeta_liquidacion, cached like Tarjeta_percepcion. Here a positive
    ''' id triggers a database read through FillBytarjeta_liquidacion on the session connection
    ''' rather than a list lookup. An id of 0 yields an empty, unsaved object.
    ''' </summary>
    Private _Tarjeta_liquidacion As tarjeta_liquidacion
    Public Property Tarjeta_liquidacion As tarjeta_liquidacion
        Get
            If Me._Tarjeta_liquidacion Is Nothing Then
                Me._Tarjeta_liquidacion = New tarjeta_liquidacion
                If Me._tarjeta_liquidacion_id > 0 Then
                    Me._Tarjeta_liquidacion.FillBytarjeta_liquidacion(Me._tarjeta_liquidacion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return Me._Tarjeta_liquidacion
        End Get
        Set(value As tarjeta_liquidacion)
            Me._Tarjeta_liquidacion = value
        End Set
    End Property
    ''' <summary>
    ''' Column list used by every SELECT in this class, all aliased as t. CargarFila reads these
    ''' same column names from each row, so a new column must be added both here and there.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "t.id,t.importe,t.formula,t.tarjeta_liquidacion_id,t.tarjeta_percepcion_id"
        End Get
    End Property
    ''' <summary>
    ''' Defaults match what CargarFila produces for NULL columns, so a fresh object and a row full
    ''' of NULLs look the same. EstadoFila is not set and keeps the Char default.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        With Me
            .id = 0
            .importe = 0
            .formula = ""
            .tarjeta_liquidacion_id = 0
            .tarjeta_percepcion_id = 0
        End With
    End Sub
    ''' <summary>
    ''' Returns every row of the table, or an empty list when the table is empty. The data adapter
    ''' opens a closed connection for the fill and closes it again afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_gastos)
        Using com = New MySqlCommand
            Dim ListTemp = New List(Of tarjeta_liquidacion_gastos)
            com.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_gastos t"
            com.Connection = _Conexion
            Dim da = New MySqlDataAdapter(com)
            Dim Dt = New DataTable
            da.Fill(Dt)
            CargarLista(Dt, ListTemp)
            Return ListTemp
        End Using
    End Function
    ''' <summary>
    ''' Same load as FillList, restricted by a bound parameter to the rows that point to one
    ''' tarjeta_percepcion.
    ''' </summary>
    Public Shared Function FillListByTarjeta_percepcion(ByVal tarjeta_percepcion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_gastos)
        Using com = New MySqlCommand
            Dim ListTemp = New List(Of tarjeta_liquidacion_gastos)
            com.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_gastos t" & vbCrLf
            com.CommandText &= "WHERE tarjeta_percepcion_id = ?tarjeta_percepcion_id"
            com.Parameters.AddWithValue("?tarjeta_percepcion_id", tarjeta_percepcion_id)
            com.Connection = _Conexion
            Dim da = New MySqlDataAdapter(com)
            Dim Dt = New DataTable
            da.Fill(Dt)
            CargarLista(Dt, ListTemp)
            Return ListTemp
        End Using
    End Function
    ''' <summary>
    ''' Same load as FillList, restricted by a bound parameter to the rows that belong to one
    ''' tarjeta_liquidacion.
    ''' </summary>
    Public Shared Function FillListByTarjeta_liquidacion(ByVal tarjeta_liquidacion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_gastos)
        Using com = New MySqlCommand
            Dim ListTemp = New List(Of tarjeta_liquidacion_gastos)
            com.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_gastos t" & vbCrLf
            com.CommandText &= "WHERE tarjeta_liquidacion_id = ?tarjeta_liquidacion_id"
            com.Parameters.AddWithValue("?tarjeta_liquidacion_id", tarjeta_liquidacion_id)
            com.Connection = _Conexion
            Dim da = New MySqlDataAdapter(com)
            Dim Dt = New DataTable
            da.Fill(Dt)
            CargarLista(Dt, ListTemp)
            Return ListTemp
        End Using
    End Function
    ''' <summary>
    ''' Appends to the caller's list instead of replacing it, one new object per row in table order.
    ''' With zero rows the list is left as it was.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_liquidacion_gastos))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim OEn As New tarjeta_liquidacion_gastos
                CargarFila(Fila, OEn)
                Lista.Add(OEn)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Copies one row into an existing object field by field. A NULL column becomes 0 or "", so a
    ''' NULL foreign key reads the same as 0, which the lazy properties treat as "no related
    ''' object". CType throws if a non-NULL value can't be converted to the field's type.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_liquidacion_gastos)
        If Fila("id") IsNot System.DBNull.Value Then
            O.id = CType(Fila("id"), Integer)
        Else
            O.id = 0
        End If
        If Fila("importe") IsNot System.DBNull.Value Then
            O.importe = CType(Fila("importe"), Decimal)
        Else
            O.importe = 0
        End If
        If Fila("formula") IsNot System.DBNull.Value Then
            O.formula = CType(Fila("formula"), String)
        Else
            O.formula = ""
        End If
        If Fila("tarjeta_liquidacion_id") IsNot System.DBNull.Value Then
            O.tarjeta_liquidacion_id = CType(Fila("tarjeta_liquidacion_id"), Integer)
        Else
            O.tarjeta_liquidacion_id = 0
        End If
        If Fila("tarjeta_percepcion_id") IsNot System.DBNull.Value Then
            O.tarjeta_percepcion_id = CType(Fila("tarjeta_percepcion_id"), Integer)
        Else
            O.tarjeta_percepcion_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Overwrites this instance's fields from the row with the given id. Only the first row is
    ''' used. If no row matches, every field keeps its previous value. The cached navigation objects
    ''' are not cleared.
    ''' </summary>
    Public Sub FillBytarjeta_liquidacion_gastos(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using com = New MySqlCommand
            com.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_gastos t WHERE id=?id"
            com.Connection = _Conexion
            com.Parameters.AddWithValue("id", Id)
            Dim da = New MySqlDataAdapter(com)
            Dim Dt = New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Copies the five column fields and EstadoFila but not the cached navigation objects. The
    ''' clone therefore reloads Tarjeta_percepcion and Tarjeta_liquidacion on its own first read.
    ''' </summary>
    Public Function Clone() As tarjeta_liquidacion_gastos
        Dim NewObj As New tarjeta_liquidacion_gastos
        NewObj.id = Me.id
        NewObj.importe = Me.importe
        NewObj.formula = Me.formula
        NewObj.tarjeta_liquidacion_id = Me.tarjeta_liquidacion_id
        NewObj.tarjeta_percepcion_id = Me.tarjeta_percepcion_id
        NewObj.EstadoFila = Me.EstadoFila
        Return NewObj
    End Function
    ''' <summary>
    ''' Inserts a new row without sending id, so the database assigns it. That id is stored in Me.id
    ''' and also returned. With a caller transaction the method neither commits nor rolls back,
    ''' leaving that to the caller. Without one it commits on success and rolls back on error.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _dbParameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Com As New MySqlCommand
            ' The connection is opened here when needed and left open afterwards; closing it stays
            ' with the caller.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Com.Transaction = tran
            Com.Connection = _Conexion
            Try
                Com.CommandText = "INSERT INTO tarjeta_liquidacion_gastos (importe,formula,tarjeta_liquidacion_id,tarjeta_percepcion_id) VALUES (?importe,?formula,?tarjeta_liquidacion_id,?tarjeta_percepcion_id)"
                Com.Parameters.Add("?importe", MySqlDbType.Decimal, 7).Value = importe
                Com.Parameters.Add("?formula", MySqlDbType.String, 250).Value = formula
                Com.Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.UInt32, 10).Value = tarjeta_liquidacion_id
                Com.Parameters.Add("?tarjeta_percepcion_id", MySqlDbType.UInt24, 5).Value = tarjeta_percepcion_id
                Com.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                ' Only the message is carried over. The original exception type and inner details
                ' are not attached, so callers can only catch Exception.
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is read after the commit and is the id the server generated for this
            ' command's insert.
            Me.id = Com.LastInsertedId
            Return Com.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Writes all four data columns to the row matching Me.id. If the id is 0 or no row matches,
    ''' zero rows change and the method still returns True. A failure surfaces only as the rethrown
    ''' exception.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _dbParameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Com As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Com.Transaction = tran
            Com.Connection = _Conexion
            Try
                Com.CommandText = "UPDATE tarjeta_liquidacion_gastos SET importe=?importe,formula=?formula,tarjeta_liquidacion_id=?tarjeta_liquidacion_id,tarjeta_percepcion_id=?tarjeta_percepcion_id WHERE id=?id"
                Com.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
                Com.Parameters.Add("?importe", MySqlDbType.Decimal, 7).Value = importe
                Com.Parameters.Add("?formula", MySqlDbType.String, 250).Value = formula
                Com.Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.UInt32, 10).Value = tarjeta_liquidacion_id
                Com.Parameters.Add("?tarjeta_percepcion_id", MySqlDbType.UInt24, 5).Value = tarjeta_percepcion_id
                Com.ExecuteNonQuery()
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
    ''' Saves whether or not the row exists. When id is 0 it is sent as NULL, so the table assigns a
    ''' new id and a row is inserted. When id is, say, 15, row 15 is inserted if absent or has its
    ''' four data columns overwritten if present.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _dbParameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Com As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Com.Transaction = tran
            Com.Connection = _Conexion
            Try
                Com.CommandText = "INSERT INTO tarjeta_liquidacion_gastos (id,importe,formula,tarjeta_liquidacion_id,tarjeta_percepcion_id) VALUES (?id,?importe,?formula,?tarjeta_liquidacion_id,?tarjeta_percepcion_id)" & vbCrLf
                Com.CommandText &= " ON DUPLICATE KEY UPDATE importe=?importe,formula=?formula,tarjeta_liquidacion_id=?tarjeta_liquidacion_id,tarjeta_percepcion_id=?tarjeta_percepcion_id"
                _dbParameter = Com.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                If Me.id = 0 Then
                    _dbParameter.Value = System.DBNull.Value
                Else
                    _dbParameter.Value = Me.id
                End If
                _dbParameter = Com.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                _dbParameter.Value = importe
                _dbParameter = Com.Parameters.Add("?formula", MySqlDbType.String, 250)
                _dbParameter.Value = formula
                _dbParameter = Com.Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.UInt32, 10)
                _dbParameter.Value = tarjeta_liquidacion_id
                _dbParameter = Com.Parameters.Add("?tarjeta_percepcion_id", MySqlDbType.UInt24, 5)
                _dbParameter.Value = tarjeta_percepcion_id
                Com.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Me.id is only replaced when the driver reports a positive generated id. Otherwise
            ' the current id is kept, and the returned value can then be 0 even though the save
            ' succeeded.
            If Com.LastInsertedId > 0 Then
                Me.id = Com.LastInsertedId
            End If
            Return Com.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Removes the row matching Me.id and returns True whether or not a row existed. With id 0
    ''' nothing is deleted. The object's fields are left unchanged.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _dbParameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Com As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Com.Transaction = tran
            Com.Connection = _Conexion
            Try
                Com.CommandText = "DELETE FROM tarjeta_liquidacion_gastos WHERE id=?id"
                Com.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
                Com.ExecuteNonQuery()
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
    ''' Display text for the related tarjeta_percepcion. An id of 0 returns "" without touching the
    ''' lazy property. A positive id that is missing from the shared list returns the descripcion of
    ''' the empty object built by Tarjeta_percepcion.
    ''' </summary>
    Public ReadOnly Property v_percepcion As String
        Get
            If Me.tarjeta_percepcion_id > 0 Then
                Return Me.Tarjeta_percepcion.descripcion
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Display form of the stored formula with every "@" shown as "Σ". The stored value is not
    ''' changed. It relies on formula not being Nothing, which the constructor and CargarFila both
    ''' guarantee.
    ''' </summary>
    Public ReadOnly Property v_formula As String
        Get
            Return Me.formula.Replace("@", "Σ")
        End Get
    End Property

    ''' <summary>
    ''' Loads the rows of several tarjeta_liquidacion records in one query. The ids are joined into
    ''' an IN list; for example {3, 7, 9} builds "3,7,9," and the trailing comma is then removed,
    ''' giving "3,7,9". An empty input list returns Nothing rather than an empty list, so callers
    ''' must check for Nothing.
    ''' </summary>
    Public Shared Function FillListByTarjetaLiquidacionIds(TarjetaLiquidacionIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_gastos)
        If TarjetaLiquidacionIds.Count > 0 Then
            Using Com As New MySqlCommand
                Dim ListTemp = New List(Of tarjeta_liquidacion_gastos)
                Dim ids As String = ""
                For Each idTarjeta As Integer In TarjetaLiquidacionIds
                    ids &= idTarjeta & ","
                Next
                ' Reached only with at least one id, so the string always ends in a comma and
                ' Remove never gets a negative index.
                ids = ids.Remove(ids.Length - 1)
                Com.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_gastos t" & vbCrLf
                Com.CommandText &= "WHERE tarjeta_liquidacion_id IN (" & ids & ")"
                Com.Connection = _Conexion
                Dim da = New MySqlDataAdapter(Com)
                Dim Dt = New DataTable
                da.Fill(Dt)
                CargarLista(Dt, ListTemp)
                Return ListTemp
            End Using
        End If
        Return Nothing
    End Function

End Class
