' Maps the convenio table, joined one-to-one with entidad through entidad_id, onto an object that
' inherits the entidad fields. The shared FillList methods run a SELECT over CAMPOS, fill a
' DataTable and hand it to CargarLista, which builds one object per row through CargarFila;
' FillByconvenio uses the same CargarFila to load the current instance. Insert, Update and
' InsertUpdate first write the entidad part through IEntidad and then the convenio row, on a
' command that either joins the caller's transaction or opens, commits and rolls back its own.
' Sentinel values (the 1900-01-01 date and ids of 0) stand for NULL on both read and write, and
' Cuenta, CentrCosto and the forma_pago_combinacion list are resolved lazily and cached on first
' read. Option Strict Off lets the string sentinel date and untyped DataRow values be assigned to
' typed properties by implicit conversion.
Option Strict Off
Imports MySql.Data.MySqlClient
Imports modFunciones.FuncDB
Public Class convenio
    Inherits entidad
    'entidad heredada en propiedades: id, cuil, apellido, nombre, estado_civil, sexo, domicilio, fecha_nacimiento,
    'tipo_documento, nro_documento, mail, observacion, iva, foto, baja
    Public Property entidad_id As Integer
    Public Property nombre As String
    ''' <summary>
    ''' 1900-01-01 00:00:00 means no date here; CargarFila sets it when the column is NULL.
    ''' </summary>
    Public Property alta_convenio As Date
    ''' <summary>
    ''' Same sentinel as alta_convenio, and the write methods send NULL to the database when
    ''' baja_convenio still holds it.
    ''' </summary>
    Public Property baja_convenio As Date
    Public Property comision As Decimal
    Public Property tipo_comprobante As String
    ''' <summary>
    ''' 0 means no account: the write methods store NULL, CargarFila maps NULL back to 0, and the
    ''' Cuenta getter skips the lookup.
    ''' </summary>
    Public Property cuenta_id As Integer
    Public Property centro_costo_id As Integer
    ''' <summary>
    ''' Neither the constructor nor CargarFila sets this, so it keeps the Char default unless
    ''' assigned; Clone is the only method here that copies it.
    ''' </summary>
    Public Property EstadoFila As Char

    Private _Cuenta As modEntities.cuenta
    Public Property Cuenta() As modEntities.cuenta
        Get
            ' The first read caches a result. When cuenta_id is 0 or not found in
            ' ClsEnumerados.Instancia.Cuentas, an empty cuenta is cached, so a later change to
            ' cuenta_id is not seen until the property is set again, for example to Nothing.
            If _Cuenta Is Nothing Then
                _Cuenta = New modEntities.cuenta
                If Me.cuenta_id > 0 Then
                    Dim obj As modEntities.cuenta = ClsEnumerados.Instancia.Cuentas.Find(Function(x) x.id = Me.cuenta_id)
                    If obj IsNot Nothing Then _Cuenta = obj
                End If
            End If
            Return _Cuenta
        End Get
        Set(ByVal value As modEntities.cuenta)
            _Cuenta = value
        End Set
    End Property
    Private _CentrCosto As modEntities.centro_costo
    Public Property CentrCosto() As modEntities.centro_costo
        Get
            ' Same lazy caching as Cuenta: an empty centro_costo is cached when centro_costo_id is
            ' 0 or unmatched.
            If _CentrCosto Is Nothing Then
                _CentrCosto = New modEntities.centro_costo
                If Me.centro_costo_id > 0 Then
                    ' The match is on the centro_costo's entidad_id, not on an id field.
                    Dim obj As modEntities.centro_costo = ClsEnumerados.Instancia.lstCentroCostos.Find(Function(x) x.entidad_id = Me.centro_costo_id)
                    If obj IsNot Nothing Then _CentrCosto = obj
                End If
            End If
            Return _CentrCosto
        End Get
        Set(ByVal value As modEntities.centro_costo)
            _CentrCosto = value
        End Set
    End Property
    Private _lstPagoVale As List(Of modEntities.pago_vale)
    Public Property lstPagoVale() As List(Of modEntities.pago_vale)
        Get
            ' Nothing in this class loads vales; the getter only guarantees a non-Nothing list.
            If _lstPagoVale Is Nothing Then _lstPagoVale = New List(Of modEntities.pago_vale)
            Return _lstPagoVale
        End Get
        Set(ByVal value As List(Of modEntities.pago_vale))
            _lstPagoVale = value
        End Set
    End Property

    Private _lstFormaPagoCombinacion As List(Of modEntities.forma_pago_combinacion)
    Public Property lstFormaPagoCombinacion() As List(Of modEntities.forma_pago_combinacion)
        Get
            ' Loads from the database only when the inherited id is above 0, through the session
            ' connection. With id 0 an empty list is cached, so saving the object later does not
            ' trigger a reload unless the property is reset to Nothing.
            If _lstFormaPagoCombinacion Is Nothing Then
                _lstFormaPagoCombinacion = New List(Of modEntities.forma_pago_combinacion)
                If Me.id > 0 Then _lstFormaPagoCombinacion = modEntities.forma_pago_combinacion.
                    FillListByConvenio(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstFormaPagoCombinacion
        End Get
        Set(ByVal value As List(Of modEntities.forma_pago_combinacion))
            _lstFormaPagoCombinacion = value
        End Set
    End Property

    Public Shared ReadOnly Property CAMPOS As String
        Get
            ' Convenio columns from alias c come first, followed by entidad.CAMPOS. CargarFila
            ' reads columns by name, and the DataRow indexer throws on a name that is not in the
            ' result, so every column it reads must be produced by this list.
            Return "c.entidad_id,c.nombre,c.alta_convenio,c.baja_convenio,c.comision,c.tipo_comprobante,c.cuenta_id,c.centro_costo_id," &
                    entidad.CAMPOS
        End Get
    End Property

    Public Sub New()
        Me.entidad_id = 0
        Me.nombre = ""
        ' The string is converted to Date implicitly; the same literal is compared against
        ' baja_convenio in the write methods.
        Me.alta_convenio = "1900-01-01 00:00:00"
        Me.baja_convenio = "1900-01-01 00:00:00"
        Me.comision = 0.0
        Me.tipo_comprobante = ""
        Me.cuenta_id = 0
        Me.centro_costo_id = 0
    End Sub
    ''' <summary>
    ''' Copies only the convenio fields and EstadoFila. Inherited entidad properties such as id,
    ''' npCombinable and the cached Cuenta, CentrCosto and lists are not copied, so the clone
    ''' resolves its related objects again on first read.
    ''' </summary>
    Public Function Clone() As modEntities.convenio
        Dim cloned As New modEntities.convenio
        With cloned
            .entidad_id = entidad_id
            .nombre = nombre
            .alta_convenio = alta_convenio
            .baja_convenio = baja_convenio
            .comision = comision
            .tipo_comprobante = tipo_comprobante
            .cuenta_id = cuenta_id
            .centro_costo_id = centro_costo_id
            .EstadoFila = EstadoFila
        End With
        Return cloned
    End Function
    ''' <summary>
    ''' Inner join: a convenio without a matching entidad row is left out. With no ORDER BY, row
    ''' order is whatever the server returns, and an empty result gives an empty list.
    ''' </summary>
    Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of modEntities.convenio)
        Using _Cmd As New MySqlCommand
            Dim lista As New List(Of modEntities.convenio)
            With _Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM convenio c" & vbNewLine &
                                "JOIN entidad e ON e.id=c.entidad_id"
                .Connection = _Conexion
            End With
            Dim Dt As New DataTable
            Dim _Da As New MySqlDataAdapter(_Cmd)
            _Da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function

    Shared Function FillListByEntidad(entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of modEntities.convenio)
        Using _Cmd As New MySqlCommand
            Dim lista As New List(Of modEntities.convenio)
            With _Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM convenio c" & vbNewLine &
                                "JOIN entidad e ON e.id=c.entidad_id" & vbNewLine
                ' The value goes in as a parameter rather than being concatenated into the SQL
                ' text.
                .CommandText &= "WHERE entidad_id = ?entidad_id"
                .Parameters.AddWithValue("?entidad_id", entidad_id)
                .Connection = _Conexion
            End With
            Dim Dt As New DataTable
            Dim _Da As New MySqlDataAdapter(_Cmd)
            _Da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function

    Shared Function FillListByCentroCosto(centro_costo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of modEntities.convenio)
        Using _Cmd As New MySqlCommand
            Dim lista As New List(Of modEntities.convenio)
            With _Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM convenio c" & vbNewLine &
                                "JOIN entidad e ON e.id=c.entidad_id" & vbNewLine
                ' Filters convenios by their cost center; no rows gives an empty list.
                .CommandText &= "WHERE centro_costo_id=?centro_costo_id"
                .Parameters.AddWithValue("?centro_costo_id", centro_costo_id)
                .Connection = _Conexion
            End With
            Dim Dt As New DataTable
            Dim _Da As New MySqlDataAdapter(_Cmd)
            _Da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list passed in, one new convenio per row; an empty table leaves the list
    ''' unchanged.
    ''' </summary>
    Private Overloads Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of modEntities.convenio))
        If Dt.Rows.Count > 0 Then
            For Each dr As DataRow In Dt.Rows
                Dim O As New modEntities.convenio
                CargarFila(dr, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Convenio columns that are NULL reset the property to its default. Entidad columns that are
    ''' NULL leave the property as it was, except baja and the tiene flags, which fall back to
    ''' False. A column missing from the result throws.
    ''' </summary>
    Private Overloads Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As modEntities.convenio)
        If Fila("entidad_id") IsNot DBNull.Value Then O.entidad_id = Fila("entidad_id") Else O.entidad_id = 0
        If Fila("nombre") IsNot DBNull.Value Then O.nombre = Fila("nombre") Else O.nombre = ""
        ' The value is turned into text and parsed back, so the parse relies on the current
        ' culture reading the text that ToString produced.
        If Fila("alta_convenio") IsNot DBNull.Value Then O.alta_convenio = Date.Parse(Fila("alta_convenio").ToString) Else O.alta_convenio = "1900-01-01 00:00:00"
        If Fila("baja_convenio") IsNot DBNull.Value Then O.baja_convenio = Date.Parse(Fila("baja_convenio").ToString) Else O.baja_convenio = "1900-01-01 00:00:00"
        If Fila("comision") IsNot DBNull.Value Then O.comision = Fila("comision") Else O.comision = 0.0
        If Fila("tipo_comprobante") IsNot DBNull.Value Then O.tipo_comprobante = Fila("tipo_comprobante") Else O.tipo_comprobante = ""
        If Fila("cuenta_id") IsNot DBNull.Value Then O.cuenta_id = Fila("cuenta_id") Else O.cuenta_id = 0
        If Fila("centro_costo_id") IsNot DBNull.Value Then O.centro_costo_id = Fila("centro_costo_id") Else O.centro_costo_id = 0
        If Fila("id") IsNot DBNull.Value Then O.id = Fila("id")
        If Fila("cuil") IsNot DBNull.Value Then O.cuil = Fila("cuil")
        If Fila("apellido") IsNot DBNull.Value Then O.apellido = Fila("apellido")
        If Fila("nombre") IsNot DBNull.Value Then O.nombre = Fila("nombre")
        If Fila("estado_civil") IsNot DBNull.Value Then O.estado_civil = Fila("estado_civil")
        If Fila("sexo") IsNot DBNull.Value Then O.sexo = Fila("sexo")
        If Fila("domicilio") IsNot DBNull.Value Then O.domicilio = Fila("domicilio")
        If Fila("fecha_nacimiento") IsNot DBNull.Value Then O.fecha_nacimiento = Date.Parse(Fila("fecha_nacimiento").ToString)
        If Fila("tipo_documento") IsNot DBNull.Value Then O.tipo_documento = Fila("tipo_documento")
        If Fila("nro_documento") IsNot DBNull.Value Then O.nro_documento = Fila("nro_documento")
        If Fila("mail") IsNot DBNull.Value Then O.mail = Fila("mail")
        If Fila("observacion") IsNot DBNull.Value Then O.observacion = Fila("observacion")
        If Fila("iva") IsNot DBNull.Value Then O.iva = Fila("iva")
        If Fila("foto") IsNot DBNull.Value Then O.foto = Fila("foto")
        If Fila("localidad_id") IsNot DBNull.Value Then O.localidad_id = Fila("localidad_id")
        If Fila("baja") IsNot DBNull.Value Then O.baja = Fila("baja") Else O.baja = False
        If Fila("tienetelefono") IsNot DBNull.Value Then O.tienetelefono = Fila("tienetelefono") Else O.tienetelefono = False
        If Fila("tienemail") IsNot DBNull.Value Then O.tienemail = Fila("tienemail") Else O.tienemail = False
        If Fila("tieneanio") IsNot DBNull.Value Then O.tieneanio = Fila("tieneanio") Else O.tieneanio = False

    End Sub

    ''' <summary>
    ''' Loads into this instance from the first matching row only. If nothing matches, every
    ''' property keeps its current value.
    ''' </summary>
    Public Sub FillByconvenio(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Cmd As New MySqlCommand
            With _Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM convenio c " & vbNewLine &
                    "JOIN entidad e ON e.id=c.entidad_id" & vbNewLine &
                    "WHERE c.entidad_id=?entidad_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("entidad_id", Id)
            End With
            Dim _Da As New MySqlDataAdapter(_Cmd)
            Dim Dt As New DataTable
            _Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim dr As DataRow
                dr = Dt.Rows(0)
                CargarFila(dr, Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Removes only the convenio row; the entidad row with the same id stays in place.
    ''' </summary>
    Public Overloads Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Della As New MySqlParameter
        Dim CnTrans As MySqlTransaction
        Dim _UpdCmd As New MySqlCommand

        Try
            ' The connection is opened when closed but is not closed here, so the caller keeps
            ' ownership of it.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            ' When the caller supplies a transaction, the caller must commit or roll back. When it
            ' is Nothing, this method owns CnTrans and finishes it in the inner Try.
            If _tran Is Nothing Then
                CnTrans = _Conexion.BeginTransaction()
            Else
                CnTrans = _tran
            End If

            _UpdCmd.Transaction = CnTrans
            _UpdCmd.Connection = _Conexion

            Try
                With _UpdCmd
                    .CommandText = "DELETE FROM convenio WHERE entidad_id=?entidad_id"
                    _Della = .Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                    _Della.Value = entidad_id
                    .ExecuteNonQuery()
                End With
                If _tran Is Nothing Then CnTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then CnTrans.Rollback()
                ' The exception is rethrown as a plain Exception that carries only the original
                ' message.
                Throw New Exception(ex.Message)
            End Try
            ' True is returned whenever no exception occurred, even when no row matched
            ' entidad_id.
            Return True
        Finally
            ' Runs on success and failure alike, so the command is always disposed.
            If _UpdCmd IsNot Nothing Then CType(_UpdCmd, IDisposable).Dispose()
        End Try
    End Function


    Public ReadOnly Property vCuenta() As String
        Get
            ' Reading this triggers the lazy Cuenta lookup; with no account it returns the
            ' descripcion of an empty cuenta.
            Return Me.Cuenta().descripcion()
        End Get
    End Property
    Public ReadOnly Property vCentroCosto() As String
        Get
            Return Me.CentrCosto().nombre()
        End Get
    End Property
    ''' <summary>
    ''' Starts as True for every new instance and is not read from or written to the database.
    ''' </summary>
    Private Property _npCombinable As Boolean = True
    Public Property npCombinable() As Boolean
        Get
            Return _npCombinable
        End Get
        Set(ByVal value As Boolean)
            _npCombinable = value
        End Set
    End Property
    ''' <summary>
    ''' Prefixes the name with the CaracterIncompatible marker of forma_pago_combinacion.
    ''' </summary>
    Public ReadOnly Property vNombreCombinacion As String
        Get
            Dim C As String = modEntities.forma_pago_combinacion.CaracterIncompatible
            ' When combinable, the marker is swapped for what CerosAIzq returns for an empty
            ' string, the marker's length and a space, so only non-combinable convenios show the
            ' marker in front of the name.
            If Me.npCombinable Then C = modFunciones.FuncUtiles.CerosAIzq("", C.Length, " ", True)
            Return String.Format("{0}{1}", C, Me.nombre)
        End Get
    End Property

    ''' <summary>
    ''' Writes the entidad part first, then inserts the convenio row, and returns the LastInsertedId
    ''' of that insert.
    ''' </summary>
    Public Overloads Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Paramid As New MySqlParameter
        Dim CnTrans As MySqlTransaction
        Dim _UpdCmd As New MySqlCommand

        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                CnTrans = _Conexion.BeginTransaction()
            Else
                CnTrans = _tran
            End If

            _UpdCmd.Transaction = CnTrans
            _UpdCmd.Connection = _Conexion

            Try
                If Me.entidad_id = 0 Then
                    'la primera vez que tenga instanciado el objeto de entidad ID será cero.
                    'creo la entidad, obtengo la ultima id insertada y la grabo como id, y con ela tb entidad_id
                    Me.entidad_id = CType(Me, IEntidad).Insert(_Conexion, _tran)
                    ' Keeps the inherited id equal to the new entidad_id. The entidad call above
                    ' receives the caller's _tran, which is Nothing when this method opened
                    ' CnTrans itself.
                    Me.id = Me.entidad_id
                Else
                    ' An object that already has an entidad_id updates its entidad row instead of
                    ' creating a new one.
                    CType(Me, IEntidad).Update(_Conexion, _tran)
                End If

                With _UpdCmd

                    ' A plain INSERT, so a convenio row that already exists for this entidad_id
                    ' makes it fail. The failure is rolled back when the transaction is owned here
                    ' and is then rethrown. InsertUpdate handles the existing-row case.
                    .CommandText = "INSERT INTO convenio (entidad_id,nombre,alta_convenio,baja_convenio,comision,tipo_comprobante,cuenta_id,centro_costo_id) VALUES (" &
                    "?entidad_id,?nombre,?alta_convenio,?baja_convenio,?comision,?tipo_comprobante,?cuenta_id,?centro_costo_id)"
                    _Paramid = .Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                    _Paramid.Value = entidad_id
                    _Paramid = .Parameters.Add("?nombre", MySqlDbType.VarChar, 60)
                    _Paramid.Value = nombre
                    _Paramid = .Parameters.Add("?alta_convenio", MySqlDbType.DateTime, 0)
                    _Paramid.Value = alta_convenio
                    _Paramid = .Parameters.Add("?baja_convenio", MySqlDbType.DateTime, 0)
                    ' The sentinel date becomes NULL. For example, a new convenio that never got a
                    ' baja date stores NULL, and CargarFila turns that back into 1900-01-01.
                    If Me.baja_convenio = "1900-01-01 00:00:00" Then
                        _Paramid.Value = DBNull.Value
                    Else
                        _Paramid.Value = baja_convenio
                    End If
                    _Paramid = .Parameters.Add("?comision", MySqlDbType.Decimal, 7)
                    _Paramid.Value = comision
                    ' Sent as MySqlDbType.Enum with the raw string. An empty tipo_comprobante from
                    ' the constructor is sent as it is.
                    _Paramid = .Parameters.Add("?tipo_comprobante", MySqlDbType.Enum, 0)
                    _Paramid.Value = tipo_comprobante
                    _Paramid = .Parameters.Add("?cuenta_id", MySqlDbType.Int32, 10)
                    ' 0 is stored as NULL, the reverse of the mapping in CargarFila.
                    If Me.cuenta_id = 0 Then
                        _Paramid.Value = DBNull.Value
                    Else
                        _Paramid.Value = cuenta_id
                    End If
                    _Paramid = .Parameters.Add("?centro_costo_id", MySqlDbType.Int32, 10)
                    If Me.centro_costo_id = 0 Then
                        _Paramid.Value = DBNull.Value
                    Else
                        _Paramid.Value = centro_costo_id
                    End If

                    .ExecuteNonQuery()
                End With
                If _tran Is Nothing Then CnTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then CnTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try

            ' Runs only after the inner Try succeeded and any owned transaction was committed.
            ' entidad_id is overwritten with the convenio insert's LastInsertedId, and the same
            ' value is returned.
            entidad_id = _UpdCmd.LastInsertedId
            Return _UpdCmd.LastInsertedId
        Finally
            If _UpdCmd IsNot Nothing Then CType(_UpdCmd, IDisposable).Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Updates the entidad row, then the convenio row keyed by entidad_id, and returns True when no
    ''' exception occurs.
    ''' </summary>
    Public Overloads Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Paramid As New MySqlParameter
        Dim CnTrans As MySqlTransaction
        Dim _UpdCmd As New MySqlCommand

        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                CnTrans = _Conexion.BeginTransaction()
            Else
                CnTrans = _tran
            End If

            _UpdCmd.Transaction = CnTrans
            _UpdCmd.Connection = _Conexion

            Try
                ' The entidad update runs first with the caller's _tran, before the convenio
                ' UPDATE on CnTrans.
                CType(Me, IEntidad).Update(_Conexion, _tran)

                ' Sets the inherited id from entidad_id; the next line writes the same value back,
                ' so both end up equal to the original entidad_id.
                Me.id = Me.entidad_id
                Me.entidad_id = Me.id


                With _UpdCmd
                    ' No row is created when entidad_id matches nothing; the method still returns
                    ' True in that case.
                    .CommandText = "UPDATE convenio SET nombre=?nombre,alta_convenio=?alta_convenio,baja_convenio=?baja_convenio," &
                        "comision=?comision,tipo_comprobante=?tipo_comprobante,cuenta_id=?cuenta_id,centro_costo_id=?centro_costo_id" &
                        " WHERE entidad_id=?entidad_id"
                    _Paramid = .Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                    _Paramid.Value = entidad_id
                    _Paramid = .Parameters.Add("?nombre", MySqlDbType.VarChar, 60)
                    _Paramid.Value = nombre
                    _Paramid = .Parameters.Add("?alta_convenio", MySqlDbType.DateTime, 0)
                    _Paramid.Value = alta_convenio
                    _Paramid = .Parameters.Add("?baja_convenio", MySqlDbType.DateTime, 0)
                    If Me.baja_convenio = "1900-01-01 00:00:00" Then
                        _Paramid.Value = DBNull.Value
                    Else
                        _Paramid.Value = baja_convenio
                    End If
                    _Paramid = .Parameters.Add("?comision", MySqlDbType.Decimal, 7)
                    _Paramid.Value = comision
                    _Paramid = .Parameters.Add("?tipo_comprobante", MySqlDbType.Enum, 0)
                    _Paramid.Value = tipo_comprobante
                    _Paramid = .Parameters.Add("?cuenta_id", MySqlDbType.Int32, 10)
                    If Me.cuenta_id = 0 Then
                        _Paramid.Value = DBNull.Value
                    Else
                        _Paramid.Value = cuenta_id
                    End If
                    _Paramid = .Parameters.Add("?centro_costo_id", MySqlDbType.Int32, 10)
                    If Me.centro_costo_id = 0 Then
                        _Paramid.Value = DBNull.Value
                    Else
                        _Paramid.Value = centro_costo_id
                    End If

                    .ExecuteNonQuery()
                End With
                If _tran Is Nothing Then CnTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then CnTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If _UpdCmd IsNot Nothing Then CType(_UpdCmd, IDisposable).Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Upsert version of Insert: it writes or updates the entidad part, then inserts the convenio
    ''' row or overwrites it when the key already exists.
    ''' </summary>
    Public Overloads Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Paramid As New MySqlParameter
        Dim CnTrans As MySqlTransaction
        Dim _UpdCmd As New MySqlCommand

        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                CnTrans = _Conexion.BeginTransaction()
            Else
                CnTrans = _tran
            End If

            _UpdCmd.Transaction = CnTrans
            _UpdCmd.Connection = _Conexion

            Try
                ' Unlike Insert, this branch does not copy the new entidad_id into the inherited
                ' id.
                If Me.entidad_id = 0 Then
                    'la primera vez que tenga instanciado el objeto de entidad ID será cero.
                    'creo la entidad, obtengo la ultima id insertada y la grabo como id, y con ela tb entidad_id
                    Me.entidad_id = CType(Me, IEntidad).Insert(_Conexion, _tran)
                Else
                    CType(Me, IEntidad).Update(_Conexion, _tran)
                End If
                With _UpdCmd
                    ' ON DUPLICATE KEY UPDATE reuses the same parameters, so an existing row gets
                    ' every column except entidad_id replaced by the current property values. The
                    ' sentinel and 0 mappings to NULL therefore apply to updates too.
                    .CommandText = "INSERT INTO convenio (entidad_id,nombre,alta_convenio,baja_convenio,comision,tipo_comprobante,cuenta_id,centro_costo_id) VALUES (" &
                    "?entidad_id,?nombre,?alta_convenio,?baja_convenio,?comision,?tipo_comprobante,?cuenta_id,?centro_costo_id)" & vbNewLine &
                    " ON DUPLICATE KEY UPDATE nombre=?nombre,alta_convenio=?alta_convenio,baja_convenio=?baja_convenio," &
                    "comision=?comision,tipo_comprobante=?tipo_comprobante,cuenta_id=?cuenta_id,centro_costo_id=?centro_costo_id"

                    _Paramid = .Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                    _Paramid.Value = entidad_id
                    _Paramid = .Parameters.Add("?nombre", MySqlDbType.VarChar, 60)
                    _Paramid.Value = nombre
                    _Paramid = .Parameters.Add("?alta_convenio", MySqlDbType.DateTime, 0)
                    _Paramid.Value = alta_convenio
                    _Paramid = .Parameters.Add("?baja_convenio", MySqlDbType.DateTime, 0)
                    If Me.baja_convenio = "1900-01-01 00:00:00" Then
                        _Paramid.Value = DBNull.Value
                    Else
                        _Paramid.Value = baja_convenio
                    End If
                    _Paramid = .Parameters.Add("?comision", MySqlDbType.Decimal, 7)
                    _Paramid.Value = comision
                    _Paramid = .Parameters.Add("?tipo_comprobante", MySqlDbType.Enum, 0)
                    _Paramid.Value = tipo_comprobante
                    _Paramid = .Parameters.Add("?cuenta_id", MySqlDbType.Int32, 10)
                    If Me.cuenta_id = 0 Then
                        _Paramid.Value = DBNull.Value
                    Else
                        _Paramid.Value = cuenta_id
                    End If
                    _Paramid = .Parameters.Add("?centro_costo_id", MySqlDbType.Int32, 10)
                    If Me.centro_costo_id = 0 Then
                        _Paramid.Value = DBNull.Value
                    Else
                        _Paramid.Value = centro_costo_id
                    End If

                    .ExecuteNonQuery()
                End With
                If _tran Is Nothing Then CnTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then CnTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try

            ' entidad_id changes only when LastInsertedId is positive, but the raw LastInsertedId
            ' is returned either way. Callers that get 0 should keep reading entidad_id instead.
            If _UpdCmd.LastInsertedId > 0 Then entidad_id = _UpdCmd.LastInsertedId
            Return _UpdCmd.LastInsertedId
        Finally
            If _UpdCmd IsNot Nothing Then CType(_UpdCmd, IDisposable).Dispose()
        End Try
    End Function

End Class
