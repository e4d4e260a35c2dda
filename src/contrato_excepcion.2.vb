' Maps rows of the contrato_excepcion MySQL table to objects and back. The shared FillList methods
' build a SELECT from the column list in CAMPOS, fill a DataTable through a MySqlDataAdapter, and
' turn each row into an object via CargarLista and CargarFila. FillBycontrato_excepcion loads one
' row into the current instance instead. Insert, Update, InsertUpdate and Delete write the
' instance's fields with typed parameters; each opens the connection if needed and either joins
' the caller's transaction or runs and ends its own. The related contrato, servicio and
' cliente_sucursal objects are loaded on first read, using the stored foreign key ids and the
' session connection from ClsVariablesSesion.
Imports MySql.Data.MySqlClient
Imports System.data.DataTable
Imports modFunciones
Public Class contrato_excepcion

    Private _id As Integer
    Private _fecha As Date
    Private _cantidad As Integer
    Private _importe_entrega As Decimal
    Private _importe_servicio As Decimal
    Private _horario As Date
    Private _tipo_pago As String
    Private _contrato_id As Integer
    Private _servicio_id As Integer
    Private _cliente_sucursal_id As Integer
    ''' <summary>
    ''' Copied by Clone, but no load or save method in this class reads or sets it, so it keeps
    ''' whatever a caller assigns.
    ''' </summary>
    Private _EstadoFila As Char
    ''' <summary>
    ''' Cache for the related objects: Nothing until the matching property is first read, and kept
    ''' after that.
    ''' </summary>
    Private _Contrato As contrato
    Private _Servicio As servicio
    Private _Cliente_sucursal As cliente_sucursal
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal value As Integer)
            Me._id = value
        End Set
    End Property
    Public Property fecha() As Date
        Get
            Return Me._fecha
        End Get
        Set(ByVal value As Date)
            Me._fecha = value
        End Set
    End Property
    Public Property cantidad() As Integer
        Get
            Return Me._cantidad
        End Get
        Set(ByVal value As Integer)
            Me._cantidad = value
        End Set
    End Property
    Public Property importe_entrega() As Decimal
        Get
            Return Me._importe_entrega
        End Get
        Set(ByVal value As Decimal)
            Me._importe_entrega = value
        End Set
    End Property
    Public Property importe_servicio() As Decimal
        Get
            Return Me._importe_servicio
        End Get
        Set(ByVal value As Decimal)
            Me._importe_servicio = value
        End Set
    End Property
    Public Property horario() As Date
        Get
            Return Me._horario
        End Get
        Set(ByVal value As Date)
            Me._horario = value
        End Set
    End Property
    Public Property tipo_pago() As String
        Get
            Return Me._tipo_pago
        End Get
        Set(ByVal value As String)
            Me._tipo_pago = value
        End Set
    End Property
    Public Property contrato_id() As Integer
        Get
            Return Me._contrato_id
        End Get
        Set(ByVal value As Integer)
            Me._contrato_id = value
        End Set
    End Property
    Public Property servicio_id() As Integer
        Get
            Return Me._servicio_id
        End Get
        Set(ByVal value As Integer)
            Me._servicio_id = value
        End Set
    End Property
    Public Property cliente_sucursal_id() As Integer
        Get
            Return Me._cliente_sucursal_id
        End Get
        Set(ByVal value As Integer)
            Me._cliente_sucursal_id = value
        End Set
    End Property
    Public Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(ByVal value As Char)
            Me._EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' On first read this creates a contrato and fills it only when contrato_id is positive; with
    ''' id 0 an empty contrato is cached and returned. Once cached, changing contrato_id does not
    ''' reload it, and the lookup uses the session connection rather than any connection passed to
    ''' this object's methods.
    ''' </summary>
    Public Property Contrato() As contrato
        Get
            If _Contrato Is Nothing Then
                _Contrato = new contrato()
                If _contrato_id > 0 Then _Contrato.FillBycontrato(_contrato_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return Me._Contrato
        End Get
        Set(ByVal value As contrato)
            Me._Contrato = Value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy pattern as Contrato: a servicio is created once and filled only when servicio_id
    ''' is positive.
    ''' </summary>
    Public Property Servicio() As servicio
        Get
            If _Servicio Is Nothing Then
                _Servicio = new servicio()
                If _servicio_id > 0 Then _Servicio.FillByservicio(_servicio_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return Me._Servicio
        End Get
        Set(ByVal value As servicio)
            Me._Servicio = Value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy pattern: a cliente_sucursal is created once and filled only when
    ''' cliente_sucursal_id is positive.
    ''' </summary>
    Public Property Cliente_sucursal() As cliente_sucursal
        Get
            If _Cliente_sucursal Is Nothing Then
                _Cliente_sucursal = new cliente_sucursal()
                If _cliente_sucursal_id > 0 Then _Cliente_sucursal.FillBycliente_sucursal(_cliente_sucursal_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return Me._Cliente_sucursal
        End Get
        Set(ByVal value As cliente_sucursal)
            Me._Cliente_sucursal = Value
        End Set
    End Property

    ''' <summary>
    ''' Reading this can trigger the Servicio lazy load and so a database query through the session
    ''' connection.
    ''' </summary>
    Public ReadOnly Property vServicio() As String
        get
            Return Servicio.descripcion            
        End Get
    End Property

    ''' <summary>
    ''' Reading this can trigger the Cliente_sucursal lazy load and its query.
    ''' </summary>
    Public ReadOnly Property vClienteSucursal() As String
        get
            Return Cliente_sucursal.direccion            
        End Get
    End Property


    ''' <summary>
    ''' Every column carries the alias c, so each SELECT here must name the table as
    ''' "contrato_excepcion c". CargarFila reads the results by the bare column names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "c.id,c.fecha,c.cantidad,c.importe_entrega,c.importe_servicio,c.horario,c.tipo_pago,c.contrato_id,c.servicio_id,c.cliente_sucursal_id"
        End Get
    End Property

    ''' <summary>
    ''' The 1900-01-01 value stands for an unset date, and the string is converted to Date
    ''' implicitly. CargarFila uses the same value for a NULL fecha.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.fecha = "1900-01-01 00:00:00"
        Me.cantidad = 0
        Me.importe_entrega = 0
        Me.importe_servicio = 0
        Me.horario = "1900-01-01 00:00:00"
        Me.tipo_pago = ""
        Me.contrato_id = 0
        Me.servicio_id = 0
        Me.cliente_sucursal_id = 0
    End Sub
    ''' <summary>
    ''' Only the scalar fields and EstadoFila are copied. The cached related objects are not, so the
    ''' clone loads them again on first access.
    ''' </summary>
    Public Function Clone() As contrato_excepcion
        Dim _Temp As New contrato_excepcion
        With _Temp
            .id = Me.id
            .fecha = Me.fecha
            .cantidad = Me.cantidad
            .importe_entrega = Me.importe_entrega
            .importe_servicio = Me.importe_servicio
            .horario = Me.horario
            .tipo_pago = Me.tipo_pago
            .contrato_id = Me.contrato_id
            .servicio_id = Me.servicio_id
            .cliente_sucursal_id = Me.cliente_sucursal_id
            .EstadoFila = Me.EstadoFila
        End With
        Return _Temp
    End Function

    ''' <summary>
    ''' Returns every row with no filter. An empty table gives an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of contrato_excepcion)
        Using cmd As New MySqlCommand
            Dim _Tabla As New List(Of contrato_excepcion)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM contrato_excepcion c"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New System.data.DataTable
                da.Fill(Dt)
                CargarLista(Dt, _Tabla)
            End With
            Return _Tabla
        End Using
    End Function

    Public Shared Function FillListByContrato(contrato_id as Integer, ByRef _Conexion As MySqlConnection) As List(Of contrato_excepcion)
        Using cmd As New MySqlCommand
            Dim _Tabla As New List(Of contrato_excepcion)
            With cmd
                ' vbCrLf keeps the WHERE clause apart from the table alias; the id is sent as a
                ' parameter, not spliced into the text.
                .CommandText = "SELECT " & CAMPOS & " FROM contrato_excepcion c" & vbCrLf
                .commandtext &= "WHERE contrato_id = ?contrato_id"
                .Parameters.AddWithValue("?contrato_id", contrato_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New System.data.DataTable
                da.Fill(Dt)
                CargarLista(Dt, _Tabla)
            End With
            Return _Tabla
        End Using
    End Function

    Public Shared Function FillListByServicio(servicio_id as Integer, ByRef _Conexion As MySqlConnection) As List(Of contrato_excepcion)
        Using cmd As New MySqlCommand
            Dim _Tabla As New List(Of contrato_excepcion)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM contrato_excepcion c" & vbCrLf
                .commandtext &= "WHERE servicio_id = ?servicio_id"
                .Parameters.AddWithValue("?servicio_id", servicio_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New System.data.DataTable
                da.Fill(Dt)
                CargarLista(Dt, _Tabla)
            End With
            Return _Tabla
        End Using
    End Function

    Public Shared Function FillListByCliente_sucursal(cliente_sucursal_id as Integer, ByRef _Conexion As MySqlConnection) As List(Of contrato_excepcion)
        Using cmd As New MySqlCommand
            Dim _Tabla As New List(Of contrato_excepcion)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM contrato_excepcion c" & vbCrLf
                .commandtext &= "WHERE cliente_sucursal_id = ?cliente_sucursal_id"
                .Parameters.AddWithValue("?cliente_sucursal_id", cliente_sucursal_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New System.data.DataTable
                da.Fill(Dt)
                CargarLista(Dt, _Tabla)
            End With
            Return _Tabla
        End Using
    End Function

    ''' <summary>
    ''' Appends to the given list without clearing it. Each row becomes a fresh object, so
    ''' related-object caches start empty.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of contrato_excepcion))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim P As New contrato_excepcion
                CargarFila(Fila, P)
                Lista.Add(P)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column is checked for DBNull. Null ids, amounts and quantity become 0, tipo_pago
    ''' becomes "" and fecha becomes the 1900 date. A null horario becomes a time-only "00:00:00"
    ''' value instead of the 1900 date New uses. Dates go through ToString and DateTime.Parse, so
    ''' both steps use the current culture.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As contrato_excepcion)        
        If Fila("id") IsNot DBNull.Value Then O.id = Fila("id") Else O.id = 0
        If Fila("fecha") IsNot DBNull.Value Then O.fecha = DateTime.Parse(Fila("fecha").ToString) Else O.fecha = "1900-01-01 00:00:00" 
        If Fila("cantidad") IsNot DBNull.Value Then O.cantidad = Fila("cantidad") Else O.cantidad = 0
        If Fila("importe_entrega") IsNot DBNull.Value Then O.importe_entrega = Fila("importe_entrega") Else O.importe_entrega = 0
        If Fila("importe_servicio") IsNot DBNull.Value Then O.importe_servicio = Fila("importe_servicio") Else O.importe_servicio = 0
        If Fila("horario") IsNot DBNull.Value Then O.horario = DateTime.Parse(Fila("horario").ToString) Else O.horario = "00:00:00" 
        If Fila("tipo_pago") IsNot DBNull.Value Then O.tipo_pago = Fila("tipo_pago") Else O.tipo_pago = "" 
        If Fila("contrato_id") IsNot DBNull.Value Then O.contrato_id = Fila("contrato_id") Else O.contrato_id = 0
        If Fila("servicio_id") IsNot DBNull.Value Then O.servicio_id = Fila("servicio_id") Else O.servicio_id = 0
        If Fila("cliente_sucursal_id") IsNot DBNull.Value Then O.cliente_sucursal_id = Fila("cliente_sucursal_id") Else O.cliente_sucursal_id = 0
        End Sub
    ''' <summary>
    ''' Loads the row whose id matches into this instance. If no row matches, the fields keep their
    ''' current values and no error is raised. The parameter is added as "id" while the SQL says
    ''' ?id; Connector/NET resolves the name either way.
    ''' </summary>
    Public Sub FillBycontrato_excepcion(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM contrato_excepcion c WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New System.data.DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Inserts every field except id and lets the table assign the key. When _tran is Nothing, this
    ''' method begins, commits or rolls back its own transaction. When _tran is given, the caller
    ''' owns commit and rollback. On failure the error is rethrown as a plain Exception carrying
    ''' only the original message.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _param As New MySqlParameter
        Dim _Tran_ As MySqlTransaction
        Using cmd As New MySqlCommand
            ' The connection is opened here if it is closed, and this method leaves it open.
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Tran_ = _Conexion.BeginTransaction()
            Else
                _Tran_ = _tran
            End If
            cmd.Transaction = _Tran_
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO contrato_excepcion (fecha,cantidad,importe_entrega,importe_servicio,horario,tipo_pago,contrato_id,servicio_id,cliente_sucursal_id) VALUES (?fecha,?cantidad,?importe_entrega,?importe_servicio,?horario,?tipo_pago,?contrato_id,?servicio_id,?cliente_sucursal_id)"
                _param = cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0)
                _param.Value = Me.fecha
                _param = cmd.Parameters.Add("?cantidad", MySqlDbType.Int16, 4)
                _param.Value = Me.cantidad
                _param = cmd.Parameters.Add("?importe_entrega", MySqlDbType.Decimal, 10)
                _param.Value = Me.importe_entrega
                _param = cmd.Parameters.Add("?importe_servicio", MySqlDbType.Decimal, 10)
                _param.Value = Me.importe_servicio
                _param = cmd.Parameters.Add("?horario", MySqlDbType.DateTime, 0)
                _param.Value = Me.horario
                _param = cmd.Parameters.Add("?tipo_pago", MySqlDbType.Enum, 0)
                _param.Value = Me.tipo_pago
                _param = cmd.Parameters.Add("?contrato_id", MySqlDbType.UInt24, 5)
                _param.Value = Me.contrato_id
                _param = cmd.Parameters.Add("?servicio_id", MySqlDbType.UInt24, 5)
                _param.Value = Me.servicio_id
                _param = cmd.Parameters.Add("?cliente_sucursal_id", MySqlDbType.UInt32, 10)
                ' A cliente_sucursal_id of 0 is stored as NULL, and CargarFila turns NULL back
                ' into 0, so the value round-trips. contrato_id and servicio_id are written as 0
                ' when unset.
                If cliente_sucursal_id = 0 Then
                    _param.Value = DBNull.Value
                Else
                    _param.Value = Me.cliente_sucursal_id
                End If
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _Tran_.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _Tran_.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is the auto-increment value from this INSERT. For example, if the
            ' table assigns 57, both Me.id and the return value become 57.
            Me.id() = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Rewrites every column of the row whose id equals Me.id. The affected-row count from
    ''' ExecuteNonQuery is ignored, so True comes back even when no row matched, such as for id 0.
    ''' Transaction and connection handling are the same as in Insert.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _param As New MySqlParameter
        Dim _Tran_ As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Tran_ = _Conexion.BeginTransaction()
            Else
                _Tran_ = _tran
            End If
            cmd.Transaction = _Tran_
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE contrato_excepcion SET fecha=?fecha,cantidad=?cantidad,importe_entrega=?importe_entrega,importe_servicio=?importe_servicio,horario=?horario,tipo_pago=?tipo_pago,contrato_id=?contrato_id,servicio_id=?servicio_id,cliente_sucursal_id=?cliente_sucursal_id WHERE id=?id"
                _param = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                _param.Value = Me.id
                _param = cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0)
                _param.Value = Me.fecha
                _param = cmd.Parameters.Add("?cantidad", MySqlDbType.Int16, 4)
                _param.Value = Me.cantidad
                _param = cmd.Parameters.Add("?importe_entrega", MySqlDbType.Decimal, 10)
                _param.Value = Me.importe_entrega
                _param = cmd.Parameters.Add("?importe_servicio", MySqlDbType.Decimal, 10)
                _param.Value = Me.importe_servicio
                _param = cmd.Parameters.Add("?horario", MySqlDbType.DateTime, 0)
                _param.Value = Me.horario
                _param = cmd.Parameters.Add("?tipo_pago", MySqlDbType.Enum, 0)
                _param.Value = Me.tipo_pago
                _param = cmd.Parameters.Add("?contrato_id", MySqlDbType.UInt24, 5)
                _param.Value = Me.contrato_id
                _param = cmd.Parameters.Add("?servicio_id", MySqlDbType.UInt24, 5)
                _param.Value = Me.servicio_id
                _param = cmd.Parameters.Add("?cliente_sucursal_id", MySqlDbType.UInt32, 10)
                If cliente_sucursal_id = 0 Then
                    _param.Value = DBNull.Value
                Else
                    _param.Value = Me.cliente_sucursal_id
                End If
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _Tran_.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _Tran_.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' A single INSERT ... ON DUPLICATE KEY UPDATE statement. With id 0 the key is sent as NULL so
    ''' the table assigns a new one. With a nonzero id the row is inserted under that id, or, if the
    ''' key already exists, its other columns are overwritten.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _param As New MySqlParameter
        Dim _Tran_ As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Tran_ = _Conexion.BeginTransaction()
            Else
                _Tran_ = _tran
            End If
            cmd.Transaction = _Tran_
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO contrato_excepcion (id,fecha,cantidad,importe_entrega,importe_servicio,horario,tipo_pago,contrato_id,servicio_id,cliente_sucursal_id) VALUES (?id,?fecha,?cantidad,?importe_entrega,?importe_servicio,?horario,?tipo_pago,?contrato_id,?servicio_id,?cliente_sucursal_id)
 ON DUPLICATE KEY UPDATE fecha=?fecha,cantidad=?cantidad,importe_entrega=?importe_entrega,importe_servicio=?importe_servicio,horario=?horario,tipo_pago=?tipo_pago,contrato_id=?contrato_id,servicio_id=?servicio_id,cliente_sucursal_id=?cliente_sucursal_id"
                _param = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                If Me.id = 0 Then
                    _param.Value = DBNull.Value
                Else
                    _param.Value = Me.id
                End If
                _param = cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0)
                _param.Value = Me.fecha
                _param = cmd.Parameters.Add("?cantidad", MySqlDbType.Int16, 4)
                _param.Value = Me.cantidad
                _param = cmd.Parameters.Add("?importe_entrega", MySqlDbType.Decimal, 10)
                _param.Value = Me.importe_entrega
                _param = cmd.Parameters.Add("?importe_servicio", MySqlDbType.Decimal, 10)
                _param.Value = Me.importe_servicio
                _param = cmd.Parameters.Add("?horario", MySqlDbType.DateTime, 0)
                _param.Value = Me.horario
                _param = cmd.Parameters.Add("?tipo_pago", MySqlDbType.Enum, 0)
                _param.Value = Me.tipo_pago
                _param = cmd.Parameters.Add("?contrato_id", MySqlDbType.UInt24, 5)
                _param.Value = Me.contrato_id
                _param = cmd.Parameters.Add("?servicio_id", MySqlDbType.UInt24, 5)
                _param.Value = Me.servicio_id
                _param = cmd.Parameters.Add("?cliente_sucursal_id", MySqlDbType.UInt32, 10)
                If cliente_sucursal_id = 0 Then
                    _param.Value = DBNull.Value
                Else
                    _param.Value = Me.cliente_sucursal_id
                End If
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _Tran_.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _Tran_.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Me.id is replaced only when a positive id comes back, so a zero result keeps the
            ' current id. The return value is the raw LastInsertedId, which need not equal Me.id.
            If cmd.LastInsertedId > 0 Then id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Deletes by Me.id only. The result of ExecuteNonQuery is not checked, so True comes back even
    ''' when nothing was deleted.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _param As New MySqlParameter
        Dim _Tran_ As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Tran_ = _Conexion.BeginTransaction()
            Else
                _Tran_ = _tran
            End If
            cmd.Transaction = _Tran_
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM contrato_excepcion WHERE id=?id"
                _param = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                _param.Value = Me.id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _Tran_.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _Tran_.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Returns cantidad unchanged.
    ''' </summary>
    <Obsolete("No se usa más. Usar cantidad.")>
    Public ReadOnly Property vCantidadFinal() As Integer
        Get
            Return cantidad
        End Get
    End Property

    ''' <summary>
    ''' The optional fecha defaults to Nothing, which for a DateTime is DateTime.MinValue, so
    ''' MinValue means no date filter. An empty ContratoID list returns an empty list without any
    ''' query.
    ''' </summary>
    Public shared Function FillListByContratoIds(ContratoID as List(Of Integer), ByRef _Conexion As MySqlConnection, Optional fecha As datetime = Nothing) As List(Of contrato_excepcion)
        Using cmd As New MySqlCommand
            Dim _Tabla As New List(Of contrato_excepcion)
            If ContratoID.Count > 0 Then
                With cmd
                    Dim Ids as string
                    ' Builds the IN list from integers, e.g. {3, 7} gives "3,7," and the next line
                    ' trims it to "3,7". Ids starts as Nothing, which VB concatenation treats as
                    ' empty.
                    for each C as integer in ContratoID
                        Ids &= C &","
                    Next
                    Ids = Ids.Remove(Ids.Length -1)
                    .CommandText = "SELECT " & CAMPOS & " FROM contrato_excepcion c " & vbcrlf & " WHERE contrato_id IN (" & Ids & ")"
                    ' DATE() on the column and .Date on the argument make the filter match any
                    ' time of day on that calendar date.
                    if fecha <> Nothing then 
                        .CommandText &= "AND DATE(fecha)=?fecha"
                        .Parameters.AddWithValue("?fecha", fecha.Date)
                    end if
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New System.data.DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, _Tabla)
                End With
            End If
            Return _Tabla
        End Using
    End Function
    
    ''' <summary>
    ''' Runs on the session connection from ClsVariablesSesion instead of taking one as an argument.
    ''' Unlike FillListByContratoIds, fecha is compared with the full parameter value and no DATE()
    ''' wrapper.
    ''' </summary>
    Public Shared Function FillContratoExcepcionByFechaContradoID(ContratoId as Integer, Fecha as Date) As List(Of contrato_excepcion)
        Using cmd As New MySqlCommand
            Dim _Tabla As New List(Of contrato_excepcion)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM contrato_excepcion c " & vbcrlf & _
                "WHERE contrato_id=?contrato_id AND fecha=?fecha" & vbcrlf
                .Connection = ClsVariablesSesion.Instancia.getConn
                .Parameters.AddWithValue("contrato_id", ContratoId)
                .Parameters.AddWithValue("fecha", Fecha)
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New System.data.DataTable
                da.Fill(Dt)
                CargarLista(Dt, _Tabla)
            End With
            Return _Tabla
        End Using
    End Function

End Class
