' Models a supplier payment order stored in the orden_pago table. Rows are read with MySQL
' commands built from dbTABLAS metadata (table alias, column list, row mapping), and related
' records are exposed as properties that load on first read and cache the result in private
' fields. Assigning Nothing to a property clears its cache, which is how Refresh forces a reload.
' ImporteXMonedas groups the line amounts by currency and subtracts retentions; total_orden
' converts those groups with each currency's Cotizar. The liquidation checks compare the order
' total with the loaded payments and retentions, and most queries use the connection and company
' held in ClsVariablesSesion.Instancia.
Imports System.Reflection
Imports MySql.Data.MySqlClient
Imports modFunciones.FuncUtiles
Imports System.Data

Public Class orden_pago
    ''' <summary>
    ''' Created in the constructor with a reference to this instance. Every getAdicional,
    ''' setAdicional and hasAdicional overload below forwards to it unchanged. FillListByFilter and
    ''' FillListSinLiquidar read the same named values back in SQL through sfGetAdicional on the
    ''' adicionales column.
    ''' </summary>
    Private _adicional As adicional
    Public Function getAdicional(ByVal nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As Decimal)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores() As Decimal)
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores() As String)
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Function hasAdicional(ByVal nombreAdicional As String, ByVal unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function
    ''' <summary>
    ''' Name under which the supplier account id is stored among the extra values. The SQL filters
    ''' pass this same name to sfGetAdicional, so renaming it would stop matching values already
    ''' saved under the old name.
    ''' </summary>
    Public Shared ReadOnly Property vNombreAdicCuentaProveedorId As String
        Get
            Return "cuenta_proveedor_id"
        End Get
    End Property
    ''' <summary>
    ''' Returns 0 when the value is missing or not numeric, so callers can treat 0 as no account.
    ''' For example, "15" gives 15, while "" or "abc" gives 0.
    ''' </summary>
    Public ReadOnly Property vAdicCuentaProveedorId As Integer
        Get
            Dim sId As String = getAdicional(vNombreAdicCuentaProveedorId)
            If IsNumeric(sId) Then Return CInt(sId)
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Flattens payments and retentions into anonymous rows with identical property names, types
    ''' and order, so both projections produce one anonymous type and can be combined. Retention
    ''' rows take "Retención " plus their comprobante as Detalle and importe_retenido as Importe.
    ''' Union drops rows whose properties, including the wrapped Objeto, all compare equal. With no
    ''' As clause the function returns Object.
    ''' </summary>
    Public Shared Function getPagosRetenciones(ByVal lstPP As List(Of pago_prov), ByVal lstOPR As List(Of orden_pago_retencion))

        Dim lstPagos = lstPP.Select(Function(p) New With {.Objeto = CObj(p), .Detalle = p.v_Detalle, .Importe = p.importe, .AsignadoR = p.v_AsignadoR, .DisponibleR = p.v_DisponibleR, .AsignadoC = p.v_AsignadoC, .DisponibleC = p.v_DisponibleC}).ToList
        Dim lstRetenciones = lstOPR.Select(Function(r) New With {.Objeto = CObj(r), .Detalle = "Retención " & r.v_RetencionComprobante, .Importe = r.importe_retenido, .AsignadoR = r.v_AsignadoR, .DisponibleR = r.v_DisponibleR, .AsignadoC = r.v_AsignadoC, .DisponibleC = r.v_DisponibleC})

        Return lstPagos.Union(lstRetenciones).ToList
    End Function
    ''' <summary>
    ''' Same flattening over this order's own lists, each loaded on first use. It adds Fecha
    ''' formatted as dd/MM/yyyy and a DetalleMinimo text, which for retentions repeats Detalle. Both
    ''' projections must keep the same properties in the same order so that Union still receives a
    ''' single element type.
    ''' </summary>
    Public Function getPagosRetenciones()
        'pago_prov
        Dim lstPagos = lst_PagoProv.Select(Function(p) New With {.Objeto = CObj(p), .Detalle = p.v_Detalle, .Importe = p.importe, .Fecha = Format(p.fecha, "dd/MM/yyyy"), .AsignadoR = p.v_AsignadoR, .DisponibleR = p.v_DisponibleR, .AsignadoC = p.v_AsignadoC, .DisponibleC = p.v_DisponibleC, .DetalleMinimo = p.v_detalle_Minimo}).ToList
        Dim lstRetenciones = lst_OrdenPagoRetencion.Select(Function(r) New With {.Objeto = CObj(r), .Detalle = "Retención " & r.v_RetencionComprobante, .Importe = r.importe_retenido, .Fecha = Format(r.fecha, "dd/MM/yyyy"), .AsignadoR = r.v_AsignadoR, .DisponibleR = r.v_DisponibleR, .AsignadoC = r.v_AsignadoC, .DisponibleC = r.v_DisponibleC, .DetalleMinimo = "Retención " & r.v_RetencionComprobante})

        Return lstPagos.Union(lstRetenciones).ToList
    End Function

    ''' <summary>
    ''' With a point of sale, the result is PtoVta.vNro, a hyphen, then nro_orden formatted by
    ''' CerosAIzq with width 8 and fill "0". With pto_vta_id 0, only the formatted number is
    ''' returned.
    ''' </summary>
    Public ReadOnly Property vNroOrden() As String
        Get
            Dim _Nro As String = ""
            If pto_vta_id > 0 Then _Nro = PtoVta.vNro & "-"
            _Nro &= CerosAIzq(nro_orden, 8, "0", True)
            Return _Nro
        End Get
    End Property

    ''' <summary>
    ''' Banknotes recorded for this order's proceso, queried on first read with the session
    ''' connection. Assigning a list replaces the cache; assigning Nothing makes the next read query
    ''' again.
    ''' </summary>
    Private _v_lst_Billete As List(Of billete)
    Public Property v_lst_Billete() As List(Of billete)
        Get
            If _v_lst_Billete Is Nothing Then
                _v_lst_Billete = New List(Of billete)
                _v_lst_Billete = billete.FillListByProceso(proceso_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _v_lst_Billete
        End Get
        Set(ByVal value As List(Of billete))
            _v_lst_Billete = value
        End Set
    End Property
    ''' <summary>
    ''' Returns "" when no supplier is set. Otherwise it reads Proveedor, which itself falls back to
    ''' an empty proveedor when the id is not in the cached list.
    ''' </summary>
    Public ReadOnly Property ProvRazonSocial As String
        Get
            If proveedor_id > 0 Then
                Return Proveedor.razon_social
            End If
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' Only saved orders (id &gt; 0) get a text, in the form "(nro) razon social(fechahora)
    ''' (total)". Building it reads total_orden, which may load lines, invoices, expenses and
    ''' currency data on first use.
    ''' </summary>
    Public ReadOnly Property vDescripcionLarga As String
        Get
            If id > 0 Then
                Return "(" & nro_orden & ") " & ProvRazonSocial & "(" & fechahora & ") (" & total_orden & ")"
            End If
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' Converts each currency group of ImporteXMonedas with that currency's Cotizar and adds the
    ''' results; since retentions are already subtracted there, this is the net to pay. Example:
    ''' groups of 90 in currency 1 and 50 in currency 2, with Cotizar(50) returning 500, give 590.
    ''' </summary>
    Public ReadOnly Property total_orden As Decimal
        Get
            Dim _m As New Decimal
            For Each oForPrecio In ImporteXMonedas
                _m += oForPrecio.moneda.Cotizar(oForPrecio.importe)
            Next
            'para las órdenes pagadas desde menu bancos.
            If _m = 0 Then _m = v_totalPagado
            Return _m
        End Get
    End Property
    ''' <summary>
    ''' Plain sum of the line importe values, with no currency conversion and no retentions
    ''' subtracted, unlike total_orden. v_Liquidada compares payments against this value.
    ''' </summary>
    Public ReadOnly Property v_total_orden As Decimal
        Get
            Dim _m As New Decimal
            For Each opl In lst_OrdenPagoLinea
                _m += opl.importe
            Next
            'para las órdenes pagadas desde menu bancos.
            If _m = 0 Then _m = v_totalPagado
            Return _m
        End Get
    End Property
    ''' <summary>
    ''' Adds payment importe and retained amounts, then compares that sum with v_total_orden, both
    ''' rounded to one decimal. Small differences therefore vanish: 99.96 and 100.04 both round to
    ''' 100.0 and the order counts as settled. Paying more than the total returns False too, because
    ''' the test is inequality.
    ''' </summary>
    Public ReadOnly Property v_Liquidada As Boolean
        Get
            Dim totalPagos As Decimal = 0
            For Each op In lst_PagoProv
                totalPagos += op.importe
            Next

            For Each orPgRet In lst_OrdenPagoRetencion
                totalPagos += orPgRet.importe_retenido
            Next

            If Math.Round(totalPagos, 1) <> Math.Round(v_total_orden, 1) Then Return False
            Return True
        End Get
    End Property
    Public ReadOnly Property vTienePagosCargados() As Boolean
        Get
            ' Or evaluates both operands, so both lists are loaded from the database even when the
            ' first one already has entries.
            Return lst_PagoProv.Any Or lst_OrdenPagoRetencion.Any
        End Get
    End Property
    ''' <summary>
    ''' Returns False when any payment's Forma_pago.tipo is one of the listed cheque or retention
    ''' kinds. Array Contains compares strings exactly, so case and spacing must match. An order
    ''' with no payments can always be voided.
    ''' </summary>
    Public ReadOnly Property vPermitoAnularOP() As Boolean
        Get
            For Each pg As pago_prov In lst_PagoProv
                If {"CHEQUE PROPIO", "E-CHEQ CHEQUE PROPIO", "CHEQUE TERCERO", "E-CHEQ CHEQUE TERCERO", "RETENCION"}.Contains(pg.Forma_pago.tipo) Then
                    Return False
                End If
            Next
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Private cache behind the public property below. Refresh uses GetProperties, which returns
    ''' only public members, so it clears this cache through the public setter.
    ''' </summary>
    Private Property _np_PagoCuentaTranferenciaCruzada As pago_cuenta
    ''' <summary>
    ''' Cross-transfer account payment linked to this order, loaded on first read through
    ''' FillByOrgenPago with the order id. When no row matches, it returns a freshly constructed
    ''' pago_cuenta.
    ''' </summary>
    Public Property np_PagoCuentaTranferenciaCruzada As pago_cuenta
        Get
            If _np_PagoCuentaTranferenciaCruzada Is Nothing Then
                _np_PagoCuentaTranferenciaCruzada = New pago_cuenta
                _np_PagoCuentaTranferenciaCruzada.FillByOrgenPago(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _np_PagoCuentaTranferenciaCruzada
        End Get
        Set(ByVal value As pago_cuenta)
            _np_PagoCuentaTranferenciaCruzada = value
        End Set
    End Property
    ''' <summary>
    ''' anulado stores the id of the proceso that voided the order; ProcesoAnulado and
    ''' FillByProcesoAnulado query by it. Any positive value means voided, and 0 means active.
    ''' </summary>
    Public ReadOnly Property v_EstaAnulada As Boolean
        Get
            If anulado > 0 Then Return True
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Unlike v_Liquidada, this counts only payments converted to pesos (ImportePeso) and compares
    ''' them with total_orden at two decimals. Paying more than the total also counts as settled.
    ''' Because total_orden already subtracts retentions, 100 of lines with 10 retained is settled
    ''' once payments reach 90.
    ''' </summary>
    Public ReadOnly Property liquidada() As Boolean
        Get
            Dim totalPagos As Decimal = 0
            For Each op In lst_PagoProv
                totalPagos += op.ImportePeso
            Next

            If Math.Round(totalPagos, 2) < Math.Round(total_orden, 2) Then Return False
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Peso sum of the loaded payments. total_orden and v_total_orden fall back to this value when
    ''' their own sum is zero.
    ''' </summary>
    Public ReadOnly Property v_totalPagado As Decimal
        Get
            Dim _m As New Decimal
            For Each op In lst_PagoProv
                _m += op.ImportePeso
            Next
            Return _m
        End Get
    End Property
    ''' <summary>
    ''' Filled on first read and never cleared. Refresh does not reach it because v_totalNeto is
    ''' read-only, so later changes to lines are not reflected.
    ''' </summary>
    Private _v_totalNeto As Decimal?
    ''' <summary>
    ''' Subtracts IVA and SUNTUARIO taxes from total_orden. Invoice lines contribute the invoice's
    ''' own totals; expense lines contribute the peso amounts of lines whose tax group is exactly
    ''' "IVA" or "SUNTUARIO". Lines tied to an orden add no tax. Example: total_orden 121 with an
    ''' invoice carrying 21 of IVA gives 100.
    ''' </summary>
    Public ReadOnly Property v_totalNeto As Decimal
        Get
            If Not _v_totalNeto.HasValue Then
                Dim totalIva As Decimal = 0
                Dim totalAdicional As Decimal = 0
                For Each oLin In lst_OrdenPagoLinea
                    If oLin.factura_id > 0 Then
                        totalIva += oLin.Factura.v_TotalIva
                        totalAdicional += oLin.Factura.v_TotalSuntuario
                    ElseIf oLin.gasto_id > 0 Then
                        totalIva += oLin.Gasto.lst_GastoLinea.FindAll(Function(x) x.impuesto_id > 0 And x.Impuesto.grupo = "IVA").Sum(Function(y) y.ImportePeso)
                        totalAdicional += oLin.Gasto.lst_GastoLinea.FindAll(Function(x) x.impuesto_id > 0 And x.Impuesto.grupo = "SUNTUARIO").Sum(Function(y) y.ImportePeso)
                    ElseIf oLin.orden_id > 0 Then
                        'la orden pago de una factura no debería discriminar IVA, ya que se carga el total sin iva.
                    End If
                Next
                _v_totalNeto = total_orden - totalIva - totalAdicional
            End If
            Return _v_totalNeto
        End Get
    End Property
    ''' <summary>
    ''' Built once on first read and kept. Refresh cannot reset it because ImporteXMonedas has no
    ''' setter, so editing lines afterwards leaves the old grouping in place.
    ''' </summary>
    Private _ImporteXMonedas As List(Of importeXmoneda)
    ''' <summary>
    ''' Collects raw amounts line by line, then groups them by currency. An invoice line adds each
    ''' invoice line's real subtotal plus each of its extra prices. An expense adds each expense
    ''' line, and an orden adds each work item's agreed cost and its TALLER materials. A line with
    ''' none of these adds its own importe. Retentions are added last, as negatives in currency id
    ''' 1.
    ''' </summary>
    Public ReadOnly Property ImporteXMonedas As List(Of importeXmoneda)
        Get
            If _ImporteXMonedas Is Nothing Then
                Dim lstIxM As New List(Of importeXmoneda)
                Dim oIxm As importeXmoneda
                ' Currency with id 1 from the shared enumeration list; every retention is booked
                ' in it.
                Dim oM As moneda = ClsEnumerados.Instancia.lst_Moneda.Find(Function(x) x.id = 1)
                For Each oOPL As orden_pago_linea In lst_OrdenPagoLinea
                    If oOPL.factura_id > 0 Then
                        ' One entry for the subtotal and one for each extra price, each carrying
                        ' its own currency, so one invoice line can feed several currency groups.
                        For Each ofl In oOPL.Factura.lst_FacturaLinea
                            oIxm = New importeXmoneda
                            oIxm.moneda = ofl.Moneda
                            oIxm.importe = ofl.v_SubtotalReal
                            lstIxM.Add(oIxm)
                            For Each oPrecio In ofl.lst_Factura_Linea_Precio
                                oIxm = New importeXmoneda
                                oIxm.moneda = oPrecio.Moneda
                                oIxm.importe = oPrecio.importe
                                lstIxM.Add(oIxm)
                            Next
                        Next
                    ElseIf oOPL.gasto_id > 0 Then
                        For Each ogl As gasto_linea In oOPL.Gasto.lst_GastoLinea
                            oIxm = New importeXmoneda
                            oIxm.moneda = ogl.Moneda
                            oIxm.importe = ogl.importe
                            lstIxM.Add(oIxm)
                        Next
                    ElseIf oOPL.orden_id > 0 Then
                        'la orden de pago de una orden trabajo debería tener IVA incluido. Ya que la liquidación de gastos para una OT no llama. La OT puede o no facturar al cliente.
                        For Each oTrab In oOPL.Orden.lst_OrdenTrabajo
                            oIxm = New importeXmoneda
                            oIxm.moneda = oTrab.Trabajo_precio.Moneda
                            oIxm.importe = oTrab.costo_pactado
                            lstIxM.Add(oIxm)
                        Next
                        ' Only materials whose pertenece is exactly "TALLER" are included.
                        For Each oMaT As orden_material In oOPL.Orden.lst_OrdenMaterial.Where(Function(ordenMat) ordenMat.pertenece = "TALLER").ToList()
                            oIxm = New importeXmoneda
                            oIxm.moneda = oMaT.Material.Moneda
                            oIxm.importe = oMaT.cantidad
                            lstIxM.Add(oIxm)
                        Next
                    Else
                        'siempre queda algún solo importe..
                        oIxm = New importeXmoneda
                        oIxm.moneda = New moneda(1)
                        oIxm.importe = oOPL.importe
                        lstIxM.Add(oIxm)
                    End If
                Next
                'restan las retenciones
                For Each orPgRe In lst_OrdenPagoRetencion
                    oIxm = New importeXmoneda
                    oIxm.moneda = oM
                    ' Stored negated so the later grouped Sum subtracts it. For example, 100 in
                    ' currency 1 with a retention of 10 leaves 90 in that group.
                    oIxm.importe = orPgRe.importe_retenido * -1
                    lstIxM.Add(oIxm)
                Next
                'recalculo.
                _ImporteXMonedas = New List(Of importeXmoneda)
                ' Groups by moneda.id rather than by moneda object, because each line supplies its
                ' own moneda instance; the first entry of each group represents the currency.
                ' Example: invoice 100 (id 1), expense 50 (id 2), expense 30 (id 1) and retention
                ' 10 give id 1 = 120 and id 2 = 50.
                Dim lstMonedas = (From ixm In lstIxM
                        Group ixm By ixm.moneda.id Into g = Group
                        Select New With {g.First.moneda, .importe = g.Sum(Function(p) p.importe), g.First.SimbNom}).ToList
                For Each oCU In lstMonedas
                    oIxm = New importeXmoneda
                    oIxm.moneda = oCU.moneda
                    oIxm.importe = oCU.importe
                    _ImporteXMonedas.Add(oIxm)
                Next
            End If
            Return _ImporteXMonedas
        End Get
    End Property
    ''' <summary>
    ''' Reads "observaciones" from the extra values, not from the observaciones property mapped to
    ''' the row.
    ''' </summary>
    Public ReadOnly Property v_Observaciones() As String
        Get
            Return getAdicional("observaciones")
        End Get
    End Property
    ''' <summary>
    ''' Prefers the user of the order's proceso when one is set. Otherwise it uses the
    ''' comunicacion_linea user, and returns "" when neither id is set. Reading Proceso or
    ''' Comunicacion_linea queries the database on first access.
    ''' </summary>
    Public ReadOnly Property vUsuarioNombre As String
        Get
            If proceso_id > 0 AndAlso Proceso.usuario_id > 0 Then
                Return Proceso.Usuario.usuario
            ElseIf comunicacion_linea_id > 0 Then
                Return Comunicacion_linea.Usuario.usuario
            End If
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' Same precedence as vUsuarioNombre, applied to the branch name.
    ''' </summary>
    Public ReadOnly Property vSucursalNombre As String
        Get
            If proceso_id > 0 AndAlso Proceso.sucursal_id > 0 Then
                Return Proceso.Sucursal.nombre
            ElseIf comunicacion_linea_id > 0 Then
                Return Comunicacion_linea.Sucursal.nombre
            End If
            Return ""
        End Get
    End Property
    Private Property _npPagoCuentaId As Integer
    ''' <summary>
    ''' Plain holder of a pago_cuenta id with no loading logic. Refresh sets it back to 0, because
    ''' assigning Nothing to an Integer property gives 0.
    ''' </summary>
    Public Property npPagoCuentaId As Integer
        Get
            Return _npPagoCuentaId
        End Get
        Set(ByVal value As Integer)
            _npPagoCuentaId = value
        End Set
    End Property
    Private _lst_PagoProvProceso As List(Of pago_prov_proceso)
    ''' <summary>
    ''' Process links for the order's payments and retentions, built on first read from two queries.
    ''' One uses the ids in lst_PagoProv; the other uses the order and retention ids in
    ''' lst_OrdenPagoRetencion. Reading it therefore also loads both lists.
    ''' </summary>
    Public Property lst_PagoProvProceso As List(Of pago_prov_proceso)
        Get
            If _lst_PagoProvProceso Is Nothing Then
                _lst_PagoProvProceso = New List(Of pago_prov_proceso)
                _lst_PagoProvProceso.AddRange(pago_prov_proceso.FillListByPagoProvIds(lst_PagoProv.Select(Function(x) x.id).ToList, ClsVariablesSesion.Instancia.getConn))
                ' Two parallel lists taken from the same sequence, so position i in each refers to
                ' the same retention.
                _lst_PagoProvProceso.AddRange(pago_prov_proceso.FillListByRetencionIds(lst_OrdenPagoRetencion.Select(Function(x) x.orden_pago_id).ToList, lst_OrdenPagoRetencion.Select(Function(x) x.retencion_id).ToList, ClsVariablesSesion.Instancia.getConn))
            End If
            Return _lst_PagoProvProceso
        End Get
        Set(ByVal value As List(Of pago_prov_proceso))
            _lst_PagoProvProceso = value
        End Set
    End Property
    ''' <summary>
    ''' Reloads the row and drops every cached relation. Reflection assigns Nothing to each public
    ''' writable property: reference properties clear their caches so the next read queries again,
    ''' and value properties such as id, nro_orden and anulado fall to their defaults. The id is
    ''' saved first because it is cleared too. Read-only caches such as ImporteXMonedas and
    ''' v_totalNeto keep their values.
    ''' </summary>
    Public Sub Refresh()
        Dim l As Integer = id
        For Each oPr As PropertyInfo In Me.GetType().GetProperties()
            If oPr.CanWrite = True AndAlso oPr.GetSetMethod.IsPublic Then
                oPr.SetValue(Me, Nothing, Nothing)
            End If
        Next
        FillByorden_pago(l, ClsVariablesSesion.Instancia.getConn)
    End Sub
    ''' <summary>
    ''' Orders of one supplier and company that have no row at all in pago_prov. Retentions are not
    ''' checked, so an order with only retentions is still returned.
    ''' </summary>
    Public Shared Function FillListByProvNoPay(ByVal ProveedorID As Integer, ByVal EmpresaID As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_pago)
        Using _Comando As New MySqlCommand
            Dim lstob As New List(Of orden_pago)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf &
                                "WHERE empresa_id=?empresa_id AND proveedor_id = ?proveedor_id AND id NOT IN (SELECT orden_pago_id FROM pago_prov)"
                .Connection = _Conexion
                .Parameters.AddWithValue("?proveedor_id", ProveedorID)
                .Parameters.AddWithValue("?empresa_id", EmpresaID)
                Dim _Adapter As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, lstob)
            End With
            Return lstob
        End Using
    End Function
    ''' <summary>
    ''' Selects eight named columns instead of CAMPOS, so pto_vta_id, confirmado and adicionales are
    ''' not read by this query. Only the first matching row is loaded, and no match leaves the
    ''' instance as it was.
    ''' </summary>
    Public Sub FillBycomunicacion_linea(ByVal ComunicacionLineaId As Integer, ByRef _Conexion As MySqlConnection)
        Using _Comando As New MySqlCommand
            With _Comando
                .CommandText = "SELECT id,fechahora,nro_orden,anulado,proveedor_id,comunicacion_linea_id,proceso_id,empresa_id FROM orden_pago"
                .CommandText &= " WHERE comunicacion_linea_id = ?comunicacion_linea_id"
                .Parameters.AddWithValue("?comunicacion_linea_id", ComunicacionLineaId)
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Takes the text after the first hyphen of each nro_orden, or the whole value when there is no
    ''' hyphen, and converts it to an unsigned integer. It returns the highest value in the session
    ''' company plus one, or 1 when the company has no orders. Example: stored numbers ending in 45
    ''' and 46 give 47.
    ''' </summary>
    <Obsolete("Ahora la numeración depende del punto de venta. Se debería utilizar ReturnLastNro(pto_vta_id)")>
    Public Function ReturnLastNro() As Integer
        Using _Comando As New MySqlCommand
            With _Comando
                .Connection = ClsVariablesSesion.Instancia.getConn
                .CommandText = "SELECT IFNULL(MAX(CONVERT(RIGHT(nro_orden, LENGTH(nro_orden) - LOCATE('-', nro_orden)),UNSIGNED INTEGER))+1,1) AS nuevo" & vbCrLf &
                               " FROM orden_pago " & vbCrLf &
                               " WHERE empresa_id =?empresa_id"
                .Parameters.AddWithValue("?empresa_id", ClsVariablesSesion.Instancia.Sucursal.empresa_id)
                Return .ExecuteScalar
            End With
        End Using
    End Function
    ''' <summary>
    ''' Same calculation restricted to one point of sale, so each pto_vta numbers its orders
    ''' separately, starting from 1. The scalar result is converted to Integer on return.
    ''' </summary>
    Public Shared Function ReturnLastNro(ByVal pto_vta_id As Integer) As Integer
        Using _Comando As New MySqlCommand
            With _Comando
                .Connection = ClsVariablesSesion.Instancia.getConn
                .CommandText = "SELECT IFNULL(MAX(CONVERT(RIGHT(nro_orden, LENGTH(nro_orden) - LOCATE('-', nro_orden)),UNSIGNED INTEGER))+1,1) AS nuevo" & vbCrLf &
                               " FROM orden_pago " & vbCrLf &
                               " WHERE pto_vta_id=?pto_vta_id"
                .Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
                Return .ExecuteScalar
            End With
        End Using
    End Function
    ''' <summary>
    ''' Counts rows of the session company that have this nro_orden. Once this order is saved, its
    ''' own row is counted as well.
    ''' </summary>
    <Obsolete("La orden de pago debe llevar Punto de Venta. Usar nroRepetidoPtoVta")>
    Public ReadOnly Property nroRepetido() As Boolean
        Get
            Using _Comando As New MySqlCommand
                Dim lst As New List(Of remito)
                With _Comando
                    .CommandText = "SELECT COUNT(*) FROM orden_pago "
                    .CommandText &= " WHERE nro_orden = ?nro_orden "
                    .CommandText &= " AND empresa_id =?empresa_id"
                    .Parameters.AddWithValue("?nro_orden", nro_orden)
                    .Parameters.AddWithValue("?empresa_id", ClsVariablesSesion.Instancia.Sucursal.empresa_id)
                    .Connection = ClsVariablesSesion.Instancia.getConn
                    If .ExecuteScalar > 0 Then Return True
                    Return False
                End With
            End Using
        End Get
    End Property
    ''' <summary>
    ''' Duplicate check per point of sale instead of per company. As with nroRepetido, a saved order
    ''' matches its own row.
    ''' </summary>
    Public ReadOnly Property nroRepetidoPtoVta() As Boolean
        Get
            Using _Comando As New MySqlCommand
                Dim lst As New List(Of remito)
                With _Comando
                    .CommandText = "SELECT COUNT(*) FROM orden_pago "
                    .CommandText &= " WHERE nro_orden = ?nro_orden "
                    .CommandText &= " AND pto_vta_id=?pto_vta_id"
                    .Parameters.AddWithValue("?nro_orden", nro_orden)
                    .Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
                    .Connection = ClsVariablesSesion.Instancia.getConn
                    If .ExecuteScalar > 0 Then Return True
                    Return False
                End With
            End Using
        End Get
    End Property
    ''' <summary>
    ''' Adds each optional filter only when it is set: nro as a substring, the user through the
    ''' joined proceso, the supplier, and a date range compared by calendar day. The supplier
    ''' account is matched through sfGetAdicional and the retentions through an inner join. The
    ''' session company is always required, and results come newest first.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, _
                            Optional ByVal nro As String = "", _
                            Optional ByVal usuario_id As Integer = 0, _
                            Optional ByVal proveedor_id As Integer = 0, _
                            Optional ByVal desde As Date = Nothing, _
                            Optional ByVal hasta As Date = Nothing, _
                            Optional ByVal cuenta_id As Integer = 0, Optional ByVal lstPtoVtaIds As List(Of Integer) = Nothing, _
                            Optional ByVal lstRetencionIds As List(Of Integer) = Nothing) As List(Of orden_pago)
        Using _Comando As New MySqlCommand
            Dim lstob As New List(Of orden_pago)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                '//Devengamiento proceso (opcional: para traer la observación del proceso)
                .CommandText &= " LEFT JOIN proceso p ON o.proceso_id = p.id " & vbCrLf
                ' The inner join keeps only orders with at least one of the requested retentions.
                ' The GROUP BY added further down folds orders matched by several retentions into
                ' one row.
                If Not lstRetencionIds Is Nothing AndAlso lstRetencionIds.Count > 0 Then
                    .CommandText &= String.Format(" JOIN orden_pago_retencion opr ON opr.orden_pago_id = {0}.id{1}", prefijo, vbCrLf)
                End If
                ' WHERE 1=1 lets every following filter start with AND, whichever filters are
                ' active.
                .CommandText &= " WHERE 1=1"
                If nro.Length > 0 Then
                    .CommandText &= " AND nro_orden LIKE ?nro"
                    .Parameters.AddWithValue("nro", "%" & nro & "%")
                End If
                If usuario_id > 0 Then
                    .CommandText &= " AND p.usuario_id = ?usuario "
                    .Parameters.AddWithValue("usuario", usuario_id)
                End If
                If proveedor_id > 0 Then
                    .CommandText &= " AND o.proveedor_id = ?proveedor_id"
                    .Parameters.AddWithValue("proveedor_id", proveedor_id)
                End If
                ' Nothing for a Date is its default value, so the range applies only when both
                ' bounds are supplied; one bound alone disables the date filter.
                If desde <> Nothing And hasta <> Nothing Then
                    .CommandText &= " AND DATE(o.fechahora) BETWEEN DATE(?desde) AND DATE(?hasta)"
                    .Parameters.AddWithValue("desde", desde.Date)
                    .Parameters.AddWithValue("hasta", hasta.Date)
                End If
                If cuenta_id > 0 Then
                    ' sfGetAdicional is a database function that reads the named value from each
                    ' row's adicionales text. Here it is compared with the requested account id.
                    .CommandText &= " AND sfGetAdicional(o.adicionales, ?nombreAdicional)=?cuenta_id "
                    .Parameters.AddWithValue("?nombreAdicional", vNombreAdicCuentaProveedorId)
                    .Parameters.AddWithValue("?cuenta_id", cuenta_id)
                End If
                .CommandText &= " AND o.empresa_id = ?empresa_id "
                .Parameters.AddWithValue("empresa_id", ClsVariablesSesion.Instancia.Empresa.id)
                If Not lstRetencionIds Is Nothing AndAlso lstRetencionIds.Count > 0 Then
                    ' The ids are integers joined with commas, so {3, 7} becomes "3,7" inside IN
                    ' ().
                    Dim ids As String = String.Join(",", lstRetencionIds)
                    .CommandText &= " AND opr.retencion_id IN (" & ids & ")"
                    .CommandText &= vbCrLf & " GROUP BY o.id"
                End If
                .CommandText &= vbCrLf & " ORDER BY o.fechahora desc, o.nro_orden desc "
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, lstob)
            End With
            Return lstob
        End Using
    End Function
    ''' <summary>
    ''' An empty id list returns an empty list without running a query, since IN () with nothing
    ''' inside is not valid SQL.
    ''' </summary>
    Public Shared Function FillListByIds(ByVal OrdenPagoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_pago)
        Using _Comando As New MySqlCommand
            Dim lstob As New List(Of orden_pago)
            With _Comando
                If OrdenPagoIDs.Count > 0 Then
                    Dim ids As String
                    For Each I As Integer In OrdenPagoIDs
                        ids &= I & ","
                    Next
                    ' Removes the trailing comma the loop leaves behind, so {4, 9} first builds
                    ' "4,9," and becomes "4,9".
                    ids = ids.Remove(ids.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf &
                                    " WHERE id IN (" & ids & ")"
                    .Connection = _Conexion
                    Dim _Adapter As New MySqlDataAdapter(_Comando)
                    Dim Dt As New DataTable()
                    _Adapter.Fill(Dt)
                    CargarLista(Dt, lstob)
                End If
                Return lstob
            End With
        End Using
    End Function
    ''' <summary>
    ''' Orders whose proceso_id is in the list. Empty input returns an empty list without a query.
    ''' </summary>
    Public Shared Function FillListByProcesoIds(ByVal ProcesoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_pago)
        Using _Comando As New MySqlCommand
            Dim lstob As New List(Of orden_pago)
            With _Comando
                If ProcesoIDs.Count > 0 Then
                    Dim ids As String = String.Join(",", ProcesoIDs)
                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf &
                                    " WHERE proceso_id IN (" & ids & ")"
                    .Connection = _Conexion
                    Dim _Adapter As New MySqlDataAdapter(_Comando)
                    Dim Dt As New DataTable()
                    _Adapter.Fill(Dt)
                    CargarLista(Dt, lstob)
                End If
                Return lstob
            End With
        End Using
    End Function
    ''' <summary>
    ''' Compares anulado with the given ids, which finds the orders voided by those procesos.
    ''' </summary>
    Public Shared Function FillListByProcesoAnulaIds(ByVal ProcesoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_pago)
        Using _Comando As New MySqlCommand
            Dim lstob As New List(Of orden_pago)
            With _Comando
                If ProcesoIDs.Count > 0 Then
                    Dim ids As String = String.Join(",", ProcesoIDs)
                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf &
                                    " WHERE anulado IN (" & ids & ")"
                    .Connection = _Conexion
                    Dim _Adapter As New MySqlDataAdapter(_Comando)
                    Dim Dt As New DataTable()
                    _Adapter.Fill(Dt)
                    CargarLista(Dt, lstob)
                End If
                Return lstob
            End With
        End Using
    End Function
    ''' <summary>
    ''' Orders reachable from pago_prov_proceso rows, either through the payment they reference or
    ''' through their order and retention pair. The two branches are combined with UNION, and the
    ''' outer GROUP BY id leaves one row per order.
    ''' </summary>
    Public Shared Function FillListByPagoProvProceso(ByVal PagoProvProcesoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_pago)
        Using _Comando As New MySqlCommand
            Dim lstob As New List(Of orden_pago)
            With _Comando
                If PagoProvProcesoIDs.Count > 0 Then
                    Dim ids As String = String.Join(",", PagoProvProcesoIDs)
                    .CommandText = "SELECT " & CAMPOS & vbCrLf &
                                    " FROM ((SELECT " & CAMPOS & vbCrLf &
                                    " FROM pago_prov_proceso p " & vbCrLf &
                                    " JOIN pago_prov pp ON pp.id=p.pago_prov_id" & vbCrLf &
                                    " JOIN orden_pago o ON o.id=p.orden_pago_id" & vbCrLf &
                                    " WHERE p.id IN (" & ids & ")" & vbCrLf &
                                    ") UNION " & vbCrLf &
                                    "(SELECT " & CAMPOS & vbCrLf &
                                    " FROM pago_prov_proceso p " & vbCrLf &
                                    " JOIN orden_pago_retencion opr ON opr.orden_pago_id=p.orden_pago_id AND opr.retencion_id=p.retencion_id" & vbCrLf &
                                    " JOIN orden_pago o ON o.id=opr.orden_pago_id" & vbCrLf &
                                    "WHERE p.id IN (" & ids & ")" & vbCrLf &
                                    ")) " & prefijo & " GROUP BY id"
                    .Connection = _Conexion
                    Dim _Adapter As New MySqlDataAdapter(_Comando)
                    Dim Dt As New DataTable()
                    _Adapter.Fill(Dt)
                    CargarLista(Dt, lstob)
                End If
                Return lstob
            End With
        End Using
    End Function
    ''' <summary>
    ''' Non-voided orders of the session company whose supplier belongs to one of the given entidad
    ''' ids. pendientes True keeps unconfirmed orders (confirmado NULL), False keeps confirmed ones,
    ''' and Nothing keeps both. An empty id list returns an empty list.
    ''' </summary>
    Public Shared Function FillListByEntidadIds(ByRef _Conexion As MySqlConnection, ByVal EntidadIDs As List(Of Integer), Optional pendientes As Boolean? = Nothing) As List(Of orden_pago)
        Using _Comando As New MySqlCommand
            Dim lstob As New List(Of orden_pago)
            With _Comando
                If EntidadIDs.Count > 0 Then
                    Dim ids As String = String.Join(",", EntidadIDs)
                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf &
                                    " JOIN proveedor p ON p.id=o.proveedor_id WHERE ISNULL(o.anulado) AND o.empresa_id=?empresa_id AND p.entidad_id IN (" & ids & ")"
                    .Parameters.AddWithValue("?empresa_id", ClsVariablesSesion.Instancia.Empresa.id)

                    If pendientes.HasValue Then
                        If pendientes = True Then
                            .CommandText &= " AND ISNULL(o.confirmado)"
                        Else
                            .CommandText &= " AND NOT ISNULL(o.confirmado)"
                        End If
                    End If

                    .Connection = _Conexion
                    Dim _Adapter As New MySqlDataAdapter(_Comando)
                    Dim Dt As New DataTable()
                    _Adapter.Fill(Dt)
                    CargarLista(Dt, lstob)
                End If
                Return lstob
            End With
        End Using
    End Function

    ''' <summary>
    ''' Applies the same nro, user, supplier and company filters as FillListByFilter, without the
    ''' account and retention options. Its date bounds are compared as text built from two-digit
    ''' year, month and day.
    ''' </summary>
    <Obsolete("¿Esto se usa? En realidad no devuelve las órdenes pendientes, sólo las trae según los filtros. Creo que no debería usarse el método y luego borrarlo.")>
    Public Shared Function FillListPendientes(ByRef _Conexion As MySqlConnection, _
                            Optional ByVal nro As String = "", _
                            Optional ByVal usuario_id As Integer = 0, _
                            Optional ByVal proveedor_id As Integer = 0, _
                            Optional ByVal desde As Date = Nothing, _
                            Optional ByVal hasta As Date = Nothing) As List(Of orden_pago)
        Using _Comando As New MySqlCommand
            Dim lstob As New List(Of orden_pago)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                '//Devengamiento proceso (opcional: para traer la observación del proceso)
                .CommandText &= " LEFT JOIN proceso p ON o.proceso_id = p.id  WHERE 1=1"
                If nro.Length > 0 Then
                    .CommandText &= " AND nro_orden LIKE ?nro"
                    .Parameters.AddWithValue("nro", "%" & nro & "%")
                End If
                If usuario_id > 0 Then
                    .CommandText &= " AND p.usuario_id = ?usuario "
                    .Parameters.AddWithValue("usuario", usuario_id)
                End If
                If proveedor_id > 0 Then
                    .CommandText &= " AND o.proveedor_id = ?proveedor_id"
                    .Parameters.AddWithValue("proveedor_id", proveedor_id)
                End If
                If desde <> Nothing And hasta <> Nothing Then
                    .CommandText &= " AND DATE_FORMAT(o.fechahora, '%y %m %d') BETWEEN DATE_FORMAT(?desde, '%y %m %d') AND DATE_FORMAT(?hasta, '%y %m %d')"
                    .Parameters.AddWithValue("desde", desde.Date)
                    .Parameters.AddWithValue("hasta", hasta.Date)
                End If
                .CommandText &= " AND o.empresa_id = ?empresa_id "
                .Parameters.AddWithValue("empresa_id", ClsVariablesSesion.Instancia.Empresa.id)
                .CommandText &= " ORDER BY o.fechahora desc "
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, lstob)
            End With
            Return lstob
        End Using
    End Function
    ''' <summary>
    ''' Non-voided orders of the session company with neither a payment nor a retention. The left
    ''' joins leave NULL ids only when nothing matches, and GROUP BY keeps one row per order. The
    ''' optional supplier and account filters work as in FillListByFilter.
    ''' </summary>
    Public Shared Function FillListSinLiquidar(ByRef _Conexion As MySqlConnection, Optional ByVal proveedor_id As Integer = 0, Optional ByVal cuentaProvId As Integer = 0) As List(Of orden_pago)
        Using _Comando As New MySqlCommand
            Dim lstob As New List(Of orden_pago)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf &
                                " LEFT JOIN pago_prov pp ON pp.orden_pago_id=o.id" & vbCrLf &
                                " LEFT JOIN orden_pago_retencion opr ON opr.orden_pago_id=o.id" & vbCrLf &
                                " WHERE ISNULL(" & prefijo & ".anulado) AND empresa_id=?empresa_id AND ISNULL(pp.id) AND ISNULL(opr.retencion_id)"
                .Parameters.AddWithValue("?empresa_id", ClsVariablesSesion.Instancia.Empresa.id)
                If proveedor_id > 0 Then
                    .CommandText &= " AND proveedor_id=?proveedor_id"
                    .Parameters.AddWithValue("?proveedor_id", proveedor_id)
                End If
                If cuentaProvId > 0 Then
                    .CommandText &= " AND sfGetAdicional(o.adicionales, ?nombreAdicional)=?cuentaProvId "
                    .Parameters.AddWithValue("?nombreAdicional", vNombreAdicCuentaProveedorId)
                    .Parameters.AddWithValue("?cuentaProvId", cuentaProvId)
                End If
                .CommandText &= vbCrLf & "GROUP BY o.id"
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, lstob)
            End With
            Return lstob
        End Using
    End Function
    ''' <summary>
    ''' Loads the first order containing a line for the invoice whose anulado is 0 or NULL, both
    ''' read as active. No match leaves the instance unchanged.
    ''' </summary>
    Public Sub FillByFactura(ByVal FacturaId As Integer, ByRef _Conexion As MySqlConnection)
        Using _Comando As New MySqlCommand
            With _Comando
                .Parameters.AddWithValue("?FacturaId", FacturaId)
                .CommandText = "SELECT DISTINCT " & CAMPOS & vbCrLf &
                               " FROM orden_pago o INNER JOIN orden_pago_linea opl ON o.id = opl.orden_pago_id " & vbCrLf
                .CommandText &= "WHERE opl.factura_id = ?FacturaId AND (o.anulado = 0 OR ISNULL(o.anulado)) "
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Orders from a fixed year onward that have lines with a positive summed importe and no
    ''' libro_diario row for their proceso. The GROUP BY is needed because the line join repeats
    ''' each order once per line.
    ''' </summary>
    Public Shared Function FillListTEMPSinContab(ByRef _Conexion As MySqlConnection) As List(Of orden_pago)
        Using _Comando As New MySqlCommand
            Dim lstob As New List(Of orden_pago)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM orden_pago o " & vbCrLf &
                               " JOIN orden_pago_linea opl ON o.id=opl.orden_pago_id" & vbCrLf &
                               " LEFT JOIN libro_diario l ON l.proceso_id=o.proceso_id" & vbCrLf &
                               " WHERE(ISNULL(l.id) And Year(o.fechahora)>= 2014)" & vbCrLf &
                               " GROUP BY o.id" & vbCrLf &
                               " HAVING sum(importe)>0" & vbCrLf
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, lstob)
            End With
            Return lstob
        End Using
    End Function

    ''' <summary>
    ''' Values mapped from the table columns. nro_orden holds only the number; the point-of-sale
    ''' prefix is added by vNroOrden.
    ''' </summary>
    Private _id As Integer
    Private _fechahora As Date
    Private _nro_orden As Integer
    Private _observaciones As String
    Private _anulado As Integer
    Private _confirmado As Date
    Private _proveedor_id As Integer
    Private _comunicacion_linea_id As Integer
    Private _proceso_id As Integer
    Private _empresa_id As Integer
    Private _pto_vta_id As Integer
    Private _adicionales As String
    Private _EstadoFila As Char
    ''' <summary>
    ''' Relation caches: Nothing means not loaded yet, and each public property fills its cache on
    ''' first read.
    ''' </summary>
    Private _Proveedor As proveedor
    Private _Comunicacion_linea As comunicacion_linea
    Private _Proceso As proceso
    Private _ProcesoAnulado As proceso
    Private _Empresa As empresa
    Private _PtoVta As pto_vta
    Private _DevengamientoProceso As devengamiento_proceso
    Private _lst_OrdenPagoLinea As List(Of orden_pago_linea)
    Private _lst_PagoProv As List(Of pago_prov)
    Private _lst_OrdenPagoRetencion As List(Of orden_pago_retencion)

    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Public Property fechahora() As Date
        Get
            Return _fechahora
        End Get
        Set(ByVal value As Date)
            _fechahora = value
        End Set
    End Property
    Public Property nro_orden() As Integer
        Get
            Return _nro_orden
        End Get
        Set(ByVal value As Integer)
            _nro_orden = value
        End Set
    End Property
    Public Property observaciones() As String
        Get
            Return _observaciones
        End Get
        Set(ByVal value As String)
            _observaciones = value
        End Set
    End Property
    Public Property anulado() As Integer
        Get
            Return _anulado
        End Get
        Set(ByVal value As Integer)
            _anulado = value
        End Set
    End Property
    Public Property confirmado() As Date
        Get
            Return _confirmado
        End Get
        Set(ByVal value As Date)
            _confirmado = value
        End Set
    End Property
    Public Property proveedor_id() As Integer
        Get
            Return _proveedor_id
        End Get
        Set(ByVal value As Integer)
            _proveedor_id = value
        End Set
    End Property
    Public Property comunicacion_linea_id() As Integer
        Get
            Return _comunicacion_linea_id
        End Get
        Set(ByVal value As Integer)
            _comunicacion_linea_id = value
        End Set
    End Property
    Public Property proceso_id() As Integer
        Get
            Return _proceso_id
        End Get
        Set(ByVal value As Integer)
            _proceso_id = value
        End Set
    End Property
    Public Property empresa_id() As Integer
        Get
            Return _empresa_id
        End Get
        Set(ByVal value As Integer)
            _empresa_id = value
        End Set
    End Property
    Public Property pto_vta_id() As Integer
        Get
            Return _pto_vta_id
        End Get
        Set(ByVal value As Integer)
            _pto_vta_id = value
        End Set
    End Property
    Public Property adicionales() As String
        Get
            Return _adicionales
        End Get
        Set(ByVal value As String)
            _adicionales = value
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
    ''' <summary>
    ''' Looked up in the shared ClsEnumerados supplier list rather than queried. A zero or unknown
    ''' id caches an empty proveedor, so changing proveedor_id later has no effect until this
    ''' property is set to Nothing.
    ''' </summary>
    Public Property Proveedor() As proveedor
        Get
            If _Proveedor Is Nothing Then
                _Proveedor = New proveedor
                If _proveedor_id <> 0 Then
                    Dim oProv As proveedor = ClsEnumerados.Instancia.lst_Proveedor.Find(Function(x) x.id = _proveedor_id)
                    If oProv IsNot Nothing Then _Proveedor = oProv
                End If
            End If
            Return _Proveedor
        End Get
        Set(ByVal value As proveedor)
            _Proveedor = value
        End Set
    End Property
    ''' <summary>
    ''' Queries on first read even when comunicacion_linea_id is 0, then caches whatever was loaded.
    ''' </summary>
    Public Property Comunicacion_linea() As comunicacion_linea
        Get
            If _Comunicacion_linea Is Nothing Then
                _Comunicacion_linea = New comunicacion_linea
                _Comunicacion_linea.FillBycomunicacion_linea(_comunicacion_linea_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Comunicacion_linea
        End Get
        Set(ByVal value As comunicacion_linea)
            _Comunicacion_linea = value
        End Set
    End Property
    ''' <summary>
    ''' Queries only for a positive proceso_id; otherwise an empty proceso is cached. That is why
    ''' vUsuarioNombre checks proceso_id before reading it.
    ''' </summary>
    Public Property Proceso() As proceso
        Get
            If _Proceso Is Nothing Then
                _Proceso = New proceso
                If _proceso_id > 0 Then
                    _Proceso.FillByproceso(_proceso_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Proceso
        End Get
        Set(ByVal value As proceso)
            _Proceso = value
        End Set
    End Property
    ''' <summary>
    ''' Loads the proceso whose id is stored in anulado. For active orders it caches an empty
    ''' proceso.
    ''' </summary>
    Public Property ProcesoAnulado() As proceso
        Get
            If _ProcesoAnulado Is Nothing Then
                _ProcesoAnulado = New proceso
                If anulado > 0 Then
                    _ProcesoAnulado.FillByproceso(anulado, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _ProcesoAnulado
        End Get
        Set(ByVal value As proceso)
            _ProcesoAnulado = value
        End Set
    End Property
    ''' <summary>
    ''' Queries by empresa_id on first read, whatever that id holds.
    ''' </summary>
    Public Property Empresa() As empresa
        Get
            If _Empresa Is Nothing Then
                _Empresa = New empresa
                _Empresa.FillByempresa(_empresa_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Empresa
        End Get
        Set(ByVal value As empresa)
            _Empresa = value
        End Set
    End Property
    ''' <summary>
    ''' Taken from the shared point-of-sale list; vNroOrden uses its vNro as the number prefix.
    ''' </summary>
    Public Property PtoVta() As pto_vta
        Get
            If _PtoVta Is Nothing Then
                _PtoVta = New pto_vta
                If pto_vta_id > 0 Then
                    Dim oPtoVta As pto_vta = ClsEnumerados.Instancia.lstPtoVta.Find(Function(x) x.id = pto_vta_id)
                    If oPtoVta IsNot Nothing Then _PtoVta = oPtoVta
                End If
            End If
            Return _PtoVta
        End Get
        Set(ByVal value As pto_vta)
            _PtoVta = value
        End Set
    End Property
    ''' <summary>
    ''' Loads only for a saved order that also has a proceso; otherwise an empty object is cached.
    ''' </summary>
    Public Property DevengamientoProceso() As devengamiento_proceso
        Get
            If _DevengamientoProceso Is Nothing Then
                _DevengamientoProceso = New devengamiento_proceso
                If id > 0 AndAlso proceso_id > 0 Then
                    _DevengamientoProceso.FillByProceso(proceso_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _DevengamientoProceso
        End Get
        Set(ByVal value As devengamiento_proceso)
            _DevengamientoProceso = value
        End Set
    End Property
    ''' <summary>
    ''' Unsaved orders start with an empty list, so lines can be added in memory before Insert. The
    ''' totals above all read this list.
    ''' </summary>
    Public Property lst_OrdenPagoLinea() As List(Of orden_pago_linea)
        Get
            If _lst_OrdenPagoLinea Is Nothing Then
                _lst_OrdenPagoLinea = New List(Of orden_pago_linea)
                If id > 0 Then
                    _lst_OrdenPagoLinea = orden_pago_linea.FillListByOrden_pago(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_OrdenPagoLinea
        End Get
        Set(ByVal value As List(Of orden_pago_linea))
            _lst_OrdenPagoLinea = value
        End Set
    End Property
    ''' <summary>
    ''' Queries by id on first read, even when id is still 0.
    ''' </summary>
    Public Property lst_PagoProv() As List(Of pago_prov)
        Get
            If _lst_PagoProv Is Nothing Then
                _lst_PagoProv = New List(Of pago_prov)
                _lst_PagoProv = pago_prov.FillListByOrden_pago(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_PagoProv
        End Get
        Set(ByVal value As List(Of pago_prov))
            _lst_PagoProv = value
        End Set
    End Property
    ''' <summary>
    ''' Unsaved orders get an empty list without a query.
    ''' </summary>
    Public Property lst_OrdenPagoRetencion() As List(Of orden_pago_retencion)
        Get
            If _lst_OrdenPagoRetencion Is Nothing Then
                _lst_OrdenPagoRetencion = New List(Of orden_pago_retencion)
                If id > 0 Then
                    _lst_OrdenPagoRetencion = orden_pago_retencion.FillListByOrden_pago(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_OrdenPagoRetencion
        End Get
        Set(ByVal value As List(Of orden_pago_retencion))
            _lst_OrdenPagoRetencion = value
        End Set
    End Property

    ''' <summary>
    ''' Table name used by every query and passed to each dbTABLAS call. prefijo is the alias
    ''' dbTABLAS gives this table, and several queries also write "o." directly, so that alias must
    ''' stay "o".
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "orden_pago"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    ''' <summary>
    ''' Column list for SELECT, supplied by dbTABLAS for this table.
    ''' </summary>
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' The adicional helper is created before dbTABLAS.Nuevo initializes the instance's column
    ''' values.
    ''' </summary>
    Public Sub New()
        _adicional = New adicional(Me)
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    ''' <summary>
    ''' The clone is built with New, so it gets its own adicional helper and empty caches before
    ''' dbTABLAS copies the values across.
    ''' </summary>
    Public Function Clone() As orden_pago
        Dim oClon As New orden_pago
        dbTABLAS.Clone(Me, tabla, oClon)
        Return oClon
    End Function
    ''' <summary>
    ''' Every order in the table, with no company filter.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of orden_pago)
        Using _Comando As New MySqlCommand
            Dim lstob As New List(Of orden_pago)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, lstob)
            End With
            Return lstob
        End Using
    End Function
    Public Shared Function FillListByProveedor(ByVal proveedor_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_pago)
        Using _Comando As New MySqlCommand
            Dim lstob As New List(Of orden_pago)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE proveedor_id = ?proveedor_id"
                .Parameters.AddWithValue("?proveedor_id", proveedor_id)
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, lstob)
            End With
            Return lstob
        End Using
    End Function
    Public Shared Function FillListByComunicacion_linea(ByVal comunicacion_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_pago)
        Using _Comando As New MySqlCommand
            Dim lstob As New List(Of orden_pago)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE comunicacion_linea_id = ?comunicacion_linea_id"
                .Parameters.AddWithValue("?comunicacion_linea_id", comunicacion_linea_id)
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, lstob)
            End With
            Return lstob
        End Using
    End Function
    <Obsolete("Un proceso es para una única orden de pago, la relación es 1 a 1. Utilizar FillByProceso.")>
    Public Shared Function FillListByProceso(ByVal proceso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_pago)
        Using _Comando As New MySqlCommand
            Dim lstob As New List(Of orden_pago)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE proceso_id = ?proceso_id"
                .Parameters.AddWithValue("?proceso_id", proceso_id)
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, lstob)
            End With
            Return lstob
        End Using
    End Function
    ''' <summary>
    ''' Loads the first row for the proceso into this instance; no row leaves it unchanged.
    ''' </summary>
    Public Sub FillByProceso(ByVal proceso_id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Comando As New MySqlCommand
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE proceso_id =?proceso_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("proceso_id", proceso_id)
                Dim _Adapter As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Finds the order whose anulado equals the given proceso, that is, the order that proceso
    ''' voided.
    ''' </summary>
    Public Sub FillByProcesoAnulado(ByVal proceso_id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Comando As New MySqlCommand
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE anulado =?proceso_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("proceso_id", proceso_id)
                Dim _Adapter As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub
    Public Shared Function FillListByEmpresa(ByVal empresa_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_pago)
        Using _Comando As New MySqlCommand
            Dim lstob As New List(Of orden_pago)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE empresa_id = ?empresa_id"
                .Parameters.AddWithValue("?empresa_id", empresa_id)
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, lstob)
            End With
            Return lstob
        End Using
    End Function
    ''' <summary>
    ''' Creates one new orden_pago per row and appends it to the caller's list; an empty table adds
    ''' nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of orden_pago))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New orden_pago
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As orden_pago)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    ''' <summary>
    ''' Loads a single row by primary key into this instance; Refresh relies on it. When no row
    ''' matches, the instance keeps its current values.
    ''' </summary>
    Public Sub FillByorden_pago(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Comando As New MySqlCommand
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= " WHERE Id =?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim _Adapter As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Stores the id returned by dbTABLAS so that later Update or Delete calls target the new row.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    ''' <summary>
    ''' Keeps the current id when dbTABLAS returns 0 or less, so updating an existing row still
    ''' returns its id.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim nuevoId As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If nuevoId > 0 Then id = nuevoId
        Return id
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
End Class
