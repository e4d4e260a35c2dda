''' <summary>
''' Maps rows of the contrato_excepcion MySQL table to objects and writes them back. The shared
''' FillList* functions run a SELECT over the CAMPOS column list and hand the resulting DataTable to
''' CargarLista, which builds one instance per row through CargarFila; FillBycontrato_excepcion
''' fills the current instance the same way. Insert, Update, InsertUpdate and Delete write the
''' scalar fields through parameterized commands. They open the connection when needed and either
''' join a caller's transaction or start and commit their own. Contrato, Servicio and
''' Cliente_sucursal lazily load related objects by their id fields over the session connection and
''' cache them.
''' </summary>
Public Class contrato_excepcion
    Private _id As Integer
    Private _fecha As Date
    Private _cantidad As Integer
    Private _importe_entrega As Decimal
    Private _importe_servicio As Decimal
    Private _horario As DateTime
    Private _tipo_pago As String
    Private _contrato_id As Integer
    Private _servicio_id As Integer
    Private _cliente_sucursal_id As Integer
    ''' <summary>
    ''' Row-state marker. Neither the constructor nor CargarFila sets it, so it stays the default
    ''' Char until a caller assigns it. Clone carries it over to the copy.
    ''' </summary>
    Private _EstadoFila As Char

    ''' <summary>
    ''' Caches for the related objects. Each stays Nothing until its property is first read or
    ''' assigned, and changing the matching *_id field later does not clear it.
    ''' </summary>
    Private _Contrato As contrato
    Private _Servicio As servicio
    Private _Cliente_sucursal As cliente_sucursal
    Property id As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property
    Property fecha As Date
        Get
            Return _fecha
        End Get
        Set(value As Date)
            _fecha = value
        End Set
    End Property
    Property cantidad As Integer
        Get
            Return _cantidad
        End Get
        Set(value As Integer)
            _cantidad = value
        End Set
    End Property
    Property importe_entrega As Decimal
        Get
            Return _importe_entrega
        End Get
        Set(value As Decimal)
            _importe_entrega = value
        End Set
    End Property
    Property importe_servicio As Decimal
        Get
            Return _importe_servicio
        End Get
        Set(value As Decimal)
            _importe_servicio = value
        End Set
    End Property
    Property horario As DateTime
        Get
            Return _horario
        End Get
        Set(value As DateTime)
            _horario = value
        End Set
    End Property
    Property tipo_pago As String
        Get
            Return _tipo_pago
        End Get
        Set(value As String)
            _tipo_pago = value
        End Set
    End Property
    Property contrato_id As Integer
        Get
            Return _contrato_id
        End Get
        Set(value As Integer)
            _contrato_id = value
        End Set
    End Property
    Property servicio_id As Integer
        Get
            Return _servicio_id
        End Get
        Set(value As Integer)
            _servicio_id = value
        End Set
    End Property
    Property cliente_sucursal_id As Integer
        Get
            Return _cliente_sucursal_id
        End Get
        Set(value As Integer)
            _cliente_sucursal_id = value
        End Set
    End Property

    Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    Property Contrato As contrato
        Get
            ' The cache is built only once. A contrato_id of 0 or less yields an empty contrato
            ' and no query, so later reads keep returning that empty object even if contrato_id is
            ' set afterwards.
            If (_Contrato Is Nothing) Then
                _Contrato = New contrato()
                If (_contrato_id > 0) Then
                    ' Runs over the session connection, not a connection the caller passed in, so
                    ' reading this property can query the database.
                    _Contrato.FillBycontrato(_contrato_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Contrato
        End Get
        Set(value As contrato)
            _Contrato = value
        End Set
    End Property
    Property Servicio As servicio
        Get
            ' Same lazy pattern as Contrato: an empty servicio is created, and it is filled only
            ' when servicio_id is positive.
            If (_Servicio Is Nothing) Then
                _Servicio = New servicio()
                If (_servicio_id > 0) Then
                    _Servicio.FillByservicio(_servicio_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Servicio
        End Get
        Set(value As servicio)
            _Servicio = value
        End Set
    End Property
    Property Cliente_sucursal As cliente_sucursal
        Get
            ' Same lazy pattern as the other related objects. A cliente_sucursal_id of 0 gives an
            ' empty object, which matches the writers storing 0 as NULL.
            If (_Cliente_sucursal Is Nothing) Then
                _Cliente_sucursal = New cliente_sucursal()
                If (_cliente_sucursal_id > 0) Then
                    _Cliente_sucursal.FillBycliente_sucursal(_cliente_sucursal_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cliente_sucursal
        End Get
        Set(value As cliente_sucursal)
            _Cliente_sucursal = value
        End Set
    End Property
    ''' <summary>
    ''' Column list shared by every SELECT here. Each query aliases the table as c to match the
    ''' prefixes. CargarFila reads columns by name, so the order does not matter, but every name
    ''' listed must exist in the result.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.id,c.fecha,c.cantidad,c.importe_entrega,c.importe_servicio,c.horario,c.tipo_pago,c.contrato_id,c.servicio_id,c.cliente_sucursal_id"
        End Get
    End Property
    Public Sub New()
        id = 0
        ' VB converts the string to a Date implicitly, so new objects start with this fixed date
        ' and time as their empty value.
        fecha = "1900-01-01 00:00:00"
        cantidad = 0
        importe_entrega = 0
        importe_servicio = 0
        horario = "1900-01-01 00:00:00"
        tipo_pago = ""
        contrato_id = 0
        servicio_id = 0
        cliente_sucursal_id = 0
    End Sub

    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila. The cached related objects are not copied, so
    ''' the clone reloads them lazily from its own ids when they are read.
    ''' </summary>
    Public Function Clone() As contrato_excepcion
        Dim nuevo As New contrato_excepcion()
        nuevo.id = id
        nuevo.fecha = fecha
        nuevo.cantidad = cantidad
        nuevo.importe_entrega = importe_entrega
        nuevo.importe_servicio = importe_servicio
        nuevo.horario = horario
        nuevo.tipo_pago = tipo_pago
        nuevo.contrato_id = contrato_id
        nuevo.servicio_id = servicio_id
        nuevo.cliente_sucursal_id = cliente_sucursal_id

        nuevo.EstadoFila = EstadoFila
        Return nuevo
    End Function

    ''' <summary>
    ''' Returns every row of the table, unfiltered. An empty table gives an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of contrato_excepcion)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of contrato_excepcion)
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM contrato_excepcion c"
            Cmd.Connection = _Conexion
            Dim DAdapter As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            DAdapter.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Filters on one contract through a bound parameter. The vbCrLf keeps the table alias and the
    ''' WHERE clause apart in the SQL text.
    ''' </summary>
    Public Shared Function FillListByContrato(ByVal contrato_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of contrato_excepcion)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of contrato_excepcion)
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM contrato_excepcion c" & vbCrLf
            Cmd.CommandText &= "WHERE contrato_id = ?contrato_id"
            Cmd.Parameters.AddWithValue("?contrato_id", contrato_id)
            Cmd.Connection = _Conexion
            Dim DAdapter As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            DAdapter.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Same shape as FillListByContrato, filtered on servicio_id.
    ''' </summary>
    Public Shared Function FillListByServicio(ByVal servicio_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of contrato_excepcion)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of contrato_excepcion)
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM contrato_excepcion c" & vbCrLf
            Cmd.CommandText &= "WHERE servicio_id = ?servicio_id"
            Cmd.Parameters.AddWithValue("?servicio_id", servicio_id)
            Cmd.Connection = _Conexion
            Dim DAdapter As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            DAdapter.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Same shape as FillListByContrato, filtered on cliente_sucursal_id. Rows stored with NULL
    ''' here never match a numeric argument.
    ''' </summary>
    Public Shared Function FillListByCliente_sucursal(ByVal cliente_sucursal_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of contrato_excepcion)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of contrato_excepcion)
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM contrato_excepcion c" & vbCrLf
            Cmd.CommandText &= "WHERE cliente_sucursal_id = ?cliente_sucursal_id"
            Cmd.Parameters.AddWithValue("?cliente_sucursal_id", cliente_sucursal_id)
            Cmd.Connection = _Conexion
            Dim DAdapter As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            DAdapter.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Appends to the list it is given rather than creating one, so the callers pass in a new list.
    ''' A table with no rows leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of contrato_excepcion))
        Dim I As contrato_excepcion
        If (Dt.Rows.Count > 0) Then
            For Each Fila As DataRow In Dt.Rows
                I = New contrato_excepcion()
                CargarFila(Fila, I)
                Lista.Add(I)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each column is checked for DBNull before it is assigned, because assigning DBNull to these
    ''' typed properties would throw. Nulls become the same empty values the constructor uses.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As contrato_excepcion)
        If (Fila("id") IsNot DBNull.Value) Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If (Fila("fecha") IsNot DBNull.Value) Then
            ' Converts the database value to text and parses it back, so the result depends on the
            ' current culture's date format matching that text.
            O.fecha = Date.Parse(Fila("fecha").ToString)
        Else
            O.fecha = "1900-01-01 00:00:00"
        End If
        If (Fila("cantidad") IsNot DBNull.Value) Then
            O.cantidad = Fila("cantidad")
        Else
            O.cantidad = 0
        End If
        If (Fila("importe_entrega") IsNot DBNull.Value) Then
            O.importe_entrega = Fila("importe_entrega")
        Else
            O.importe_entrega = 0
        End If
        If (Fila("importe_servicio") IsNot DBNull.Value) Then
            O.importe_servicio = Fila("importe_servicio")
        Else
            O.importe_servicio = 0
        End If
        If (Fila("horario") IsNot DBNull.Value) Then
            O.horario = Date.Parse(Fila("horario").ToString)
        Else
            ' A null horario becomes a time-only value, midnight, instead of the constructor's
            ' full date string.
            O.horario = "00:00:00"
        End If
        If (Fila("tipo_pago") IsNot DBNull.Value) Then
            ' Direct assignment from the row's object. A non-null value is converted implicitly to
            ' the property type, so a column type that cannot convert throws here.
            O.tipo_pago = Fila("tipo_pago")
        Else
            O.tipo_pago = ""
        End If
        If (Fila("contrato_id") IsNot DBNull.Value) Then
            O.contrato_id = Fila("contrato_id")
        Else
            O.contrato_id = 0
        End If
        If (Fila("servicio_id") IsNot DBNull.Value) Then
            O.servicio_id = Fila("servicio_id")
        Else
            O.servicio_id = 0
        End If
        If (Fila("cliente_sucursal_id") IsNot DBNull.Value) Then
            O.cliente_sucursal_id = Fila("cliente_sucursal_id")
        Else
            O.cliente_sucursal_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Loads a single row by primary key into this instance. If no row matches, the fields keep
    ''' their current values and no error is raised.
    ''' </summary>
    Public Sub FillBycontrato_excepcion(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand()
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM contrato_excepcion c WHERE id=?id"
            Cmd.Connection = _Conexion
            Cmd.Parameters.AddWithValue("id", Id)
            Dim DAdapter As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            DAdapter.Fill(Dt)
            If (Dt.Rows.Count > 0) Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Inserts a new row and returns the generated key. The id column is left out of the INSERT so
    ''' the database assigns it. On success, Me.id is set to LastInsertedId.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim P1 As New MySql.Data.MySqlClient.MySqlParameter()
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand()
            ' The connection is opened if needed but not closed here, so it stays open for the
            ' caller and for later commands.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' With no transaction passed in, this method owns a new one and commits or rolls it
            ' back itself. With a caller's transaction, commit and rollback are left to the
            ' caller.
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction() Else Tran = _tran
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "INSERT INTO contrato_excepcion (fecha,cantidad,importe_entrega,importe_servicio,horario,tipo_pago,contrato_id,servicio_id,cliente_sucursal_id) VALUES (?fecha,?cantidad,?importe_entrega,?importe_servicio,?horario,?tipo_pago,?contrato_id,?servicio_id,?cliente_sucursal_id)"
                P1 = Cmd.Parameters.Add("?fecha", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                P1.Value = fecha
                P1 = Cmd.Parameters.Add("?cantidad", MySql.Data.MySqlClient.MySqlDbType.Int16, 4)
                P1.Value = cantidad
                P1 = Cmd.Parameters.Add("?importe_entrega", MySql.Data.MySqlClient.MySqlDbType.Decimal, 10)
                P1.Value = importe_entrega
                P1 = Cmd.Parameters.Add("?importe_servicio", MySql.Data.MySqlClient.MySqlDbType.Decimal, 10)
                P1.Value = importe_servicio
                P1 = Cmd.Parameters.Add("?horario", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                P1.Value = horario
                P1 = Cmd.Parameters.Add("?tipo_pago", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                P1.Value = tipo_pago
                P1 = Cmd.Parameters.Add("?contrato_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                P1.Value = contrato_id
                P1 = Cmd.Parameters.Add("?servicio_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                P1.Value = servicio_id
                P1 = Cmd.Parameters.Add("?cliente_sucursal_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                ' 0 is the "no branch" value, so it is stored as NULL. For example,
                ' cliente_sucursal_id 0 writes NULL and 15 writes 15. CargarFila maps NULL back to
                ' 0.
                If (cliente_sucursal_id = 0) Then
                    P1.Value = DBNull.Value
                Else
                    P1.Value = cliente_sucursal_id
                End If
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()


            Catch ex As Exception
                ' Only a transaction this method started is rolled back. The caller then receives
                ' a plain System.Exception that carries only the original message.
                If _tran Is Nothing Then Tran.Rollback()
                Throw New System.Exception(ex.Message)
            End Try
            ' Read after the Try block, once the command has run and any owned transaction is
            ' committed.
            Me.id = Cmd.LastInsertedId
            Return Cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Overwrites every column of the row whose key equals id. It returns True whenever no
    ''' exception occurs, including when no row matched id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim P1 As New MySql.Data.MySqlClient.MySqlParameter()
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction() Else Tran = _tran
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "UPDATE contrato_excepcion SET fecha=?fecha,cantidad=?cantidad,importe_entrega=?importe_entrega,importe_servicio=?importe_servicio,horario=?horario,tipo_pago=?tipo_pago,contrato_id=?contrato_id,servicio_id=?servicio_id,cliente_sucursal_id=?cliente_sucursal_id WHERE id=?id"
                P1 = Cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                P1.Value = id
                P1 = Cmd.Parameters.Add("?fecha", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                P1.Value = fecha
                P1 = Cmd.Parameters.Add("?cantidad", MySql.Data.MySqlClient.MySqlDbType.Int16, 4)
                P1.Value = cantidad
                P1 = Cmd.Parameters.Add("?importe_entrega", MySql.Data.MySqlClient.MySqlDbType.Decimal, 10)
                P1.Value = importe_entrega
                P1 = Cmd.Parameters.Add("?importe_servicio", MySql.Data.MySqlClient.MySqlDbType.Decimal, 10)
                P1.Value = importe_servicio
                P1 = Cmd.Parameters.Add("?horario", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                P1.Value = horario
                P1 = Cmd.Parameters.Add("?tipo_pago", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                P1.Value = tipo_pago
                P1 = Cmd.Parameters.Add("?contrato_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                P1.Value = contrato_id
                P1 = Cmd.Parameters.Add("?servicio_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                P1.Value = servicio_id
                P1 = Cmd.Parameters.Add("?cliente_sucursal_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If (cliente_sucursal_id = 0) Then
                    P1.Value = DBNull.Value
                Else
                    P1.Value = cliente_sucursal_id
                End If
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()


            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New System.Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Upsert. An id of 0 is sent as NULL, so the database generates a new key and inserts. A
    ''' nonzero id that already exists triggers ON DUPLICATE KEY UPDATE on that row instead.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim P1 As New MySql.Data.MySqlClient.MySqlParameter()
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction() Else Tran = _tran
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "INSERT INTO contrato_excepcion (id,fecha,cantidad,importe_entrega,importe_servicio,horario,tipo_pago,contrato_id,servicio_id,cliente_sucursal_id) VALUES (?id,?fecha,?cantidad,?importe_entrega,?importe_servicio,?horario,?tipo_pago,?contrato_id,?servicio_id,?cliente_sucursal_id)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE fecha=?fecha,cantidad=?cantidad,importe_entrega=?importe_entrega,importe_servicio=?importe_servicio,horario=?horario,tipo_pago=?tipo_pago,contrato_id=?contrato_id,servicio_id=?servicio_id,cliente_sucursal_id=?cliente_sucursal_id"
                P1 = Cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                ' For example, id 0 writes NULL and inserts a new row, while id 42 either inserts
                ' row 42 or updates it if it exists.
                If (id = 0) Then
                    P1.Value = DBNull.Value
                Else
                    P1.Value = id
                End If
                P1 = Cmd.Parameters.Add("?fecha", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                P1.Value = fecha
                P1 = Cmd.Parameters.Add("?cantidad", MySql.Data.MySqlClient.MySqlDbType.Int16, 4)
                P1.Value = cantidad
                P1 = Cmd.Parameters.Add("?importe_entrega", MySql.Data.MySqlClient.MySqlDbType.Decimal, 10)
                P1.Value = importe_entrega
                P1 = Cmd.Parameters.Add("?importe_servicio", MySql.Data.MySqlClient.MySqlDbType.Decimal, 10)
                P1.Value = importe_servicio
                P1 = Cmd.Parameters.Add("?horario", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                P1.Value = horario
                P1 = Cmd.Parameters.Add("?tipo_pago", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                P1.Value = tipo_pago
                P1 = Cmd.Parameters.Add("?contrato_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                P1.Value = contrato_id
                P1 = Cmd.Parameters.Add("?servicio_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                P1.Value = servicio_id
                P1 = Cmd.Parameters.Add("?cliente_sucursal_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If (cliente_sucursal_id = 0) Then
                    P1.Value = DBNull.Value
                Else
                    P1.Value = cliente_sucursal_id
                End If
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()


            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New System.Exception(ex.Message)
            End Try
            ' Me.id is replaced only when the driver reports a positive generated key. Otherwise
            ' the current id is kept, and the raw value is still returned.
            If Cmd.LastInsertedId > 0 Then
                Me.id = Cmd.LastInsertedId
            End If
            Return Cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Deletes by the current id. It returns True whenever no exception occurs, even if no row had
    ''' that id.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim P1 As New MySql.Data.MySqlClient.MySqlParameter()
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction() Else Tran = _tran
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "DELETE FROM contrato_excepcion WHERE id=?id"
                P1 = Cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                P1.Value = id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()


            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New System.Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Kept only as an alias of cantidad, and it returns the same value.
    ''' </summary>
    <Obsolete("No se usa más. Usar cantidad.")>
    Public ReadOnly Property vCantidadFinal As Integer
        Get
            Return Me.cantidad
        End Get
    End Property

    ''' <summary>
    ''' Reading this triggers the lazy Servicio load, so it can query the database. It returns the
    ''' empty servicio's descripcion when servicio_id is 0.
    ''' </summary>
    Public ReadOnly Property vServicio As String
        Get
            Return Me.Servicio.descripcion
        End Get
    End Property
    ''' <summary>
    ''' Reading this triggers the lazy Cliente_sucursal load, so it can query over the session
    ''' connection.
    ''' </summary>
    Public ReadOnly Property vClienteSucursal As String
        Get
            Return Me.Cliente_sucursal.direccion
        End Get
    End Property

    ''' <summary>
    ''' Loads the exceptions for several contracts in one query. An empty id list returns an empty
    ''' list without querying.
    ''' </summary>
    Public Shared Function FillListByContratoIds(ContratoID As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional fecha As Date = Nothing) As List(Of contrato_excepcion)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of contrato_excepcion)

            If ContratoID.Count > 0 Then
                With Cmd
                    Dim IN_ As String
                    ' Builds the IN list from the integers, then drops the trailing comma. For
                    ' example, {3, 7, 9} becomes "3,7,9,", which is trimmed to "3,7,9". The values
                    ' are typed Integer, so only digits and signs reach the SQL text.
                    For Each ID As Integer In ContratoID
                        IN_ &= ID & ","
                    Next
                    IN_ = IN_.Remove(IN_.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM contrato_excepcion c " & vbCrLf & " WHERE contrato_id IN (" & IN_ & ")"
                    ' The optional fecha defaults to Nothing, the minimum Date, and that value
                    ' skips the date filter. Any other date adds a day-level match through
                    ' DATE(fecha).
                    If fecha <> Nothing Then
                        .CommandText &= "AND DATE(fecha)=?fecha"
                        ' Only the date part is bound, so a caller's time of day is ignored.
                        .Parameters.AddWithValue("?fecha", fecha.Date)
                    End If
                    .Connection = _Conexion
                    Dim DAdapter As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                    Dim Dt As New DataTable
                    DAdapter.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Uses the session connection instead of a passed one. It matches fecha by exact equality, so
    ''' the parameter's time component must equal the stored value for a row to be returned.
    ''' </summary>
    Public Shared Function FillContratoExcepcionByFechaContradoID(ContratoId As Integer, Fecha As Date) As List(Of contrato_excepcion)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of contrato_excepcion)
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM contrato_excepcion c " & vbCrLf & "WHERE contrato_id=?contrato_id AND fecha=?fecha" & vbCrLf
            Cmd.Connection = ClsVariablesSesion.Instancia.getConn
            With Cmd
                .Parameters.AddWithValue("contrato_id", ContratoId)
                .Parameters.AddWithValue("fecha", Fecha)
            End With
            Dim DAdapter As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            DAdapter.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

End Class
