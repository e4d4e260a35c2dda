' Maps a convenio row, joined one-to-one to its entidad base row through entidad_id, onto an
' object that inherits entidad, and writes it back with MySQL commands. Every read builds its
' SELECT from CAMPOS and passes the result rows through CargarLista and CargarFila, so the column
' names read there must match the select list. Writes save the inherited entidad part first and
' then the convenio row, on the same connection. That happens either inside a transaction the
' caller passes or inside one the method opens and closes itself. The related account, cost centre
' and payment combinations are resolved on first property access, from shared in-memory lists or
' from the session connection.
Imports System.Drawing.Text
Imports System.Security.Cryptography
Imports modFunciones.FuncUtiles

Public Class convenio
    Inherits entidad

    Public Property entidad_id As Integer

    Public Property nombre As String

    Public Property alta_convenio As Date

    Public Property baja_convenio As Date

    Public Property comision As Decimal

    Public Property tipo_comprobante As String

    Public Property cuenta_id As Integer

    Public Property centro_costo_id As Integer

    Public Property tienetelefono As Boolean

    Public Property tienemail As Boolean

    Public Property tieneanio As Boolean

    ''' <summary>
    ''' EstadoFila is copied by Clone, but no method here reads it from the database or writes it
    ''' back.
    ''' </summary>
    Public Property EstadoFila As Char


    ''' <summary>
    ''' Holds the cached account, filled on the first read of Cuenta.
    ''' </summary>
    Private _Cuenta As cuenta
    Public Property Cuenta As cuenta
        Get
            ' On first access the account is looked up by id in the shared ClsEnumerados list.
            ' When cuenta_id is 0 or nothing matches, an empty cuenta is cached instead, so
            ' vCuenta never reads from Nothing. Because the result is cached, changing cuenta_id
            ' later does not look it up again unless Cuenta is first set to Nothing.
            If _Cuenta Is Nothing Then
                _Cuenta = New cuenta
                If (Me.cuenta_id > 0) Then
                    Dim Fl = ClsEnumerados.Instancia.Cuentas.Find(Function(x) x.id = Me.cuenta_id)
                    If Fl IsNot Nothing Then
                        _Cuenta = Fl
                    End If
                End If
            End If
            Return _Cuenta
        End Get
        Set(value As cuenta)
            _Cuenta = value
        End Set
    End Property

    Private _CentrCosto As centro_costo
    Public Property CentrCosto As centro_costo
        Get
            If _CentrCosto Is Nothing Then
                _CentrCosto = New centro_costo
                If (Me.centro_costo_id > 0) Then
                    ' Unlike Cuenta, the cost centre is matched on its entidad_id field rather
                    ' than on id. The same caching applies otherwise, and an empty centro_costo is
                    ' used when nothing matches.
                    Dim Fl = ClsEnumerados.Instancia.lstCentroCostos.Find(Function(x) x.entidad_id = Me.centro_costo_id)
                    If Fl IsNot Nothing Then
                        _CentrCosto = Fl
                    End If
                End If
            End If
            Return _CentrCosto
        End Get
        Set(value As centro_costo)
            _CentrCosto = value
        End Set
    End Property

    Private _lstPagoVale As List(Of pago_vale)
    Public Property lstPagoVale As List(Of pago_vale)
        Get
            ' Never returns Nothing: an empty list is created on first read. Nothing in this class
            ' loads it from the database.
            If _lstPagoVale Is Nothing Then
                _lstPagoVale = New List(Of pago_vale)
            End If
            Return _lstPagoVale
        End Get
        Set(value As List(Of pago_vale))
            _lstPagoVale = value
        End Set
    End Property

    Private _lstFormaPagoCombinacion As List(Of forma_pago_combinacion)
    Public Property lstFormaPagoCombinacion As List(Of forma_pago_combinacion)
        Get
            If _lstFormaPagoCombinacion Is Nothing Then
                _lstFormaPagoCombinacion = New List(Of forma_pago_combinacion)
                ' Only a convenio that already has an id loads its combinations, using the session
                ' connection; a new object with id 0 gets an empty list. The loaded list is
                ' cached, so later saves do not refresh it.
                If Me.id > 0 Then
                    _lstFormaPagoCombinacion = forma_pago_combinacion.FillListByConvenio(Me.id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstFormaPagoCombinacion
        End Get
        Set(value As List(Of forma_pago_combinacion))
            _lstFormaPagoCombinacion = value
        End Set
    End Property


    ''' <summary>
    ''' Shadows the base CAMPOS so the select list is the convenio columns under alias c, followed
    ''' by the entidad columns. Every query here joins entidad as e, so both aliases must be present
    ''' in the FROM clause.
    ''' </summary>
    Public Shared Shadows ReadOnly Property CAMPOS As String
        Get
            Dim strCampos As String = _
            "c.entidad_id," & _
            "c.nombre," & _
            "c.alta_convenio," & _
            "c.baja_convenio," & _
            "c.comision," & _
            "c.tipo_comprobante," & _
            "c.cuenta_id," & _
            "c.centro_costo_id," & _
            "c.tienetelefono," & _
            "c.tienemail," & _
            "c.tieneanio," & _
            entidad.CAMPOS

            Return strCampos
        End Get
    End Property

    ''' <summary>
    ''' 1900-01-01 00:00:00 serves as the "no date" value. Insert, Update and InsertUpdate send NULL
    ''' for baja_convenio while it still holds this value. The string is converted to Date
    ''' implicitly.
    ''' </summary>
    Public Sub New()
        Me.entidad_id = 0
        Me.nombre = ""
        Me.alta_convenio = "1900-01-01 00:00:00"
        Me.baja_convenio = "1900-01-01 00:00:00"
        Me.comision = 0
        Me.tipo_comprobante = ""
        Me.cuenta_id = 0
        Me.centro_costo_id = 0
    End Sub

    ''' <summary>
    ''' Copies only the convenio columns and EstadoFila. Inherited entidad fields, the three tiene
    ''' flags, npCombinable and the cached related objects keep the values of a freshly constructed
    ''' convenio.
    ''' </summary>
    Public Function Clone() As convenio
        Dim ent As New convenio
        ent.entidad_id = Me.entidad_id
        ent.nombre = Me.nombre
        ent.alta_convenio = Me.alta_convenio
        ent.baja_convenio = Me.baja_convenio
        ent.comision = Me.comision
        ent.tipo_comprobante = Me.tipo_comprobante
        ent.cuenta_id = Me.cuenta_id
        ent.centro_costo_id = Me.centro_costo_id
        ent.EstadoFila = Me.EstadoFila
        Return ent
    End Function

    ''' <summary>
    ''' Loads every convenio joined to its entidad, with no filter, and an empty result gives an
    ''' empty list. The data adapter opens the connection if it is closed and restores its state
    ''' afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of convenio)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Lista As New List(Of convenio)
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM convenio c" & vbNewLine & _
            "JOIN entidad e ON e.id=c.entidad_id"
            Cmd.Connection = _Conexion
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, _Lista)
            Return _Lista
        End Using
    End Function

    Public Shared Function FillListByEntidad(ByVal entidad_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of convenio)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Lista As New List(Of convenio)
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM convenio c" & vbNewLine & _
            "JOIN entidad e ON e.id=c.entidad_id" & vbNewLine
            ' The parameter is added before the WHERE text is appended. The order does not matter,
            ' because values bind by name when the command runs.
            Cmd.Parameters.AddWithValue("?entidad_id", entidad_id)
            Cmd.CommandText &= "WHERE entidad_id = ?entidad_id"
            Cmd.Connection = _Conexion
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, _Lista)
            Return _Lista
        End Using
    End Function

    Public Shared Function FillListByCentroCosto(ByVal centro_costo_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of convenio)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Lista As New List(Of convenio)
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM convenio c" & vbNewLine & _
            "JOIN entidad e ON e.id=c.entidad_id" & vbNewLine
            Cmd.Parameters.AddWithValue("?centro_costo_id", centro_costo_id)
            ' Example: centro_costo_id 7 returns every convenio whose centro_costo_id column is 7.
            ' Convenios saved with 0, which is stored as NULL, never match any value.
            Cmd.CommandText &= "WHERE centro_costo_id=?centro_costo_id"
            Cmd.Connection = _Conexion
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, _Lista)
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it receives without clearing it, and an empty table leaves that list
    ''' unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of convenio))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim _O As New convenio
                CargarFila(Fila, _O)
                Lista.Add(_O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Convenio fields fall back to defaults on NULL. Entidad fields keep their current values on
    ''' NULL, except baja and convenio's own flags tienetelefono, tienemail and tieneanio, which become False.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As convenio)
        ' Each convenio column falls back to the constructor's default on NULL. A NULL
        ' baja_convenio therefore comes back as the 1900 date and is written as NULL again on the
        ' next save.
        If Fila("entidad_id") IsNot DBNull.Value Then
            O.entidad_id = Fila("entidad_id")
        Else
            O.entidad_id = 0
        End If
        If Fila("nombre") IsNot DBNull.Value Then
            O.nombre = Fila("nombre")
        Else
            O.nombre = ""
        End If
        If Fila("alta_convenio") IsNot DBNull.Value Then
            ' Dates go through ToString and then Date.Parse, so the conversion depends on the
            ' current culture's date format.
            O.alta_convenio = Date.Parse(Fila("alta_convenio").ToString)
        Else
            O.alta_convenio = "1900-01-01 00:00:00"
        End If
        If Fila("baja_convenio") IsNot DBNull.Value Then
            O.baja_convenio = Date.Parse(Fila("baja_convenio").ToString)
        Else
            O.baja_convenio = "1900-01-01 00:00:00"
        End If
        If Fila("comision") IsNot DBNull.Value Then
            O.comision = Fila("comision")
        Else
            O.comision = 0
        End If
        If Fila("tipo_comprobante") IsNot DBNull.Value Then
            O.tipo_comprobante = Fila("tipo_comprobante")
        Else
            O.tipo_comprobante = ""
        End If
        If Fila("cuenta_id") IsNot DBNull.Value Then
            O.cuenta_id = Fila("cuenta_id")
        Else
            O.cuenta_id = 0
        End If
        If Fila("centro_costo_id") IsNot DBNull.Value Then
            O.centro_costo_id = Fila("centro_costo_id")
        Else
            O.centro_costo_id = 0
        End If
        ' id is the joined entidad key. Because the JOIN is on e.id=c.entidad_id, it equals
        ' entidad_id for every loaded row.
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        End If
        If Fila("cuil") IsNot DBNull.Value Then
            O.cuil = Fila("cuil")
        End If
        If Fila("apellido") IsNot DBNull.Value Then
            O.apellido = Fila("apellido")
        End If
        ' Reads nombre again from the same column as above. A NULL here leaves the empty string
        ' assigned earlier.
        If Fila("nombre") IsNot DBNull.Value Then
            O.nombre = Fila("nombre")
        End If
        If Fila("estado_civil") IsNot DBNull.Value Then
            O.estado_civil = Fila("estado_civil")
        End If
        If Fila("sexo") IsNot DBNull.Value Then
            O.sexo = Fila("sexo")
        End If
        If Fila("domicilio") IsNot DBNull.Value Then
            O.domicilio = Fila("domicilio")
        End If
        If Fila("fecha_nacimiento") IsNot DBNull.Value Then
            O.fecha_nacimiento = Date.Parse(Fila("fecha_nacimiento").ToString)
        End If
        If Fila("tipo_documento") IsNot DBNull.Value Then
            O.tipo_documento = Fila("tipo_documento")
        End If
        If Fila("nro_documento") IsNot DBNull.Value Then
            O.nro_documento = Fila("nro_documento")
        End If
        If Fila("mail") IsNot DBNull.Value Then
            O.mail = Fila("mail")
        End If
        If Fila("observacion") IsNot DBNull.Value Then
            O.observacion = Fila("observacion")
        End If
        If Fila("iva") IsNot DBNull.Value Then
            O.iva = Fila("iva")
        End If
        If Fila("foto") IsNot DBNull.Value Then
            O.foto = Fila("foto")
        End If
        If Fila("localidad_id") IsNot DBNull.Value Then
            O.localidad_id = Fila("localidad_id")
        End If
        If Fila("baja") IsNot DBNull.Value Then
            O.baja = Fila("baja")
        Else
            O.baja = False
        End If
        If Fila("tienetelefono") IsNot DBNull.Value Then
            O.tienetelefono = Fila("tienetelefono")
        Else
            O.tienetelefono = False
        End If
        If Fila("tienemail") IsNot DBNull.Value Then
            O.tienemail = Fila("tienemail")
        Else
            O.tienemail = False
        End If
        If Fila("tieneanio") IsNot DBNull.Value Then
            O.tieneanio = Fila("tieneanio")
        Else
            O.tieneanio = False
        End If
    End Sub

    ''' <summary>
    ''' Loads into this instance rather than returning a new one, and uses only the first matching
    ''' row. When no row matches, every field keeps its current value.
    ''' </summary>
    Public Sub FillByconvenio(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM convenio c " & vbNewLine & _
                "JOIN entidad e ON e.id=c.entidad_id" & vbNewLine & _
                "WHERE c.entidad_id=?entidad_id"
            Cmd.Connection = _Conexion
            Cmd.Parameters.AddWithValue("entidad_id", Id)
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub

    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Parameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            ' Opens the connection when needed and leaves it open afterwards.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' Without a caller transaction, the method begins, commits and rolls back its own.
            ' With one, it only enlists the command and leaves commit or rollback to the caller.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                ' Removes only the convenio row; the entidad row it extends is left in place.
                cmd.CommandText = "DELETE FROM convenio WHERE entidad_id=?entidad_id"
                cmd.Parameters.Add("?entidad_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.entidad_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' Any failure is rethrown as a plain Exception that carries only the original
                ' message, so callers catch Exception rather than a MySQL-specific type.
                Throw New Exception(ex.Message)
            End Try
            ' Returns True whenever no exception was thrown, even if no row matched entidad_id.
            Return True
        End Using
    End Function


    Public ReadOnly Property vCuenta As String
        Get
            ' Reads through Cuenta, so the first call may trigger the cached lookup. An unresolved
            ' account yields the empty cuenta's descripcion.
            Return Cuenta.descripcion
        End Get
    End Property

    Public ReadOnly Property vCentroCosto As String
        Get
            Return CentrCosto.nombre
        End Get
    End Property

    ''' <summary>
    ''' Defaults to True, so a convenio counts as combinable until a caller sets it otherwise.
    ''' </summary>
    Private Property _npCombinable As Boolean = True
    Public Property npCombinable As Boolean
        Get
            Return _npCombinable
        End Get
        Set(value As Boolean)
            _npCombinable = value
        End Set
    End Property

    Public ReadOnly Property vNombreCombinacion As String
        Get
            ' Builds the display prefix. When npCombinable is False, the prefix is the
            ' incompatibility marker from forma_pago_combinacion. When it is True, the marker is
            ' replaced by CerosAIzq's result for an empty string, the marker's length and a space.
            ' The name follows the prefix either way.
            Dim cadena As String = forma_pago_combinacion.CaracterIncompatible
            If npCombinable Then
                cadena = CerosAIzq("", cadena.Length, " ", True)
            End If
            Return String.Format("{0}{1}", cadena, nombre)
        End Get
    End Property

    ''' <summary>
    ''' Same transaction rule as Delete. When no transaction is passed, the base insert or update
    ''' runs inside the try block that rolls back the convenio insert.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim Parameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                ' An entidad_id of 0 marks a new record: the base insert creates the entidad row,
                ' and its returned key becomes both entidad_id and id, so the convenio row points
                ' at it. A non-zero entidad_id means the entidad row already exists and is only
                ' updated.
                If Me.entidad_id = 0 Then
                    Me.entidad_id = MyBase.Insert(_Conexion, _tran)
                    Me.id = Me.entidad_id
                Else
                    MyBase.Update(_Conexion, _tran)
                End If

                ' Writes only the eight convenio columns. tienetelefono, tienemail and tieneanio
                ' are read by CargarFila but are not written here.
                cmd.CommandText = "INSERT INTO convenio (entidad_id,nombre,alta_convenio,baja_convenio,comision,tipo_comprobante,cuenta_id,centro_costo_id) VALUES (?entidad_id,?nombre,?alta_convenio,?baja_convenio,?comision,?tipo_comprobante,?cuenta_id,?centro_costo_id)"
                Parameter = cmd.Parameters.Add("?entidad_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                Parameter.Value = Me.entidad_id
                Parameter = cmd.Parameters.Add("?nombre", MySql.Data.MySqlClient.MySqlDbType.VarChar, 60)
                Parameter.Value = Me.nombre
                Parameter = cmd.Parameters.Add("?alta_convenio", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                Parameter.Value = Me.alta_convenio
                Parameter = cmd.Parameters.Add("?baja_convenio", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                ' A baja_convenio still at the 1900 date is stored as NULL rather than as that
                ' date.
                If Me.baja_convenio = "1900-01-01 00:00:00" Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = Me.baja_convenio
                End If
                Parameter = cmd.Parameters.Add("?comision", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                Parameter.Value = Me.comision
                Parameter = cmd.Parameters.Add("?tipo_comprobante", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                Parameter.Value = Me.tipo_comprobante
                Parameter = cmd.Parameters.Add("?cuenta_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 10)
                ' A cuenta_id of 0 is stored as NULL, and CargarFila turns NULL back into 0, so
                ' the value survives a save and reload unchanged. The same holds for
                ' centro_costo_id below.
                If Me.cuenta_id = 0 Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = Me.cuenta_id
                End If
                Parameter = cmd.Parameters.Add("?centro_costo_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 10)
                If Me.centro_costo_id = 0 Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = Me.centro_costo_id
                End If
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' After the commit, entidad_id is taken from the command's LastInsertedId, which is
            ' also the return value.
            Me.entidad_id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function

    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Parameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                ' Updates the base entidad first, inside the caller's transaction when one is
                ' passed. id is then aligned with entidad_id.
                MyBase.Update(_Conexion, _tran)
                Me.id = Me.entidad_id
                Me.entidad_id = Me.id

                ' Matches on entidad_id. True is returned without checking how many rows were
                ' affected.
                cmd.CommandText = "UPDATE convenio SET nombre=?nombre,alta_convenio=?alta_convenio,baja_convenio=?baja_convenio,comision=?comision,tipo_comprobante=?tipo_comprobante,cuenta_id=?cuenta_id,centro_costo_id=?centro_costo_id WHERE entidad_id=?entidad_id"
                Parameter = cmd.Parameters.Add("?entidad_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                Parameter.Value = Me.entidad_id
                Parameter = cmd.Parameters.Add("?nombre", MySql.Data.MySqlClient.MySqlDbType.VarChar, 60)
                Parameter.Value = Me.nombre
                Parameter = cmd.Parameters.Add("?alta_convenio", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                Parameter.Value = Me.alta_convenio
                Parameter = cmd.Parameters.Add("?baja_convenio", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                If Me.baja_convenio = "1900-01-01 00:00:00" Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = Me.baja_convenio
                End If
                Parameter = cmd.Parameters.Add("?comision", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                Parameter.Value = Me.comision
                Parameter = cmd.Parameters.Add("?tipo_comprobante", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                Parameter.Value = Me.tipo_comprobante
                Parameter = cmd.Parameters.Add("?cuenta_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 10)
                If Me.cuenta_id = 0 Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = Me.cuenta_id
                End If
                Parameter = cmd.Parameters.Add("?centro_costo_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 10)
                If Me.centro_costo_id = 0 Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = Me.centro_costo_id
                End If
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Saves both new and existing convenios through a single statement, using the same transaction
    ''' rule as Delete.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim Parameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                If Me.entidad_id = 0 Then
                    ' Calls through the IEntidad interface rather than MyBase, and unlike Insert
                    ' it does not set id from the new key.
                    Me.entidad_id = CType(Me, IEntidad).Insert(_Conexion, _tran)
                Else
                    CType(Me, IEntidad).Update(_Conexion, _tran)
                End If

                ' ON DUPLICATE KEY UPDATE turns the insert into an update when a convenio row with
                ' this key already exists. The same call therefore serves both the first save and
                ' later saves.
                cmd.CommandText = "INSERT INTO convenio (entidad_id,nombre,alta_convenio,baja_convenio,comision,tipo_comprobante,cuenta_id,centro_costo_id) VALUES (?entidad_id,?nombre,?alta_convenio,?baja_convenio,?comision,?tipo_comprobante,?cuenta_id,?centro_costo_id)" & vbNewLine & _
                " ON DUPLICATE KEY UPDATE nombre=?nombre,alta_convenio=?alta_convenio,baja_convenio=?baja_convenio,comision=?comision,tipo_comprobante=?tipo_comprobante,cuenta_id=?cuenta_id,centro_costo_id=?centro_costo_id"
                Parameter = cmd.Parameters.Add("?entidad_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                Parameter.Value = Me.entidad_id
                Parameter = cmd.Parameters.Add("?nombre", MySql.Data.MySqlClient.MySqlDbType.VarChar, 60)
                Parameter.Value = Me.nombre
                Parameter = cmd.Parameters.Add("?alta_convenio", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                Parameter.Value = Me.alta_convenio
                Parameter = cmd.Parameters.Add("?baja_convenio", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                If Me.baja_convenio = "1900-01-01 00:00:00" Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = Me.baja_convenio
                End If
                Parameter = cmd.Parameters.Add("?comision", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                Parameter.Value = Me.comision
                Parameter = cmd.Parameters.Add("?tipo_comprobante", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                Parameter.Value = Me.tipo_comprobante
                Parameter = cmd.Parameters.Add("?cuenta_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 10)
                If Me.cuenta_id = 0 Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = Me.cuenta_id
                End If
                Parameter = cmd.Parameters.Add("?centro_costo_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 10)
                If Me.centro_costo_id = 0 Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = Me.centro_costo_id
                End If
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is copied only when it is positive, so a result of 0 leaves
            ' entidad_id as it was. That 0 is still what the method returns.
            If cmd.LastInsertedId > 0 Then
                Me.entidad_id = cmd.LastInsertedId
            End If
            Return cmd.LastInsertedId
        End Using
    End Function
End Class
