' Maps rows of the MySQL table cupon_pago to objects and writes them back. The shared FillList
' methods run a SELECT over the CAMPOS column list into a DataTable, then CargarLista builds one
' object per row through CargarFila; FillBycupon_pago uses the same CargarFila to load one row
' into the current instance. The write methods open the connection when it is closed, then either
' join a transaction the caller passes in or begin, commit and roll back their own. The Factura,
' Proceso and Cupon properties load related records on first read through the session connection,
' keyed by the matching id fields.
Imports System.Data.Common
Imports MySql.Data.MySqlClient

Public Class cupon_pago
    Private _id As Int32
    Property id() As Int32
        Get
            Return _id
        End Get
        Set(ByVal Value As Int32)
            _id = Value
        End Set
    End Property
    Private _fecha_pago As Date
    Property fecha_pago() As Date
        Get
            Return _fecha_pago
        End Get
        Set(ByVal Value As Date)
            _fecha_pago = Value
        End Set
    End Property
    Private _fechahora As DateTime
    Property fechahora() As DateTime
        Get
            Return _fechahora
        End Get
        Set(ByVal Value As DateTime)
            _fechahora = Value
        End Set
    End Property
    Private _importe As Decimal
    Property importe() As Decimal
        Get
            Return _importe
        End Get
        Set(ByVal Value As Decimal)
            _importe = Value
        End Set
    End Property
    ''' <summary>
    ''' Bound as VarChar of size 60 by every write method.
    ''' </summary>
    Private _controlsum As String
    Property controlsum() As String
        Get
            Return _controlsum
        End Get
        Set(ByVal Value As String)
            _controlsum = Value
        End Set
    End Property
    Private _cupon_id As Int32
    Property cupon_id() As Int32
        Get
            Return _cupon_id
        End Get
        Set(ByVal Value As Int32)
            _cupon_id = Value
        End Set
    End Property
    Private _factura_id As Int32
    Property factura_id() As Int32
        Get
            Return _factura_id
        End Get
        Set(ByVal Value As Int32)
            _factura_id = Value
        End Set
    End Property
    Private _proceso_id As Int32
    Property proceso_id() As Int32
        Get
            Return _proceso_id
        End Get
        Set(ByVal Value As Int32)
            _proceso_id = Value
        End Set
    End Property
    ''' <summary>
    ''' Never read or written by the SQL in this class; only Clone carries it over, so it lives
    ''' purely in memory.
    ''' </summary>
    Private _EstadoFila As Char
    Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property
    ''' <summary>
    ''' Backing cache for Factura; once set, it is not refreshed when factura_id changes later.
    ''' </summary>
    Private _Factura As factura
    Property Factura() As factura
        Get
            ' On first read an empty factura is created and cached, and it is filled from the
            ' database only when factura_id is positive. With factura_id = 0 the caller gets a
            ' blank object instead of Nothing. Later reads return the cached object, even if
            ' factura_id has changed since.
            If _Factura Is Nothing Then
                _Factura = New factura
                If _factura_id > 0 Then
                    _Factura.FillByfactura(_factura_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return (_Factura)
        End Get
        Set(ByVal Value As factura)
            _Factura = Value
        End Set
    End Property
    Private _Proceso As proceso
    Property Proceso() As proceso
        Get
            ' Same lazy pattern as Factura. If proceso_id is 0 or less, the cached object stays an
            ' empty proceso and no query runs.
            If _Proceso Is Nothing Then
                _Proceso = New proceso
                If _proceso_id > 0 Then
                    _Proceso.FillByproceso(_proceso_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return (_Proceso)
        End Get
        Set(ByVal Value As proceso)
            _Proceso = Value
        End Set
    End Property
    Private _Cupon As cupon
    Property Cupon() As cupon
        Get
            ' Same lazy pattern, keyed by cupon_id. vCliente and vCodigo read through this, so
            ' their first read may query the database.
            If _Cupon Is Nothing Then
                _Cupon = New cupon
                If _cupon_id > 0 Then
                    _Cupon.FillBycupon(_cupon_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return (_Cupon)
        End Get
        Set(ByVal Value As cupon)
            _Cupon = Value
        End Set
    End Property

    ''' <summary>
    ''' Columns carry the table alias c, so every SELECT here must use "FROM cupon_pago c". The
    ''' DataTable still exposes the bare column names that CargarFila looks up.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.id,c.fecha_pago,c.fechahora,c.importe,c.controlsum,c.cupon_id,c.factura_id,c.proceso_id"
        End Get
    End Property
    ''' <summary>
    ''' Sets the same defaults that CargarFila uses for NULL columns, so a new object and a row
    ''' loaded with NULLs look alike. Ids of 0 mean "no related record". EstadoFila keeps the Char
    ''' default.
    ''' </summary>
    Public Sub New()
        _id = 0
        ' The string is converted implicitly to Date, giving midnight on 1900-01-01 as the "no
        ' date" value.
        _fecha_pago = "1900-01-01 00:00:00"
        _fechahora = "1900-01-01 00:00:00"
        _importe = 0
        _controlsum = ""
        _cupon_id = 0
        _factura_id = 0
        _proceso_id = 0
    End Sub

    ''' <summary>
    ''' Returns every row in the table, in the order the server sends them. DataAdapter.Fill opens a
    ''' closed connection itself and closes it again afterwards, so no explicit Open is needed.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cupon_pago)
        Using Cmd As New MySqlCommand
            Dim _list As New List(Of cupon_pago)
            Cmd.CommandText = "SELECT " + CAMPOS + " FROM cupon_pago c"
            Cmd.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable()
            Da.Fill(Dt)
            CargarLista(Dt, _list)

            Return (_list)
        End Using
    End Function
    ''' <summary>
    ''' Uses a parameter, not string concatenation. vbCrLf separates the FROM and WHERE clauses. If
    ''' no row matches, the result is an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillListByFactura(ByVal factura_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of cupon_pago)
        Using Cmd As New MySqlCommand
            Dim _list As New List(Of cupon_pago)
            Cmd.CommandText = "SELECT " + CAMPOS + " FROM cupon_pago c" & vbCrLf
            Cmd.CommandText += "WHERE factura_id = ?factura_id"
            Cmd.Parameters.AddWithValue("?factura_id", factura_id)
            Cmd.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable()
            Da.Fill(Dt)
            CargarLista(Dt, _list)

            Return (_list)
        End Using
    End Function
    ''' <summary>
    ''' Same shape as FillListByFactura, filtered on proceso_id.
    ''' </summary>
    Public Shared Function FillListByProceso(ByVal proceso_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of cupon_pago)
        Using Cmd As New MySqlCommand
            Dim _list As New List(Of cupon_pago)
            Cmd.CommandText = "SELECT " + CAMPOS + " FROM cupon_pago c" & vbCrLf
            Cmd.CommandText += "WHERE proceso_id = ?proceso_id"
            Cmd.Parameters.AddWithValue("?proceso_id", proceso_id)
            Cmd.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable()
            Da.Fill(Dt)
            CargarLista(Dt, _list)

            Return (_list)
        End Using
    End Function
    ''' <summary>
    ''' Same shape as FillListByFactura, filtered on cupon_id. All payments for one cupon come back
    ''' in a single list.
    ''' </summary>
    Public Shared Function FillListByCupon(ByVal cupon_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of cupon_pago)
        Using Cmd As New MySqlCommand
            Dim _list As New List(Of cupon_pago)
            Cmd.CommandText = "SELECT " + CAMPOS + " FROM cupon_pago c" & vbCrLf
            Cmd.CommandText += "WHERE cupon_id = ?cupon_id"
            Cmd.Parameters.AddWithValue("?cupon_id", cupon_id)
            Cmd.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable()
            Da.Fill(Dt)
            CargarLista(Dt, _list)

            Return (_list)
        End Using
    End Function



    ''' <summary>
    ''' Appends to the list passed in rather than replacing it. An empty table leaves the list
    ''' unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cupon_pago))
        If (Dt.Rows.Count > 0) Then
            For Each dr As DataRow In Dt.Rows
                Dim _O As New cupon_pago
                CargarFila(dr, _O)
                Lista.Add(_O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column is checked for DBNull first and falls back to the constructor's defaults.
    ''' Numeric and string columns rely on VB implicit conversion from Object, so a value that
    ''' doesn't fit Int32 throws here. EstadoFila is not touched.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cupon_pago)
        If (Fila.Item("id") IsNot DBNull.Value) Then
            O.id = Fila.Item("id")
        Else
            O.id = 0
        End If
        If (Fila.Item("fecha_pago") IsNot DBNull.Value) Then
            ' The value goes through its text form and Date.Parse, so both the formatting and the
            ' parsing use the current culture.
            O.fecha_pago = Date.Parse(Fila.Item("fecha_pago").ToString())
        Else
            O.fecha_pago = "1900-01-01 00:00:00"
        End If
        If (Fila.Item("fechahora") IsNot DBNull.Value) Then
            O.fechahora = DateTime.Parse(Fila.Item("fechahora").ToString())
        Else
            O.fechahora = "1900-01-01 00:00:00"
        End If
        If (Fila.Item("importe") IsNot DBNull.Value) Then
            O.importe = Fila.Item("importe")
        Else
            O.importe = 0
        End If
        If (Fila.Item("controlsum") IsNot DBNull.Value) Then
            O.controlsum = Fila.Item("controlsum")
        Else
            O.controlsum = ""
        End If
        If (Fila.Item("cupon_id") IsNot DBNull.Value) Then
            O.cupon_id = Fila.Item("cupon_id")
        Else
            O.cupon_id = 0
        End If
        If (Fila.Item("factura_id") IsNot DBNull.Value) Then
            O.factura_id = Fila.Item("factura_id")
        Else
            O.factura_id = 0
        End If
        If (Fila.Item("proceso_id") IsNot DBNull.Value) Then
            O.proceso_id = Fila.Item("proceso_id")
        Else
            O.proceso_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Loads into Me, not a new object. If no row has the given id, every field keeps its previous
    ''' value, so callers can't tell "not found" from an unchanged object.
    ''' </summary>
    Sub FillBycupon_pago(ByVal Id As Int32, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            Cmd.CommandText = "SELECT " + CAMPOS + " FROM cupon_pago c WHERE id=?id"
            Cmd.Connection = _Conexion
            Cmd.Parameters.AddWithValue("id", Id)
            Dim Da As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable()
            Da.Fill(Dt)
            If (Dt.Rows.Count > 0) Then
                ' Only the first row is used; id is expected to be unique.
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Copies only the scalar fields. The cached Factura, Proceso and Cupon objects are not shared,
    ''' so the copy reloads them lazily from its own ids.
    ''' </summary>
    Public Function Clone() As cupon_pago
        Dim _O As New cupon_pago
        _O.id = id
        _O.fecha_pago = fecha_pago
        _O.fechahora = fechahora
        _O.importe = importe
        _O.controlsum = controlsum
        _O.cupon_id = cupon_id
        _O.factura_id = factura_id
        _O.proceso_id = proceso_id
        _O.EstadoFila = EstadoFila
        Return (_O)
    End Function

    ''' <summary>
    ''' Id is omitted from the column list, so the database assigns it. After a successful insert,
    ''' that id is stored in _id and also returned.
    ''' </summary>
    Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim _rParam As New MySqlParameter
        Using Cmd As New MySqlCommand
            ' Open, not Fill, runs the command here, so the connection must be open before
            ' BeginTransaction or ExecuteNonQuery.
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            Dim tran As MySqlTransaction
            ' A transaction passed in belongs to the caller. This method commits or rolls back
            ' only the one it begins itself, so several writes can share one caller-owned
            ' transaction.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Cmd.Transaction = tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "INSERT INTO cupon_pago (fecha_pago,fechahora,importe,controlsum,cupon_id,factura_id,proceso_id) VALUES (?fecha_pago,?fechahora,?importe,?controlsum,?cupon_id,?factura_id,?proceso_id)"
                _rParam = Cmd.Parameters.Add("?fecha_pago", MySqlDbType.Date, 0)
                _rParam.Value = Me.fecha_pago
                _rParam = Cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                _rParam.Value = Me.fechahora
                _rParam = Cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                _rParam.Value = Me.importe
                _rParam = Cmd.Parameters.Add("?controlsum", MySqlDbType.VarChar, 60)
                _rParam.Value = Me.controlsum
                _rParam = Cmd.Parameters.Add("?cupon_id", MySqlDbType.UInt32, 10)
                _rParam.Value = Me.cupon_id
                _rParam = Cmd.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                ' A factura_id of 0 is stored as NULL. FillListByFilter relies on this: NULL
                ' factura_id is what it treats as "PENDIENTES". cupon_id has no such mapping and
                ' is written as-is, 0 included.
                If factura_id = 0 Then
                    _rParam.Value = DBNull.Value
                Else
                    _rParam.Value = Me.factura_id
                End If
                _rParam = Cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                If proceso_id = 0 Then
                    _rParam.Value = DBNull.Value
                Else
                    _rParam.Value = Me.proceso_id
                End If

                Cmd.ExecuteNonQuery()
                If (_tran Is Nothing) Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If (_tran Is Nothing) Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is a Long, narrowed implicitly to Int32 for both _id and the return
            ' value.
            _id = Cmd.LastInsertedId
            Return Cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Writes every column in the SET list for the row matching Me.id and returns True. Any failure
    ''' throws, so the result is never False. cupon_id is not in the SET list, so a row keeps its
    ''' original cupon.
    ''' </summary>
    Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _rParam As New MySqlParameter
        Using Cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Cmd.Transaction = tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "UPDATE cupon_pago SET fecha_pago=?fecha_pago,fechahora=?fechahora,importe=?importe,controlsum=?controlsum,factura_id=?factura_id,proceso_id=?proceso_id WHERE id=?id"
                _rParam = Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                _rParam.Value = Me.id
                _rParam = Cmd.Parameters.Add("?fecha_pago", MySqlDbType.Date, 0)
                _rParam.Value = Me.fecha_pago
                _rParam = Cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                _rParam.Value = Me.fechahora
                _rParam = Cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                _rParam.Value = Me.importe
                _rParam = Cmd.Parameters.Add("?controlsum", MySqlDbType.VarChar, 60)
                _rParam.Value = Me.controlsum
                _rParam = Cmd.Parameters.Add("?cupon_id", MySqlDbType.UInt32, 10)
                _rParam.Value = Me.cupon_id
                _rParam = Cmd.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                ' Same 0-to-NULL mapping as Insert, so setting factura_id back to 0 and updating
                ' marks the payment as pending again.
                If factura_id = 0 Then
                    _rParam.Value = DBNull.Value
                Else
                    _rParam.Value = Me.factura_id
                End If
                _rParam = Cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                If proceso_id = 0 Then
                    _rParam.Value = DBNull.Value
                Else
                    _rParam.Value = Me.proceso_id
                End If

                Cmd.ExecuteNonQuery()
                If (_tran Is Nothing) Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If (_tran Is Nothing) Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Upsert. With id = 0, NULL is sent for id, so the database assigns a new one and a fresh row
    ''' is inserted. With id = 12 and a row 12 already present, the ON DUPLICATE KEY branch updates
    ''' that row instead. cupon_id is set only on insert.
    ''' </summary>
    Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim _rParam As New MySqlParameter
        Using Cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Cmd.Transaction = tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "INSERT INTO cupon_pago (id,fecha_pago,fechahora,importe,controlsum,cupon_id,factura_id,proceso_id) VALUES (?id,?fecha_pago,?fechahora,?importe,?controlsum,?cupon_id,?factura_id,?proceso_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE fecha_pago=?fecha_pago,fechahora=?fechahora,importe=?importe,controlsum=?controlsum,factura_id=?factura_id,proceso_id=?proceso_id"
                _rParam = Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' Sending NULL instead of 0 leaves the database to generate the key on the insert
                ' path.
                If id = 0 Then
                    _rParam.Value = DBNull.Value
                Else
                    _rParam.Value = Me.id
                End If
                _rParam = Cmd.Parameters.Add("?fecha_pago", MySqlDbType.Date, 0)
                _rParam.Value = Me.fecha_pago
                _rParam = Cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                _rParam.Value = Me.fechahora
                _rParam = Cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                _rParam.Value = Me.importe
                _rParam = Cmd.Parameters.Add("?controlsum", MySqlDbType.VarChar, 60)
                _rParam.Value = Me.controlsum
                _rParam = Cmd.Parameters.Add("?cupon_id", MySqlDbType.UInt32, 10)
                _rParam.Value = Me.cupon_id
                _rParam = Cmd.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                If factura_id = 0 Then
                    _rParam.Value = DBNull.Value
                Else
                    _rParam.Value = Me.factura_id
                End If
                _rParam = Cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                If proceso_id = 0 Then
                    _rParam.Value = DBNull.Value
                Else
                    _rParam.Value = Me.proceso_id
                End If

                Cmd.ExecuteNonQuery()
                If (_tran Is Nothing) Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If (_tran Is Nothing) Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' id is overwritten only when the connector reports a positive value, so an update of
            ' an existing row keeps the id already held. The raw value is still returned.
            If Cmd.LastInsertedId > 0 Then
                id = Cmd.LastInsertedId
            End If
            Return (Cmd.LastInsertedId)
        End Using
    End Function
    ''' <summary>
    ''' Deletes the single row matching Me.id. The in-memory object keeps all its field values
    ''' afterwards, id included.
    ''' </summary>
    Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _rParam As New MySqlParameter
        Using Cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            Cmd.Transaction = tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "DELETE FROM cupon_pago WHERE id=?id"
                Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
                Cmd.Parameters.Add("?cupon_id", MySqlDbType.UInt32, 10).Value = cupon_id
                Cmd.ExecuteNonQuery()
                If (_tran Is Nothing) Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If (_tran Is Nothing) Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Walks Cupon, then Contrato, then Cliente. Any of these may load from the database on first
    ''' access, through the session connection rather than a connection the caller passes.
    ''' </summary>
    ReadOnly Property vCliente As String
        Get
            Return (Cupon.Contrato.Cliente.vAyN)
        End Get
    End Property

    ''' <summary>
    ''' Triggers the lazy Cupon load, so with cupon_id = 0 it reads the code of an empty cupon.
    ''' </summary>
    ReadOnly Property vCodigo As String
        Get
            Return (Cupon.codigo)
        End Get
    End Property

    ''' <summary>
    ''' Declared on the instance but uses no instance state, so any cupon_pago, even a fresh one,
    ''' can run it.
    ''' </summary>
    Public Function FillListByFilter(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, mostrar As String) As List(Of cupon_pago)
        Using Cmd As New MySqlCommand
            Dim _list As New List(Of cupon_pago)
            With Cmd
                .CommandText = "SELECT " + CAMPOS + " FROM cupon_pago c "
                ' The comparison ignores case, so "pendientes" works too. Any other value,
                ' including an empty string, selects rows that have a factura. A Nothing value
                ' throws on ToUpper.
                If mostrar.ToUpper = "PENDIENTES" Then
                    .CommandText += "WHERE ISNULL(c.factura_id) "
                Else
                    .CommandText += "WHERE NOT ISNULL(c.factura_id) "
                End If
                ' DATE() drops the time from fecha_pago, and desde.Date drops it from the lower
                ' bound. A payment at 23:59 on the desde day is therefore included.
                .CommandText += "AND DATE(c.fecha_pago) >= ?desde "
                .Parameters.AddWithValue("?desde", desde.Date)
                .CommandText += "AND DATE(c.fecha_pago) <= ?hasta "
                ' hasta is sent with its time. The date-only column value compares as midnight, so
                ' for hasta = the 10th at 15:30, a payment dated the 10th gives 10th 00:00 <= 10th
                ' 15:30 and is included. Both bounds are inclusive.
                .Parameters.AddWithValue("?hasta", hasta)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable()
                Da.Fill(Dt)
                CargarLista(Dt, _list)
            End With
            Return (_list)
        End Using
    End Function

End Class
