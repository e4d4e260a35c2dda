''' <summary>
''' Maps one row of the movimiento_comprobante table to an object and moves it to and from a MySQL
''' database through the shared dbTABLAS helper. The shared FillList methods run a SELECT, fill a
''' DataTable and turn each row into an instance through CargarLista and CargarFila. The instance
''' methods Insert, Update, InsertUpdate and Delete pass the object and the table name to dbTABLAS.
''' Related objects are built lazily on first read, either from in-memory lists in ClsEnumerados or
''' by a query over the session connection from ClsVariablesSesion. Before saving, an unset
''' caja_operacion_id may be filled from the session's open cash operation.
''' </summary>
Public Class movimiento_comprobante

#Region "Atributos"

    ''' <summary>
    ''' Backing fields for the table columns. A foreign-key id of zero or less counts as unset: the
    ''' related-object getters below only search or query when the id is greater than zero.
    ''' </summary>
    Private _id As Integer
    Private _fechahora As DateTime
    Private _pago_tarjeta_id As Integer
    Private _pago_vale_id As Integer
    Private _pago_cuenta_id As Integer
    Private _usuario_id As Integer
    Private _movimiento_estado_id As Integer
    Private _sucursal_id As Integer
    Private _proceso_id As Integer
    Private _caja_operacion_id As Integer
    Private _EstadoFila As Char
    ''' <summary>
    ''' PRIMARY KEY de la tabla
    ''' </summary>
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    ''' <summary>
    ''' Campo <fechahora> de la tabla <movimiento_comprobante>
    ''' </summary>
    Public Property fechahora() As DateTime
        Get
            Return _fechahora
        End Get
        Set(ByVal value As DateTime)
            _fechahora = value
        End Set
    End Property
    ''' <summary>
    ''' Campo <pago_tarjeta_id> de la tabla <movimiento_comprobante>
    ''' </summary>
    Public Property pago_tarjeta_id() As Integer
        Get
            Return _pago_tarjeta_id
        End Get
        Set(ByVal value As Integer)
            _pago_tarjeta_id = value
        End Set
    End Property
    ''' <summary>
    ''' Campo <pago_vale_id> de la tabla <movimiento_comprobante>
    ''' </summary>
    Public Property pago_vale_id() As Integer
        Get
            Return _pago_vale_id
        End Get
        Set(ByVal value As Integer)
            _pago_vale_id = value
        End Set
    End Property
    ''' <summary>
    ''' Campo <pago_cuenta_id> de la tabla <movimiento_comprobante>
    ''' </summary>
    Public Property pago_cuenta_id() As Integer
        Get
            Return _pago_cuenta_id
        End Get
        Set(ByVal value As Integer)
            _pago_cuenta_id = value
        End Set
    End Property
    ''' <summary>
    ''' Campo <usuario_id> de la tabla <movimiento_comprobante>
    ''' </summary>
    Public Property usuario_id() As Integer
        Get
            Return _usuario_id
        End Get
        Set(ByVal value As Integer)
            _usuario_id = value
        End Set
    End Property
    ''' <summary>
    ''' Campo <movimiento_estado_id> de la tabla <movimiento_comprobante>
    ''' </summary>
    Public Property movimiento_estado_id() As Integer
        Get
            Return _movimiento_estado_id
        End Get
        Set(ByVal value As Integer)
            _movimiento_estado_id = value
        End Set
    End Property
    ''' <summary>
    ''' Campo <sucursal_id> de la tabla <movimiento_comprobante>
    ''' </summary>
    Public Property sucursal_id() As Integer
        Get
            Return _sucursal_id
        End Get
        Set(ByVal value As Integer)
            _sucursal_id = value
        End Set
    End Property
    ''' <summary>
    ''' Campo <proceso_id> de la tabla <movimiento_comprobante>
    ''' </summary>
    Public Property proceso_id() As Integer
        Get
            Return _proceso_id
        End Get
        Set(ByVal value As Integer)
            _proceso_id = value
        End Set
    End Property
    ''' <summary>
    ''' Campo <caja_operacion_id> de la tabla <movimiento_comprobante>
    ''' </summary>
    Public Property caja_operacion_id() As Integer
        Get
            Return _caja_operacion_id
        End Get
        Set(ByVal value As Integer)
            _caja_operacion_id = value
        End Set
    End Property
    ''' <summary>
    ''' Estado de la fila utilizado para la actualización de los datos en la base.
    ''' </summary>
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

#End Region
#Region "Objetos Relacionados"

    Private _Sucursal As sucursal
    ''' <summary>
    ''' Resolved from the cached ClsEnumerados.Instancia.lst_Sucursal list, with no database round
    ''' trip. Whatever the first read produces is kept. If the id is unset or not in the list, an
    ''' empty sucursal is cached. Changing sucursal_id later does not refresh it until the setter is
    ''' given Nothing.
    ''' </summary>
    Public Property Sucursal As sucursal
        Get
            ' Builds the default before searching, so a caller always gets an object and never
            ' Nothing, even when sucursal_id is 0 or unknown.
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                If _sucursal_id > 0 Then
                    Dim Obj = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = _sucursal_id)
                    If Obj IsNot Nothing Then _Sucursal = Obj
                End If
            End If
            Return _Sucursal
        End Get
        Set(value As sucursal)
            _Sucursal = value
        End Set
    End Property

    Private _Movimiento_estado As movimiento_estado
    ''' <summary>
    ''' Works the same way as Sucursal, but reads lst_Movimiento_Estado. For example, with
    ''' movimiento_estado_id = 3 and no entry with id 3 in the list, an empty movimiento_estado is
    ''' returned and cached.
    ''' </summary>
    Public Property Movimiento_estado As movimiento_estado
        Get
            If _Movimiento_estado Is Nothing Then
                _Movimiento_estado = New movimiento_estado
                If _movimiento_estado_id > 0 Then
                    Dim Obj = ClsEnumerados.Instancia.lst_Movimiento_Estado.Find(Function(x) x.id = _movimiento_estado_id)
                    If Obj IsNot Nothing Then _Movimiento_estado = Obj
                End If
            End If
            Return _Movimiento_estado
        End Get
        Set(value As movimiento_estado)
            _Movimiento_estado = value
        End Set
    End Property

    Private _PagoTarjeta As pago_tarjeta
    ''' <summary>
    ''' Unlike the list-backed properties, this one queries the database through FillBypago_tarjeta
    ''' on the session connection from ClsVariablesSesion the first time it is read. The result,
    ''' even an empty object, is cached until the setter receives Nothing.
    ''' </summary>
    Public Property PagoTarjeta As pago_tarjeta
        Get
            If _PagoTarjeta Is Nothing Then
                _PagoTarjeta = New pago_tarjeta
                If _pago_tarjeta_id > 0 Then _PagoTarjeta.FillBypago_tarjeta(_pago_tarjeta_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _PagoTarjeta
        End Get
        Set(value As pago_tarjeta)
            _PagoTarjeta = value
        End Set
    End Property

    Private _PagoVale As pago_vale
    ''' <summary>
    ''' Lazy load on first read, like PagoTarjeta. The check reads the pago_vale_id property, which
    ''' returns the same backing field.
    ''' </summary>
    Public Property PagoVale As pago_vale
        Get
            If _PagoVale Is Nothing Then
                _PagoVale = New pago_vale
                If pago_vale_id > 0 Then _PagoVale.FillBypago_vale(pago_vale_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _PagoVale
        End Get
        Set(value As pago_vale)
            _PagoVale = value
        End Set
    End Property

    Private _PagoCuenta As pago_cuenta
    ''' <summary>
    ''' Lazy load on first read, like PagoTarjeta, using FillBypago_cuenta on the session
    ''' connection.
    ''' </summary>
    Public Property PagoCuenta As pago_cuenta
        Get
            If _PagoCuenta Is Nothing Then
                _PagoCuenta = New pago_cuenta
                If pago_cuenta_id > 0 Then _PagoCuenta.FillBypago_cuenta(pago_cuenta_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _PagoCuenta
        End Get
        Set(value As pago_cuenta)
            _PagoCuenta = value
        End Set
    End Property

    Private _Usuario As usuario
    ''' <summary>
    ''' Resolved from the in-memory ClsEnumerados.Instancia.lst_Usuario list, the same way as
    ''' Sucursal.
    ''' </summary>
    Public Property Usuario As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If _usuario_id > 0 Then
                    Dim Obj = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = _usuario_id)
                    If Obj IsNot Nothing Then _Usuario = Obj
                End If
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property

    Private _Proceso As proceso
    ''' <summary>
    ''' Loaded from the database on first read through FillByproceso on the session connection. The
    ''' object is cached afterwards, so a later change to proceso_id does not reload it.
    ''' </summary>
    Public Property Proceso As proceso
        Get
            If _Proceso Is Nothing Then
                _Proceso = New proceso
                If proceso_id > 0 Then _Proceso.FillByproceso(proceso_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Proceso
        End Get
        Set(value As proceso)
            _Proceso = value
        End Set
    End Property

    Private _CajaOperacion As caja_operacion
    ''' <summary>
    ''' Follows the same lazy pattern as Proceso, using FillBycaja_operacion.
    ''' </summary>
    Public Property CajaOperacion As caja_operacion
        Get
            If _CajaOperacion Is Nothing Then
                _CajaOperacion = New caja_operacion
                ' Loaded from the database on first read.
                If caja_operacion_id > 0 Then _CajaOperacion.FillBycaja_operacion(caja_operacion_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _CajaOperacion
        End Get
        Set(value As caja_operacion)
            _CajaOperacion = value
        End Set
    End Property

#End Region
#Region "Atributos de Clase"

    ''' <summary>
    ''' Table name passed to every dbTABLAS call and used in the FROM clause of the SELECTs.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "movimiento_comprobante"
        End Get
    End Property

    ''' <summary>
    ''' Fallback table used by InsertUpdate and Delete only when dbTABLAS reports no primary-key
    ''' column for tabla.
    ''' </summary>
    Private Shared ReadOnly Property tablaBase As String
        Get
            Return "pago_tarjeta_movimiento"
        End Get
    End Property

    ''' <summary>
    ''' Alias given to the table in the FROM clauses. CAMPOS rewrites the column list to use this
    ''' alias, so the two must stay in sync.
    ''' </summary>
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return "m"
        End Get
    End Property

    ''' <summary>
    ''' Column metadata for this table, taken from dbTABLAS by table name.
    ''' </summary>
    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Column names for this table, filtered by the optional primary-key and auto-increment flags.
    ''' A flag left as Nothing applies no filter on that attribute. InsertUpdate and Delete use the
    ''' primary-key form to decide which table to work on.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    Protected Shared ReadOnly Property CAMPOS As String
        Get
            ' dbTABLAS builds the column list with its own prefix for the table. Each occurrence
            ' of that prefix followed by a dot is replaced with "m.", so the list matches the
            ' alias in "FROM movimiento_comprobante m". If the two prefixes already match, the
            ' string is unchanged.
            Return dbTABLAS.CAMPOS(tabla).Replace(dbTABLAS.prefijo(tabla) & ".", prefijo & ".")
        End Get
    End Property

#End Region
#Region "Constructores"

    ''' <summary>
    ''' Initialization is handed to dbTABLAS.Nuevo, keyed by the table name. Every instance,
    ''' including those made by Clone and CargarLista, passes through it.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Returns a separate instance. It is first built by the constructor, then filled from this one
    ''' by dbTABLAS.Clone using the table's column definitions.
    ''' </summary>
    Public Function Clone() As movimiento_comprobante
        Dim obj As New movimiento_comprobante
        dbTABLAS.Clone(Me, tabla, obj)
        Return obj
    End Function

#End Region
#Region "Cargar Estructura"

    ''' <summary>
    ''' Appends to the list it is given rather than replacing it. With zero rows the list is left as
    ''' it was. Each row gets its own new instance, filled through CargarFila.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of movimiento_comprobante))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New movimiento_comprobante
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies a row's columns into an existing object through dbTABLAS.CargarFila. Both CargarLista
    ''' and FillBymovimiento_comprobante rely on it.
    ''' </summary>
    Public Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As movimiento_comprobante)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

#End Region
#Region "FillBy..."

    ''' <summary>
    ''' Returns every row of the table with no filter, or an empty list if the table is empty. The
    ''' adapter's Fill opens a closed connection for the call and closes it again. A connection that
    ''' is already open stays open.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of movimiento_comprobante)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista = New List(Of movimiento_comprobante)
            With cmd
                ' The alias after the table name is required because CAMPOS qualifies every column
                ' with "m.".
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim Dt = New DataTable
                Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Same flow as FillList, plus a WHERE on sucursal_id bound as the MySQL parameter
    ''' ?sucursal_id. An id with no matching rows gives an empty list, never Nothing.
    ''' </summary>
    Public Shared Function FillListBySucursal(sucursal_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of movimiento_comprobante)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista = New List(Of movimiento_comprobante)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE sucursal_id = ?sucursal_id"
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Connection = _Conexion
                Dim Dt = New DataTable
                Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Same parameterized pattern as FillListBySucursal, filtering on movimiento_estado_id.
    ''' </summary>
    Public Shared Function FillListByMovimiento_estado(movimiento_estado_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of movimiento_comprobante)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista = New List(Of movimiento_comprobante)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE movimiento_estado_id = ?movimiento_estado_id"
                .Parameters.AddWithValue("?movimiento_estado_id", movimiento_estado_id)
                .Connection = _Conexion
                Dim Dt = New DataTable
                Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Same parameterized pattern, filtering on pago_tarjeta_id.
    ''' </summary>
    Public Shared Function FillListByPago_tarjeta(pago_tarjeta_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of movimiento_comprobante)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista = New List(Of movimiento_comprobante)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE pago_tarjeta_id = ?pago_tarjeta_id"
                .Parameters.AddWithValue("?pago_tarjeta_id", pago_tarjeta_id)
                .Connection = _Conexion
                Dim Dt = New DataTable
                Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Same parameterized pattern, filtering on pago_vale_id.
    ''' </summary>
    Public Shared Function FillListByPago_vale(pago_vale_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of movimiento_comprobante)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista = New List(Of movimiento_comprobante)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE pago_vale_id = ?pago_vale_id"
                .Parameters.AddWithValue("?pago_vale_id", pago_vale_id)
                .Connection = _Conexion
                Dim Dt = New DataTable
                Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Same parameterized pattern, filtering on pago_cuenta_id.
    ''' </summary>
    Public Shared Function FillListByPago_cuenta(pago_cuenta_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of movimiento_comprobante)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista = New List(Of movimiento_comprobante)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE pago_cuenta_id = ?pago_cuenta_id"
                .Parameters.AddWithValue("?pago_cuenta_id", pago_cuenta_id)
                .Connection = _Conexion
                Dim Dt = New DataTable
                Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Same parameterized pattern, filtering on proceso_id.
    ''' </summary>
    Public Shared Function FillListByProceso(proceso_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of movimiento_comprobante)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista = New List(Of movimiento_comprobante)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE proceso_id = ?proceso_id"
                .Parameters.AddWithValue("?proceso_id", proceso_id)
                .Connection = _Conexion
                Dim Dt = New DataTable
                Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Same parameterized pattern, filtering on usuario_id.
    ''' </summary>
    Public Shared Function FillListByUsuario(usuario_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of movimiento_comprobante)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista = New List(Of movimiento_comprobante)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE usuario_id = ?usuario_id"
                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion
                Dim Dt = New DataTable
                Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Loads the row with the given id into this instance rather than returning a new one.
    ''' </summary>
    Public Sub FillBymovimiento_comprobante(Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim DA = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt = New DataTable
                DA.Fill(Dt)
                ' Only the first row is read. If no row matches, the instance keeps its current
                ' values, so callers cannot tell "not found" from the result alone.
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub

#End Region
#Region "Metodos DB"

    ''' <summary>
    ''' Realiza un INSERT en la tabla movimiento_comprobante.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        ' Links the record to the session's cash operation only when all three hold: the record
        ' has none, the session has one with id > 0, and that operation is not closed. For
        ' example, with session CajaOperacion.id = 12 and vCerrada = False, a caja_operacion_id of
        ' 0 becomes 12. If vCerrada is True it stays 0.
        If Me.caja_operacion_id = 0 AndAlso ClsVariablesSesion.Instancia.CajaOperacion.id > 0 Then If Not ClsVariablesSesion.Instancia.CajaOperacion.vCerrada Then Me.caja_operacion_id = ClsVariablesSesion.Instancia.CajaOperacion.id
        ' The value returned by dbTABLAS.Insert overwrites id, and that same value is what Insert
        ' returns.
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    ''' <summary>
    ''' Realiza un UPDATE en la tabla movimiento_comprobante.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        ' Applies the same cash-operation rule as Insert. Unlike InsertUpdate, it does not require
        ' id to be zero, so an already stored row with no caja_operacion_id also gets linked to
        ' the open session operation.
        If Me.caja_operacion_id = 0 AndAlso ClsVariablesSesion.Instancia.CajaOperacion.id > 0 Then If Not ClsVariablesSesion.Instancia.CajaOperacion.vCerrada Then Me.caja_operacion_id = ClsVariablesSesion.Instancia.CajaOperacion.id
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Realiza un INSERT o UPDATE en la tabla movimiento_comprobante, 
    ''' en base si el campo clave está definido o no
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim ret As Integer
        ' Applies only to a row not yet saved (id zero). The checks and the value assigned both
        ' come from the session. Like Insert, a caja_operacion_id that is already set is kept.
        If Me.id = 0 AndAlso Me.caja_operacion_id = 0 Then If ClsVariablesSesion.Instancia.CajaOperacion.id > 0 Then If Not ClsVariablesSesion.Instancia.CajaOperacion.vCerrada Then Me.caja_operacion_id = ClsVariablesSesion.Instancia.CajaOperacion.id
        ' Chooses which table to save against. It uses movimiento_comprobante when dbTABLAS knows
        ' a primary key for it, otherwise tablaBase, and throws if neither has one.
        If misColumnas(esPrimary:=True).Count > 0 Then
            ret = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
            ' id changes only on a positive result. For example, a new row with id 0 that gets 57
            ' back ends with id = 57 and returns 57. A result of 0 leaves id unchanged, so the
            ' previous id is returned.
            If ret > 0 Then
                id = ret
            End If
            Return id
        ElseIf dbTABLAS.misColumnas(tablaBase, esPrimary:=True).Count > 0 Then
            ret = dbTABLAS.InsertUpdate(Me, tablaBase, _Conexion, _tran)
            If ret > 0 Then
                id = ret
            End If
            Return id
        End If
        ' Reached only when neither table has a primary-key column, so nothing has been written.
        Throw New Exception("No se  pudo identificar la clave de la tabla " & tabla & ".")
    End Function

    ''' <summary>
    ''' Realiza un DELETE en la tabla movimiento_comprobante.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        ' Uses the same table choice as InsertUpdate and returns whatever dbTABLAS.Delete reports.
        If misColumnas(esPrimary:=True).Count > 0 Then
            Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
        ElseIf dbTABLAS.misColumnas(tablaBase, esPrimary:=True).Count > 0 Then
            Return dbTABLAS.Delete(Me, tablaBase, _Conexion, _tran)
        End If
        ' As in InsertUpdate, this is reached only without a primary key on either table, and
        ' nothing has been deleted.
        Throw New Exception("No se  pudo identificar la clave de la tabla " & tabla & ".")
    End Function

#End Region
End Class
