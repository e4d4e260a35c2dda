Imports MySql.Data.MySqlClient
''' <summary>
''' Clase que sobrecarga la tabla de la DB precheque
''' </summary>
Public Class precheque
    ''' <summary>
    ''' Objeto que sobrecarga el campo id de la tabla precheque
    ''' </summary>
    Private _id As Integer
    Property id() As Integer
        Get
            ' The property setters have no validation, so any value assigned here is written as
            ' is.
            Return Me._id
        End Get
        Set(ByVal value As Integer)
            Me._id = value
        End Set
    End Property
    ''' <summary>
    ''' Objeto que sobrecarga el campo fecha_emision de la tabla precheque
    ''' </summary>
    Private _fecha_emision As Date
    Property fecha_emision() As Date
        Get
            Return Me._fecha_emision
        End Get
        Set(ByVal value As Date)
            Me._fecha_emision = value
        End Set
    End Property
    ''' <summary>
    ''' Objeto que sobrecarga el campo vencimiento de la tabla precheque
    ''' </summary>
    Private _vencimiento As Date
    Property vencimiento() As Date
        Get
            Return Me._vencimiento
        End Get
        Set(ByVal value As Date)
            Me._vencimiento = value
        End Set
    End Property
    ''' <summary>
    ''' Objeto que sobrecarga el campo nro_cheque de la tabla precheque
    ''' </summary>
    Private _nro_cheque As String
    Property nro_cheque() As String
        Get
            Return Me._nro_cheque
        End Get
        Set(ByVal value As String)
            Me._nro_cheque = value
        End Set
    End Property
    ''' <summary>
    ''' Objeto que sobrecarga el campo banco de la tabla precheque
    ''' </summary>
    Private _banco As String
    Property banco() As String
        Get
            Return Me._banco
        End Get
        Set(ByVal value As String)
            Me._banco = value
        End Set
    End Property
    ''' <summary>
    ''' Objeto que sobrecarga el campo importe de la tabla precheque
    ''' </summary>
    Private _importe As Decimal
    Property importe() As Decimal
        Get
            Return Me._importe
        End Get
        Set(ByVal value As Decimal)
            Me._importe = value
        End Set
    End Property
    ''' <summary>
    ''' Objeto que sobrecarga el campo pertenece de la tabla precheque
    ''' </summary>
    Private _pertenece As String
    Property pertenece() As String
        Get
            Return Me._pertenece
        End Get
        Set(ByVal value As String)
            Me._pertenece = value
        End Set
    End Property
    ''' <summary>
    ''' Objeto que sobrecarga el campo conciliacion_banco de la tabla precheque
    ''' </summary>
    Private _conciliacion_banco As Boolean
    Property conciliacion_banco() As Boolean
        Get
            Return Me._conciliacion_banco
        End Get
        Set(ByVal value As Boolean)
            Me._conciliacion_banco = value
        End Set
    End Property
    ''' <summary>
    ''' Objeto que sobrecarga el campo conciliacion_prov de la tabla precheque
    ''' </summary>
    Private _conciliacion_prov As Boolean
    Property conciliacion_prov() As Boolean
        Get
            Return Me._conciliacion_prov
        End Get
        Set(ByVal value As Boolean)
            Me._conciliacion_prov = value
        End Set
    End Property
    ''' <summary>
    ''' Objeto que sobrecarga el campo pago_prov_id de la tabla precheque
    ''' </summary>
    Private _pago_prov_id As Integer
    Property pago_prov_id() As Integer
        Get
            Return Me._pago_prov_id
        End Get
        Set(ByVal value As Integer)
            Me._pago_prov_id = value
        End Set
    End Property
    ''' <summary>
    ''' Objeto que sobrecarga el campo pago_id de la tabla precheque
    ''' </summary>
    Private _pago_id As Integer
    Property pago_id() As Integer
        Get
            Return Me._pago_id
        End Get
        Set(ByVal value As Integer)
            Me._pago_id = value
        End Set
    End Property
    ''' <summary>
    ''' Objeto que sobrecarga el estado de la fila en la tabla precheque
    ''' </summary>
    Private _EstadoFila As Char
    ''' <summary>
    ''' This property is not a table column. It is not in CAMPOS, not read by CargarFila and not
    ''' written by Insert or Update. Only Clone copies it.
    ''' </summary>
    Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(ByVal value As Char)
            Me._EstadoFila = value
        End Set
    End Property
    Private _Prefactura_pago As prefactura_pago
    Public Property Prefactura_pago() As prefactura_pago
        Get
            ' The payment is loaded once and cached, so changing pago_id afterwards does not
            ' reload it. When pago_id is 0, an empty prefactura_pago is cached and returned rather
            ' than Nothing.
            If _Prefactura_pago Is Nothing Then
                _Prefactura_pago = New prefactura_pago
                If _pago_id > 0 Then
                    ' This getter takes no connection parameter. It reads through the session
                    ' connection and outside any transaction a caller may hold, so rows the caller
                    ' has not committed may not be visible here.
                    _Prefactura_pago.FillByprefactura_pago(_pago_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Prefactura_pago
        End Get
        Set(ByVal value As prefactura_pago)
            _Prefactura_pago = value
        End Set
    End Property
    ''' <summary>
    ''' Campos del modelo precheque
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            ' Every query must alias the table as p. CargarFila reads columns by name, so a column
            ' added here must also be read there.
            Return "p.id,p.fecha_emision,p.vencimiento,p.nro_cheque,p.banco,p.importe,p.pertenece,p.conciliacion_banco,p.conciliacion_prov,p.pago_prov_id,p.pago_id"
        End Get
    End Property
    ''' <summary>
    ''' Constructor por defecto que inicializa las propiedades que no aceptan valores nulos
    ''' </summary>
    Sub New()
        Me.id = 0
        ' 1900-01-01 marks a missing date. CargarFila uses the same value when the column is NULL.
        Me.fecha_emision = "1900-01-01 00:00:00"
        Me.vencimiento = "1900-01-01 00:00:00"
        Me.nro_cheque = ""
        Me.banco = ""
        Me.importe = 0
        Me.pertenece = ""
        Me.conciliacion_banco = False
        Me.conciliacion_prov = False
        Me.pago_prov_id = 0
        Me.pago_id = 0
    End Sub
    ''' <summary>
    ''' Trae todos los elementos de la tabla precheque y los devuelve en una lista genérica de objetos de la clase precheque
    ''' </summary>
    ''' <param name="_Conexion">Conexión MySqlConnection que puede ser abierta o cerrada</param>
    ''' <returns>Devuelve una lista genérica de objetos de la clase precheque</returns>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of precheque)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of precheque)
            With cmd
                ' No WHERE clause is used, so every row of the table is loaded into memory.
                .CommandText = "SELECT " & CAMPOS & " FROM precheque p"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                ' Fill opens a closed connection and closes it again, and it leaves an open one
                ' open.
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns every cheque with the given pago_id, or an empty list when there is none.
    ''' </summary>
    Public Shared Function FillListByPrefactura_pago(pago_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of precheque)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of precheque)
            With cmd
                ' The string must end with a line break before the appended WHERE. Without it the
                ' alias and keyword join into "pWHERE" and the SQL fails.
                .CommandText = "SELECT " & CAMPOS & " FROM precheque p
"
                With cmd
                    .CommandText &= "WHERE pago_id = ?pago_id"
                    .Parameters.AddWithValue("?pago_id", pago_id)
                End With
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Carga una lista genérica de precheque
    ''' </summary>
    ''' <param name="Dt">Tabla de donde tomará los datos</param>
    ''' <param name="Lista">Lista genérica de objetos precheque</param>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of precheque))
        ' An empty result leaves Lista unchanged. Rows are appended, so any items already in Lista
        ' are kept.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New precheque
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Carga un objeto precheque desde una fila de una tabla
    ''' </summary>
    ''' <param name="Fila">Fila de la tabla precheque</param>
    ''' <param name="O">Objeto de la clase precheque a cargar</param>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As precheque)
        ' Each NULL column gets the same default the constructor sets, so loaded objects and new
        ' ones share one convention for missing values.
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Fila("fecha_emision") IsNot DBNull.Value Then
            ' The date is converted through its text form and parsed back with the current
            ' culture.
            O.fecha_emision = Date.Parse(Fila("fecha_emision").ToString)
        Else
            O.fecha_emision = "1900-01-01 00:00:00"
        End If
        If Fila("vencimiento") IsNot DBNull.Value Then
            O.vencimiento = Date.Parse(Fila("vencimiento").ToString)
        Else
            O.vencimiento = "1900-01-01 00:00:00"
        End If
        If Fila("nro_cheque") IsNot DBNull.Value Then
            O.nro_cheque = Fila("nro_cheque")
        Else
            O.nro_cheque = ""
        End If
        If Fila("banco") IsNot DBNull.Value Then
            O.banco = Fila("banco")
        Else
            O.banco = ""
        End If
        If Fila("importe") IsNot DBNull.Value Then
            O.importe = Fila("importe")
        Else
            O.importe = 0
        End If
        If Fila("pertenece") IsNot DBNull.Value Then
            O.pertenece = Fila("pertenece")
        Else
            O.pertenece = ""
        End If
        If Fila("conciliacion_banco") IsNot DBNull.Value Then
            O.conciliacion_banco = Fila("conciliacion_banco")
        Else
            O.conciliacion_banco = False
        End If
        If Fila("conciliacion_prov") IsNot DBNull.Value Then
            O.conciliacion_prov = Fila("conciliacion_prov")
        Else
            O.conciliacion_prov = False
        End If
        If Fila("pago_prov_id") IsNot DBNull.Value Then
            O.pago_prov_id = Fila("pago_prov_id")
        Else
            O.pago_prov_id = 0
        End If
        If Fila("pago_id") IsNot DBNull.Value Then
            O.pago_id = Fila("pago_id")
        Else
            O.pago_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Trae un registro de la base de datos y lo vuelca en el objeto precheque
    ''' </summary>
    ''' <param name="Id">Parámetro Id de la tabla precheque</param>
    ''' <param name="_Conexion">Conexión MySqlConnection que puede ser abierta o cerrada</param>
    Public Sub FillByprecheque(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM precheque p WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                ' When no row matches, the object keeps its current values. They are not reset to
                ' the defaults.
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Loads into this object the first cheque found for the given pago_id.
    ''' </summary>
    Public Sub FillPreChequeByPago(pagoID As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM precheque p WHERE pago_id=?pago_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("pago_id", pagoID)
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                ' Only the first row is loaded when several cheques share the pago_id. Without
                ' ORDER BY, which row comes first is not defined.
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Clona el objeto actual
    ''' </summary>
    ''' <returns>Retorna el objeto clonado</returns>
    Public Function Clone() As precheque
        ' The cached Prefactura_pago is not copied, so the clone loads its own from pago_id the
        ' first time the property is read.
        Dim O As New precheque
        With O
            .id = Me.id
            .fecha_emision = Me.fecha_emision
            .vencimiento = Me.vencimiento
            .nro_cheque = Me.nro_cheque
            .banco = Me.banco
            .importe = Me.importe
            .pertenece = Me.pertenece
            .conciliacion_banco = Me.conciliacion_banco
            .conciliacion_prov = Me.conciliacion_prov
            .pago_prov_id = Me.pago_prov_id
            .pago_id = Me.pago_id
            .EstadoFila = Me.EstadoFila
        End With
        Return O
    End Function
    ''' <summary>
    ''' Inserta un objeto de la clase precheque y retorna el id del objeto insertado en la tabla precheque, en caso de error se arroja una excepción
    ''' </summary>
    ''' <param name="_Conexion">Conexión MySqlConnection que puede ser abierta o cerrada</param>
    ''' <returns>Retorna un valor ID que corresponde al objeto que se acaba de insertar</returns>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Prm As New MySqlParameter
        Dim _Tr As MySqlTransaction
        Using cmd As New MySqlCommand
            ' A closed connection is opened here and never closed by this method, so the caller
            ' keeps ownership of it.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            ' A transaction is opened only when the caller passes none. Only in that case is it
            ' committed or rolled back here. A caller's transaction is left open for the caller to
            ' finish.
            If _tran Is Nothing Then
                _Tr = _Conexion.BeginTransaction
            Else
                _Tr = _tran
            End If
            cmd.Transaction = _Tr
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO precheque (fecha_emision,vencimiento,nro_cheque,banco,importe,pertenece,conciliacion_banco,conciliacion_prov,pago_prov_id,pago_id) VALUES (?fecha_emision,?vencimiento,?nro_cheque,?banco,?importe,?pertenece,?conciliacion_banco,?conciliacion_prov,?pago_prov_id,?pago_id)"

                _Prm = cmd.Parameters.Add("?fecha_emision", MySqlDbType.Date, 0)
                _Prm.Value = Me.fecha_emision
                _Prm = cmd.Parameters.Add("?vencimiento", MySqlDbType.Date, 0)
                _Prm.Value = Me.vencimiento
                _Prm = cmd.Parameters.Add("?nro_cheque", MySqlDbType.VarChar, 30)
                _Prm.Value = Me.nro_cheque
                _Prm = cmd.Parameters.Add("?banco", MySqlDbType.VarChar, 80)
                ' An empty banco is stored as NULL, and CargarFila turns NULL back into "". An
                ' empty string and NULL therefore round-trip to the same value.
                If Me.banco = "" Then
                    _Prm.Value = DBNull.Value
                Else
                    _Prm.Value = Me.banco
                End If
                ' 7 is the parameter size. Any scale or range limit comes from the column
                ' definition.
                _Prm = cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                _Prm.Value = Me.importe
                ' A non-empty value must be one of the column's enum members, or the statement
                ' fails.
                _Prm = cmd.Parameters.Add("?pertenece", MySqlDbType.Enum, 0)
                If Me.pertenece = "" Then
                    _Prm.Value = DBNull.Value
                Else
                    _Prm.Value = Me.pertenece
                End If
                _Prm = cmd.Parameters.Add("?conciliacion_banco", MySqlDbType.Bit, 1)
                _Prm.Value = Me.conciliacion_banco
                _Prm = cmd.Parameters.Add("?conciliacion_prov", MySqlDbType.Bit, 1)
                _Prm.Value = Me.conciliacion_prov
                _Prm = cmd.Parameters.Add("?pago_prov_id", MySqlDbType.UInt32, 10)
                ' A pago_prov_id of 0 is stored as NULL, and NULL reads back as 0. pago_id below
                ' has no such mapping, so it is written as 0.
                If Me.pago_prov_id = 0 Then
                    _Prm.Value = DBNull.Value
                Else
                    _Prm.Value = Me.pago_prov_id
                End If
                _Prm = cmd.Parameters.Add("?pago_id", MySqlDbType.UInt32, 10)
                _Prm.Value = Me.pago_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Tr.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Tr.Rollback()
                End If
                ' Only the message is kept. The original exception type, such as MySqlException,
                ' and its stack are not passed on, so callers cannot catch by database error type.
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is read after the commit and narrowed to Integer. For example, 42
            ' becomes id 42. A value above Integer.MaxValue would overflow.
            Me.id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Actualiza un objeto de la clase precheque, en caso de error se arroja una excepción
    ''' </summary>
    ''' <param name="_Conexion">Conexión MySqlConnection que puede ser abierta o cerrada</param>
    ''' <returns>Retorna siempre true, en caso de error lanza una excepción</returns>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Prm As New MySqlParameter
        Dim _Tr As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Tr = _Conexion.BeginTransaction
            Else
                _Tr = _tran
            End If
            cmd.Transaction = _Tr
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE precheque SET fecha_emision=?fecha_emision,vencimiento=?vencimiento,nro_cheque=?nro_cheque,banco=?banco,importe=?importe,pertenece=?pertenece,conciliacion_banco=?conciliacion_banco,conciliacion_prov=?conciliacion_prov,pago_prov_id=?pago_prov_id,pago_id=?pago_id WHERE id=?id"

                _Prm = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' When id is 0 or no row matches, nothing changes and True is still returned,
                ' because the affected row count is not checked.
                _Prm.Value = Me.id
                _Prm = cmd.Parameters.Add("?fecha_emision", MySqlDbType.Date, 0)
                _Prm.Value = Me.fecha_emision
                _Prm = cmd.Parameters.Add("?vencimiento", MySqlDbType.Date, 0)
                _Prm.Value = Me.vencimiento
                _Prm = cmd.Parameters.Add("?nro_cheque", MySqlDbType.VarChar, 30)
                _Prm.Value = Me.nro_cheque
                _Prm = cmd.Parameters.Add("?banco", MySqlDbType.VarChar, 80)
                If Me.banco = "" Then
                    _Prm.Value = DBNull.Value
                Else
                    _Prm.Value = Me.banco
                End If
                _Prm = cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                _Prm.Value = Me.importe
                _Prm = cmd.Parameters.Add("?pertenece", MySqlDbType.Enum, 0)
                If Me.pertenece = "" Then
                    _Prm.Value = DBNull.Value
                Else
                    _Prm.Value = Me.pertenece
                End If
                _Prm = cmd.Parameters.Add("?conciliacion_banco", MySqlDbType.Bit, 1)
                _Prm.Value = Me.conciliacion_banco
                _Prm = cmd.Parameters.Add("?conciliacion_prov", MySqlDbType.Bit, 1)
                _Prm.Value = Me.conciliacion_prov
                _Prm = cmd.Parameters.Add("?pago_prov_id", MySqlDbType.UInt32, 10)
                If Me.pago_prov_id = 0 Then
                    _Prm.Value = DBNull.Value
                Else
                    _Prm.Value = Me.pago_prov_id
                End If
                _Prm = cmd.Parameters.Add("?pago_id", MySqlDbType.UInt32, 10)
                _Prm.Value = Me.pago_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Tr.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Tr.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Actualiza e inserta un objeto de la clase precheque, retorna el ID en caso de inserción
    ''' </summary>
    ''' <param name="_Conexion">Conexión MySqlConnection que puede ser abierta o cerrada, en caso de error se arroja una excepción</param>
    ''' <returns>Retorna el ID del registro en caso de insertarlo, en caso de error se arroja una excepción</returns>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Prm As New MySqlParameter
        Dim _Tr As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Tr = _Conexion.BeginTransaction
            Else
                _Tr = _tran
            End If
            cmd.Transaction = _Tr
            cmd.Connection = _Conexion
            Try
                ' ?id appears only in the VALUES list. The update branch changes every other
                ' column and leaves the key as it is.
                cmd.CommandText = "INSERT INTO precheque (id,fecha_emision,vencimiento,nro_cheque,banco,importe,pertenece,conciliacion_banco,conciliacion_prov,pago_prov_id,pago_id) VALUES (?id,?fecha_emision,?vencimiento,?nro_cheque,?banco,?importe,?pertenece,?conciliacion_banco,?conciliacion_prov,?pago_prov_id,?pago_id)
 ON DUPLICATE KEY UPDATE fecha_emision=?fecha_emision,vencimiento=?vencimiento,nro_cheque=?nro_cheque,banco=?banco,importe=?importe,pertenece=?pertenece,conciliacion_banco=?conciliacion_banco,conciliacion_prov=?conciliacion_prov,pago_prov_id=?pago_prov_id,pago_id=?pago_id"

                _Prm = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' When id is 0, NULL is sent so the auto-increment assigns a new id. A nonzero id
                ' that already exists turns the insert into an update of that row. A clash on any
                ' other unique key also takes the update branch.
                If Me.id = 0 Then
                    _Prm.Value = DBNull.Value
                Else
                    _Prm.Value = Me.id
                End If
                _Prm = cmd.Parameters.Add("?fecha_emision", MySqlDbType.Date, 0)
                _Prm.Value = Me.fecha_emision
                _Prm = cmd.Parameters.Add("?vencimiento", MySqlDbType.Date, 0)
                _Prm.Value = Me.vencimiento
                _Prm = cmd.Parameters.Add("?nro_cheque", MySqlDbType.VarChar, 30)
                _Prm.Value = Me.nro_cheque
                _Prm = cmd.Parameters.Add("?banco", MySqlDbType.VarChar, 80)
                If Me.banco = "" Then
                    _Prm.Value = DBNull.Value
                Else
                    _Prm.Value = Me.banco
                End If
                _Prm = cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                _Prm.Value = Me.importe
                _Prm = cmd.Parameters.Add("?pertenece", MySqlDbType.Enum, 0)
                If Me.pertenece = "" Then
                    _Prm.Value = DBNull.Value
                Else
                    _Prm.Value = Me.pertenece
                End If
                _Prm = cmd.Parameters.Add("?conciliacion_banco", MySqlDbType.Bit, 1)
                _Prm.Value = Me.conciliacion_banco
                _Prm = cmd.Parameters.Add("?conciliacion_prov", MySqlDbType.Bit, 1)
                _Prm.Value = Me.conciliacion_prov
                _Prm = cmd.Parameters.Add("?pago_prov_id", MySqlDbType.UInt32, 10)
                If Me.pago_prov_id = 0 Then
                    _Prm.Value = DBNull.Value
                Else
                    _Prm.Value = Me.pago_prov_id
                End If
                _Prm = cmd.Parameters.Add("?pago_id", MySqlDbType.UInt32, 10)
                _Prm.Value = Me.pago_id
                ' On failure, a transaction owned by this method is rolled back before the
                ' exception is rethrown.
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Tr.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Tr.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Only a positive generated id overwrites id, so an update keeps the current id. The
            ' value returned is whatever the command reported and may be 0.
            If cmd.LastInsertedId > 0 Then
                Me.id = cmd.LastInsertedId
            End If
            Return cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Elimina un objeto de la clase precheque de la tabla, en caso de error se arroja una excepción
    ''' </summary> 
    ''' <param name="_Conexion">Conexión MySqlConnection que puede ser abierta o cerrada</param>
    ''' <returns>Retorna siempre true, en caso de error lanza una excepción</returns>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Prm As New MySqlParameter
        Dim _Tr As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Tr = _Conexion.BeginTransaction
            Else
                _Tr = _tran
            End If
            cmd.Transaction = _Tr
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM precheque WHERE id=?id"

                _Prm = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' When id is 0 or no row matches, nothing is deleted and True is still returned.
                _Prm.Value = Me.id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Tr.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Tr.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
End Class
