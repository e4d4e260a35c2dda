' Maps rows of the MySQL pago_prov table to objects and writes them back. Each payment row links
' to an orden_pago and a forma_pago. The shared FillList* functions select the CAMPOS columns,
' filter by order, process, payment method, journal entry, date range or id list, and pass the
' DataTable to CargarLista, which builds one object per row through CargarFila. Related records
' load lazily on first access: Forma_pago and ApagarMoneda come from cached lists in
' ClsEnumerados, and the rest query through the session connection. Insert, Update, InsertUpdate
' and Delete run inside the caller's transaction when one is given, and otherwise open and finish
' their own. The v_ properties build display text and balances from those related objects.
Imports modEntities.dbCOLUMNS
Imports MySql.Data
Imports MySql.Data.MySqlClient
Public Class pago_prov
#Region "Implementacion IPagoDetalle"
    ''' <summary>
    ''' Backing field for a currency that is created empty on first read, so callers never get
    ''' Nothing; nothing in this class fills it from the database.
    ''' </summary>
    Private _v_monedaCotizacion As moneda
    Public Property v_monedaCotizacion As moneda

        Get
            If _v_monedaCotizacion Is Nothing Then
                _v_monedaCotizacion = New moneda
            End If
            Return _v_monedaCotizacion
        End Get

        Set(value As moneda)
            _v_monedaCotizacion = value
        End Set
    End Property

    Private _cheque As cheque
    ''' <summary>
    ''' Kept for older callers. Reading it prefers the first cheque loaded by LstCheque, so a value
    ''' assigned through the setter is only returned while LstCheque is empty.
    ''' </summary>
    <Obsolete("Utilizar la propiedad ChequeMovimiento")>
    Public Shadows Property Cheque As cheque

        Get
            ' An empty cheque is created before the list is checked, so the getter returns a
            ' non-null cheque even for an unsaved payment.
            If _cheque Is Nothing Then
                _cheque = New cheque()
            End If

            ' Reading LstCheque here can trigger its lazy database load when id is positive.
            If LstCheque.Count > 0 Then
                Return LstCheque.First

            Else
                Return _cheque
            End If

        End Get

        Set(value As cheque)
            _cheque = value
        End Set

    End Property

    ''' <summary>
    ''' Bill list created empty on first read. CopiarDe shares this list between objects by
    ''' reference, so changes made through one object show in the other.
    ''' </summary>
    Private _v_lst_Billete As List(Of billete)
    Public Property v_lst_Billete As List(Of billete)
        Get
            If _v_lst_Billete Is Nothing Then
                _v_lst_Billete = New List(Of billete)
            End If
            Return _v_lst_Billete
        End Get
        Set(value As List(Of billete))
            _v_lst_Billete = value
        End Set
    End Property


    ''' <summary>
    ''' Uses the symbol of the payment method's currency followed by the raw amount, for example "$
    ''' 1500.00"; the amount is not converted by cotizacion.
    ''' </summary>
    Public ReadOnly Property MonedaImporte As String
        Get
            Return Forma_pago.Moneda.simbolo & " " & CStr(importe)
        End Get
    End Property

    ''' <summary>
    ''' Converts importe with the stored exchange rate through moneda.Cotizar. A row loaded with a
    ''' NULL cotizacion carries zero here, while a new object starts at one.
    ''' </summary>
    Public ReadOnly Property ImportePeso As Decimal
        Get
            Return moneda.Cotizar(importe, cotizacion)
        End Get
    End Property

    ''' <summary>
    ''' Converts apagar with the currency found through apagar_moneda_id, which falls back to an
    ''' empty moneda when the id is zero or not in the cached list.
    ''' </summary>
    Public ReadOnly Property v_APagarPeso As Decimal
        Get
            Return ApagarMoneda.Cotizar(apagar)
        End Get
    End Property

    Public ReadOnly Property nombre_forma_pago As String
        Get
            Return Forma_pago.nombre
        End Get
    End Property

    Public ReadOnly Property NroOrden As Integer
        Get
            Return Orden_pago.nro_orden
        End Get
    End Property


    ''' <summary>
    ''' Es la descripcion detallada del pago
    ''' </summary>
    Public ReadOnly Property v_Detalle As String
        Get

            ' Built in a fixed order: method name, then cheque number and due date, then bank
            ' transfer details, then the " (Prueba)" tag for an unreconciled ANTICIPO, then card
            ' detail. For example, a cheque payment whose method is named "Cheque" with nro_cheque
            ' "123" gives "Cheque Nro 123 (<vencimiento>)". Each section reads a lazily loaded
            ' property, so the first call on a saved payment can issue several queries.
            Dim TextoDetall As String = Forma_pago.nombre

            'CHEQUES
            With ChequeMovimiento.Cheque
                ' An empty cheque number means no cheque is linked, and the whole cheque section
                ' is skipped.
                If .nro_cheque <> "" Then TextoDetall &= " Nro " & .nro_cheque & " (" & .vencimiento.ToShortDateString & ")"
            End With

            'PAGO_PROV_CUENTA (ENTRE CUENTAS BANCARIAS)
            With Pago_prov_cuenta
                ' A positive id on the transfer record means a pago_prov_cuenta row was actually
                ' found for this payment; an unsaved or unmatched one keeps id zero and adds
                ' nothing.
                If .id > 0 Then
                    ' The reference is shown only when a date is also set, meaning the date
                    ' differs from the default value that dbCOLUMNS reports for its type.
                    If .nro_referencia <> "" AndAlso .fechahora <> dbCOLUMNS.getDefaultValue(.fechahora.GetType) Then TextoDetall &= " Nro " & .nro_referencia & " (" & .fechahora.ToShortDateString & ")"
                    If .banco_sucursal_cuenta_id > 0 Then TextoDetall &= " de " & .Banco_sucursal_cuenta.v_Descripcion
                    If .entidad_cuenta_id > 0 Then TextoDetall &= " a " & .Entidad_cuenta.v_banco_cbu
                    ' Goes two links further, through PagoCuenta to its Pago, to append the
                    ' receipt number and the client name.
                    If .pago_cuenta_id > 0 Then TextoDetall &= " " & .PagoCuenta.Pago.vNroComprobante & " (" & .PagoCuenta.Pago.vCliente.ApeyNom & ")"
                End If
            End With

            'en PRUEBA ?
            If Forma_pago.tipo = "ANTICIPO" And Not conciliado Then TextoDetall &= " (Prueba)"

            'TARJETAS
            With PagoProvTarjeta
                ' A positive plastic id is the sign that a card record was loaded; the card
                ' supplies its own detail text.
                If .tarjeta_plastico_id > 0 Then TextoDetall &= " " & .vDetalle
            End With


            Return TextoDetall
        End Get
    End Property

    Public ReadOnly Property v_detalle_Minimo As String
        Get

            ' Shorter variant that shows both issue and due dates of the cheque, plus the account
            ' number from the cheque or from the transfer, but no card, transfer reference or test
            ' tag.
            Dim TextoDetall As String = Forma_pago.nombre

            'CHEQUES
            With ChequeMovimiento.Cheque
                If .nro_cheque <> "" Then TextoDetall &= String.Format(" Nro {0} (Emisión: {1} - Pago: {2} )", .nro_cheque, .fecha_emision.ToShortDateString, .vencimiento.ToShortDateString)
                ' The number is appended only when the cheque has a bank account id and that
                ' account has a non-blank number, so an empty account never adds a dangling " de
                ' ".
                If ChequeMovimiento.Cheque.banco_sucursal_cuenta_id > 0 AndAlso Not String.IsNullOrWhiteSpace(.Banco_Sucursal_Cuenta.numero) Then
                    TextoDetall &= " de " & ChequeMovimiento.Cheque.Banco_Sucursal_Cuenta.numero
                End If
            End With

            'PAGO_PROV_CUENTA (ENTRE CUENTAS BANCARIAS)
            With Pago_prov_cuenta
                ' Uses the same blank-number guard as the cheque account, for the source account
                ' of a bank transfer.
                If .banco_sucursal_cuenta_id > 0 AndAlso Not String.IsNullOrWhiteSpace(.Banco_sucursal_cuenta.numero) Then
                    TextoDetall &= " de " & .Banco_sucursal_cuenta.numero
                End If
            End With

            Return TextoDetall
        End Get
    End Property
    ''' <summary>
    ''' These four cheque getters go through the obsolete Cheque property, so they read the first
    ''' cheque from LstCheque, not ChequeMovimiento.
    ''' </summary>
    Public ReadOnly Property v_NroCheque As String
        Get
            Return Cheque.nro_cheque
        End Get
    End Property
    Public ReadOnly Property v_EmisionCheque As String
        Get
            Return Cheque.fecha_emision.ToShortDateString
        End Get
    End Property
    Public ReadOnly Property v_FechaPagoCheque As String
        Get
            Return Cheque.vencimiento.ToShortDateString
        End Get
    End Property
    Public ReadOnly Property v_BancoCheque As String
        Get
            Return Cheque.v_Banco
        End Get
    End Property

#End Region

#Region " Propiedades extendidas "
    ''' <summary>
    ''' Auto-implemented private property acting as the cache for the public list below; Nothing
    ''' means not yet loaded.
    ''' </summary>
    Private Property _lst_PagoProvProceso As List(Of pago_prov_proceso)
    Public Property lst_PagoProvProceso As List(Of pago_prov_proceso)

        Get

            ' Once filled, the list is never reloaded. An object read before it had an id keeps
            ' its empty list even after Insert assigns one, unless the setter replaces it.
            If _lst_PagoProvProceso Is Nothing Then

                _lst_PagoProvProceso = New List(Of pago_prov_proceso)

                ' Only a saved payment can have process assignments, so an unsaved one gets an
                ' empty list with no query.
                If id > 0 Then
                    _lst_PagoProvProceso = pago_prov_proceso.FillListByPago_prov(id, ClsVariablesSesion.Instancia.getConn)
                End If

            End If

            Return _lst_PagoProvProceso

        End Get

        Set(value As List(Of pago_prov_proceso))

            _lst_PagoProvProceso = value

        End Set
    End Property


    ''' <summary>
    ''' Amount still free to assign among reconciled assignments. For example, importe 1000 with
    ''' reconciled assignments of 300 and 200 leaves 500.
    ''' </summary>
    Public ReadOnly Property v_DisponibleC As Decimal
        Get
            Return importe - v_AsignadoC
        End Get
    End Property

    Public ReadOnly Property v_DisponibleR As Decimal
        Get
            Return importe - v_AsignadoR
        End Get
    End Property

    ''' <summary>
    ''' Sums the importe of every process assignment flagged conciliado; with no assignments the sum
    ''' is zero and the whole importe counts as available.
    ''' </summary>
    Public ReadOnly Property v_AsignadoC As Decimal
        Get
            Return lst_PagoProvProceso.FindAll(Function(x) x.conciliado).Sum(Function(x) x.importe)
        End Get
    End Property

    Public ReadOnly Property v_AsignadoR As Decimal
        Get
            ' Same sum, but filtered on the reg_real flag, feeding v_DisponibleR.
            Return lst_PagoProvProceso.FindAll(Function(x) x.reg_real).Sum(Function(x) x.importe)
        End Get
    End Property

    ''' <summary>
    ''' Free-use integer that is never persisted, loaded or copied by this class.
    ''' </summary>
    Public Property v_idAux As Integer
#End Region

#Region " Metodos Custom "

    ''' <summary>
    ''' Copies the persisted scalar fields and EstadoFila from p, but not conciliado or
    ''' libro_diario_id, which keep this object's values.
    ''' </summary>
    Public Sub CopiarDe(p As pago_prov)
        id = p.id
        importe = p.importe
        fecha = p.fecha
        apagar = p.apagar
        cotizacion = p.cotizacion

        deposito = p.deposito
        anulado = p.anulado
        orden_pago_id = p.orden_pago_id
        forma_pago_id = p.forma_pago_id
        proceso_id = p.proceso_id
        apagar_moneda_id = p.apagar_moneda_id
        EstadoFila = p.EstadoFila

        ' These assignments read p's lazy getters, so they can query the database for p, and they
        ' share the same objects rather than copying them.
        Cheque = p.Cheque
        ChequeMovimiento = p.ChequeMovimiento
        Pago_prov_cuenta = p.Pago_prov_cuenta

        ' The bill list is shared by reference, not duplicated.
        v_lst_Billete = p.v_lst_Billete
    End Sub


    ''' <summary>
    ''' Returns the payments of one proveedor_id whose date falls in the range, inclusive at both
    ''' ends through BETWEEN. The join to orden_pago is needed because the provider id lives on the
    ''' order, not on the payment.
    ''' </summary>
    Public Shared Function FillListByFecha(ProveedorID As Integer, FechaDesde As Date, FechaHasta As Date, ByRef _Conexion As MySqlConnection) As List(Of pago_prov)

        Using cmd As New MySqlCommand
            Dim Lista As New List(Of pago_prov)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM pago_prov p
JOIN orden_pago o ON o.id=p.orden_pago_id
WHERE proveedor_id=?proveedor_id AND fecha BETWEEN ?fecha1 AND ?fecha2"
            cmd.Connection = _Conexion
            With cmd
                ' Parameters are matched by name, so their order here does not have to follow the
                ' order in the SQL text.
                .Parameters.AddWithValue("?fecha1", FechaDesde)
                .Parameters.AddWithValue("?fecha2", FechaHasta)
                .Parameters.AddWithValue("?proveedor_id", ProveedorID)
            End With

            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)

            pago_prov.CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Fills this instance from the first payment found for the process. If none is found, the
    ''' object keeps whatever values it already had.
    ''' </summary>
    Public Sub FillPagoProvByProceso(ProcesoId As Integer, ByRef _Conexion As MySqlConnection)

        Using cmd As New MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM pago_prov p WHERE proceso_id=?proceso_id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("proceso_id", ProcesoId)

            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            ' Only the first row is used even if the process has several payments;
            ' FillListByProceso returns them all.
            If Dt.Rows.Count > 0 Then
                Dim Row As DataRow = Dt.Rows(0)
                pago_prov.CargarFila(Row, Me)
            End If
        End Using

    End Sub


    ''' <summary>
    ''' Loads several payments by id in one query. An empty id list returns an empty list without
    ''' touching the database, which also avoids sending "IN ()".
    ''' </summary>
    Public Shared Function FillListByIds(PagoProvIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of pago_prov)

        Using cmd As New MySqlCommand
            Dim Lista As New List(Of pago_prov)
            If PagoProvIDs.Count > 0 Then

                With cmd

                    Dim InLista As String
                    ' Builds the IN list by adding each id followed by a comma; ids 4 and 7 give
                    ' "4,7," before the trailing comma is removed. The ids are integers, so the
                    ' text holds only digits and commas.
                    For Each id As Integer In PagoProvIDs
                        InLista &= CStr(id) & ","
                    Next
                    ' Strips the last comma. The Count check above guarantees the string is
                    ' non-empty here.
                    InLista = InLista.Remove(InLista.Length - 1)

                    .CommandText = "SELECT " & CAMPOS & " FROM pago_prov p 
 WHERE id IN (" & InLista & ")"

                    .Connection = _Conexion

                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    pago_prov.CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Same id-list pattern as FillListByIds, filtering on proceso_id instead, so one call can
    ''' cover several processes.
    ''' </summary>
    Public Shared Function FillListByProcesoIds(ProcesoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of pago_prov)

        Using cmd As New MySqlCommand
            Dim Lista As New List(Of pago_prov)
            If ProcesoIDs.Count > 0 Then

                With cmd

                    Dim InLista As String = ""
                    For Each id As Integer In ProcesoIDs
                        InLista &= CStr(id) & ","
                    Next
                    InLista = InLista.Remove(InLista.Length - 1)

                    .CommandText = "SELECT " & CAMPOS & " FROM pago_prov p 
 where proceso_id IN (" & InLista & ")"

                    .Connection = _Conexion

                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    pago_prov.CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Same id-list pattern, filtering on orden_pago_id to load the payments of several orders in
    ''' one query.
    ''' </summary>
    Public Shared Function FillListByOrdenPagoIds(OrdenPagoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of pago_prov)

        Using cmd As New MySqlCommand
            Dim Lista As New List(Of pago_prov)
            If OrdenPagoIDs.Count > 0 Then

                With cmd

                    Dim InLista As String = ""
                    For Each id As Integer In OrdenPagoIDs
                        InLista &= CStr(id) & ","
                    Next
                    InLista = InLista.Remove(InLista.Length - 1)

                    .CommandText = "SELECT " & CAMPOS & " FROM pago_prov p 
 where orden_pago_id IN (" & InLista & ")"

                    .Connection = _Conexion

                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    pago_prov.CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns payments that have a process row but no pago_prov_proceso assignment yet. Because of
    ''' the joins through orden_pago_linea and factura, a payment can come back once per matching
    ''' invoice line of its order, so the list can hold duplicates.
    ''' </summary>
    Public Shared Function FillListTemp(ByRef _Conexion As MySqlConnection) As List(Of pago_prov)

        Using cmd As New MySqlCommand
            Dim Lista As New List(Of pago_prov)
            ' The NOT ISNULL filter inside the subquery matters: in SQL, NOT IN against a set that
            ' contains NULL matches no rows, which would empty the result.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM pago_prov p 
 join orden_pago op on op.id=p.orden_pago_id
 join orden_pago_linea opl on opl.orden_pago_id=op.id 
 join factura f on f.id=opl.factura_id 
 where p.id not in(select pago_prov_id from pago_prov_proceso where not ISNULL(pago_prov_id)) and p.proceso_id in (select id from proceso)"

            cmd.Connection = _Conexion

            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            pago_prov.CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Returns payments with no process. Insert and Update store a zero proceso_id as NULL, and
    ''' CargarFila maps NULL back to zero, so these are the objects whose proceso_id reads as 0.
    ''' </summary>
    Public Shared Function FillListNoAcreditados_Temp(ByRef _Conexion As MySqlConnection) As List(Of pago_prov)

        Using cmd As New MySqlCommand
            Dim Lista As New List(Of pago_prov)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM pago_prov p 
 WHERE ISNULL(proceso_id)"

            cmd.Connection = _Conexion

            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            pago_prov.CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

#End Region


    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property

    Private _importe As Decimal
    Public Property importe() As Decimal
        Get
            Return _importe
        End Get
        Set(ByVal Value As Decimal)
            _importe = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns only the date part, so any time assigned here is dropped on read and on
    ''' write, since Insert and Update send the property value.
    ''' </summary>
    Private _fecha As Date
    Public Property fecha() As Date
        Get
            Return _fecha.Date
        End Get
        Set(ByVal Value As Date)
            _fecha = Value
        End Set
    End Property

    Private _apagar As Decimal
    Public Property apagar() As Decimal
        Get
            Return _apagar
        End Get
        Set(ByVal Value As Decimal)
            _apagar = Value
        End Set
    End Property

    Private _cotizacion As Decimal
    Public Property cotizacion() As Decimal
        Get
            Return _cotizacion
        End Get
        Set(ByVal Value As Decimal)
            _cotizacion = Value
        End Set
    End Property

    Private _deposito As Boolean
    Public Property deposito() As Boolean
        Get
            Return _deposito
        End Get
        Set(ByVal Value As Boolean)
            _deposito = Value
        End Set
    End Property

    Private _anulado As Boolean
    Public Property anulado() As Boolean
        Get
            Return _anulado
        End Get
        Set(ByVal Value As Boolean)
            _anulado = Value
        End Set
    End Property

    Private _orden_pago_id As Integer
    Public Property orden_pago_id() As Integer
        Get
            Return _orden_pago_id
        End Get
        Set(ByVal Value As Integer)
            _orden_pago_id = Value
        End Set
    End Property

    Private _forma_pago_id As Integer
    Public Property forma_pago_id() As Integer
        Get
            Return _forma_pago_id
        End Get
        Set(ByVal Value As Integer)
            _forma_pago_id = Value
        End Set
    End Property

    Private _proceso_id As Integer
    Public Property proceso_id() As Integer
        Get
            Return _proceso_id
        End Get
        Set(ByVal Value As Integer)
            _proceso_id = Value
        End Set
    End Property

    Private _apagar_moneda_id As Integer
    Public Property apagar_moneda_id() As Integer
        Get
            Return _apagar_moneda_id
        End Get
        Set(ByVal Value As Integer)
            _apagar_moneda_id = Value
        End Set
    End Property

    Private _conciliado As Boolean
    Public Property conciliado() As Boolean
        Get
            Return _conciliado
        End Get
        Set(ByVal Value As Boolean)
            _conciliado = Value
        End Set
    End Property

    Private _libro_diario_id As Integer
    Public Property libro_diario_id() As Integer
        Get
            Return _libro_diario_id
        End Get
        Set(ByVal Value As Integer)
            _libro_diario_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Row state marker that is not a database column; only Clone and CopiarDe carry it over.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property

    ''' <summary>
    ''' Loaded on first access through the session connection using _proceso_id, without a check for
    ''' zero.
    ''' </summary>
    Private _Proceso As proceso
    Public Property Proceso() As proceso
        Get
            If _Proceso Is Nothing Then
                _Proceso = New proceso
                _Proceso.FillByproceso(_proceso_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Proceso
        End Get
        Set(ByVal Value As proceso)
            _Proceso = Value
        End Set
    End Property

    Private _Forma_pago As forma_pago
    Public Property Forma_pago() As forma_pago
        Get
            If _Forma_pago Is Nothing Then
                _Forma_pago = New forma_pago
                ' With forma_pago_id zero, or an id the cached Formas_Pago list has not, an empty
                ' forma_pago is kept, and its nombre is what
                ' v_Detalle starts from.
                If Me.forma_pago_id > 0 Then _Forma_pago = If(ClsEnumerados.Instancia.Formas_Pago.FirstOrDefault(Function(f) f.id = Me.forma_pago_id), _Forma_pago)
            End If
            Return _Forma_pago
        End Get
        Set(ByVal Value As forma_pago)
            _Forma_pago = Value
        End Set
    End Property

    ''' <summary>
    ''' Loaded on first access through the session connection with _orden_pago_id; NroOrden reads
    ''' through it.
    ''' </summary>
    Private _Orden_pago As orden_pago
    Public Property Orden_pago() As orden_pago
        Get
            If _Orden_pago Is Nothing Then
                _Orden_pago = New orden_pago
                _Orden_pago.FillByorden_pago(_orden_pago_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Orden_pago
        End Get
        Set(ByVal Value As orden_pago)
            _Orden_pago = Value
        End Set
    End Property

    ''' <summary>
    ''' Resolved from the cached currency list, not the database. A zero id or an id missing from
    ''' the list leaves an empty moneda, which v_APagarPeso then uses.
    ''' </summary>
    Private _ApagarMoneda As moneda
    Public Property ApagarMoneda() As moneda
        Get
            If _ApagarMoneda Is Nothing Then
                _ApagarMoneda = New moneda
                If Me._apagar_moneda_id > 0 Then

                    ' Find returns Nothing when no currency matches, so the assignment below is
                    ' guarded to keep the empty fallback.
                    Dim Moneda As moneda = ClsEnumerados.Instancia.lst_Moneda.Find(Function(x) x.id = _apagar_moneda_id)
                    If Moneda IsNot Nothing Then _ApagarMoneda = Moneda

                End If
            End If
            Return _ApagarMoneda
        End Get
        Set(ByVal Value As moneda)
            _ApagarMoneda = Value
        End Set
    End Property

    ''' <summary>
    ''' Cheque list loaded by payment id; still used by the obsolete Cheque getter and, through it,
    ''' the v_ cheque properties.
    ''' </summary>
    Private _LstCheque As List(Of cheque)
    <Obsolete("Utilizar la propiedad ChequeMovimiento")>
    Public Shadows Property LstCheque As List(Of cheque)
        Get
            ' As with the other lazy lists, an empty list is cached for an unsaved payment and not
            ' refreshed after it gets an id.
            If _LstCheque Is Nothing Then
                _LstCheque = New List(Of cheque)
                If id > 0 Then
                    _LstCheque = cheque.FillListByPago_prov(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _LstCheque
        End Get
        Set(ByVal Value As List(Of cheque))
            _LstCheque = Value
        End Set
    End Property

    ''' <summary>
    ''' Cheque movement linked to this payment, read by both detail strings; it is created empty, so
    ''' v_Detalle can read its Cheque without a null check.
    ''' </summary>
    Private _ChequeMovimiento As cheque_movimiento
    Public Property ChequeMovimiento() As cheque_movimiento
        Get
            If _ChequeMovimiento Is Nothing Then
                _ChequeMovimiento = New cheque_movimiento
                ' The query runs only for a saved payment; otherwise the movement stays empty and
                ' its cheque number is empty.
                If id > 0 Then _ChequeMovimiento.FillByPago_prov(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _ChequeMovimiento
        End Get
        Set(ByVal Value As cheque_movimiento)
            _ChequeMovimiento = Value
        End Set
    End Property


    ''' <summary>
    ''' Bank-to-bank transfer record of this payment. v_Detalle relies on its id staying zero when
    ''' no row was loaded.
    ''' </summary>
    Private _Pago_prov_cuenta As pago_prov_cuenta
    Public Property Pago_prov_cuenta() As pago_prov_cuenta
        Get
            If _Pago_prov_cuenta Is Nothing Then
                _Pago_prov_cuenta = New pago_prov_cuenta
                ' Reads the backing field _id, which holds the same value as the id property.
                If _id > 0 Then
                    _Pago_prov_cuenta.FillBypago_prov(_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Pago_prov_cuenta
        End Get
        Set(ByVal Value As pago_prov_cuenta)
            _Pago_prov_cuenta = Value
        End Set
    End Property

    ''' <summary>
    ''' Card payment record; its tarjeta_plastico_id decides whether v_Detalle adds card detail.
    ''' </summary>
    Private _PagoProvTarjeta As pago_prov_tarjeta
    Public Property PagoProvTarjeta() As pago_prov_tarjeta
        Get
            If _PagoProvTarjeta Is Nothing Then
                _PagoProvTarjeta = New pago_prov_tarjeta
                If id > 0 Then
                    _PagoProvTarjeta.FillByPagoProv(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _PagoProvTarjeta
        End Get
        Set(ByVal Value As pago_prov_tarjeta)
            _PagoProvTarjeta = Value
        End Set
    End Property

    ''' <summary>
    ''' Journal entry, loaded only when libro_diario_id is positive; otherwise an empty one is
    ''' returned.
    ''' </summary>
    Private _LibroDiario As libro_diario
    Public Property LibroDiario() As libro_diario
        Get
            If _LibroDiario Is Nothing Then
                _LibroDiario = New libro_diario
                If libro_diario_id > 0 Then
                    _LibroDiario.FillBylibro_diario(libro_diario_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _LibroDiario
        End Get
        Set(ByVal Value As libro_diario)
            _LibroDiario = Value
        End Set
    End Property

    ''' <summary>
    ''' Column list shared by every SELECT in the class. It uses the alias p, so each query must
    ''' alias pago_prov as p. CargarFila reads each of these names, and a name missing from a query
    ''' makes the DataRow lookup throw.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "p.id,p.importe,p.fecha,p.apagar,p.cotizacion,p.deposito,p.anulado,p.orden_pago_id,p.forma_pago_id,p.proceso_id,p.apagar_moneda_id,p.conciliado,p.libro_diario_id"
        End Get
    End Property

    ''' <summary>
    ''' Starts with id zero to mark the object as unsaved, since the lazy getters and InsertUpdate
    ''' treat id zero that way.
    ''' </summary>
    Public Sub New()
        id = 0
        importe = Decimal.Zero
        fecha = CDate("1900-01-01 00:00:00")
        apagar = Decimal.Zero
        ' Exchange rate defaults to one, so a new payment converts at par; CargarFila uses zero
        ' instead when the stored column is NULL.
        cotizacion = Decimal.One
        deposito = False
        anulado = False
        orden_pago_id = 0
        forma_pago_id = 0
        proceso_id = 0
        apagar_moneda_id = 0
        conciliado = False
        libro_diario_id = 0
    End Sub

    ''' <summary>
    ''' Loads every payment in the table with no filter.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of pago_prov)

        Using cmd As New MySqlCommand
            Dim Lista As New List(Of pago_prov)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM pago_prov p"

            cmd.Connection = _Conexion

            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            pago_prov.CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Uses the same pattern as the other single-key loaders: a parameterised WHERE on one column,
    ''' then CargarLista.
    ''' </summary>
    Public Shared Function FillListByForma_pago(ByVal forma_pago_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_prov)

        Using cmd As New MySqlCommand
            Dim Lista As New List(Of pago_prov)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM pago_prov p
"
            ' The SELECT text ends in a line break, which keeps the appended WHERE from running
            ' into the alias p.
            cmd.CommandText &= "WHERE forma_pago_id = ?forma_pago_id"
            cmd.Parameters.AddWithValue("?forma_pago_id", forma_pago_id)
            cmd.Connection = _Conexion

            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            pago_prov.CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Returns all payments of one order; an unknown id gives an empty list.
    ''' </summary>
    Public Shared Function FillListByOrden_pago(ByVal orden_pago_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_prov)

        Using cmd As New MySqlCommand
            Dim Lista As New List(Of pago_prov)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM pago_prov p
"
            cmd.CommandText &= "WHERE orden_pago_id = ?orden_pago_id"
            cmd.Parameters.AddWithValue("?orden_pago_id", orden_pago_id)
            cmd.Connection = _Conexion

            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            pago_prov.CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Single-process version of FillListByProcesoIds. Passing zero finds no rows, because a zero
    ''' proceso_id is stored as NULL.
    ''' </summary>
    Public Shared Function FillListByProceso(ByVal proceso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_prov)

        Using cmd As New MySqlCommand
            Dim Lista As New List(Of pago_prov)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM pago_prov p
"
            cmd.CommandText &= "WHERE proceso_id = ?proceso_id"
            cmd.Parameters.AddWithValue("?proceso_id", proceso_id)
            cmd.Connection = _Conexion

            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            pago_prov.CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Payments tied to one journal entry. As with proceso_id, zero matches nothing because zero is
    ''' stored as NULL.
    ''' </summary>
    Public Shared Function FillListByLibroDiario(ByVal libro_diario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_prov)

        Using cmd As New MySqlCommand
            Dim Lista As New List(Of pago_prov)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM pago_prov p
"
            cmd.CommandText &= "WHERE libro_diario_id = ?libro_diario_id"
            cmd.Parameters.AddWithValue("?libro_diario_id", libro_diario_id)
            cmd.Connection = _Conexion

            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            pago_prov.CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Builds one new object per row through CargarFila; an empty table leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of pago_prov))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New pago_prov
                pago_prov.CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Maps each column in CAMPOS to its property, using the constructor's defaults for NULL except
    ''' cotizacion, which becomes zero rather than one.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As pago_prov)

        If Fila("id") IsNot DBNull.Value Then
            O.id = CInt(Fila("id"))
        Else
            O.id = 0
        End If

        If Fila("importe") IsNot DBNull.Value Then
            O.importe = CDec(Fila("importe"))
        Else
            O.importe = Decimal.Zero
        End If

        If Fila("fecha") IsNot DBNull.Value Then
            ' The value goes through its string form before parsing, so the result depends on the
            ' current culture reading back the text it produced.
            O.fecha = Date.Parse(Fila("fecha").ToString)
        Else
            O.fecha = CDate("1900-01-01 00:00:00")
        End If

        If Fila("apagar") IsNot DBNull.Value Then
            O.apagar = CDec(Fila("apagar"))
        Else
            O.apagar = Decimal.Zero
        End If

        If Fila("cotizacion") IsNot DBNull.Value Then
            O.cotizacion = CDec(Fila("cotizacion"))
        Else
            O.cotizacion = Decimal.Zero
        End If

        If Fila("deposito") IsNot DBNull.Value Then
            O.deposito = CBool(Fila("deposito"))
        Else
            O.deposito = False
        End If

        If Fila("anulado") IsNot DBNull.Value Then
            O.anulado = CBool(Fila("anulado"))
        Else
            O.anulado = False
        End If

        If Fila("orden_pago_id") IsNot DBNull.Value Then
            O.orden_pago_id = CInt(Fila("orden_pago_id"))
        Else
            O.orden_pago_id = 0
        End If

        If Fila("forma_pago_id") IsNot DBNull.Value Then
            O.forma_pago_id = CInt(Fila("forma_pago_id"))
        Else
            O.forma_pago_id = 0
        End If

        If Fila("proceso_id") IsNot DBNull.Value Then
            O.proceso_id = CInt(Fila("proceso_id"))
        Else
            O.proceso_id = 0
        End If

        If Fila("apagar_moneda_id") IsNot DBNull.Value Then
            O.apagar_moneda_id = CInt(Fila("apagar_moneda_id"))
        Else
            O.apagar_moneda_id = 0
        End If

        If Fila("conciliado") IsNot DBNull.Value Then
            O.conciliado = CBool(Fila("conciliado"))
        Else
            O.conciliado = False
        End If

        If Fila("libro_diario_id") IsNot DBNull.Value Then
            O.libro_diario_id = CInt(Fila("libro_diario_id"))
        Else
            O.libro_diario_id = 0
        End If

    End Sub

    ''' <summary>
    ''' Reloads this instance from the row with the given id; if no row exists, the current values
    ''' stay as they are.
    ''' </summary>
    Public Sub FillBypago_prov(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)

        Using cmd As New MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM pago_prov p WHERE id=?id"

            cmd.Connection = _Conexion

            cmd.Parameters.AddWithValue("id", Id)

            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)


            ' Only the first row is read; id is the primary key used by Update and Delete, so at
            ' most one row is expected.
            If Dt.Rows.Count > 0 Then
                Dim Row As DataRow = Dt.Rows(0)
                pago_prov.CargarFila(Row, Me)
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Copies the persisted scalars plus EstadoFila into a new object. Lazy relations and cached
    ''' lists are not copied, so the clone loads its own on first access.
    ''' </summary>
    Public Function Clone() As pago_prov
        Dim x As New pago_prov
        x.id = Me.id
        x.importe = Me.importe
        x.fecha = Me.fecha
        x.apagar = Me.apagar
        x.cotizacion = Me.cotizacion
        x.deposito = Me.deposito
        x.anulado = Me.anulado
        x.orden_pago_id = Me.orden_pago_id
        x.forma_pago_id = Me.forma_pago_id
        x.proceso_id = Me.proceso_id
        x.apagar_moneda_id = Me.apagar_moneda_id
        x.conciliado = Me.conciliado
        x.libro_diario_id = Me.libro_diario_id
        x.EstadoFila = Me.EstadoFila
        Return x
    End Function

    ''' <summary>
    ''' Inserts a new row and returns the generated id, also storing it in id. The row's own id is
    ''' not sent, so Insert always creates a new row.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Using cmd As New MySqlCommand

            Dim Param As New MySqlParameter
            Dim tran As MySqlTransaction

            Try
                'Open connection.

                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

                'Associate transaction with the command.
                If _tran Is Nothing Then
                    ' With no caller transaction, the method opens its own, and it alone commits
                    ' or rolls it back. With a caller transaction, both are left to the caller.
                    tran = _Conexion.BeginTransaction
                Else
                    tran = _tran
                End If
                cmd.Transaction = tran
                'Assign connection to the command object.
                cmd.Connection = _Conexion

                Try
                    'Assign sql query to the command we want to execute.
                    cmd.CommandText = "INSERT INTO pago_prov (importe,fecha,apagar,cotizacion,deposito,anulado,orden_pago_id,forma_pago_id,proceso_id,apagar_moneda_id,conciliado,libro_diario_id) VALUES (?importe,?fecha,?apagar,?cotizacion,?deposito,?anulado,?orden_pago_id,?forma_pago_id,?proceso_id,?apagar_moneda_id,?conciliado,?libro_diario_id)"
                    Param = cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 9) : Param.Value = Me.importe
                    Param = cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0) : Param.Value = Me.fecha
                    Param = cmd.Parameters.Add("?apagar", MySqlDbType.Decimal, 9) : Param.Value = Me.apagar
                    Param = cmd.Parameters.Add("?cotizacion", MySqlDbType.Decimal, 7) : Param.Value = Me.cotizacion
                    Param = cmd.Parameters.Add("?deposito", MySqlDbType.Bit, 1) : Param.Value = Me.deposito
                    Param = cmd.Parameters.Add("?anulado", MySqlDbType.Bit, 1) : Param.Value = Me.anulado
                    Param = cmd.Parameters.Add("?orden_pago_id", MySqlDbType.UInt32, 10) : Param.Value = Me.orden_pago_id
                    Param = cmd.Parameters.Add("?forma_pago_id", MySqlDbType.UInt32, 10) : Param.Value = Me.forma_pago_id
                    Param = cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                    ' Zero means no link for proceso_id, apagar_moneda_id and libro_diario_id, and
                    ' is written as NULL; orden_pago_id and forma_pago_id are always written as
                    ' given.
                    If Me.proceso_id = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.proceso_id
                    End If
                    Param = cmd.Parameters.Add("?apagar_moneda_id", MySqlDbType.UInt24, 5)
                    If Me.apagar_moneda_id = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.apagar_moneda_id
                    End If
                    Param = cmd.Parameters.Add("?conciliado", MySqlDbType.Bit, 1) : Param.Value = Me.conciliado
                    Param = cmd.Parameters.Add("?libro_diario_id", MySqlDbType.UInt32, 10)
                    If Me.libro_diario_id = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.libro_diario_id
                    End If
                    'Execute the query
                    cmd.ExecuteNonQuery()
                    ' Commits only a transaction this method opened. The connection is opened here
                    ' if it was closed, but it is not closed afterwards.
                    If _tran Is Nothing Then tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then tran.Rollback()
                    ' Rethrows with only the original message, so the original exception type and
                    ' stack trace do not reach the caller.
                    Throw New Exception(ex.Message)
                End Try
                ' LastInsertedId is read from the command after execution, so it is still valid
                ' after the commit.
                Me.id = CInt(cmd.LastInsertedId)
                Return CInt(cmd.LastInsertedId)
            Finally

            End Try
        End Using
    End Function


    ''' <summary>
    ''' Writes every column to the row matching id and returns True whenever no exception occurs,
    ''' even if no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Using cmd As New MySqlCommand

            Dim Param As New MySqlParameter
            Dim tran As MySqlTransaction

            Try
                'Open connection.

                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

                'Associate transaction with the command.
                If _tran Is Nothing Then
                    tran = _Conexion.BeginTransaction
                Else
                    tran = _tran
                End If
                cmd.Transaction = tran
                'Assign connection to the command object.
                cmd.Connection = _Conexion

                Try
                    'Assign sql query to the command we want to execute.
                    cmd.CommandText = "UPDATE pago_prov SET importe=?importe,fecha=?fecha,apagar=?apagar,cotizacion=?cotizacion,deposito=?deposito,anulado=?anulado,orden_pago_id=?orden_pago_id,forma_pago_id=?forma_pago_id,proceso_id=?proceso_id,apagar_moneda_id=?apagar_moneda_id,conciliado=?conciliado,libro_diario_id=?libro_diario_id WHERE id=?id"
                    ' The id parameter only selects the row in the WHERE clause; the primary key
                    ' itself is never changed.
                    Param = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10) : Param.Value = Me.id
                    Param = cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 7) : Param.Value = Me.importe
                    Param = cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0) : Param.Value = Me.fecha
                    Param = cmd.Parameters.Add("?apagar", MySqlDbType.Decimal, 9) : Param.Value = Me.apagar
                    Param = cmd.Parameters.Add("?cotizacion", MySqlDbType.Decimal, 7) : Param.Value = Me.cotizacion
                    Param = cmd.Parameters.Add("?deposito", MySqlDbType.Bit, 1) : Param.Value = Me.deposito
                    Param = cmd.Parameters.Add("?anulado", MySqlDbType.Bit, 1) : Param.Value = Me.anulado
                    Param = cmd.Parameters.Add("?orden_pago_id", MySqlDbType.UInt32, 10) : Param.Value = Me.orden_pago_id
                    Param = cmd.Parameters.Add("?forma_pago_id", MySqlDbType.UInt32, 10) : Param.Value = Me.forma_pago_id
                    Param = cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                    If Me.proceso_id = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.proceso_id
                    End If
                    Param = cmd.Parameters.Add("?apagar_moneda_id", MySqlDbType.UInt24, 5)
                    If Me.apagar_moneda_id = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.apagar_moneda_id
                    End If
                    Param = cmd.Parameters.Add("?conciliado", MySqlDbType.Bit, 1) : Param.Value = Me.conciliado
                    Param = cmd.Parameters.Add("?libro_diario_id", MySqlDbType.UInt32, 10)
                    If Me.libro_diario_id = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.libro_diario_id
                    End If
                    'Execute the query
                    cmd.ExecuteNonQuery()
                    If _tran Is Nothing Then tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' The affected-row count from ExecuteNonQuery is not checked.
                Return True
            Finally

            End Try
        End Using
    End Function


    ''' <summary>
    ''' Upsert: with id zero the id goes out as NULL, so MySQL assigns a new one; with a non-zero
    ''' id, a row with that key is updated in place through ON DUPLICATE KEY UPDATE, and a row is
    ''' inserted with that id when none exists.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Using cmd As New MySqlCommand

            Dim Param As New MySqlParameter
            Dim tran As MySqlTransaction

            Try
                'Open connection.

                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

                'Associate transaction with the command.
                If _tran Is Nothing Then
                    tran = _Conexion.BeginTransaction
                Else
                    tran = _tran
                End If
                cmd.Transaction = tran
                'Assign connection to the command object.
                cmd.Connection = _Conexion

                Try
                    'Assign sql query to the command we want to execute.
                    cmd.CommandText = "INSERT INTO pago_prov (id,importe,fecha,apagar,cotizacion,deposito,anulado,orden_pago_id,forma_pago_id,proceso_id,apagar_moneda_id,conciliado,libro_diario_id) VALUES (?id,?importe,?fecha,?apagar,?cotizacion,?deposito,?anulado,?orden_pago_id,?forma_pago_id,?proceso_id,?apagar_moneda_id,?conciliado,?libro_diario_id)
 ON DUPLICATE KEY UPDATE importe=?importe,fecha=?fecha,apagar=?apagar,cotizacion=?cotizacion,deposito=?deposito,anulado=?anulado,orden_pago_id=?orden_pago_id,forma_pago_id=?forma_pago_id,proceso_id=?proceso_id,apagar_moneda_id=?apagar_moneda_id,conciliado=?conciliado,libro_diario_id=?libro_diario_id"
                    Param = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    ' Sending NULL for the key is what lets the auto-increment column generate a
                    ' value for new rows.
                    If Me.id = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.id
                    End If
                    Param = cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 7) : Param.Value = Me.importe
                    Param = cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0) : Param.Value = Me.fecha
                    Param = cmd.Parameters.Add("?apagar", MySqlDbType.Decimal, 9) : Param.Value = Me.apagar
                    Param = cmd.Parameters.Add("?cotizacion", MySqlDbType.Decimal, 7) : Param.Value = Me.cotizacion
                    Param = cmd.Parameters.Add("?deposito", MySqlDbType.Bit, 1) : Param.Value = Me.deposito
                    Param = cmd.Parameters.Add("?anulado", MySqlDbType.Bit, 1) : Param.Value = Me.anulado
                    Param = cmd.Parameters.Add("?orden_pago_id", MySqlDbType.UInt32, 10) : Param.Value = Me.orden_pago_id
                    Param = cmd.Parameters.Add("?forma_pago_id", MySqlDbType.UInt32, 10) : Param.Value = Me.forma_pago_id
                    Param = cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                    If Me.proceso_id = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.proceso_id
                    End If
                    Param = cmd.Parameters.Add("?apagar_moneda_id", MySqlDbType.UInt24, 5)
                    If Me.apagar_moneda_id = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.apagar_moneda_id
                    End If
                    Param = cmd.Parameters.Add("?conciliado", MySqlDbType.Bit, 1) : Param.Value = Me.conciliado
                    Param = cmd.Parameters.Add("?libro_diario_id", MySqlDbType.UInt32, 10)
                    If Me.libro_diario_id = 0 Then
                        Param.Value = DBNull.Value
                    Else
                        Param.Value = Me.libro_diario_id
                    End If
                    'Execute the query
                    cmd.ExecuteNonQuery()
                    If _tran Is Nothing Then tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' The id is replaced only when the driver reports a positive generated id;
                ' otherwise the existing id is returned unchanged.
                If cmd.LastInsertedId > 0 Then Me.id = CInt(cmd.LastInsertedId)
                Return Me.id
            Finally

            End Try
        End Using
    End Function

    ''' <summary>
    ''' Deletes the row with this object's id using the same transaction rules as Insert. It returns
    ''' True without checking whether a row was removed.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Using cmd As New MySqlCommand

            Dim Param As New MySqlParameter
            Dim tran As MySqlTransaction

            Try
                'Open connection.

                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

                'Associate transaction with the command.
                If _tran Is Nothing Then
                    tran = _Conexion.BeginTransaction
                Else
                    tran = _tran
                End If
                cmd.Transaction = tran
                'Assign connection to the command object.
                cmd.Connection = _Conexion

                Try
                    'Assign sql query to the command we want to execute.
                    cmd.CommandText = "DELETE FROM pago_prov WHERE id=?id"
                    cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
                    'Execute the query
                    cmd.ExecuteNonQuery()
                    If _tran Is Nothing Then tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' The in-memory object keeps its id and values after deletion, so calling Insert
                ' on it afterwards would create a new row with a new id.
                Return True
            Finally

            End Try
        End Using
    End Function

End Class
