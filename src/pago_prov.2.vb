' Maps rows of the pago_prov table to pago_prov objects and back, and derives display labels and
' converted amounts from them. Shared FillList* functions run a SELECT of CAMPOS and pass the
' result to CargarLista, which builds one new object per row through CargarFila; the instance
' Fill* methods load a single row into Me instead. Related objects (proceso, forma_pago,
' orden_pago, moneda, cheque_movimiento, pago_prov_cuenta, pago_prov_tarjeta, libro_diario and the
' pago_prov_proceso links) are fetched lazily on first read, mostly through the session
' connection, and cached in private fields, so assigning Nothing to one makes the next read load
' it again. Insert, Update, InsertUpdate and Delete each run one statement inside the caller's
' transaction when one is passed, or inside one they open and finish themselves.
Imports MySql.Data.MySqlClient
Imports modFunciones
Imports modRecursos

Public Class pago_prov

    ''' <summary>
    ''' Created empty on first read, so the getter never returns Nothing.
    ''' </summary>
    Private _v_monedaCotizacion As moneda
    Public Property v_monedaCotizacion As moneda
        Get
            If _v_monedaCotizacion Is Nothing Then _v_monedaCotizacion = New moneda
            Return _v_monedaCotizacion
        End Get
        Set(value As moneda)
            _v_monedaCotizacion = value
        End Set
    End Property

    Private _cheque As cheque
    ''' <summary>
    ''' The getter prefers the first entry of LstCheque, which queries the database on first use
    ''' when id is above zero; the stored _cheque, created empty if missing, is returned only when
    ''' that list is empty, so a value set here stays hidden while the list has entries.
    ''' </summary>
    <Obsolete("Utilizar la propiedad ChequeMovimiento")>
    Public Property Cheque As cheque
        Get
            If _cheque Is Nothing Then _cheque = New cheque
            If LstCheque.Count > 0 Then Return LstCheque.First
            Return _cheque
        End Get
        Set(value As cheque)
            _cheque = value
        End Set
    End Property

    Private _v_lst_Billete As List(Of billete)
    ''' <summary>
    ''' Created empty on first read; no method in this class loads or saves its entries.
    ''' </summary>
    Public Property v_lst_Billete As List(Of billete)
        Get
            If _v_lst_Billete Is Nothing Then _v_lst_Billete = New List(Of billete)
            Return _v_lst_Billete
        End Get
        Set(value As List(Of billete))
            _v_lst_Billete = value
        End Set
    End Property

    ''' <summary>
    ''' Symbol of the moneda of Forma_pago, a space, then importe in the current culture's default
    ''' decimal format, e.g. symbol "$" and importe 1500.5 give "$ 1500.5" under a culture that uses
    ''' a point. Reading it may trigger the Forma_pago lookup.
    ''' </summary>
    Public ReadOnly Property MonedaImporte As String
        Get
            Return Forma_pago.Moneda.simbolo & " " & importe
        End Get
    End Property

    ''' <summary>
    ''' Passes importe together with this row's own cotizacion to moneda.Cotizar, so the result
    ''' depends on the stored rate and not on any moneda object loaded for the row.
    ''' </summary>
    Public ReadOnly Property ImportePeso As Decimal
        Get
            Return moneda.Cotizar(importe, cotizacion)
        End Get
    End Property

    ''' <summary>
    ''' Converts apagar through the Cotizar of ApagarMoneda, which is an empty moneda when
    ''' apagar_moneda_id is 0 or is not found in the cached list.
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
    ''' Starts from the payment name and appends, in this order, cheque number and due date, account
    ''' reference and date, source account description, destination CBU, linked receipt and client,
    ''' the "(Prueba)" marker and card detail; each part is added only when its key field is set.
    ''' Reading it can trigger the lazy loads of Forma_pago, ChequeMovimiento, Pago_prov_cuenta and
    ''' PagoProvTarjeta. Example: name "Cheque" and nro_cheque "881" give "Cheque Nro 881" followed
    ''' by the due date in the current culture's short format in parentheses.
    ''' </summary>
    Public ReadOnly Property v_Detalle() As String
        Get
            Dim strDetalle As String = Forma_pago.nombre
            With ChequeMovimiento.Cheque
                If .nro_cheque <> "" Then
                    strDetalle += " Nro " & .nro_cheque & " (" & .vencimiento.ToShortDateString & ")"
                End If
            End With
            ' Only a pago_prov_cuenta that was actually found, with id above zero, contributes;
            ' its reference is shown only when both the number and the date are set.
            With Pago_prov_cuenta
                If .id > 0 Then
                    If .nro_referencia <> "" AndAlso .fechahora <> Nothing Then
                        strDetalle += " Nro " & .nro_referencia & " (" & .fechahora.ToShortDateString & ")"
                    End If
                    If .banco_sucursal_cuenta_id > 0 Then
                        strDetalle += " de " & .Banco_sucursal_cuenta.v_Descripcion
                    End If
                    If .entidad_cuenta_id > 0 Then
                        strDetalle += " a " & .Entidad_cuenta.v_banco_cbu
                    End If
                    ' Walks PagoCuenta, then its Pago, then that Pago's vCliente, so all three
                    ' must resolve for this text to be built.
                    If .pago_cuenta_id > 0 Then
                        strDetalle += " " & .PagoCuenta.Pago.vNroComprobante & " (" & .PagoCuenta.Pago.vCliente.ApeyNom & ")"
                    End If
                End If
            End With

            ' A row whose payment tipo is ANTICIPO and that is not conciliado gets the marker,
            ' wherever the earlier parts came from.
            If Forma_pago.tipo = "ANTICIPO" And conciliado = False Then
                strDetalle &= " (Prueba)"
            End If

            ' Card detail comes last and is added only when a tarjeta_plastico_id was loaded for
            ' this row.
            With PagoProvTarjeta
                If .tarjeta_plastico_id > 0 Then strDetalle += " " & .vDetalle
            End With
            Return strDetalle
        End Get
    End Property
    ''' <summary>
    ''' Shorter label: payment name, cheque number with both issue and payment dates, and plain
    ''' account numbers, without bank descriptions, references or client data. The cheque's account
    ''' number and the Pago_prov_cuenta account number are checked independently, so both can
    ''' appear, each preceded by " de ", and a blank number is skipped.
    ''' </summary>
    Public ReadOnly Property v_detalle_Minimo As String
        Get
            Dim strDetalle As String = Forma_pago.nombre
            With ChequeMovimiento.Cheque
                If .nro_cheque <> "" Then
                    strDetalle &= $" Nro {.nro_cheque} (Emisión: {.fecha_emision.ToShortDateString} - Pago: {.vencimiento.ToShortDateString} )"
                End If
                If ChequeMovimiento.Cheque.banco_sucursal_cuenta_id > 0 AndAlso Not String.IsNullOrWhiteSpace(.Banco_Sucursal_Cuenta.numero) Then strDetalle &= " de " & ChequeMovimiento.Cheque.Banco_Sucursal_Cuenta.numero
            End With

            With Pago_prov_cuenta
                If .banco_sucursal_cuenta_id > 0 AndAlso Not String.IsNullOrWhiteSpace(.Banco_sucursal_cuenta.numero) Then strDetalle &= " de " & .Banco_sucursal_cuenta.numero
            End With

            Return strDetalle
        End Get
    End Property

    ''' <summary>
    ''' These four cheque accessors read the obsolete Cheque property, so they reflect the first
    ''' entry of LstCheque (or the stored _cheque) rather than ChequeMovimiento, unlike v_Detalle.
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

    ''' <summary>
    ''' Backing store for the process links; loaded on first read from pago_prov_proceso by id, and
    ''' left as an empty list without a query when id is 0.
    ''' </summary>
    Private Property _lst_PagoProvProceso As List(Of pago_prov_proceso)
    Public Property lst_PagoProvProceso As List(Of pago_prov_proceso)
        Get
            If _lst_PagoProvProceso Is Nothing Then
                _lst_PagoProvProceso = New List(Of pago_prov_proceso)
                If id > 0 Then _lst_PagoProvProceso = pago_prov_proceso.FillListByPago_prov(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_PagoProvProceso
        End Get
        Set(value As List(Of pago_prov_proceso))
            _lst_PagoProvProceso = value
        End Set
    End Property

    ''' <summary>
    ''' Amount still free after subtracting the links marked conciliado, e.g. importe 1000 with
    ''' conciliado links of 300 and 200 gives 500; with no links, or id 0, it equals importe.
    ''' </summary>
    Public ReadOnly Property v_DisponibleC As Decimal
        Get
            Return importe - v_AsignadoC
        End Get
    End Property
    ''' <summary>
    ''' Same as v_DisponibleC but subtracts the links marked reg_real, so the two results can differ
    ''' for the same row.
    ''' </summary>
    Public ReadOnly Property v_DisponibleR As Decimal
        Get
            Return importe - v_AsignadoR
        End Get
    End Property

    ''' <summary>
    ''' Sums importe over links with conciliado set; v_AsignadoR below sums those with reg_real set,
    ''' and a link with both flags counts in both.
    ''' </summary>
    Public ReadOnly Property v_AsignadoC As Decimal
        Get
            Return lst_PagoProvProceso.FindAll(Function(x As pago_prov_proceso) x.conciliado).Sum(Function(x As pago_prov_proceso) x.importe)
        End Get
    End Property
    Public ReadOnly Property v_AsignadoR As Decimal
        Get
            Return lst_PagoProvProceso.FindAll(Function(x As pago_prov_proceso) x.reg_real).Sum(Function(x As pago_prov_proceso) x.importe)
        End Get
    End Property

    Private _v_idAux As Integer
    ''' <summary>
    ''' Plain in-memory value; no load, save or copy method in this class reads or writes it.
    ''' </summary>
    Public Property v_idAux As Integer
        Get
            Return _v_idAux
        End Get
        Set(value As Integer)
            _v_idAux = value
        End Set
    End Property


    ''' <summary>
    ''' Copies the stored columns and the related objects from p into this instance; conciliado and
    ''' libro_diario_id are not copied and keep their current values, and v_lst_Billete ends up
    ''' referring to the same list object as p.
    ''' </summary>
    Public Sub CopiarDe(p As pago_prov)
        Me.id = p.id
        Me.importe = p.importe
        Me.fecha = p.fecha
        Me.apagar = p.apagar
        Me.cotizacion = p.cotizacion
        Me.deposito = p.deposito
        Me.anulado = p.anulado
        Me.orden_pago_id = p.orden_pago_id
        Me.forma_pago_id = p.forma_pago_id
        Me.proceso_id = p.proceso_id
        Me.apagar_moneda_id = p.apagar_moneda_id
        Me.EstadoFila = p.EstadoFila

        ' Reading p.Cheque and p.ChequeMovimiento runs their lazy loads on p first, so copying
        ' from a saved row can query the database.
        Me.Cheque = p.Cheque
        Me.ChequeMovimiento = p.ChequeMovimiento
        Me.Pago_prov_cuenta = p.Pago_prov_cuenta
        Me.v_lst_Billete = p.v_lst_Billete
    End Sub

    ''' <summary>
    ''' Joins orden_pago so the proveedor_id filter can apply; BETWEEN includes both bounds, so a
    ''' FechaHasta carrying a time of day also includes that day's rows up to that time.
    ''' </summary>
    Public Shared Function FillListByFecha(ProveedorID As Integer, FechaDesde As DateTime, FechaHasta As DateTime, ByRef _Conexion As MySqlConnection) As List(Of pago_prov)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of pago_prov)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_prov p" & vbCrLf & "JOIN orden_pago o ON o.id=p.orden_pago_id" & vbCrLf & "WHERE proveedor_id=?proveedor_id AND fecha BETWEEN ?fecha1 AND ?fecha2"
                .Connection = _Conexion
                .Parameters.AddWithValue("?fecha1", FechaDesde)
                .Parameters.AddWithValue("?fecha2", FechaHasta)
                .Parameters.AddWithValue("?proveedor_id", ProveedorID)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Loads only the first row returned for the process into Me; when nothing matches, Me keeps
    ''' its previous values.
    ''' </summary>
    Public Sub FillPagoProvByProceso(ProcesoId As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_prov p WHERE proceso_id=?proceso_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("proceso_id", ProcesoId)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Builds the IN list by concatenating the integer ids, which can only contain digits and minus
    ''' signs; an empty input returns an empty list without querying, and duplicate ids match the
    ''' same row once.
    ''' </summary>
    Public Shared Function FillListByIds(PagoProvIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of pago_prov)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of pago_prov)
            If PagoProvIDs.Count > 0 Then
                With cmd
                    Dim strIds As String
                    For Each PagoProvID As Integer In PagoProvIDs
                        strIds &= PagoProvID & ","
                    Next
                    ' Drops the trailing comma, e.g. ids 4, 7 and 9 build "4,7,9," and become
                    ' "4,7,9".
                    strIds = strIds.Remove(strIds.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM pago_prov p " & vbCrLf & " WHERE id IN (" & strIds & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    da.Fill(dt)
                    CargarLista(dt, lista)
                End With
            End If
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Same comma-list approach as FillListByIds, matched on proceso_id; an empty input returns an
    ''' empty list without a query.
    ''' </summary>
    Public Shared Function FillListByProcesoIds(ProcesoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of pago_prov)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of pago_prov)
            If ProcesoIDs.Count > 0 Then
                With cmd
                    Dim strIds As String = ""
                    For Each ProcesoID As Integer In ProcesoIDs
                        strIds &= ProcesoID & ","
                    Next
                    strIds = strIds.Remove(strIds.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM pago_prov p " & vbCrLf & " where proceso_id IN (" & strIds & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    da.Fill(dt)
                    CargarLista(dt, lista)
                End With
            End If
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Same comma-list approach, matched on orden_pago_id, so every payment of each listed order is
    ''' returned.
    ''' </summary>
    Public Shared Function FillListByOrdenPagoIds(OrdenPagoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of pago_prov)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of pago_prov)
            If OrdenPagoIDs.Count > 0 Then
                With cmd
                    Dim strIds As String = ""
                    For Each OrdenPagoID As Integer In OrdenPagoIDs
                        strIds &= OrdenPagoID & ","
                    Next
                    strIds = strIds.Remove(strIds.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM pago_prov p " & vbCrLf & " where orden_pago_id IN (" & strIds & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    da.Fill(dt)
                    CargarLista(dt, lista)
                End With
            End If
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Returns payments that have no pago_prov_proceso link and whose proceso_id exists in proceso.
    ''' Because of the joins through orden_pago_linea and factura, one payment yields one object per
    ''' matching invoice line, so the list can hold several objects for the same id.
    ''' </summary>
    Public Shared Function FillListTemp(ByRef _Conexion As MySqlConnection) As List(Of pago_prov)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of pago_prov)
            With cmd
                ' The subquery excludes NULL pago_prov_id values because a single NULL inside NOT
                ' IN would make the condition unknown for every row and return nothing.
                .CommandText = "SELECT " & CAMPOS & " FROM pago_prov p " & vbCrLf & " join orden_pago op on op.id=p.orden_pago_id" & vbCrLf & " join orden_pago_linea opl on opl.orden_pago_id=op.id " & vbCrLf & " join factura f on f.id=opl.factura_id " & vbCrLf & " where p.id not in(select pago_prov_id from pago_prov_proceso where not ISNULL(pago_prov_id)) and p.proceso_id in (select id from proceso)"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Matches rows stored with a NULL proceso_id, which is how Insert, Update and InsertUpdate
    ''' write a proceso_id of 0.
    ''' </summary>
    Public Shared Function FillListNoAcreditados_Temp(ByRef _Conexion As MySqlConnection) As List(Of pago_prov)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of pago_prov)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_prov p " & vbCrLf & " WHERE ISNULL(proceso_id)"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Backing fields: the first thirteen mirror CAMPOS and the table columns, EstadoFila is
    ''' in-memory only, and the object-typed ones are lazy caches filled by the properties below.
    ''' </summary>
    Private _id As Integer
    Private _importe As Decimal
    Private _fecha As DateTime
    Private _apagar As Decimal
    Private _cotizacion As Decimal
    Private _deposito As Boolean
    Private _anulado As Boolean
    Private _orden_pago_id As Integer
    Private _forma_pago_id As Integer
    Private _proceso_id As Integer
    Private _apagar_moneda_id As Integer
    Private _conciliado As Boolean
    Private _libro_diario_id As Integer
    Private _EstadoFila As Char
    Private _Proceso As proceso
    Private _Forma_pago As forma_pago
    Private _Orden_pago As orden_pago
    Private _ApagarMoneda As moneda
    Private _LstCheque As List(Of cheque)
    Private _ChequeMovimiento As cheque_movimiento
    Private _Pago_prov_cuenta As pago_prov_cuenta
    Private _PagoProvTarjeta As pago_prov_tarjeta
    Private _LibroDiario As libro_diario

    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property

    Public Property importe As Decimal
        Get
            Return _importe
        End Get
        Set(value As Decimal)
            _importe = value
        End Set
    End Property

    ''' <summary>
    ''' The getter strips the time of day while the setter keeps whatever is assigned, so code that
    ''' reads fecha, including Clone and the save methods, only ever sees the date part.
    ''' </summary>
    Public Property fecha As DateTime
        Get
            Return _fecha.Date
        End Get
        Set(value As DateTime)
            _fecha = value
        End Set
    End Property

    Public Property apagar As Decimal
        Get
            Return _apagar
        End Get
        Set(value As Decimal)
            _apagar = value
        End Set
    End Property

    Public Property cotizacion As Decimal
        Get
            Return _cotizacion
        End Get
        Set(value As Decimal)
            _cotizacion = value
        End Set
    End Property

    Public Property deposito As Boolean
        Get
            Return _deposito
        End Get
        Set(value As Boolean)
            _deposito = value
        End Set
    End Property

    Public Property anulado As Boolean
        Get
            Return _anulado
        End Get
        Set(value As Boolean)
            _anulado = value
        End Set
    End Property

    Public Property orden_pago_id As Integer
        Get
            Return _orden_pago_id
        End Get
        Set(value As Integer)
            _orden_pago_id = value
        End Set
    End Property

    Public Property forma_pago_id As Integer
        Get
            Return _forma_pago_id
        End Get
        Set(value As Integer)
            _forma_pago_id = value
        End Set
    End Property

    Public Property proceso_id As Integer
        Get
            Return _proceso_id
        End Get
        Set(value As Integer)
            _proceso_id = value
        End Set
    End Property

    Public Property apagar_moneda_id As Integer
        Get
            Return _apagar_moneda_id
        End Get
        Set(value As Integer)
            _apagar_moneda_id = value
        End Set
    End Property

    Public Property conciliado As Boolean
        Get
            Return _conciliado
        End Get
        Set(value As Boolean)
            _conciliado = value
        End Set
    End Property

    Public Property libro_diario_id As Integer
        Get
            Return _libro_diario_id
        End Get
        Set(value As Integer)
            _libro_diario_id = value
        End Set
    End Property

    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' Loads on first read with _proceso_id as stored, without checking it, so a proceso_id of 0 is
    ''' still passed to FillByproceso.
    ''' </summary>
    Public Property Proceso As proceso
        Get
            If _Proceso Is Nothing Then
                _Proceso = New proceso
                _Proceso.FillByproceso(_proceso_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Proceso
        End Get
        Set(value As proceso)
            _Proceso = value
        End Set
    End Property

    ''' <summary>
    ''' Resolved from the shared ClsEnumerados list rather than through a database connection.
    ''' </summary>
    Public Property Forma_pago As forma_pago
        Get
            If _Forma_pago Is Nothing Then
                _Forma_pago = New forma_pago
                ' A zero id, or one not in the cached list of payment methods, returns an empty
                ' forma_pago.
                If forma_pago_id > 0 Then _Forma_pago = If(ClsEnumerados.Instancia.Formas_Pago.FirstOrDefault(Function(f As forma_pago) f.id = forma_pago_id), _Forma_pago)
            End If
            Return _Forma_pago
        End Get
        Set(value As forma_pago)
            _Forma_pago = value
        End Set
    End Property

    ''' <summary>
    ''' Like Proceso, queries on first read with _orden_pago_id as stored, including 0.
    ''' </summary>
    Public Property Orden_pago As orden_pago
        Get
            If _Orden_pago Is Nothing Then
                _Orden_pago = New orden_pago
                _Orden_pago.FillByorden_pago(_orden_pago_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Orden_pago
        End Get
        Set(value As orden_pago)
            _Orden_pago = value
        End Set
    End Property

    ''' <summary>
    ''' Looked up in the shared ClsEnumerados currency list; a zero or unknown apagar_moneda_id
    ''' leaves an empty moneda, which v_APagarPeso then uses.
    ''' </summary>
    Public Property ApagarMoneda As moneda
        Get
            If _ApagarMoneda Is Nothing Then
                _ApagarMoneda = New moneda
                If _apagar_moneda_id > 0 Then
                    Dim monedaEncontrada As moneda = ClsEnumerados.Instancia.lst_Moneda.Find(Function(x As moneda) x.id = _apagar_moneda_id)
                    If monedaEncontrada IsNot Nothing Then _ApagarMoneda = monedaEncontrada
                End If
            End If
            Return _ApagarMoneda
        End Get
        Set(value As moneda)
            _ApagarMoneda = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded on first read through cheque.FillListByPago_prov when id is above zero; feeds the
    ''' obsolete Cheque property.
    ''' </summary>
    <Obsolete("Utilizar la propiedad ChequeMovimiento")>
    Public Property LstCheque As List(Of cheque)
        Get
            If _LstCheque Is Nothing Then
                _LstCheque = New List(Of cheque)
                If id > 0 Then _LstCheque = cheque.FillListByPago_prov(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _LstCheque
        End Get
        Set(value As List(Of cheque))
            _LstCheque = value
        End Set
    End Property

    ''' <summary>
    ''' Filled on first read from the movement linked to this payment when id is above zero; an
    ''' unsaved row gets an empty movement, so v_Detalle sees a blank cheque number.
    ''' </summary>
    Public Property ChequeMovimiento As cheque_movimiento
        Get
            If _ChequeMovimiento Is Nothing Then
                _ChequeMovimiento = New cheque_movimiento
                If id > 0 Then _ChequeMovimiento.FillByPago_prov(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _ChequeMovimiento
        End Get
        Set(value As cheque_movimiento)
            _ChequeMovimiento = value
        End Set
    End Property

    ''' <summary>
    ''' Uses _id directly, which holds the same value as id.
    ''' </summary>
    Public Property Pago_prov_cuenta As pago_prov_cuenta
        Get
            If _Pago_prov_cuenta Is Nothing Then
                _Pago_prov_cuenta = New pago_prov_cuenta
                If _id > 0 Then _Pago_prov_cuenta.FillBypago_prov(_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Pago_prov_cuenta
        End Get
        Set(value As pago_prov_cuenta)
            _Pago_prov_cuenta = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded by payment id on first read; an empty object with no tarjeta_plastico_id keeps card
    ''' text out of v_Detalle.
    ''' </summary>
    Public Property PagoProvTarjeta As pago_prov_tarjeta
        Get
            If _PagoProvTarjeta Is Nothing Then
                _PagoProvTarjeta = New pago_prov_tarjeta
                If id > 0 Then _PagoProvTarjeta.FillByPagoProv(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _PagoProvTarjeta
        End Get
        Set(value As pago_prov_tarjeta)
            _PagoProvTarjeta = value
        End Set
    End Property

    ''' <summary>
    ''' Keyed on libro_diario_id rather than on id, so it stays empty until a journal id is set.
    ''' </summary>
    Public Property LibroDiario As libro_diario
        Get
            If _LibroDiario Is Nothing Then
                _LibroDiario = New libro_diario
                If libro_diario_id > 0 Then _LibroDiario.FillBylibro_diario(libro_diario_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _LibroDiario
        End Get
        Set(value As libro_diario)
            _LibroDiario = value
        End Set
    End Property

    ''' <summary>
    ''' Every SELECT in this class aliases pago_prov as p to match these prefixes, and CargarFila
    ''' reads each of these thirteen columns by name, so a column removed here makes CargarFila
    ''' fail.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "p.id,p.importe,p.fecha,p.apagar,p.cotizacion,p.deposito,p.anulado,p.orden_pago_id,p.forma_pago_id,p.proceso_id,p.apagar_moneda_id,p.conciliado,p.libro_diario_id"
        End Get
    End Property

    ''' <summary>
    ''' Defaults for a new unsaved row: id 0 makes the lazy loaders skip their queries, cotizacion 1
    ''' is the neutral rate, and 1900-01-01 is the same no-date value CargarFila uses for a NULL
    ''' fecha. EstadoFila is left at the Char default.
    ''' </summary>
    Public Sub New()
        id = 0
        importe = 0
        fecha = CDate("1900-01-01 00:00:00")
        apagar = 0
        cotizacion = 1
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
    ''' Loads every row of the table with no filter.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of pago_prov)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of pago_prov)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_prov p"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Each of these filtered loaders binds its single key as a parameter and returns an empty list
    ''' when nothing matches.
    ''' </summary>
    Public Shared Function FillListByForma_pago(forma_pago_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_prov)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of pago_prov)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_prov p" & vbCrLf
                .CommandText &= "WHERE forma_pago_id = ?forma_pago_id"
                .Parameters.AddWithValue("?forma_pago_id", forma_pago_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, lista)
            End With
            Return lista
        End Using
    End Function

    Public Shared Function FillListByOrden_pago(orden_pago_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_prov)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of pago_prov)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_prov p" & vbCrLf
                .CommandText &= "WHERE orden_pago_id = ?orden_pago_id"
                .Parameters.AddWithValue("?orden_pago_id", orden_pago_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, lista)
            End With
            Return lista
        End Using
    End Function

    Public Shared Function FillListByProceso(proceso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_prov)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of pago_prov)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_prov p" & vbCrLf
                .CommandText &= "WHERE proceso_id = ?proceso_id"
                .Parameters.AddWithValue("?proceso_id", proceso_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, lista)
            End With
            Return lista
        End Using
    End Function

    Public Shared Function FillListByLibroDiario(libro_diario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_prov)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of pago_prov)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_prov p" & vbCrLf
                .CommandText &= "WHERE libro_diario_id = ?libro_diario_id"
                .Parameters.AddWithValue("?libro_diario_id", libro_diario_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Creates a fresh pago_prov per row, so the lazy caches of each result start empty and load on
    ''' demand.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of pago_prov))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New pago_prov
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each column falls back to a zero value when NULL; ids stored as NULL by the save methods
    ''' come back as 0, which keeps the lazy loaders that check for zero from querying.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As pago_prov)
        If Not Fila("id") Is DBNull.Value Then O.id = CInt(Fila("id")) Else O.id = 0
        If Not Fila("importe") Is DBNull.Value Then O.importe = CDec(Fila("importe")) Else O.importe = 0
        ' The value is turned into text and parsed back, so it relies on DateTime.Parse accepting
        ' the text form of whatever type the driver returned.
        If Not Fila("fecha") Is DBNull.Value Then O.fecha = DateTime.Parse(Fila("fecha").ToString) Else O.fecha = CDate("1900-01-01 00:00:00")
        If Not Fila("apagar") Is DBNull.Value Then O.apagar = CDec(Fila("apagar")) Else O.apagar = 0
        ' A NULL rate loads as 0, not the constructor's 1, and that 0 is what ImportePeso then
        ' passes to moneda.Cotizar.
        If Not Fila("cotizacion") Is DBNull.Value Then O.cotizacion = CDec(Fila("cotizacion")) Else O.cotizacion = 0
        If Not Fila("deposito") Is DBNull.Value Then O.deposito = CBool(Fila("deposito")) Else O.deposito = False
        If Not Fila("anulado") Is DBNull.Value Then O.anulado = CBool(Fila("anulado")) Else O.anulado = False
        If Not Fila("orden_pago_id") Is DBNull.Value Then O.orden_pago_id = CInt(Fila("orden_pago_id")) Else O.orden_pago_id = 0
        If Not Fila("forma_pago_id") Is DBNull.Value Then O.forma_pago_id = CInt(Fila("forma_pago_id")) Else O.forma_pago_id = 0
        If Not Fila("proceso_id") Is DBNull.Value Then O.proceso_id = CInt(Fila("proceso_id")) Else O.proceso_id = 0
        If Not Fila("apagar_moneda_id") Is DBNull.Value Then O.apagar_moneda_id = CInt(Fila("apagar_moneda_id")) Else O.apagar_moneda_id = 0
        If Not Fila("conciliado") Is DBNull.Value Then O.conciliado = CBool(Fila("conciliado")) Else O.conciliado = False
        If Not Fila("libro_diario_id") Is DBNull.Value Then O.libro_diario_id = CInt(Fila("libro_diario_id")) Else O.libro_diario_id = 0
    End Sub

    ''' <summary>
    ''' Loads the row with this Id into Me, replacing only the thirteen stored columns; lazy caches
    ''' already filled are not reset, and Me is unchanged when the Id is not found.
    ''' </summary>
    Public Sub FillBypago_prov(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_prov p WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Copies the stored columns and EstadoFila only; the clone's related objects load again on
    ''' demand because its caches start empty and its id is the same.
    ''' </summary>
    Public Function Clone() As pago_prov
        Dim nuevo As New pago_prov
        With nuevo
            .id = id
            .importe = importe
            .fecha = fecha
            .apagar = apagar
            .cotizacion = cotizacion
            .deposito = deposito
            .anulado = anulado
            .orden_pago_id = orden_pago_id
            .forma_pago_id = forma_pago_id
            .proceso_id = proceso_id
            .apagar_moneda_id = apagar_moneda_id
            .conciliado = conciliado
            .libro_diario_id = libro_diario_id
            .EstadoFila = EstadoFila
        End With
        Return nuevo
    End Function

    ''' <summary>
    ''' Inserts a new row letting the database assign the key, then stores that key in id and
    ''' returns it. Passing _tran makes the caller responsible for commit and rollback; without it
    ''' the method commits or rolls back its own transaction.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            ' Only a Closed connection is opened here, and it is left open afterwards.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO pago_prov (importe,fecha,apagar,cotizacion,deposito,anulado,orden_pago_id,forma_pago_id,proceso_id,apagar_moneda_id,conciliado,libro_diario_id) VALUES (?importe,?fecha,?apagar,?cotizacion,?deposito,?anulado,?orden_pago_id,?forma_pago_id,?proceso_id,?apagar_moneda_id,?conciliado,?libro_diario_id)"
                param = cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 9)
                param.Value = importe
                param = cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0)
                param.Value = fecha
                param = cmd.Parameters.Add("?apagar", MySqlDbType.Decimal, 9)
                param.Value = apagar
                param = cmd.Parameters.Add("?cotizacion", MySqlDbType.Decimal, 7)
                param.Value = cotizacion
                param = cmd.Parameters.Add("?deposito", MySqlDbType.Bit, 1)
                param.Value = deposito
                param = cmd.Parameters.Add("?anulado", MySqlDbType.Bit, 1)
                param.Value = anulado
                param = cmd.Parameters.Add("?orden_pago_id", MySqlDbType.UInt32, 10)
                param.Value = orden_pago_id
                param = cmd.Parameters.Add("?forma_pago_id", MySqlDbType.UInt32, 10)
                param.Value = forma_pago_id
                param = cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                ' A zero proceso_id, apagar_moneda_id or libro_diario_id is written as NULL, while
                ' orden_pago_id and forma_pago_id are written as given, even when 0.
                If proceso_id = 0 Then param.Value = DBNull.Value Else param.Value = proceso_id
                param = cmd.Parameters.Add("?apagar_moneda_id", MySqlDbType.UInt24, 5)
                If apagar_moneda_id = 0 Then param.Value = DBNull.Value Else param.Value = apagar_moneda_id
                param = cmd.Parameters.Add("?conciliado", MySqlDbType.Bit, 1)
                param.Value = conciliado
                param = cmd.Parameters.Add("?libro_diario_id", MySqlDbType.UInt32, 10)
                If libro_diario_id = 0 Then param.Value = DBNull.Value Else param.Value = libro_diario_id
                cmd.ExecuteNonQuery()
                ' Only a transaction started here is committed; a caller's transaction stays
                ' pending.
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' Rethrows a plain Exception with the original message only, so callers cannot
                ' catch the specific MySql exception type and the inner stack is not kept.
                Throw New Exception(ex.Message)
            End Try
            ' Reached only after a successful execute; inside a caller's transaction the new id is
            ' set even though that transaction may still be rolled back later.
            id = CInt(cmd.LastInsertedId)
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Writes every stored column for the row whose key is id and returns True whenever no
    ''' exception occurs, including when no row has that id. Transaction handling and zero-to-NULL
    ''' rules match Insert.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE pago_prov SET importe=?importe,fecha=?fecha,apagar=?apagar,cotizacion=?cotizacion,deposito=?deposito,anulado=?anulado,orden_pago_id=?orden_pago_id,forma_pago_id=?forma_pago_id,proceso_id=?proceso_id,apagar_moneda_id=?apagar_moneda_id,conciliado=?conciliado,libro_diario_id=?libro_diario_id WHERE id=?id"
                param = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                param.Value = id
                param = cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                param.Value = importe
                param = cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0)
                param.Value = fecha
                param = cmd.Parameters.Add("?apagar", MySqlDbType.Decimal, 9)
                param.Value = apagar
                param = cmd.Parameters.Add("?cotizacion", MySqlDbType.Decimal, 7)
                param.Value = cotizacion
                param = cmd.Parameters.Add("?deposito", MySqlDbType.Bit, 1)
                param.Value = deposito
                param = cmd.Parameters.Add("?anulado", MySqlDbType.Bit, 1)
                param.Value = anulado
                param = cmd.Parameters.Add("?orden_pago_id", MySqlDbType.UInt32, 10)
                param.Value = orden_pago_id
                param = cmd.Parameters.Add("?forma_pago_id", MySqlDbType.UInt32, 10)
                param.Value = forma_pago_id
                param = cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                If proceso_id = 0 Then param.Value = DBNull.Value Else param.Value = proceso_id
                param = cmd.Parameters.Add("?apagar_moneda_id", MySqlDbType.UInt24, 5)
                If apagar_moneda_id = 0 Then param.Value = DBNull.Value Else param.Value = apagar_moneda_id
                param = cmd.Parameters.Add("?conciliado", MySqlDbType.Bit, 1)
                param.Value = conciliado
                param = cmd.Parameters.Add("?libro_diario_id", MySqlDbType.UInt32, 10)
                If libro_diario_id = 0 Then param.Value = DBNull.Value Else param.Value = libro_diario_id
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
    ''' Inserts when id is 0 or new, and otherwise overwrites the existing row with the same key
    ''' through ON DUPLICATE KEY UPDATE. Transaction handling matches Insert, and the return value
    ''' is the row's id after the call.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO pago_prov (id,importe,fecha,apagar,cotizacion,deposito,anulado,orden_pago_id,forma_pago_id,proceso_id,apagar_moneda_id,conciliado,libro_diario_id) VALUES (?id,?importe,?fecha,?apagar,?cotizacion,?deposito,?anulado,?orden_pago_id,?forma_pago_id,?proceso_id,?apagar_moneda_id,?conciliado,?libro_diario_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE importe=?importe,fecha=?fecha,apagar=?apagar,cotizacion=?cotizacion,deposito=?deposito,anulado=?anulado,orden_pago_id=?orden_pago_id,forma_pago_id=?forma_pago_id,proceso_id=?proceso_id,apagar_moneda_id=?apagar_moneda_id,conciliado=?conciliado,libro_diario_id=?libro_diario_id"
                param = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' A zero id is sent as NULL so the database assigns a new key instead of inserting
                ' 0.
                If id = 0 Then param.Value = DBNull.Value Else param.Value = id
                param = cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                param.Value = importe
                param = cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0)
                param.Value = fecha
                param = cmd.Parameters.Add("?apagar", MySqlDbType.Decimal, 9)
                param.Value = apagar
                param = cmd.Parameters.Add("?cotizacion", MySqlDbType.Decimal, 7)
                param.Value = cotizacion
                param = cmd.Parameters.Add("?deposito", MySqlDbType.Bit, 1)
                param.Value = deposito
                param = cmd.Parameters.Add("?anulado", MySqlDbType.Bit, 1)
                param.Value = anulado
                param = cmd.Parameters.Add("?orden_pago_id", MySqlDbType.UInt32, 10)
                param.Value = orden_pago_id
                param = cmd.Parameters.Add("?forma_pago_id", MySqlDbType.UInt32, 10)
                param.Value = forma_pago_id
                param = cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                If proceso_id = 0 Then param.Value = DBNull.Value Else param.Value = proceso_id
                param = cmd.Parameters.Add("?apagar_moneda_id", MySqlDbType.UInt24, 5)
                If apagar_moneda_id = 0 Then param.Value = DBNull.Value Else param.Value = apagar_moneda_id
                param = cmd.Parameters.Add("?conciliado", MySqlDbType.Bit, 1)
                param.Value = conciliado
                param = cmd.Parameters.Add("?libro_diario_id", MySqlDbType.UInt32, 10)
                If libro_diario_id = 0 Then param.Value = DBNull.Value Else param.Value = libro_diario_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' A positive LastInsertedId replaces id, e.g. id 0 inserting as 57 sets id to 57;
            ' otherwise id keeps the value already set.
            If cmd.LastInsertedId > 0 Then id = CInt(cmd.LastInsertedId)
            Return id
        End Using
    End Function

    ''' <summary>
    ''' Deletes the row with this id and returns True whenever no exception occurs, even if no row
    ''' matched; the object's fields, including id, are left unchanged. Transaction handling matches
    ''' Insert.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM pago_prov WHERE id=?id"
                param = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                param.Value = id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

End Class
