' Adds the purchase-order business rules. The operation type and the stamp-tax rates are chosen
' from the total and configured limits. Extra text fields are stored escaped in the adicional
' store, and order numbers are built and parsed with an optional year suffix. Many computed grid
' properties walk lst_OrdencompraLinea and each line's comprobante links; PrecargarComprobantes
' fills these for a whole list of orders with batched queries instead of per-order lazy loads. It
' also has refresh, filtered list queries, next-number calculation and a duplicate check, which
' use the session connection and the session branch.
Partial Public Class ordencompra

#Region "Tipos de operación"
    Public Const TIPO_OPERACION_COMPRA_DIRECTA As String = "COMPRA DIRECTA"
    Public Const TIPO_OPERACION_DISPOSICION_INTERNA As String = "DISPOSICION INTERNA"
    Public Const TIPO_OPERACION_CONCURSO As String = "CONCURSO DE PRECIOS"

    ''' <summary>
    ''' Builds a new list on every call, so a caller can change it without affecting other callers.
    ''' </summary>
    Public Shared ReadOnly Property vListaTiposOperacion As List(Of String)
        Get
            Return New List(Of String) From _
                   {TIPO_OPERACION_COMPRA_DIRECTA,
                    TIPO_OPERACION_DISPOSICION_INTERNA,
                    TIPO_OPERACION_CONCURSO}
        End Get
    End Property

    ''' <summary>
    ''' Both limits are inclusive. With limits of 100000 and 500000: a total of 100000 gives COMPRA
    ''' DIRECTA, 100000.01 gives DISPOSICION INTERNA, and 600000 gives CONCURSO DE PRECIOS. If the
    ''' second limit is not above the first, the middle type can never be returned.
    ''' </summary>
    Public Shared Function GetTipoOperacionPorImporte(total As Decimal) As String
        If total <= cfg_Configuracion.Param_TOPE_COMPRA_DIRECTA_ORDEN_COMPRA Then
            Return TIPO_OPERACION_COMPRA_DIRECTA
        ElseIf total <= cfg_Configuracion.Param_TOPE_DISPOSICION_INTERNA_ORDEN_COMPRA Then
            Return TIPO_OPERACION_DISPOSICION_INTERNA
        Else
            Return TIPO_OPERACION_CONCURSO
        End If
    End Function

#End Region

#Region "Adicionales"
    ''' <summary>
    ''' Key names under which the values are kept in the adicional store. Renaming a key makes
    ''' values already saved under the old name unreachable through these properties.
    ''' </summary>
    Private Const ADIC_DISPOSICION_INTERNA As String = "disposicion_interna"
    Private Const ADIC_TIPO_OPERACION As String = "tipo_operacion"
    Private Const ADIC_NRO_CONCURSO As String = "nro_concurso"
    Private Const ADIC_DECRETO_AUTORIZACION As String = "decreto_autorizacion"
    Private Const ADIC_PLAZO_ENTREGA As String = "plazo_entrega"
    Private Const ADIC_LUGAR_ENTREGA As String = "lugar_entrega"
    Private Const ADIC_ALICUOTAS_SELLADO As String = "alicuotas_sellado"

    ''' <summary>
    ''' Reverses the escaping of setAdicionalTexto. For example, a stored 'Sector A&amp;#44; piso 2'
    ''' reads back as 'Sector A, piso 2'.
    ''' </summary>
    Private Function getAdicionalTexto(nombreAdicional As String) As String
        Return getAdicional(nombreAdicional) _
          .Replace("&#44;", ",") _
          .Replace("&#61;", "=") _
          .Replace("&#124;", "|")
    End Function

    ''' <summary>
    ''' Nothing becomes an empty string, the value is trimmed, and CR and LF each become a space, so
    ''' a CRLF pair turns into two spaces. Comma, equals and pipe are then replaced by numeric
    ''' entities, so the helper never receives these three characters raw. For example, ' Nave 3,
    ''' puerta=B ' is stored as 'Nave 3&amp;#44; puerta&amp;#61;B'.
    ''' </summary>
    Private Sub setAdicionalTexto(nombreAdicional As String, valor As String)
        valor = If(valor, "").Trim.Replace(vbCr, " ").Replace(vbLf, " ")
        setAdicional(nombreAdicional, valor _
                   .Replace(",", "&#44;") _
                   .Replace("=", "&#61;") _
                   .Replace("|", "&#124;"))
    End Sub

    ''' <summary>
    ''' Each v* text property below makes a round trip through the escaped store. Line breaks
    ''' entered by the user come back as spaces.
    ''' </summary>
    Public Property vDisposicionInterna As String
        Get
            Return getAdicionalTexto(ADIC_DISPOSICION_INTERNA)
        End Get
        Set(value As String)
            setAdicionalTexto(ADIC_DISPOSICION_INTERNA, value)
        End Set
    End Property

    ''' <summary>
    ''' Stored as free text. Nothing here checks it against vListaTiposOperacion;
    ''' GetTipoOperacionPorImporte only computes the type a given total falls into.
    ''' </summary>
    Public Property vTipoOperacion As String
        Get
            Return getAdicionalTexto(ADIC_TIPO_OPERACION)
        End Get
        Set(value As String)
            setAdicionalTexto(ADIC_TIPO_OPERACION, value)
        End Set
    End Property

    Public Property vNroConcurso As String
        Get
            Return getAdicionalTexto(ADIC_NRO_CONCURSO)
        End Get
        Set(value As String)
            setAdicionalTexto(ADIC_NRO_CONCURSO, value)
        End Set
    End Property

    Public Property vDecretoAutorizacion As String
        Get
            Return getAdicionalTexto(ADIC_DECRETO_AUTORIZACION)
        End Get
        Set(value As String)
            setAdicionalTexto(ADIC_DECRETO_AUTORIZACION, value)
        End Set
    End Property

    Public Property vPlazoEntrega As String
        Get
            Return getAdicionalTexto(ADIC_PLAZO_ENTREGA)
        End Get
        Set(value As String)
            setAdicionalTexto(ADIC_PLAZO_ENTREGA, value)
        End Set
    End Property

    Public Property vLugarEntrega As String
        Get
            Return getAdicionalTexto(ADIC_LUGAR_ENTREGA)
        End Get
        Set(value As String)
            setAdicionalTexto(ADIC_LUGAR_ENTREGA, value)
        End Set
    End Property

#End Region

#Region "Sellado"

    ''' <summary>
    ''' Returns exactly three per-mille rates, in the order seal, tax, extra tax. The extra tax
    ''' applies only when the total is strictly above the direct-purchase limit, the same boundary
    ''' GetTipoOperacionPorImporte uses. GetRenglonesSellado and vAlicuotasSelladoGuardadas both
    ''' depend on this three-slot order.
    ''' </summary>
    Public Shared Function GetAlicuotasSelladoPorMil(total As Decimal) As Decimal()
        Dim tasaEventual As Decimal = If(total > cfg_Configuracion.Param_TOPE_COMPRA_DIRECTA_ORDEN_COMPRA,
           cfg_Configuracion.Param_ALICUOTA_TASA_ADICIONAL_ORDEN_COMPRA, 0)

        Return New Decimal() {cfg_Configuracion.Param_ALICUOTA_SELLO_ORDEN_COMPRA,
                              cfg_Configuracion.Param_ALICUOTA_TASA_ORDEN_COMPRA,
                              tasaEventual
                              }
    End Function

    ''' <summary>
    ''' Rates are per mille, and the result is rounded to cents with halves going away from zero.
    ''' Total 1000.50 at 5 gives 5.0025, shown as 5.00. Total 5 at 1 gives 0.005, which becomes 0.01
    ''' rather than the 0.00 of banker's rounding.
    ''' </summary>
    Public Shared Function GetImporteSellado(total As Decimal, alicuotaPorMil As Decimal) As Decimal
        Return Math.Round(total * alicuotaPorMil / 1000, 2, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' Returns Nothing unless exactly three stored values exist and all of them parse with the
    ''' invariant culture, which uses a dot as the decimal mark. Callers must treat Nothing as no
    ''' saved rates.
    ''' </summary>
    Public ReadOnly Property vAlicuotasSelladoGuardadas As Decimal()
        Get
            Dim alicuotas As List(Of String) = _adicional.getAdicionales(ADIC_ALICUOTAS_SELLADO)
            If alicuotas.Count <> 3 Then Return Nothing
            Dim alicuotasDec(2) As Decimal
            For i As Integer = 0 To 2
                If Not Decimal.TryParse(alicuotas(i), Globalization.NumberStyles.Number,
                                        Globalization.CultureInfo.InvariantCulture, alicuotasDec(i)) Then Return Nothing
            Next
            Return alicuotasDec
        End Get
    End Property

    ''' <summary>
    ''' Saves through the decimal-array overload. Any array whose length is not three is later read
    ''' back as Nothing.
    ''' </summary>
    Public Sub GuardarAlicuotasSellado(alicuotas As Decimal())
        setAdicional(ADIC_ALICUOTAS_SELLADO, alicuotas)
    End Sub

    ''' <summary>
    ''' Expects the three rates in the GetAlicuotasSelladoPorMil order; items 1 and 2 are both
    ''' labelled Tasa. A zero rate gets no line of its own. Each amount is rounded before it is
    ''' added, so the total matches the printed lines. The per-mille figure in the total line is the
    ''' sum of every item in the array. Example: a total of 10000 with rates 10, 5, 0 gives lines of
    ''' 100 and 50, then a total line of 15 per mille and 150, formatted as es-AR currency.
    ''' </summary>
    Public Shared Function GetRenglonesSellado(total As Decimal, alicuotas As Decimal()) As List(Of String)
        Dim cult As New Globalization.CultureInfo("es-AR")
        Dim etiquetas As String() = {"Sello", "Tasa", "Tasa"}
        Dim renglones As New List(Of String)
        Dim importeTotal As Decimal = 0
        For i As Integer = 0 To 2
            If alicuotas(i) <> 0 Then
                Dim importe As Decimal = GetImporteSellado(total, alicuotas(i))
                importeTotal += importe
                renglones.Add(etiquetas(i) & " " & alicuotas(i).ToString("0.##", cult) & " por mil: " & importe.ToString("C2", cult))
            End If
        Next
        renglones.Add("Total sellado (" & alicuotas.Sum().ToString("0.##", cult) & " por mil): " & importeTotal.ToString("C2", cult))

        Return renglones
    End Function


#End Region

#Region "Numeración de OC"

    ''' <summary>
    ''' A configured start year of 0 or less turns the suffix off. Otherwise a date in the start
    ''' year or later gets '/' followed by its own year, and an earlier date gets an empty suffix.
    ''' </summary>
    Public Shared Function GetSufijoNumeracionAnual(fecha As Date) As String
        Dim anioInicioNumeracion As Integer = cfg_Configuracion.Param_ANIO_INICIO_NUMERACION_ANUAL_ORDEN_COMPRA
        If anioInicioNumeracion <= 0 OrElse fecha.Year < anioInicioNumeracion Then Return ""
        Return "/" & fecha.Year
    End Function

    ''' <summary>
    ''' Returns the text from the first '/' to the end, slash included. A number with no slash, and
    ''' an empty number, both give an empty string.
    ''' </summary>
    Public ReadOnly Property vSufijoNumeracionAnual() As String
        Get
            If String.IsNullOrEmpty(nro_orden) OrElse Not nro_orden.Contains("/") Then Return ""
            Return nro_orden.Substring(nro_orden.IndexOf("/"))
        End Get
    End Property

    ''' <summary>
    ''' When there is no '-', IndexOf gives -1, so the +1 starts at position 0 and the whole number
    ''' is kept. The result is then cut at the first '/'. '0002-145/' followed by a year gives
    ''' '145', and '145' stays '145'. This matches the part that ReturnLastNro converts to a number.
    ''' </summary>
    Public ReadOnly Property vNroOrdenSinPrefijoNiAnio() As String
        Get
            If String.IsNullOrEmpty(nro_orden) Then Return ""
            Dim str As String = nro_orden.Substring(nro_orden.IndexOf("-") + 1)
            If str.Contains("/") Then
                str = str.Substring(0, str.IndexOf("/"))
            End If
            Return str
        End Get
    End Property


#End Region

#Region "Propiedades de la vista"

    ''' <summary>
    ''' An NC order numbered '0002-15' shows as 'NC 0002-15'.
    ''' </summary>
    Public ReadOnly Property vPrefNro As String
        Get
            Return vPrefijoTipo & " " & nro_orden
        End Get
    End Property

    ''' <summary>
    ''' Any tipo_orden other than the two note types, including COMPRA, an empty string or Nothing,
    ''' shows as OC.
    ''' </summary>
    Public ReadOnly Property vPrefijoTipo As String
        Get
            Select Case tipo_orden
                Case ordencompra.TIPO_ORDEN_NC
                    Return "NC"
                Case ordencompra.TIPO_ORDEN_ND
                    Return "ND"
                Case Else
                    Return "OC"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Reads from the lazily resolved supplier. An order with an unknown supplier id gets the value
    ''' of a blank proveedor.
    ''' </summary>
    Public ReadOnly Property vProveedorAyN As String
        Get
            Return Proveedor.v_ProveedorAyN
        End Get
    End Property

    ''' <summary>
    ''' Recomputed from the lines on every read. On a saved order, the first read loads the lines
    ''' unless they were preloaded.
    ''' </summary>
    Public ReadOnly Property v_total As Decimal
        Get
            Return lst_OrdencompraLinea.Sum(Function(ocl) ocl.v_totallinea)
        End Get
    End Property

    Public ReadOnly Property v_nombreUs As String
        Get
            Return Usuario.vAyN
        End Get
    End Property
    Public ReadOnly Property v_sucursal As String
        Get
            Return Sucursal.nombre
        End Get
    End Property
    ''' <summary>
    ''' Tests only the id, so an authorizer missing from the user list still shows SI.
    ''' </summary>
    Public ReadOnly Property v_autorizado As String
        Get
            Return If(usuario_auth_id = 0, "NO", "SI")
        End Get
    End Property

    Public ReadOnly Property vSolicitaAyN As String
        Get
            Return UsuarioSolicita.vAyN
        End Get
    End Property

    Public ReadOnly Property vCompraAyN As String
        Get
            Return UsuarioCompra.vAyN
        End Get
    End Property

    ''' <summary>
    ''' The 'g' format gives the current culture's short date plus short time. It is shown only when
    ''' a receiving user id is set.
    ''' </summary>
    Public ReadOnly Property vRecibeFechaAyN As String
        Get
            Return If(usuario_recibe_id = 0, "", fechahora_recepcion.ToString("g") & " " & UsuarioRecibe.vAyN)
        End Get
    End Property

    ''' <summary>
    ''' Counting starts at fechahora_auth when set, otherwise at fecha, and compares calendar days
    ''' with ClsMain.FechaHoy. The order is overdue only when more than the configured number of
    ''' days have passed and it is not marked rehabilitada=1. With 30 days, 30 days elapsed is not
    ''' overdue and 31 is. Only ESTADO_FINALIZADO is exempt.
    ''' </summary>
    Public ReadOnly Property vVencida As Boolean
        Get
            If Me.estado <> ordencompra.ESTADO_FINALIZADO Then
                Dim dias As Integer = vDiasVencimiento
                If dias > 0 Then
                    Dim fechaCotejar As Date = fecha
                    If fechahora_auth <> Nothing Then fechaCotejar = fechahora_auth
                    Return DateDiff(DateInterval.Day, fechaCotejar.Date, ClsMain.FechaHoy) > dias AndAlso Not hasAdicional("rehabilitada", "1")
                End If
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Read through parametro.GetValor on every call, with '30' passed as its default. A
    ''' non-numeric value gives 0, and vVencida then never reports an order as overdue.
    ''' </summary>
    Public Shared ReadOnly Property vDiasVencimiento As Integer
        Get
            Dim dias As String = parametro.GetValor("DIAS VENCIMIENTO ORDEN COMPRA", "30", "Cantidad de días a partir de la cual se considera vencida una Orden de Compra.", ClsEnumerados.Acceso.ALTO, "SISTEMA")
            If IsNumeric(dias) Then
                Return CInt(dias)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Follows every line's comprobante links, keeps those that point at a remito line whose remito
    ''' is not annulled, and lists each remito number once. Links to remitos 10, 10 and 12 give
    ''' 'Rem.: 10 / 12'.
    ''' </summary>
    Public ReadOnly Property vNroRemitos As String
        Get
            If lst_OrdencompraLinea Is Nothing Then Return ""
            Dim remitos = (From ocl In lst_OrdencompraLinea
                           From oclcl In ocl.lst_ordencompra_linea_comprobante_linea
                           Where oclcl.remito_linea_id > 0 AndAlso Not oclcl.Remito_linea.Remito.anulado
                           Group By nro = oclcl.Remito_linea.Remito.num_remito Into Group
                           Select nro).ToList()
            If remitos.Count = 0 Then Return ""
            Return "Rem.: " & String.Join(" / ", remitos)
        End Get
    End Property
    ''' <summary>
    ''' Walks the links the same way for invoice lines, keeping invoices whose anulado is 0. Only
    ''' when the links give no invoice does an order with the single factura_id fall back to that
    ''' invoice's number.
    ''' </summary>
    Public ReadOnly Property vNroFacturas As String
        Get
            If lst_OrdencompraLinea Is Nothing Then Return ""
            Dim facturas = (From ocl In lst_OrdencompraLinea
                            From oclcl In ocl.lst_ordencompra_linea_comprobante_linea
                            Where oclcl.factura_linea_id > 0 AndAlso oclcl.Factura_linea.Factura.anulado = 0
                            Group By nro = oclcl.Factura_linea.Factura.nro_factura Into Group
                            Select nro).ToList()
            If facturas.Count > 0 Then
                Return "Fact.: " & String.Join(" / ", facturas)
            ElseIf factura_id > 0 AndAlso Factura IsNot Nothing Then
                Return "Fact.: " & Factura.nro_factura
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only lines that carry a product. Lines with producto_id 0 are left out of every delivery
    ''' figure below.
    ''' </summary>
    Public ReadOnly Property vLineasDeProducto As List(Of ordencompra_linea)
        Get
            If lst_OrdencompraLinea Is Nothing Then Return New List(Of ordencompra_linea)
            Return lst_OrdencompraLinea.FindAll(Function(x) x.producto_id > 0)
        End Get
    End Property

    Public ReadOnly Property vCantidadPedidaProductos As Decimal
        Get
            Return vLineasDeProducto.Sum(Function(x) x.cantidad)
        End Get
    End Property

    ''' <summary>
    ''' Each line's pending quantity is raised to at least 0, so an over-delivered line cannot
    ''' offset a short one. Pending 5 and -2 give 5, not 3.
    ''' </summary>
    Public ReadOnly Property vCantidadPendienteRemito As Decimal
        Get
            Return vLineasDeProducto.Sum(Function(x) Math.Max(0, x.v_CantidadPendienteRemitoLinea))
        End Get
    End Property

    ''' <summary>
    ''' Derived from the two sums above. Ordered 10 + 4 = 14 with 5 pending gives 9 delivered.
    ''' Because of the clamping, over-delivery never pushes this above the ordered quantity.
    ''' </summary>
    Public ReadOnly Property vCantidadRemitida As Decimal
        Get
            Return vCantidadPedidaProductos - vCantidadPendienteRemito
        End Get
    End Property

    ''' <summary>
    ''' Counts product lines that still have a positive pending quantity, not the quantities
    ''' themselves.
    ''' </summary>
    Public ReadOnly Property vRenglonesPendientes As Integer
        Get
            Return vLineasDeProducto.FindAll(Function(x) x.v_CantidadPendienteRemitoLinea > 0).Count
        End Get
    End Property

    ''' <summary>
    ''' Example output: 'Tornillo (falta 2.5) | Tuerca (falta 10)'. The decimal mark follows the
    ''' current culture, and a Nothing description shows as empty.
    ''' </summary>
    Public ReadOnly Property vProductosPendientes As String
        Get
            Const SEPARADOR = " | "
            Return String.Join(SEPARADOR, vLineasDeProducto.Where(Function(l) l.v_CantidadPendienteRemitoLinea > 0) _
                .Select(Function(l) (If(l.descripcion, "").Trim & " (falta " & l.v_CantidadPendienteRemitoLinea.ToString("0.##") & ")")) _
                .ToList())
        End Get
    End Property


    Public Const ENTREGA_COMPLETA As String = "COMPLETA"
    Public Const ENTREGA_PARCIAL As String = "PARCIAL"
    Public Const ENTREGA_PENDIENTE As String = "SIN ENTREGAR"
    ''' <summary>
    ''' The order of the tests matters. With no product lines the result is empty. Nothing pending
    ''' gives COMPLETA, checked before any delivery, so lines ordered with quantity 0 also count as
    ''' complete. Otherwise the result is PARCIAL if anything was delivered, else SIN ENTREGAR.
    ''' Ordered 10: 10 pending gives SIN ENTREGAR, 4 gives PARCIAL, 0 gives COMPLETA.
    ''' </summary>
    Public ReadOnly Property vEstadoEntrega As String
        Get
            If vLineasDeProducto.Count = 0 Then Return ""
            If Me.vCantidadPendienteRemito <= 0 Then Return ENTREGA_COMPLETA
            If Me.vCantidadRemitida > 0 Then Return ENTREGA_PARCIAL
            Return ENTREGA_PENDIENTE
        End Get
    End Property


#End Region

#Region "precargar grillas"

    ''' <summary>
    ''' Loads lines, links, remito and invoice lines, remitos and invoices for all the given orders,
    ''' with one batched query per level. It then wires the objects together through id
    ''' dictionaries, so the grid properties read preloaded objects instead of issuing queries per
    ''' order. Any lines already cached on these orders are replaced.
    ''' </summary>
    Public Shared Sub PrecargarComprobantes(lstOrdenCompra As List(Of ordencompra))
        If lstOrdenCompra Is Nothing OrElse lstOrdenCompra.Count = 0 Then Exit Sub
        Dim cn As MySql.Data.MySqlClient.MySqlConnection = ClsVariablesSesion.Instancia.getConn
        Dim lstOrdcomLin As List(Of ordencompra_linea) = ordencompra_linea.FillListByOrdenCompraIds(lstOrdenCompra.Select(Function(o) o.id).Distinct().ToList(), cn)
        Dim lstOrdComLinCompLin As New List(Of ordencompra_linea_comprobante_linea)


        ' The link table is queried only when it appears in the known table list. Otherwise every
        ' line gets an empty link list, and the remito and invoice lookups receive empty id lists.
        If ClsEnumerados.Instancia.lstTables.Find(Function(x) x.name = "ordencompra_linea_comprobante_linea") IsNot Nothing Then
            lstOrdComLinCompLin = ordencompra_linea_comprobante_linea.FillListByOrdencompraLineaIds(lstOrdcomLin.Select(Function(l) l.id).Distinct().ToList(), cn)
        End If

        Dim lstRemitoLinea As List(Of remito_linea) = remito_linea.FillListByIds((From v In lstOrdComLinCompLin
                                                                                  Where v.remito_linea_id > 0
                                                                                  Select v.remito_linea_id).Distinct().ToList(), cn)
        Dim lstRemito As List(Of remito) = remito.FillListByIds(lstRemitoLinea.Select(Function(rl) rl.remito_id).Distinct().ToList(), cn)
        Dim lstFacturaLinea As List(Of factura_linea) = factura_linea.FillListByFacturaLineaIDS((From v In lstOrdComLinCompLin
                                                                                                 Where v.factura_linea_id > 0
                                                                                                 Select v.factura_linea_id).Distinct().ToList(), cn)

        ' Invoice ids come from both the line links and the single factura_id column and are
        ' deduplicated, so one query serves both vNroFacturas and its fallback.
        Dim lstFactura_ids As List(Of Integer) = lstFacturaLinea.Select(Function(fl) fl.factura_id).ToList
        lstFactura_ids.AddRange((From o In lstOrdenCompra
                                 Where o.factura_id > 0
                                 Select o.factura_id).ToList)
        Dim lstFactura As List(Of factura) = factura.FillListByIds(lstFactura_ids.Distinct().ToList(), cn)

        ' Indexer assignment instead of Add means a duplicate id in a loaded list does not throw;
        ' the last one wins.
        Dim d_remito As New Dictionary(Of Integer, remito)
        For Each unRemito In lstRemito
            d_remito(unRemito.id) = unRemito
        Next


        Dim d_factura As New Dictionary(Of Integer, factura)
        For Each uFact In lstFactura
            d_factura(uFact.id) = uFact
        Next

        Dim d_remitoLinea As New Dictionary(Of Integer, remito_linea)
        For Each rl In lstRemitoLinea
            ' A missing parent gets a blank object instead of Nothing, so later reads such as
            ' Remito.anulado and Factura.anulado in the text properties always have an object to
            ' read.
            rl.Remito = If(d_remito.ContainsKey(rl.remito_id), d_remito(rl.remito_id), New remito)
            d_remitoLinea(rl.id) = rl
        Next

        Dim d_FacturaLinea As New Dictionary(Of Integer, factura_linea)
        For Each fl In lstFacturaLinea
            fl.Factura = If(d_factura.ContainsKey(fl.factura_id), d_factura(fl.factura_id), New factura)
            d_FacturaLinea(fl.id) = fl
        Next

        ' Groups the links by order line id, creating each bucket on first use.
        Dim d_ComproLinea As New Dictionary(Of Integer, List(Of ordencompra_linea_comprobante_linea))
        For Each oclcl In lstOrdComLinCompLin
            If oclcl.remito_linea_id > 0 Then
                oclcl.Remito_linea = If(d_remitoLinea.ContainsKey(oclcl.remito_linea_id), d_remitoLinea(oclcl.remito_linea_id), New remito_linea)
            End If

            If oclcl.factura_linea_id > 0 Then
                oclcl.Factura_linea = If(d_FacturaLinea.ContainsKey(oclcl.factura_linea_id), d_FacturaLinea(oclcl.factura_linea_id), New factura_linea)
            End If

            If Not d_ComproLinea.ContainsKey(oclcl.ordencompra_linea_id) Then
                d_ComproLinea.Add(oclcl.ordencompra_linea_id, New List(Of ordencompra_linea_comprobante_linea))
            End If
            d_ComproLinea(oclcl.ordencompra_linea_id).Add(oclcl)
        Next

        Dim d_OrdComLin As New Dictionary(Of Integer, List(Of ordencompra_linea))
        For Each ocl In lstOrdcomLin
            ' Every line gets a list, possibly empty, so the link walks in vNroRemitos and
            ' vNroFacturas always have a collection to enumerate.
            ocl.lst_ordencompra_linea_comprobante_linea = If(d_ComproLinea.ContainsKey(ocl.id), d_ComproLinea(ocl.id), New List(Of ordencompra_linea_comprobante_linea))
            If Not d_OrdComLin.ContainsKey(ocl.ordencompra_id) Then
                d_OrdComLin.Add(ocl.ordencompra_id, New List(Of ordencompra_linea))
            End If

            d_OrdComLin(ocl.ordencompra_id).Add(ocl)
        Next

        For Each ordcomp In lstOrdenCompra
            ' Orders with no lines get an empty list, which also stops their getter from querying
            ' again. The single invoice is attached only when it was found.
            ordcomp.lst_OrdencompraLinea = If(d_OrdComLin.ContainsKey(ordcomp.id), d_OrdComLin(ordcomp.id), New List(Of ordencompra_linea))
            If ordcomp.factura_id > 0 AndAlso d_factura.ContainsKey(ordcomp.factura_id) Then
                ordcomp.Factura = d_factura(ordcomp.factura_id)
            End If
        Next
    End Sub

#End Region


    ''' <summary>
    ''' Every public writable property is set to Nothing: ids become 0, dates take their default,
    ''' and cached related objects and lines are dropped and resolved again on next access. The id
    ''' is saved first because it is cleared too. If the row no longer exists, the object stays
    ''' blank. nomb_sucursal and nro_comprobante are skipped: their setters write into Sucursal and
    ''' Factura, which would cache empty objects before the reload.
    ''' </summary>
    Public Sub Refresh()
        Dim l_id As Integer = id
        Dim myProperties = Me.GetType.GetProperties
        For Each Myprop In myProperties
            If Myprop.CanWrite AndAlso Myprop.GetSetMethod().IsPublic AndAlso Myprop.Name <> "nomb_sucursal" AndAlso Myprop.Name <> "nro_comprobante" Then
                Myprop.SetValue(Me, Nothing, Nothing)
            End If
        Next
        FillByordencompra(l_id, ClsVariablesSesion.Instancia.getConn)
    End Sub


    ''' <summary>
    ''' When the session user has roles, an order is dropped if its supplier belongs to a supplier
    ''' category restricted for any of those roles. The role ids go as one comma-separated parameter
    ''' to FIND_IN_SET, which matches exact items, so spaces are removed first. Without roles,
    ''' 'WHERE 1=1' lets the optional filters be appended with AND in either case.
    ''' </summary>
    Public Shared Function FillListOrdenesCompraxSucursal(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, sucursal_id As Integer, Optional desde As Date = Nothing, Optional hasta As Date = Nothing, Optional comprobante As String = Nothing) As List(Of ordencompra)
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Out As New List(Of ordencompra)
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM ordencompra o " & ControlChars.NewLine
                If ClsVariablesSesion.Instancia.Usuario.StringIdsRoles.Trim.Length > 0 Then
                    .CommandText &= " 
                               JOIN proveedor p ON p.id = o.proveedor_id 
                               WHERE NOT EXISTS (SELECT 1 FROM proveedor_proveedor_categoria ppc WHERE ppc.proveedor_id=p.id
 AND ppc.proveedor_categoria_id IN (SELECT rrl.proveedor_categoria_id FROM rol_restriccion rr JOIN rol_restriccion_linea rrl on rrl.rol_restriccion_id=rr.id WHERE FIND_IN_SET(rr.rol_id, ?idsRoles) AND NOT ISNULL(rrl.proveedor_categoria_id))) " & ControlChars.NewLine
                    .Parameters.AddWithValue("?idsRoles", ClsVariablesSesion.Instancia.Usuario.StringIdsRoles.Replace(" ", ""))
                Else
                    .CommandText &= " WHERE 1=1"
                End If
                ' A branch id of 0 or less leaves out the branch filter, so all branches are
                ' returned.
                If sucursal_id > 0 Then
                    .CommandText &= " AND o.sucursal_id = ?sucursal_id "
                    .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                End If

                ' The date filter applies only when both bounds are set. DATE(o.fecha) drops the
                ' time of day, so orders from the first and the last day are both included.
                If desde <> Nothing And hasta <> Nothing Then

                    .CommandText &= " AND DATE(o.fecha) BETWEEN ?desde AND ?hasta "
                    .Parameters.AddWithValue("?desde", desde.Date)
                    .Parameters.AddWithValue("?hasta", hasta)

                End If
                .Connection = _Conexion
                Dim _Dt As New DataTable
                Dim _Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
                _Da.Fill(_Dt)
                CargarLista(_Dt, _Out)
            End With
            Return _Out
        End Using
    End Function

    ''' <summary>
    ''' Orders of one branch whose usuario_auth_id column is NULL. Rows that store 0 there are not
    ''' matched.
    ''' </summary>
    Public Shared Function FillListOrdenesCompraDetalle(sucursal_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of ordencompra)

        Using _Command As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Out As New List(Of ordencompra)
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM ordencompra o" & ControlChars.NewLine
                .CommandText &= "WHERE sucursal_id = ?sucursal_id AND ISNULL(usuario_auth_id) "

                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Connection = _Conexion
                Dim _Dt As New DataTable
                Dim _Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
                _Da.Fill(_Dt)
                CargarLista(_Dt, _Out)
            End With
            Return _Out
        End Using
    End Function

    ''' <summary>
    ''' Unlike the two-argument overload, this one is also limited to the session's current branch
    ''' and to an inclusive day range. The two overloads are told apart by their parameter lists.
    ''' </summary>
    Public Shared Function FillListByProveedor(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, proveedor_id As Integer, desde As Date, hasta As Date) As List(Of ordencompra)
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Out As New List(Of ordencompra)
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM ordencompra o" & ControlChars.NewLine
                .CommandText &= "WHERE sucursal_id = ?sucursal_id"
                .CommandText &= " AND DATE(fecha) BETWEEN ?desde AND ?hasta AND proveedor_id=?proveedor_id"
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                .Parameters.AddWithValue("?desde", desde.Date)
                .Parameters.AddWithValue("?hasta", hasta)
                .Parameters.AddWithValue("?proveedor_id", proveedor_id)
                .Connection = _Conexion
                Dim _Dt As New DataTable
                Dim _Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
                _Da.Fill(_Dt)
                CargarLista(_Dt, _Out)
            End With
            Return _Out
        End Using
    End Function

    ''' <summary>
    ''' Computes the next sequence number for a branch from the stored nro_orden text. With a year
    ''' suffix active, only numbers ending in that suffix count, so numbering starts again at 1 each
    ''' year. Stored '0001-7/…' and '0001-12/…' give 13, and no match gives 1. Without a suffix, the
    ''' text after the first '-' is used.
    ''' </summary>
    Public Function ReturnLastNro(sucursal_id As Integer) As Integer
        Dim MyPar As New MySql.Data.MySqlClient.MySqlParameter 'esto me garantiza q esta cargado el MySqlClient en el Aboutbox

        Using _Command As New MySql.Data.MySqlClient.MySqlCommand
            With _Command
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim sufijo As String = GetSufijoNumeracionAnual(ClsMain.FechaHoy)
                If sufijo.Length > 0 Then

                    ' The text between the first '-' and the first '/' is converted to an unsigned
                    ' number before MAX, so 10 ranks above 9; compared as text, '9' would win.
                    .CommandText = "SELECT IFNULL(MAX(CONVERT(SUBSTRING_INDEX(SUBSTRING(nro_orden, LOCATE('-', nro_orden) + 1), '/', 1), UNSIGNED INTEGER)) +1, 1) AS nuevo " & ControlChars.NewLine &
                                   " FROM ordencompra " & ControlChars.NewLine &
                                   " WHERE sucursal_id = ?sucursal_id AND nro_orden LIKE ?sufijo "

                    ' The LIKE pattern '%' followed by the suffix keeps only numbers from the
                    ' current year's series.
                    .Parameters.AddWithValue("?sufijo", "%" & sufijo)
                Else

                    .CommandText = "SELECT IFNULL(MAX(CONVERT(RIGHT(nro_orden, LENGTH(nro_orden) - LOCATE('-', nro_orden)), UNSIGNED INTEGER)) +1, 1) AS nuevo " & ControlChars.NewLine &
                                  " FROM ordencompra " & ControlChars.NewLine &
                                  " WHERE sucursal_id = ?sucursal_id "
                End If
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                Return .ExecuteScalar
            End With

        End Using
    End Function

    ''' <summary>
    ''' Counts rows in the session's current branch, not this object's sucursal_id, with the same
    ''' nro_orden. Once this order is saved, its own row also counts.
    ''' </summary>
    Public Function Exists() As Boolean
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand
            _Command.Connection = ClsVariablesSesion.Instancia.getConn
            _Command.CommandText = "SELECT COUNT(*) FROM ordencompra o " & ControlChars.NewLine &
                                   " WHERE o.sucursal_id =?sucursal_id AND o.nro_orden=?nro_orden"
            With _Command
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                .Parameters.AddWithValue("?nro_orden", Me.nro_orden)
                ' Any count above zero means the number is already used.
                If .ExecuteScalar > 0 Then Return True
            End With
            Return False
        End Using
    End Function

    ''' <summary>
    ''' The inner join keeps only orders whose single factura_id points at an existing invoice;
    ''' links made through lines are not considered. All three parameters are always bound, but only
    ''' those referenced by the chosen WHERE clause take effect.
    ''' </summary>
    Public Shared Function FillListWithFactura(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional sucursal_id As Integer = 0, Optional desde As Date = Nothing, Optional hasta As Date = Nothing) As List(Of ordencompra)
        Using _Command As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Out As New List(Of ordencompra)
            With _Command
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Parameters.AddWithValue("?desde", desde.Date)
                .Parameters.AddWithValue("?hasta", hasta)

                'Trae solo las OrdenCompra con Factura
                .CommandText = "SELECT " & CAMPOS & "" & ControlChars.NewLine &
                               "FROM ordencompra o INNER JOIN factura f ON f.id = o.factura_id " & ControlChars.NewLine

                ' A branch of 0 means every branch. The dates apply only when both are given, and
                ' with neither filter every order with an invoice is returned.
                If sucursal_id <> 0 AndAlso (desde <> Nothing And hasta <> Nothing) Then
                    .CommandText &= "WHERE o.sucursal_id = ?sucursal_id AND (DATE(o.fecha) BETWEEN ?desde AND ?hasta) "
                ElseIf sucursal_id <> 0 Then
                    .CommandText &= "WHERE o.sucursal_id = ?sucursal_id "
                ElseIf desde <> Nothing And hasta <> Nothing Then
                    .CommandText &= "WHERE DATE(o.fecha) BETWEEN ?desde AND ?hasta "
                End If

                .Connection = _Conexion
                Dim _Dt As New DataTable
                Dim _Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
                _Da.Fill(_Dt)
                CargarLista(_Dt, _Out)
            End With
            Return _Out
        End Using
    End Function

End Class
