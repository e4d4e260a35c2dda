' Maps rows of the pago_digital table to objects and writes them back through MySQL. Each read
' builds a SELECT over CAMPOS, fills a DataTable and passes the rows through CargarLista and
' CargarFila. Those turn NULL columns into the same defaults the constructor sets: 0, an empty
' string or 1900-01-01. Each write reverses this, sending those defaults as NULL parameters, so an
' unset value survives a round trip. Writes open the connection when needed and run inside either
' the caller's transaction or one they begin and end themselves. The related cuenta_digital and
' pago objects load lazily from the id fields, so set the ids before reading those properties.
Imports MySql.Data.MySqlClient
Public Class pago_digital

    Private _pago_id As Integer
    Private _cuenta_digital_id As Integer
    Private _nro_cupon As String
    Private _cheksum As String
    Private _fecha_pago As DateTime
    Private _importe_bruto As Decimal
    Private _importe_comision As Decimal
    Private _json As String

    ''' <summary>
    ''' Row state marker, copied by Clone but never read from or written to the database here. The
    ''' constructor does not set it, so a new object holds the default Char value.
    ''' </summary>
    Private _EstadoFila As Char

    ''' <summary>
    ''' Caches for the related objects. They stay Nothing until the matching property is first read,
    ''' then keep whatever was loaded, even if the id field changes afterwards.
    ''' </summary>
    Private _Cuenta_digital As cuenta_digital
    Private _Pago As pago

    Public Property pago_id() As Integer
        Get
            Return _pago_id
        End Get
        Set(ByVal value As Integer)
            _pago_id = value
        End Set
    End Property

    Public Property cuenta_digital_id() As Integer
        Get
            Return _cuenta_digital_id
        End Get
        Set(ByVal value As Integer)
            _cuenta_digital_id = value
        End Set
    End Property

    Public Property nro_cupon() As String
        Get
            Return _nro_cupon
        End Get
        Set(ByVal value As String)
            _nro_cupon = value
        End Set
    End Property

    Public Property cheksum() As String
        Get
            Return _cheksum
        End Get
        Set(ByVal value As String)
            _cheksum = value
        End Set
    End Property

    Public Property fecha_pago() As DateTime
        Get
            Return _fecha_pago
        End Get
        Set(ByVal value As DateTime)
            _fecha_pago = value
        End Set
    End Property

    Public Property importe_bruto() As Decimal
        Get
            Return _importe_bruto
        End Get
        Set(ByVal value As Decimal)
            _importe_bruto = value
        End Set
    End Property

    Public Property importe_comision() As Decimal
        Get
            Return _importe_comision
        End Get
        Set(ByVal value As Decimal)
            _importe_comision = value
        End Set
    End Property

    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    Public Property json() As String
        Get
            Return _json
        End Get
        Set(ByVal value As String)
            _json = value
        End Set
    End Property

    Public Property Cuenta_digital() As cuenta_digital
        Get
            ' Loads only once. When the cache is empty, a fresh cuenta_digital is created and
            ' filled from the session connection, but only if cuenta_digital_id is positive. With
            ' an id of 0 the caller gets an empty object rather than Nothing.
            If _Cuenta_digital Is Nothing Then
                _Cuenta_digital = New cuenta_digital()
                If _cuenta_digital_id > 0 Then _Cuenta_digital.FillBycuenta_digital(_cuenta_digital_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Cuenta_digital
        End Get
        Set(ByVal value As cuenta_digital)
            _Cuenta_digital = value
        End Set
    End Property

    Public Property Pago() As pago
        Get
            ' Same lazy pattern as Cuenta_digital. With pago_id of 0 the returned pago stays
            ' unfilled, and a later change to pago_id will not reload it unless the property is
            ' first set back to Nothing.
            If _Pago Is Nothing Then
                _Pago = New pago()
                If _pago_id > 0 Then _Pago.FillBypago(_pago_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Pago
        End Get
        Set(ByVal value As pago)
            _Pago = value
        End Set
    End Property


    ''' <summary>
    ''' These defaults double as "no value" sentinels. Insert, Update and InsertUpdate send 0
    ''' amounts, empty strings and the 1900-01-01 date as NULL, and CargarFila maps NULL back to
    ''' them.
    ''' </summary>
    Public Sub New()
        _pago_id = 0
        _cuenta_digital_id = 0
        _nro_cupon = ""
        _cheksum = ""
        ' The string literal is converted implicitly to a DateTime. Insert and Update compare
        ' fecha_pago against the same literal to decide when to send NULL.
        _fecha_pago = "1900-01-01 00:00:00"
        _importe_bruto = 0
        _importe_comision = 0
        _json = ""

    End Sub

    ''' <summary>
    ''' Copies the scalar fields and EstadoFila into a new object. The cached Cuenta_digital and
    ''' Pago objects and the vRegistrado flag are not copied, so the clone loads its related objects
    ''' again on first access.
    ''' </summary>
    Public Function Clone() As pago_digital
        Dim _Obj As New pago_digital
        With _Obj
            .pago_id = _pago_id
            .cuenta_digital_id = _cuenta_digital_id
            .nro_cupon = _nro_cupon
            .cheksum = _cheksum
            .fecha_pago = _fecha_pago
            .importe_bruto = _importe_bruto
            .importe_comision = _importe_comision
            .json = _json
            .EstadoFila = _EstadoFila
        End With
        Return _Obj
    End Function


    ''' <summary>
    ''' Returns every row of the table. An empty table gives an empty list, never Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of pago_digital)
        Using MiComando As New MySqlCommand
            Dim Lista As New List(Of pago_digital)
            With MiComando
                ' The "p" alias is required because CAMPOS prefixes every column with "p.".
                .CommandText = "SELECT " + CAMPOS + " FROM pago_digital p"
                .Connection = _Conexion
                Dim Db As New MySqlDataAdapter(MiComando) : Dim Dt As New DataTable
                Db.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Same flow as FillList, filtered by the account id through a bound parameter.
    ''' </summary>
    Public Shared Function FillListByCuenta_digital(cuenta_digital_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_digital)
        Using MiComando As New MySqlCommand
            Dim Lista As New List(Of pago_digital)
            With MiComando
                .CommandText = "SELECT " + CAMPOS + " FROM pago_digital p" + vbCrLf
                .CommandText += "WHERE cuenta_digital_id = ?cuenta_digital_id"

                .Parameters.AddWithValue("?cuenta_digital_id", cuenta_digital_id)
                .Connection = _Conexion
                Dim Db As New MySqlDataAdapter(MiComando) : Dim Dt As New DataTable
                Db.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Same flow as FillList, filtered by pago_id. Several rows can come back when one pago_id
    ''' appears with different cuenta_digital_id values.
    ''' </summary>
    Public Shared Function FillListByPago(pago_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_digital)
        Using MiComando As New MySqlCommand
            Dim Lista As New List(Of pago_digital)
            With MiComando
                .CommandText = "SELECT " + CAMPOS + " FROM pago_digital p" + vbCrLf
                .CommandText += "WHERE pago_id = ?pago_id"

                .Parameters.AddWithValue("?pago_id", pago_id)
                .Connection = _Conexion
                Dim Db As New MySqlDataAdapter(MiComando) : Dim Dt As New DataTable
                Db.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Adds one new pago_digital per row to the list passed in, in the order the DataTable holds
    ''' them. Existing list contents are kept, and an empty table leaves the list untouched.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of pago_digital))
        Dim Fila As DataRow
        If Dt.Rows.Count > 0 Then
            For Each Fila In Dt.Rows : Dim O As New pago_digital
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads each column by name, so CAMPOS must supply all eight names. Assigning Nothing to an
    ''' Integer or Decimal property stores 0. For example, a NULL importe_comision becomes 0, which
    ''' Insert would send back as NULL.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As pago_digital)
        If (Not Fila("pago_id") Is DBNull.Value) Then O.pago_id = Fila("pago_id") Else O.pago_id = Nothing
        If (Not Fila("cuenta_digital_id") Is DBNull.Value) Then O.cuenta_digital_id = Fila("cuenta_digital_id") Else O.cuenta_digital_id = Nothing
        If (Not Fila("nro_cupon") Is DBNull.Value) Then O.nro_cupon = Fila("nro_cupon") Else O.nro_cupon = ""
        If (Not Fila("cheksum") Is DBNull.Value) Then O.cheksum = Fila("cheksum") Else O.cheksum = ""
        ' The date is rebuilt by parsing its string form, so the result depends on DateTime.Parse
        ' accepting the text the provider produces for that column.
        If (Not Fila("fecha_pago") Is DBNull.Value) Then O.fecha_pago = DateTime.Parse(Fila("fecha_pago").ToString()) Else O.fecha_pago = "1900-01-01 00:00:00"
        If (Not Fila("importe_bruto") Is DBNull.Value) Then O.importe_bruto = Fila("importe_bruto") Else O.importe_bruto = Nothing
        If (Not Fila("importe_comision") Is DBNull.Value) Then O.importe_comision = Fila("importe_comision") Else O.importe_comision = Nothing
        If (Not Fila("json") Is DBNull.Value) Then O.json = Fila("json") Else O.json = ""
    End Sub

    ''' <summary>
    ''' Fills this instance from the first row with the given pago_id. When no row matches, every
    ''' field keeps its previous value, so callers cannot tell "not found" from the result alone.
    ''' </summary>
    Public Sub FillPagoDigitalByPagoID(PagoId As Integer, ByRef _Conexion As MySqlConnection)
        Using MiComando As New MySqlCommand
            With MiComando
                .CommandText = "SELECT " + CAMPOS + " FROM pago_digital p WHERE pago_id=?pago_id LIMIT 1"
                .Connection = _Conexion
                .Parameters.AddWithValue("pago_id", PagoId)
                Dim Db As New MySqlDataAdapter(MiComando) : Dim Dt As New DataTable
                Db.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Behaves like the shared FillListByPago and does not read or change the instance it is called
    ''' on.
    ''' </summary>
    Public Function FillListByPagoID(PagoId As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_digital)
        Using MiComando As New MySqlCommand
            Dim Lista As New List(Of pago_digital)
            With MiComando
                .CommandText = "SELECT " + CAMPOS + " FROM pago_digital p WHERE pago_id=?pago_id "
                .Connection = _Conexion
                .Parameters.AddWithValue("pago_id", PagoId)
                Dim Db As New MySqlDataAdapter(MiComando) : Dim Dt As New DataTable
                Db.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarLista(Dt, Lista)
                End If
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Loads the single row identified by both pago_id and cuenta_digital_id into this instance. As
    ''' with FillPagoDigitalByPagoID, a miss leaves the fields unchanged.
    ''' </summary>
    Public Sub FillBypago_digital(PagoId As Integer, CuentaDigitalID As Integer, ByRef _Conexion As MySqlConnection)
        Using MiComando As New MySqlCommand
            With MiComando
                .CommandText = "SELECT " + CAMPOS + " FROM pago_digital p WHERE pago_id=?pago_id AND cuenta_digital_id=?cuenta_digital_id LIMIT 1"
                .Connection = _Conexion
                .Parameters.AddWithValue("pago_id", PagoId)
                .Parameters.AddWithValue("cuenta_digital_id", CuentaDigitalID)
                Dim Db As New MySqlDataAdapter(MiComando) : Dim Dt As New DataTable
                Db.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Writes all eight columns as a new row. The returned Id is the command's LastInsertedId, read
    ''' after the Try block, so it is taken only when the insert succeeded.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Id As Integer
        Dim param As New MySqlParameter
        Dim MiTransaccion As MySqlTransaction
        Using MiComando As New MySqlCommand
            ' Opens the connection when it is in any state other than Open. The other write
            ' methods open it only when the state is Closed.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()

            ' Without a caller transaction this method owns one and commits or rolls it back
            ' itself. With _tran supplied, it only enlists the command and leaves the commit or
            ' rollback to the caller.
            If _tran Is Nothing Then
                MiTransaccion = _Conexion.BeginTransaction
            Else
                MiTransaccion = _tran
            End If

            With MiComando
                .Transaction = MiTransaccion
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO pago_digital (pago_id,cuenta_digital_id,nro_cupon,cheksum,fecha_pago,importe_bruto,importe_comision,json) VALUES (?pago_id,?cuenta_digital_id,?nro_cupon,?cheksum,?fecha_pago,?importe_bruto,?importe_comision,?json)"

                    param = .Parameters.Add("?pago_id", MySqlDbType.UInt32, 10) : param.Value = pago_id
                    param = .Parameters.Add("?cuenta_digital_id", MySqlDbType.UInt16, 3) : param.Value = cuenta_digital_id
                    param = .Parameters.Add("?nro_cupon", MySqlDbType.VarChar, 30) : If nro_cupon = "" Then param.Value = DBNull.Value Else param.Value = nro_cupon
                    param = .Parameters.Add("?cheksum", MySqlDbType.VarChar, 250) : If cheksum = "" Then param.Value = DBNull.Value Else param.Value = cheksum
                    ' Sends a NULL date when fecha_pago still holds the constructor default. In
                    ' the same way, a 0 amount or an empty string below is stored as NULL.
                    param = .Parameters.Add("?fecha_pago", MySqlDbType.Date, 0) : If fecha_pago = "1900-01-01 00:00:00" Then param.Value = DBNull.Value Else param.Value = fecha_pago
                    param = .Parameters.Add("?importe_bruto", MySqlDbType.Decimal, 12) : If importe_bruto = 0 Then param.Value = DBNull.Value Else param.Value = importe_bruto
                    param = .Parameters.Add("?importe_comision", MySqlDbType.Decimal, 12) : If importe_comision = 0 Then param.Value = DBNull.Value Else param.Value = importe_comision
                    param = .Parameters.Add("?json", MySqlDbType.VarChar, 6000) : If json = "" Then param.Value = DBNull.Value Else param.Value = json


                    .ExecuteNonQuery()
                    If _tran Is Nothing Then MiTransaccion.Commit()
                Catch Ex As Exception
                    If _tran Is Nothing Then MiTransaccion.Rollback()
                    Throw New Exception(Ex.Message)
                End Try
                Id = .LastInsertedId
            End With
            Return Id
        End Using
    End Function


    ''' <summary>
    ''' Rewrites the non-key columns of the row matched by pago_id and cuenta_digital_id. It returns
    ''' True whenever no exception is raised, even if no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim MiTransaccion As MySqlTransaction
        Using MiComando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                MiTransaccion = _Conexion.BeginTransaction
            Else
                MiTransaccion = _tran
            End If

            With MiComando
                .Transaction = MiTransaccion
                .Connection = _Conexion
                Try
                    .CommandText = "UPDATE pago_digital SET nro_cupon=?nro_cupon,cheksum=?cheksum,fecha_pago=?fecha_pago,importe_bruto=?importe_bruto,importe_comision=?importe_comision, json=?json WHERE pago_id=?pago_id AND cuenta_digital_id=?cuenta_digital_id"

                    param = .Parameters.Add("?pago_id", MySqlDbType.UInt32, 10) : param.Value = pago_id
                    param = .Parameters.Add("?cuenta_digital_id", MySqlDbType.UInt16, 3) : param.Value = cuenta_digital_id
                    param = .Parameters.Add("?nro_cupon", MySqlDbType.VarChar, 30) : If nro_cupon = "" Then param.Value = DBNull.Value Else param.Value = nro_cupon
                    param = .Parameters.Add("?cheksum", MySqlDbType.VarChar, 250) : If cheksum = "" Then param.Value = DBNull.Value Else param.Value = cheksum
                    param = .Parameters.Add("?fecha_pago", MySqlDbType.Date, 0) : If fecha_pago = "1900-01-01 00:00:00" Then param.Value = DBNull.Value Else param.Value = fecha_pago
                    param = .Parameters.Add("?importe_bruto", MySqlDbType.Decimal, 12) : If importe_bruto = 0 Then param.Value = DBNull.Value Else param.Value = importe_bruto
                    param = .Parameters.Add("?importe_comision", MySqlDbType.Decimal, 12) : If importe_comision = 0 Then param.Value = DBNull.Value Else param.Value = importe_comision
                    param = .Parameters.Add("?json", MySqlDbType.VarChar, 6000) : If json = "" Then param.Value = DBNull.Value Else param.Value = json

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then MiTransaccion.Commit()
                Catch Ex As Exception
                    If _tran Is Nothing Then MiTransaccion.Rollback()
                    Throw New Exception(Ex.Message)
                End Try
                Return True
            End With
        End Using
    End Function

    ''' <summary>
    ''' Inserts the row, or, when a unique key is hit, overwrites the amounts, coupon, checksum and
    ''' date instead. The json column is not part of this statement in either case.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Dim MiTransaccion As MySqlTransaction
        Using MiComando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                MiTransaccion = _Conexion.BeginTransaction
            Else
                MiTransaccion = _tran
            End If

            With MiComando
                .Transaction = MiTransaccion
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO pago_digital (pago_id,cuenta_digital_id,nro_cupon,cheksum,fecha_pago,importe_bruto,importe_comision) VALUES (?pago_id,?cuenta_digital_id,?nro_cupon,?cheksum,?fecha_pago,?importe_bruto,?importe_comision)" + vbCrLf + " ON DUPLICATE KEY UPDATE nro_cupon=?nro_cupon,cheksum=?cheksum,fecha_pago=?fecha_pago,importe_bruto=?importe_bruto,importe_comision=?importe_comision"

                    param = .Parameters.Add("?pago_id", MySqlDbType.UInt32, 10) : param.Value = pago_id
                    param = .Parameters.Add("?cuenta_digital_id", MySqlDbType.UInt16, 3) : param.Value = cuenta_digital_id
                    param = .Parameters.Add("?nro_cupon", MySqlDbType.VarChar, 30) : If nro_cupon = "" Then param.Value = DBNull.Value Else param.Value = nro_cupon
                    param = .Parameters.Add("?cheksum", MySqlDbType.VarChar, 250) : If cheksum = "" Then param.Value = DBNull.Value Else param.Value = cheksum
                    param = .Parameters.Add("?fecha_pago", MySqlDbType.Date, 0) : If fecha_pago = "1900-01-01 00:00:00" Then param.Value = DBNull.Value Else param.Value = fecha_pago
                    param = .Parameters.Add("?importe_bruto", MySqlDbType.Decimal, 12) : If importe_bruto = 0 Then param.Value = DBNull.Value Else param.Value = importe_bruto
                    param = .Parameters.Add("?importe_comision", MySqlDbType.Decimal, 12) : If importe_comision = 0 Then param.Value = DBNull.Value Else param.Value = importe_comision

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then MiTransaccion.Commit()
                Catch Ex As Exception
                    If _tran Is Nothing Then MiTransaccion.Rollback()
                    Throw New Exception(Ex.Message)
                End Try
                ' pago_id is replaced only when the server reports a positive generated id, so a
                ' value set before the call survives an update that generated none. The raw
                ' LastInsertedId is returned either way.
                If .LastInsertedId > 0 Then
                    pago_id = .LastInsertedId
                End If
                Return .LastInsertedId()
            End With
        End Using
    End Function

    ''' <summary>
    ''' Removes the row matched by both ids, using the same transaction handling as Insert and
    ''' Update. It returns True whether or not a row was deleted.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim MiTransaccion As MySqlTransaction
        Using MiComando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                MiTransaccion = _Conexion.BeginTransaction
            Else
                MiTransaccion = _tran
            End If

            With MiComando
                .Transaction = MiTransaccion
                .Connection = _Conexion
                Try
                    .CommandText = "DELETE FROM pago_digital WHERE pago_id=?pago_id AND cuenta_digital_id=?cuenta_digital_id"

                    param = .Parameters.Add("?pago_id", MySqlDbType.UInt32, 10) : param.Value = pago_id
                    param = .Parameters.Add("?cuenta_digital_id", MySqlDbType.UInt16, 3) : param.Value = cuenta_digital_id

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then MiTransaccion.Commit()
                Catch Ex As Exception
                    If _tran Is Nothing Then MiTransaccion.Rollback()
                    Throw New Exception(Ex.Message)
                End Try

                Return True
            End With
        End Using
    End Function

    ''' <summary>
    ''' Net amount, gross minus commission. For example, 1000.00 gross with 35.50 commission gives
    ''' 964.50. Unset amounts count as 0.
    ''' </summary>
    Public ReadOnly Property vTotal As Decimal
        Get
            Return importe_bruto - importe_comision
        End Get
    End Property

    ''' <summary>
    ''' Reading this may hit the database, because Pago loads lazily before Factura and Entidad are
    ''' followed to vAyN.
    ''' </summary>
    Public ReadOnly Property vNombreCliente As String
        Get
            Return Pago.Factura.Entidad.vAyN
        End Get
    End Property

    ''' <summary>
    ''' Held only in memory. It is not loaded by CargarFila, not saved by any write and not copied
    ''' by Clone.
    ''' </summary>
    Dim _registrado As Boolean

    Public Property vRegistrado() As Boolean
        Get
            Return _registrado
        End Get
        Set(ByVal value As Boolean)
            _registrado = value
        End Set
    End Property

    ''' <summary>
    ''' Triggers the lazy Cuenta_digital load. When cuenta_digital_id is 0, the value comes from an
    ''' unfilled cuenta_digital.
    ''' </summary>
    Public ReadOnly Property vCuentaDigital As String
        Get
            Return Cuenta_digital.numero_cuenta
        End Get
    End Property

    ''' <summary>
    ''' Looks the row up by coupon number and by the account's numero_cuenta through a join on
    ''' cuenta_digital. When several rows match, only the first returned is kept, and a miss leaves
    ''' this instance unchanged.
    ''' </summary>
    Public Sub fillPagoDigitalByNroCupon(cupon As String, cuenta As String, ByRef _Conexion As MySqlConnection)
        Using MiComando As New MySqlCommand
            With MiComando
                .CommandText = "SELECT " + CAMPOS + " FROM pago_digital p INNER JOIN cuenta_digital cd ON cd.id = p.cuenta_digital_id WHERE cd.numero_cuenta = ?cuenta AND p.nro_cupon=?cupon"
                .Connection = _Conexion
                .Parameters.AddWithValue("?cupon", cupon)
                .Parameters.AddWithValue("?cuenta", cuenta)
                Dim Db As New MySqlDataAdapter(MiComando) : Dim Dt As New DataTable
                Db.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Matches on the coupon number alone, across all accounts, so the list may hold rows from
    ''' different cuenta_digital_id values.
    ''' </summary>
    Public Shared Function FillListByNroCupon(nro_cupon As String, ByRef _Conexion As MySqlConnection) As List(Of pago_digital)
        Using MiComando As New MySqlCommand
            Dim Lista As New List(Of pago_digital)
            With MiComando
                .CommandText = "SELECT " + CAMPOS + " FROM pago_digital p" + vbCrLf
                .CommandText += "WHERE p.nro_cupon = ?nro_cupon"

                .Parameters.AddWithValue("?nro_cupon", nro_cupon)
                .Connection = _Conexion
                Dim Db As New MySqlDataAdapter(MiComando) : Dim Dt As New DataTable
                Db.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Shared column list for every SELECT in this class. It assumes the pago_digital table is
    ''' aliased "p", and it must keep every column that CargarFila reads by name.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "p.pago_id,p.cuenta_digital_id,p.nro_cupon,p.cheksum,p.fecha_pago,p.importe_bruto,p.importe_comision,p.json"
        End Get
    End Property
End Class
