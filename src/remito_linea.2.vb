' Models one row of the remito_linea table and what the application derives from it. Column
' properties wrap backing fields, while related objects (Remito, products, deposits, invoice line,
' order line, link lists) load lazily on first read through the session connection and stay cached
' until a setter replaces them. Named extras such as lot, bag and per-currency amounts pass
' through the adicional helper as text. Shared Fill methods build SELECTs from CAMPOS with the rl
' alias and turn rows into objects. The grouped loader also fills vGroupConcatIds, which makes the
' pending-quantity properties gather links for every line in the group instead of only this one.
Imports MySql.Data.MySqlClient
Imports VB = Microsoft.VisualBasic
Imports System.Drawing

Public Class remito_linea


    ''' <summary>
    ''' Single helper that owns every named extra of this line; it is built with a reference to this
    ''' instance, and every get, set and has method below forwards to it unchanged.
    ''' </summary>
    Private _adicional As adicional = New adicional(Me)

    ''' <summary>
    ''' Names of the extras currently present; vLstMonedasImportes scans this list to find the
    ''' "importe_&lt;id&gt;" entries.
    ''' </summary>
    Public Function vLstNombresAdicionales() As List(Of String)
        Return _adicional.vLstNombresAdicionales()
    End Function

    ''' <summary>
    ''' Returns the stored text of an extra; the typed properties below treat a blank or non-numeric
    ''' result as "not set".
    ''' </summary>
    Public Function getAdicional(ByVal nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function

    ''' <summary>
    ''' Four overloads pass a Decimal, a Decimal array, a String or a String array through to the
    ''' helper. Callers that pass an Integer, as vNroBolsa and vIdBolsa do, resolve to the Decimal
    ''' overload because Integer widens to Decimal but only narrows to String.
    ''' </summary>
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As Decimal)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub

    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores As Decimal())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub

    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub

    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores As String())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub

    Public Function hasAdicional(ByVal nombreAdicional As String, ByVal unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function

    ''' <summary>
    ''' Each shared name constant is paired with a typed property over the same extra. The boolean
    ''' flags are stored as the text "1" or "0", so a getter is True only for exactly "1"; a missing
    ''' extra or any other text reads as False.
    ''' </summary>
    Public Shared ReadOnly Property vNombreAdicSinEgreso As String = "sin_egreso"
    Public Property vSinEgreso As Boolean
        Get
            Return getAdicional(vNombreAdicSinEgreso) = "1"
        End Get
        Set(value As Boolean)
            ' The boolean is written as text so it goes through the String overload and compares
            ' back as "1" in the getter.
            setAdicional(vNombreAdicSinEgreso, If(value = True, "1", "0"))
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdicEgresoDirecto As String = "egreso_directo"
    Public Property vEgresoDirecto As Boolean
        Get
            Return getAdicional(vNombreAdicEgresoDirecto) = "1"
        End Get
        Set(value As Boolean)
            setAdicional(vNombreAdicEgresoDirecto, If(value = True, "1", "0"))
        End Set
    End Property

    ''' <summary>
    ''' Supplier code kept as a free-text extra; an empty result means it was never set.
    ''' </summary>
    Public Shared ReadOnly Property vNombreAdicCodProv As String = "cod_prov"
    Public Property vCodProvAdic As String
        Get
            Return getAdicional(vNombreAdicCodProv)
        End Get
        Set(value As String)
            setAdicional(vNombreAdicCodProv, value)
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdiccTipoBolsa As String = "tipo_bulto"
    Public Property vTipoBolsa As String
        Get
            Return getAdicional(vNombreAdiccTipoBolsa)
        End Get
        Set(value As String)
            setAdicional(vNombreAdiccTipoBolsa, value)
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdiccNroBolsa As String = "nro_bulto"
    ''' <summary>
    ''' Bag number stored as an extra. The getter turns numeric text into an Integer through VB's
    ''' implicit conversion, so "12" gives 12, and returns 0 for blank or non-numeric text, so 0
    ''' also stands for "no bag".
    ''' </summary>
    Public Property vNroBolsa As Integer
        Get
            Dim str As String = getAdicional(vNombreAdiccNroBolsa)
            If IsNumeric(str) = True Then
                Return str
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            setAdicional(vNombreAdiccNroBolsa, value)
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdiccIdBolsa As String = "id_bulto"
    ''' <summary>
    ''' Same reading rule as vNroBolsa: numeric text converts to Integer, anything else yields 0.
    ''' </summary>
    Public Property vIdBolsa As Integer
        Get
            Dim str As String = getAdicional(vNombreAdiccIdBolsa)
            If IsNumeric(str) = True Then
                Return str
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            setAdicional(vNombreAdiccIdBolsa, value)
        End Set
    End Property


    Public Shared ReadOnly Property vNombreAdiccCodBolsa As String = "cod_bulto"
    Public Property vCodBolsa As String
        Get
            Return getAdicional(vNombreAdiccCodBolsa)
        End Get
        Set(value As String)
            setAdicional(vNombreAdiccCodBolsa, value)
        End Set
    End Property

    ''' <summary>
    ''' Unlike most name constants this one is not ReadOnly, so assigning it changes the extra that
    ''' vNroCodBolsa reads for every instance at once.
    ''' </summary>
    Public Shared Property vNombreAdiccNroCodBolsa As String = "nro_cod_bulto"
    ''' <summary>
    ''' The getter returns the stored text when it is numeric and the text "0" otherwise, so callers
    ''' never receive a blank string from it.
    ''' </summary>
    Public Property vNroCodBolsa As String
        Get
            Dim str As String = getAdicional(vNombreAdiccNroCodBolsa)
            If IsNumeric(str) = True Then
                Return str
            Else
                Return CStr(0)
            End If
        End Get
        Set(value As String)

        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdiccVencimientoLote As String = "vencimiento_lote"
    Public Property vAdicVencimientoLote As String
        Get
            Return getAdicional(vNombreAdiccVencimientoLote)
        End Get
        Set(value As String)
            setAdicional(vNombreAdiccVencimientoLote, value)
        End Set
    End Property

    ''' <summary>
    ''' Also a writable shared name; changing it redirects vAdicNroLote, vLote and everything built
    ''' on them for all instances.
    ''' </summary>
    Public Shared Property vNombreAdiccNroLote As String = "nro_lote"
    Public Property vAdicNroLote As String
        Get
            Return getAdicional(vNombreAdiccNroLote)
        End Get
        Set(value As String)
            setAdicional(vNombreAdiccNroLote, value)
        End Set
    End Property

    ''' <summary>
    ''' anulada is a Date whose unset value is Date's default (Nothing), so any real annulment date
    ''' makes this True.
    ''' </summary>
    Public ReadOnly Property vEstaAnulada As Boolean
        Get
            Return Not anulada = Nothing
        End Get
    End Property

#Region "Hoja de ruta - Funcionalidad Repartos"

    ''' <summary>
    '''   Indica si está cargado, Si el remito pertenece a una HRC "NO ENTREGADO" o hay fecha de entrega.
    ''' </summary>
    Public ReadOnly Property vCargada(Optional hrcId As Integer = 0) As Boolean
        Get
            ' Three cases decide the result. When the remito belongs to more than one route-sheet
            ' entry and hrcId is given, that entry's estado "NO ENTREGADO" or any fecha_entrega
            ' counts as loaded; without hrcId only fecha_entrega counts. With zero or one entry, a
            ' saved line (id > 0) depends on fecha_entrega and an unsaved line is treated as
            ' loaded.
            Dim res As Boolean = False

            If Remito.ListaHojaRutaComprobante.Count > 1 Then
                If hrcId > 0 Then
                    ' hrcId is expected to be one of the ids in ListaHojaRutaComprobante, because
                    ' the estado of the entry Find returns is read directly.
                    res = (Remito.ListaHojaRutaComprobante.Find(Function(hrc) hrc.id = hrcId).estado = "NO ENTREGADO" OrElse fecha_entrega <> Nothing)
                Else
                    res = (fecha_entrega <> Nothing)
                End If
            Else
                If id > 0 Then
                    res = (fecha_entrega <> Nothing)
                Else
                    res = True
                End If
            End If

            Return res
        End Get
    End Property

    ''' <summary>
    ''' Exposed as a shared function rather than a constant, but it plays the same role as the other
    ''' extra names.
    ''' </summary>
    Public Shared Function vNombreAdicOrden() As String
        Return "orden"
    End Function

    ''' <summary>
    ''' Sort position read from the "orden" extra. IsNumeric gates Val, so "7" gives 7 and blank or
    ''' text gives 0.
    ''' </summary>
    Public ReadOnly Property vAdicOrden As Integer
        Get
            Dim str As String = getAdicional(vNombreAdicOrden())
            If IsNumeric(str) = True Then
                Return Val(str)
            Else
                Return 0
            End If
        End Get
    End Property
#End Region

    Public ReadOnly Property vRemitoNro As String
        Get
            Return Remito.num_remito
        End Get
    End Property

    Public ReadOnly Property vRemitoFecha As String
        Get
            Return Remito.v_fecha
        End Get
    End Property

    ''' <summary>
    ''' Builds a " / "-separated list of invoice numbers for this line. Links through
    ''' lst_factura_Linea_Remito_Linea are grouped by factura_id and one number is taken from the
    ''' first link of each group, so three links over two invoices yield two numbers. Without links
    ''' it falls back to the direct factura_linea_id, or "" when that is 0.
    ''' </summary>
    Public ReadOnly Property v_FacturasNro As String
        Get
            Dim FacturasNros As String = ""

            If lst_factura_Linea_Remito_Linea.Count > 0 Then
                ' GroupBy with a result selector pairs each factura_id with its links; only the
                ' first link of each group is used, since all links in a group share the same
                ' invoice.
                Dim FacturasGroups = lst_factura_Linea_Remito_Linea.GroupBy(Function(frrl) frrl.Factura_linea.factura_id, Function(factura_id, b) New With {.factura_id = factura_id, .group = b}).Select(Function(ak) ak.group.First().Factura_linea.Factura.v_PrefijoTipoNro).ToList()
                FacturasNros = String.Join(" / ", FacturasGroups)
            Else
                If factura_linea_id = 0 Then
                    FacturasNros = ""
                Else
                    FacturasNros = Factura_Linea.Factura.v_PrefijoTipoNro
                End If
            End If

            Return FacturasNros
        End Get
    End Property

    Private Property _v_FacturaNros As String

    ''' <summary>
    ''' Quantity not yet covered by invoice links: cantidad minus the summed link quantities. For a
    ''' grouped row cantidad is the SQL sum, so links are fetched for every id in vGroupConcatIds;
    ''' otherwise the line's own cached links are used. Example: grouped lines totalling 10 with
    ''' links of 4 and 3 give 3.
    ''' </summary>
    Public ReadOnly Property v_CantidadPendienteFacturaLinea As Decimal
        Get
            'obtengo la cantidad restante para pendiente.
            If Not String.IsNullOrWhiteSpace(vGroupConcatIds) Then
                Dim listaLineasFactura As New List(Of factura_linea_remito_linea)
                Dim Ids As New List(Of Integer)

                ' The comma list comes from GROUP_CONCAT; entries that are not numeric are skipped
                ' rather than failing the whole parse.
                Dim arr As String() = vGroupConcatIds.Split(",")
                For Each id As String In arr
                    If IsNumeric(id) Then
                        Ids.Add(CInt(id))
                    End If
                Next

                listaLineasFactura = factura_linea_remito_linea.FillListByRemitoLineaIds(Ids).Distinct().ToList()

                Return cantidad - listaLineasFactura.Sum(Function(x) x.cantidad)
            Else
                Return cantidad - lst_factura_Linea_Remito_Linea.Sum(Function(x) x.cantidad)
            End If
        End Get
    End Property

    ''' <summary>
    ''' True when the line still needs a direct customer invoice: no factura_linea_id, an invoice
    ''' whose anulado is above 0, or at least one linked credit/debit note whose own invoice has
    ''' anulado = 0. The invoice line is read fresh from the database on each call, not from the
    ''' cached Factura_Linea.
    ''' </summary>
    Public ReadOnly Property vTienePendienteFacturaClienteDirecta As Boolean
        Get
            If factura_linea_id = 0 Then
                Return True
            Else
                Dim fl As New factura_linea
                fl.FillByfactura_linea(factura_linea_id, ClsVariablesSesion.Instancia.getConn)
                If fl IsNot Nothing Then
                    If fl.Factura.anulado > 0 Then
                        Return True
                    End If

                    If fl.lst_CredDeb.Any() AndAlso fl.lst_CredDeb.Exists(Function(x) x.Cred_Deb_Linea.Factura.anulado = 0) Then
                        Return True
                    End If
                Else
                    Return True
                End If
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Plain holder with no logic here; callers set and read it themselves.
    ''' </summary>
    Public Property vCantidadPendienteParcialFL As Decimal

    ''' <summary>
    ''' Works in two hops. It first finds the invoice lines this line (or its group) is linked to,
    ''' then fetches every link of those invoice lines, including links from other remito lines. It
    ''' subtracts only quantities whose remito is not annulled and whose v_Tipo is "EGRESO".
    ''' Example: cantidad 10, invoice lines also shipped 6 on egress remitos elsewhere gives 4.
    ''' </summary>
    Public ReadOnly Property v_CantidadPendienteEgrFacturaLinea As Decimal
        Get
            Dim listaLineasFacturaR As New List(Of factura_linea_remito_linea)

            If Not String.IsNullOrWhiteSpace(vGroupConcatIds) Then
                Dim listaLineasFactura As New List(Of factura_linea_remito_linea)
                Dim Ids As New List(Of Integer)

                Dim arr As String() = vGroupConcatIds.Split(",")
                For Each id As String In arr
                    If IsNumeric(id) Then
                        Ids.Add(CInt(id))
                    End If
                Next

                listaLineasFactura = factura_linea_remito_linea.FillListByRemitoLineaIds(Ids).Distinct().ToList()

                ' With no links the second fetch is skipped and listaLineasFacturaR stays empty,
                ' so the result is the full cantidad.
                If listaLineasFactura IsNot Nothing AndAlso listaLineasFactura.Any() Then
                    Dim RemitoLineaIds = listaLineasFactura.Select(Function(flrl) flrl.factura_linea_id).Distinct().Distinct().ToList()

                    listaLineasFacturaR = factura_linea_remito_linea.FillListByFacturaLineaIds(RemitoLineaIds, ClsVariablesSesion.Instancia.getConn)
                End If

                ' Each e.Remito_linea.Remito is read through lazy properties, so this filter can
                ' issue database reads per link.
                Return cantidad - listaLineasFacturaR.Where(Function(e) e.Remito_linea.Remito.anulado = False AndAlso e.Remito_linea.Remito.v_Tipo = "EGRESO").Sum(Function(x) x.cantidad)
            Else
                If lst_factura_Linea_Remito_Linea IsNot Nothing AndAlso lst_factura_Linea_Remito_Linea.Any() Then
                    Dim RemitoLineaIds = lst_factura_Linea_Remito_Linea.Select(Function(flrl) flrl.factura_linea_id).Distinct().Distinct().ToList()

                    listaLineasFacturaR = factura_linea_remito_linea.FillListByFacturaLineaIds(RemitoLineaIds, ClsVariablesSesion.Instancia.getConn)
                End If

                Return cantidad - listaLineasFacturaR.Where(Function(e) e.Remito_linea.Remito.anulado = False AndAlso e.Remito_linea.Remito.v_Tipo = "EGRESO").Sum(Function(x) x.cantidad)
            End If
        End Get
    End Property

    ''' <summary>
    ''' True only when v_CantPendienteIngr is above zero; for any remito that is not from a supplier
    ''' that value is 0, so this is False.
    ''' </summary>
    Public ReadOnly Property v_pendiente() As Boolean
        Get
            If v_CantPendienteIngr > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    '@agrupa, es para ver si totaliza. Lo uso para el remito de ingreso , cuando debe recibir parcialmente, para localizar el estado del remito
    'para poder imprimir (recepcion_parcial) o pdf (mas_mercaderia)
    '                                           esta en cajaExportarImportar
    Public ReadOnly Property v_CantPendienteIngr(Optional agrupa As Boolean = False) As Decimal
        Get
            ' The comparison groups as (pertenece = "PROVEEDOR") = True, so it behaves as a plain
            ' equality check.
            If Remito.pertenece = "PROVEEDOR" = True AndAlso Remito.v_Tipo = "INGRESO" Then
                Dim str As Decimal = 0

                'Obtengo la cantidad ingresada
                Dim listaLineasFactura As List(Of factura_linea_remito_linea)
                ' A grouped row reads links for every grouped id, matching its summed cantidad; a
                ' single line uses its own cached links.
                If Not String.IsNullOrWhiteSpace(vGroupConcatIds) Then
                    Dim Ids As New List(Of Integer)
                    Dim arr As String() = vGroupConcatIds.Split(",")
                    For Each id As String In arr
                        If IsNumeric(id) Then
                            Ids.Add(CInt(id))
                        End If
                    Next
                    listaLineasFactura = factura_linea_remito_linea.FillListByRemitoLineaIds(Ids).Distinct().ToList()
                Else
                    listaLineasFactura = lst_factura_Linea_Remito_Linea
                End If

                Dim Compras As List(Of factura_linea_remito_linea) = listaLineasFactura.FindAll(Function(x) x.Factura_linea.Factura.tipo_factura = "COMPRA")
                str = Compras.Select(Function(x) x.cantidad).Sum

                Return cantidad - str
            ElseIf Remito.pertenece = "PROVEEDOR" = True AndAlso Remito.v_Tipo = "EGRESO" Then
                ' Stock-tracked branch: requires a producto_stk_id whose record is marked
                ' es_producto_stk.
                If (producto_stk_id > 0 AndAlso Producto_Stk.es_producto_stk = True) Then

                    'Obtengo la cantidad ingresada
                    Dim str As Decimal = 0
                    Dim agr As Decimal = 0

                    If Not String.IsNullOrWhiteSpace(vGroupConcatIds) Then
                        Dim Ids As New List(Of Integer)
                        Dim arr As String() = vGroupConcatIds.Split(",")
                        For Each id As String In arr
                            If IsNumeric(id) Then
                                Ids.Add(CInt(id))
                            End If
                        Next
                        Dim listaLineasFactura As List(Of factura_linea_remito_linea) = factura_linea_remito_linea.FillListByRemitoLineaIds(Ids).Distinct().ToList()

                        Dim NCsSRem As List(Of factura_linea_remito_linea) = listaLineasFactura.FindAll(Function(x) x.Factura_linea.Factura.tipo_factura = "NC COMPRA") 'f.tipo_factura = NC COMPRA AND frrl.cantidad is Not NULL AND rl.factura_linea_id IS NULL"
                        str = NCsSRem.Select(Function(x) x.cantidad).Sum

                        'Buscar las facturas de compra negativas
                    Else
                        Dim NCsSRem As List(Of factura_linea_remito_linea) = lst_factura_Linea_Remito_Linea.FindAll(Function(x) x.Factura_linea.Factura.tipo_factura = "NC COMPRA") 'f.tipo_factura = NC COMPRA AND frrl.cantidad is Not NULL AND rl.factura_linea_id IS NULL"
                        str = NCsSRem.Select(Function(x) x.cantidad).Sum
                    End If

                    If agrupa = False Then
                        'Buscar los remitos
                        agr = New Decimal(Remito.lstMovimientos.FindAll(Function(m) m.Movimiento_estado.efecto = "INGRESO" And m.remito_id = remito_id AndAlso m.producto_stk_id = producto_stk_id).Count)
                    Else
                        ' With agrupa every stock item of the same base product counts, matching a
                        ' grouped row that spans several stock items of one product.
                        agr = New Decimal(Remito.lstMovimientos.FindAll(Function(m) m.Movimiento_estado.efecto = "INGRESO" And m.remito_id = remito_id AndAlso m.Producto_stk.producto_id = Producto_Stk.producto_id).Count)
                    End If

                    Return cantidad - str - agr
                Else
                    Dim str As Decimal = 0
                    Dim agr As Decimal = 0

                    'Buscar los remitos de ingreso de ese remito de egreso 
                    Dim lstMov As List(Of movimiento_cantidad) = Remito.lst_MovimientoCantidad.FindAll(Function(m) m.remito_id = remito_id AndAlso m.Movimiento_estado.efecto = "INGRESO" AndAlso m.producto_id = producto_id)
                    str = lstMov.Sum(Function(x) x.cantidad)

                    'Buscar las facturas de compra negativas
                    Dim NCsSRem As List(Of factura_linea_remito_linea) = lst_factura_Linea_Remito_Linea.FindAll(Function(x) x.Factura_linea.Factura.tipo_factura = "NC COMPRA") 'f.tipo_factura = NC COMPRA AND frrl.cantidad is Not NULL AND rl.factura_linea_id IS NULL"
                    agr = NCsSRem.Select(Function(x) x.cantidad).Sum()

                    Return cantidad - str - agr
                End If
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Number of the internal order behind the linked order line, or "" when the line has no
    ''' pedido_linea_id.
    ''' </summary>
    Public ReadOnly Property v_NroPedidoInternoAsociado As String
        Get
            If pedido_linea_id > 0 Then
                Return Pedido_Linea.Pedido.nro
            Else
                Return ""
            End If
        End Get
    End Property

    Public Property v_reingresar As Boolean

    ''' <summary>
    ''' producto_id wins over producto_stk_id; for a stock item the barcode is taken from its parent
    ''' product, not from the stock record itself.
    ''' </summary>
    Public ReadOnly Property v_ProductoCodBar As String
        Get
            If producto_id > 0 Then
                Return Producto.cod_bar
            ElseIf producto_stk_id > 0 Then
                Return Producto_Stk.Producto.cod_bar
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property v_DescMarcMod As String 'devuelve la descr del prod o del producto stk 
        Get
            If producto_id > 0 Then
                Return Producto.DescMarc
            ElseIf producto_stk_id > 0 Then
                Return Producto_Stk.DescMarc
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Priority is product, then stock item, then service; a line with none of the three gives "".
    ''' </summary>
    Public ReadOnly Property v_Descripcion As String 'describe el producto o el producto stk o el servicio
        Get
            If producto_id > 0 Then
                Return Producto.descripcion
            ElseIf producto_stk_id > 0 Then
                Return Producto_Stk.descripcion
            ElseIf servicio_id > 0 Then
                Return Servicio.descripcion
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' For a product, the supplier barcode is preferred and its own barcode is the fallback when
    ''' the supplier code is blank. With neither id set the getter falls through and returns Nothing
    ''' instead of "".
    ''' </summary>
    Public ReadOnly Property v_CodBarProv As String
        Get
            If producto_id > 0 Then
                If Producto.cod_bar_proveedor <> "" Then
                    Return Producto.cod_bar_proveedor
                Else
                    Return Producto.cod_bar
                End If
            ElseIf producto_stk_id > 0 Then
                Return Producto_Stk.v_CodigoBarra
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the catalogue supplier barcode only when a catalogue supplier with id &gt; 0 is
    ''' attached; in every other case it falls through to Nothing.
    ''' </summary>
    Public ReadOnly Property vCodBarProvCatalogo As String
        Get
            If producto_id > 0 Then
                If Producto.ProveedorCatalogo IsNot Nothing AndAlso Producto.ProveedorCatalogo.id > 0 Then
                    Return Producto.vCodBarProvCatalogo
                End If
            ElseIf producto_stk_id > 0 Then
                If Producto_Stk.ProveedorCatalogo IsNot Nothing AndAlso Producto_Stk.ProveedorCatalogo.id > 0 Then
                    Return Producto_Stk.vCodBarProvCatalogo
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Used only when the remito carries an additional supplier with id &gt; 0; the barcode is
    ''' looked up for that supplier on the product, or on the stock item's parent product. Otherwise
    ''' it returns "".
    ''' </summary>
    Public ReadOnly Property vCodBarProvAdicional As String
        Get
            If Remito.vProveedorAdicional.id > 0 Then
                If producto_id > 0 Then
                    Return Producto.vCodBarProv(Remito.vProveedorAdicional)
                ElseIf producto_stk_id > 0 Then
                    Return Producto_Stk.Producto.vCodBarProv(Remito.vProveedorAdicional)
                End If
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property vRemitoEntidadOrigenNombre As String
        Get
            Return Remito.vEntidadOrigenNombre
        End Get
    End Property

    Public ReadOnly Property vRemitoEntidadDestinoNombre As String
        Get
            Return Remito.v_EntidadDestino_AyN
        End Get
    End Property

    Public ReadOnly Property vRemitoDireccionDestino As String
        Get
            Return Remito.v_DireccionDestinoDelCliente
        End Get
    End Property

    ''' <summary>
    ''' Goes through the invoice line, so a line without factura_linea_id reads the zone from an
    ''' empty invoice line.
    ''' </summary>
    Public ReadOnly Property vRemitoZona As String
        Get
            Return Factura_Linea.Factura.vZonaCliente
        End Get
    End Property

    ''' <summary>
    ''' Only the product calculations of the session's current company are used; when none exist the
    ''' result is 0 and ObtenerUtilidad is not called.
    ''' </summary>
    Public ReadOnly Property vUtilidad As Double
        Get
            '20241001 Antes estaba solo Producto.ObtenerUtilidad(Producto.lstProductoCalculo, True) sin parámetros y se usa en las funciones;
            'pero no obtiene el valor bien y anda lento por la consulta SQL al buscar lastCotizacionVenta.
            Dim lstPC As New List(Of producto_calculo)

            If producto_id > 0 Then
                lstPC = Producto.lstProductoCalculo.FindAll(Function(x) x.empresa_id = ClsVariablesSesion.Instancia.Empresa.id)
            ElseIf producto_stk_id > 0 Then
                lstPC = Producto_Stk.Producto.lstProductoCalculo.FindAll(Function(x) x.empresa_id = ClsVariablesSesion.Instancia.Empresa.id)
            Else
                'Nada más
            End If

            If lstPC.Count > 0 Then
                ' The same product object whose list was filtered receives the call: the direct
                ' product when producto_id is set, otherwise the stock item's parent.
                Return Convert.ToDouble(If(producto_id > 0, Producto, Producto_Stk.Producto).ObtenerUtilidad(lstPC, True, Nothing, 0, 0))
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sale price of the direct product or of the stock item's parent; 0 when the line has neither.
    ''' </summary>
    Public ReadOnly Property vPrecioVta As Double
        Get
            If producto_id > 0 Then
                Return Convert.ToDouble(Producto.vPrecioVta)
            ElseIf producto_stk_id > 0 Then
                Return Convert.ToDouble(Producto_Stk.Producto.vPrecioVta)
            Else
                Return 0
            End If
        End Get
    End Property

    <Obsolete("Devuelve, del producto, código de proveedor y si no tiene, el propio. Está mal que no sea consistente.")>
    Public ReadOnly Property v_CodigoBarra As String
        Get
            ' The fallback order is the reverse of v_CodBarProv: the product's own barcode first,
            ' the supplier code only when it is blank after trimming. Lines tied to a
            ' trabajo_precio return the line's own cod_bar.
            If producto_id > 0 Then
                If Producto.cod_bar.Trim.Length = 0 Then
                    Return Producto.cod_bar_proveedor
                Else
                    Return Producto.cod_bar
                End If
            ElseIf producto_stk_id > 0 Then
                If Producto_Stk.cod_bar.Trim.Length = 0 Then
                    Return Producto_Stk.cod_bar_proveedor
                Else
                    Return Producto_Stk.cod_bar
                End If
            ElseIf trabajo_precio_id > 0 Then
                Return cod_bar
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Pueden ser de tablas remito_linea, productos o producto_stk
    ''' </summary>
    Public ReadOnly Property vDescripcionCompleta As String
        Get
            ' Starts from the line's own descripcion and appends " / " plus the product, stock or
            ' service description only when that text is not blank and differs after trimming and
            ' ignoring case. Example: "Tornillo" with a product text "TORNILLO 3MM" gives
            ' "Tornillo / TORNILLO 3MM", while "tornillo" against "TORNILLO" stays unchanged.
            Dim Descr = descripcion.Trim()

            Dim prodDesc As String = v_Descripcion
            If prodDesc.Trim().ToUpper() <> descripcion.Trim().ToUpper() And Not String.IsNullOrWhiteSpace(prodDesc) Then
                Descr &= " / " & prodDesc.Trim()
            End If

            Return Descr
        End Get
    End Property

    ''' <summary>
    ''' Pueden ser de tablas remito_linea, productos o producto_stk
    ''' </summary>
    Public ReadOnly Property vCodigoCompleto As String
        Get
            ' Same joining rule for codes, but it uses vProductoCodBar, which for a stock item
            ' takes the stock record's own barcode rather than its parent product's.
            Dim CodBar As String = cod_bar.Trim()

            Dim prodCodBar As String = vProductoCodBar()

            If prodCodBar.Trim().ToUpper() <> cod_bar.Trim().ToUpper() And Not String.IsNullOrWhiteSpace(prodCodBar) Then
                CodBar &= " / " & prodCodBar.Trim()
            End If

            Return CodBar
        End Get
    End Property

    ''' <summary>
    ''' Differs from v_ProductoCodBar only for stock items: this one returns Producto_Stk.cod_bar,
    ''' that one the parent product's cod_bar.
    ''' </summary>
    Public ReadOnly Property vProductoCodBar As String
        Get
            If producto_id > 0 Then
                Return Producto.cod_bar
            ElseIf producto_stk_id > 0 Then
                Return Producto_Stk.cod_bar
            Else
                Return ""
            End If
        End Get
    End Property


    ''' <summary>
    ''' Corresponde a la tabla mesa_entrada_linea, y tiene campos para el importe o cantidad.
    ''' El adicional "mesa_entrada_linea_id" permite vincularlas y ver los datos de la carga en la factura y las impresiones de presupuesto o impositivas.
    ''' Se carga en la mesa de entrada del sistema en caja_Egreso.
    ''' </summary>
    Private _vMesaEntradaLinea As mesa_entrada_linea

    ''' <summary>
    ''' Loaded once from the id kept in the "mesa_entrada_linea_id" extra. Changing that extra
    ''' afterwards does not reload the object unless the setter first clears it with Nothing.
    ''' </summary>
    Public Property vMesaEntradaLinea As mesa_entrada_linea
        Get
            If _vMesaEntradaLinea Is Nothing Then
                _vMesaEntradaLinea = New mesa_entrada_linea
                If Me.vMesaEntradaLineaId > 0 Then
                    _vMesaEntradaLinea.FillBymesa_entrada_linea(Me.vMesaEntradaLineaId, ClsVariablesSesion.Instancia.getConn)
                End If
            End If

            Return _vMesaEntradaLinea
        End Get
        Set(value As mesa_entrada_linea)
            _vMesaEntradaLinea = value
        End Set
    End Property

    ''' <summary>
    ''' La mesa_entrada_linea del proveedor.
    ''' </summary>
    Public ReadOnly Property vMesaEntradaLineaId() As Integer
        Get
            ' Numeric text converts to Integer implicitly; a blank or non-numeric extra gives 0,
            ' which leaves vMesaEntradaLinea empty.
            Dim str As String = getAdicional("mesa_entrada_linea_id")
            If IsNumeric(str) = True Then
                Return str
            Else
                Return 0
            End If
        End Get
    End Property

    Public Property v_cantidad_recibida As Decimal

    Private _vProductoPadreId As Integer
    ''' <summary>
    ''' Exposed as Decimal but stored in an Integer field, so a fractional value is rounded by the
    ''' implicit conversion in the setter.
    ''' </summary>
    Public Property vProductoPadreId As Decimal
        Get
            Return _vProductoPadreId
        End Get
        Set(value As Decimal)
            _vProductoPadreId = value
        End Set
    End Property
    ''' <summary>
    ''' Multiplies cantidad by the base product's vCostoBruto: the stock item's parent when
    ''' producto_stk_id is set, otherwise the direct product.
    ''' </summary>
    Public ReadOnly Property vCostoEstrategicoPesosSubtotal As Decimal
        Get
            If Me.producto_stk_id > 0 Then
                Return cantidad * Producto_Stk.Producto.vCostoBruto
            Else
                Return cantidad * Producto.vCostoBruto
            End If
        End Get
    End Property

    ''' <summary>
    ''' Nothing for lines loaded one by one. CargarFilaAgrupado sets it to the comma-separated ids
    ''' of the grouped lines, or "" when the column is NULL. Any non-blank value switches the
    ''' pending-quantity properties to fetch links for all of those ids.
    ''' </summary>
    Public Property vGroupConcatIds As String = Nothing

    ''' <summary>
    ''' Finds extras named "importe_&lt;currency id&gt;". Each name is split at its first
    ''' underscore, the part before it must be "importe" ignoring case, and the part after it must
    ''' be numeric. Example: "importe_2" gives id 2, while "importe_" and "importe_x" are skipped.
    ''' The result keeps the order of the cached currency list and lists each currency at most once.
    ''' </summary>
    Public ReadOnly Property vLstMonedasImportes As List(Of moneda)
        Get
            Dim lstMonedaIds As New List(Of Integer)
            For Each nombreAdicional As String In Me.vLstNombresAdicionales()
                Dim ix As Integer = nombreAdicional.Trim().IndexOf("_")
                If ix > -1 Then
                    Dim tipoCampo As String = nombreAdicional.Trim.ToLower.Substring(0, ix)
                    If tipoCampo = "importe" AndAlso nombreAdicional.Trim.Length > ix Then
                        Dim strValorId As String = nombreAdicional.Trim.ToLower.Substring(ix + 1)
                        If IsNumeric(strValorId) = True Then
                            lstMonedaIds.Add(strValorId)
                        End If
                    End If
                End If
            Next

            Return ClsEnumerados.Instancia.lst_Moneda.FindAll(Function(x) lstMonedaIds.Contains(x.id))
        End Get
    End Property

    ''' <summary>
    ''' Writes only factura_linea_id for this id. When no transaction is passed it opens, commits or
    ''' rolls back its own on the session connection. A caller's transaction must belong to that
    ''' connection and is left for the caller to finish. Any failure reaches the caller as a plain
    ''' Exception carrying only the original message.
    ''' </summary>
    Public Sub UpdateFacturaLinea(ByVal _tran As MySqlTransaction)
        Dim paramF As New MySqlParameter
        Dim tran As MySqlTransaction = _tran
        Using cmd As New MySqlCommand
            cmd.Connection = ClsVariablesSesion.Instancia.getConn
            If _tran Is Nothing Then tran = cmd.Connection.BeginTransaction()
            cmd.Transaction = tran
            Try

                cmd.CommandText = "UPDATE remito_linea SET factura_linea_id=?factura_linea_id WHERE id=?id"

                cmd.Parameters.AddWithValue("factura_linea_id", factura_linea_id)
                cmd.Parameters.AddWithValue("id", id)
                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    tran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Per-unit amount for one currency from the "importe_&lt;id&gt;" extra; 0 when it is missing
    ''' or not numeric.
    ''' </summary>
    Public ReadOnly Property vImporte(ByVal monedaId As Integer) As Decimal
        Get
            Dim importeStr As String = getAdicional("importe_" & monedaId.ToString().Trim())
            If IsNumeric(importeStr) Then
                Return CDec(importeStr)
            End If

            Return 0
        End Get
    End Property

    Public ReadOnly Property vImportesAdicionalesPesos As Decimal
        Get
            ' Each currency's per-unit amount is multiplied by cantidad and converted through that
            ' currency's Cotizar before summing, so amounts in different currencies add up in one
            ' unit.
            Return Me.vLstMonedasImportes.Sum(Function(m) m.Cotizar(Me.vImporte(m.id) * Me.cantidad))
        End Get
    End Property

    Public ReadOnly Property vImportesAdicionales As String
        Get
            ' cantidad is Decimal while the subtotal takes an Integer, so a fractional quantity is
            ' rounded when it is passed.
            Return vImportesAdicionalesSubtotal(cantidad)
        End Get
    End Property

    Public ReadOnly Property vImportesAdicionalesSubtotal(ByVal cant As Integer) As String
        Get
            ' Each entry is the currency symbol followed by amount × cant, with entries joined by
            ' " | ". Example: two currencies at 10 and 4 per unit with cant 3 give the two symbols
            ' with 30 and 12.
            Return String.Join(" | ", (Me.vLstMonedasImportes.Select(Function(m) m.simbolo & Me.vImporte(m.id) * cant)))
        End Get
    End Property

    Public Property vBolsaCerrada As Boolean = False

    ''' <summary>
    ''' Converts the stored text to Date through VB's implicit conversion under the current culture,
    ''' so the text must be a date that conversion accepts. A blank extra returns Date's default
    ''' value.
    ''' </summary>
    Public ReadOnly Property vVencimientoLote As Date
        Get

            If Not String.IsNullOrWhiteSpace(vAdicVencimientoLote) Then
                Dim vencimiento As Date = vAdicVencimientoLote
                Return vAdicVencimientoLote
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property vLote() As String
        Get
            ' The text "SIN LOTE" counts the same as a blank number. A date counts only when it
            ' differs both from the column default that dbCOLUMNS reports for Date and from Date's
            ' default value.
            Dim lote_nro = vAdicNroLote <> "SIN LOTE" AndAlso Not String.IsNullOrWhiteSpace(vAdicNroLote)
            Dim tiene_vencimiento = vVencimientoLote <> dbCOLUMNS.getDefaultValue(GetType(Date)) AndAlso vVencimientoLote <> Nothing

            ' Four outcomes: number and date give "number - dd/MM/yyyy", only a date gives the
            ' formatted date, only a number gives the number, and neither gives "".
            If lote_nro AndAlso tiene_vencimiento Then
                Return vAdicNroLote & " - " & vVencimientoLote.ToString("dd/MM/yyyy")
            ElseIf Not lote_nro AndAlso tiene_vencimiento Then
                Return vVencimientoLote.ToString("dd/MM/yyyy")
            ElseIf lote_nro AndAlso Not tiene_vencimiento Then
                Return vAdicNroLote
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Se pasará a la tabla remito_linea
    ''' </summary>
    Public Property npLoteOriginal As producto_lote

    ''' <summary>
    ''' Picks the deposit by the session branch: the destination deposit when this branch receives
    ''' the remito, the origin deposit when it sends it, "" otherwise. The destination check comes
    ''' first, so it wins when both branches match.
    ''' </summary>
    Public ReadOnly Property v_DepositoNombre() As String
        Get
            If Remito.sucursal_destino_id = ClsVariablesSesion.Instancia.Sucursal.id Then 'es INGRESO para la sucursal origen
                Return v_DepositoDestinoNombre
            ElseIf Remito.sucursal_origen_id = ClsVariablesSesion.Instancia.Sucursal.id Then 'es EGRESO para la sucursal origen
                Return v_DepositoOrigenNombre
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property v_DepositoOrigenNombre As String
        Get
            If deposito_origen_id > 0 Then
                Return Deposito_Origen.nombre
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property v_DepositoDestinoNombre As String
        Get
            If deposito_destino_id > 0 Then
                Return Deposito_Destino.nombre
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sector of the destination deposit; "" when the line has no destination deposit id.
    ''' </summary>
    Public ReadOnly Property v_SectorDestinoNombre As String
        Get
            If deposito_destino_id > 0 Then
                Return Deposito_Destino.v_SectorNombre
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same branch rule as v_DepositoNombre, but returning the company-branch text of the deposit's
    ''' sector.
    ''' </summary>
    Public ReadOnly Property v_DepositoEmpresaSucursal As String
        Get
            If Remito.sucursal_destino_id = ClsVariablesSesion.Instancia.Sucursal.id Then 'es INGRESO para la sucursal origen
                Return v_DepositoEmpresaSucursalDestino
            ElseIf Remito.sucursal_origen_id = ClsVariablesSesion.Instancia.Sucursal.id Then 'es EGRESO para la sucursal origen
                Return v_DepositoEmpresaSucursalOrigen
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Reads through Deposito_Destino without checking the id, so a line without a destination
    ''' reads from an empty deposito.
    ''' </summary>
    Public ReadOnly Property v_DepositoEmpresaSucursalDestino As String
        Get
            Return Deposito_Destino.Sector.v_EmpresaSucursal
        End Get
    End Property

    Public ReadOnly Property v_DepositoEmpresaSucursalOrigen As String
        Get
            Return Deposito_Origen.Sector.v_EmpresaSucursal
        End Get
    End Property


    ''' <summary>
    ''' One line per promotion of the direct product, each "description discount" and ending in
    ''' CRLF. A stock-only line reads the empty product object created when producto_id is 0.
    ''' </summary>
    Public ReadOnly Property vPromocionesDescripcion As String
        Get
            Dim PromoDesc As String = ""
            For Each Promocion As promocion_linea In Producto.lst_Promocion_linea
                PromoDesc &= Promocion.Promocion.descripcion & " " & Promocion.descuento & vbCrLf
            Next
            Return PromoDesc
        End Get
    End Property

    ''' <summary>
    ''' Si hay importes adicionales, cotiza su suma. Si es un producto_stk, su costo_variable multiplicado por la cantidad.
    ''' Y si se trata de una factura_linea, el prorrateado.
    ''' </summary>
    Public ReadOnly Property v_CostoLinea As Decimal
        Get
            ' The first matching case wins, so per-currency extras override any product cost.
            ' Invoice prorating example: subtotal 300 over quantity 3, with this line's cantidad
            ' 2, gives 200. A zero or negative invoice quantity skips the division and multiplies
            ' the whole subtotal by cantidad.
            If vLstMonedasImportes.Count > 0 Then
                Return Me.vImportesAdicionalesPesos()
            ElseIf producto_stk_id > 0 Then
                Return Producto_Stk.v_CostoVariable * cantidad
            ElseIf producto_id > 0 Then
                Return Producto.vCostoBruto * cantidad
            ElseIf factura_linea_id > 0 Then
                If Factura_Linea.cantidad > 0 Then
                    Return (Factura_Linea.v_Subtotal / Factura_Linea.cantidad) * cantidad
                Else
                    Return (Factura_Linea.v_Subtotal * cantidad)
                End If
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property vSubTotal As Decimal
        Get
            ' Prorates the invoice subtotal over any non-zero invoice quantity, negative ones
            ' included, unlike v_CostoLinea which divides only for positive ones. With no invoice
            ' line it returns Nothing, which is 0 for Decimal.
            If factura_linea_id > 0 Then
                If Factura_Linea.cantidad <> 0 Then
                    Return (Factura_Linea.v_Subtotal / Factura_Linea.cantidad) * cantidad
                Else
                    Return (Factura_Linea.v_Subtotal * cantidad)
                End If
            Else
                Return Nothing
            End If

        End Get
    End Property

    ''' <summary>
    ''' Sale price times cantidad, using all of the base product's calculations with no company
    ''' filter, unlike vUtilidad. For a stock item the price is asked of the stock record, with its
    ''' parent product's calculations.
    ''' </summary>
    Public ReadOnly Property vSubTotalProd As Decimal
        Get
            If producto_stk_id > 0 Then
                Return Producto_Stk.ObtenerPrecioVta(Producto_Stk.Producto.lstProductoCalculo, False, 0, 0) * cantidad
            ElseIf producto_id > 0 Then
                Return Producto.ObtenerPrecioVta(Producto.lstProductoCalculo, False, 0, 0) * cantidad
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same price, multiplied by the pending quantity instead of cantidad; v_CantPendienteIngr is
    ''' recomputed, with its database reads, on each use.
    ''' </summary>
    Public ReadOnly Property vSubTotalProdPendientes As Decimal
        Get
            If producto_stk_id > 0 Then
                Return Producto_Stk.ObtenerPrecioVta(Producto_Stk.Producto.lstProductoCalculo, False, 0, 0) * v_CantPendienteIngr
            ElseIf producto_id > 0 Then
                Return Producto.ObtenerPrecioVta(Producto.lstProductoCalculo, False, 0, 0) * v_CantPendienteIngr
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property v_CostoLineaStrUnitario As String
        Get
            Return Me.v_CostoLineaStrSubtotal(1)
        End Get
    End Property

    ''' <summary>
    ''' Mirrors the case order of v_CostoLinea but returns text. A stock item uses the parent's
    ''' strategic cost when the parent has calculations, otherwise the material cost. Invoice
    ''' amounts use the "{0:c}" currency format of the current culture, and the last case yields the
    ''' text "0".
    ''' </summary>
    Public ReadOnly Property v_CostoLineaStrSubtotal(ByVal cant As Integer) As String
        Get
            If vLstMonedasImportes.Count > 0 Then
                Return Me.vImportesAdicionalesSubtotal(cant)
            ElseIf producto_stk_id > 0 Then
                If Producto_Stk.Producto.lstProductoCalculo.Count > 0 Then
                    Return Producto_Stk.Producto.vStrCostoEstrategicoSubtotal(cant)
                Else
                    Return Producto_Stk.v_costoMaterialSubtotal(cant)
                End If
            ElseIf producto_id > 0 Then
                Return Producto.vStrCostoEstrategicoSubtotal(cant)
            ElseIf factura_linea_id > 0 Then
                If Factura_Linea.cantidad > 0 Then
                    Return String.Format("{0:c}", (Factura_Linea.v_Subtotal / Factura_Linea.cantidad) * cant)
                Else
                    Return String.Format("{0:c}", Factura_Linea.v_Subtotal * cant)
                End If
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property v_CostoLineaStr As String
        Get
            Return v_CostoLineaStrSubtotal(cantidad)
        End Get
    End Property

    <Obsolete("Es muy específico, sólo si se trata de un producto_stk devuelve el string de costo material.")>
    Public ReadOnly Property v_costoMaterial As String 'de acá saco obtengo el costo material del producto stk
        Get
            If Producto_Stk.id > 0 Then
                Return Producto_Stk.v_costoMaterial
            End If
        End Get
    End Property
    ''' <summary>
    ''' Raw cost field of the stock record, read without checking producto_stk_id.
    ''' </summary>
    Public ReadOnly Property v_costo As Decimal 'de acá saco obtengo el costo material del producto stk
        Get
            Return Producto_Stk.costo
        End Get
    End Property

    Public ReadOnly Property v_UtilidadProdStk As Decimal
        Get
            Return Producto_Stk.utilidad
        End Get
    End Property

    <Obsolete("Es muy específico, sólo si se trata de un producto_stk devuelve el string de costo material.")>
    Public ReadOnly Property v_CostoVariable As Decimal 'de acá saco obtengo el lst_costo material del producto stk
        Get
            ' Adds the v_costo of each material of the stock item; with no materials the total
            ' stays 0.
            Dim costoTotal As Decimal = 0
            If Producto_Stk.lst_CostoMaterial.Count > 0 Then
                For Each cm As costo_material In Producto_Stk.lst_CostoMaterial
                    costoTotal = costoTotal + cm.v_costo
                Next
            End If
            Return costoTotal
        End Get
    End Property

    Private _vMagnitud As String

    Public ReadOnly Property vMagnitud As String
        Get
            ' Unit abbreviation from the first per-branch quantity entry of the direct product; ""
            ' for stock-only lines or products with no entries.
            If producto_id > 0 AndAlso Producto.v_lstProductoCantidadSucursal.Count > 0 Then
                Return Producto.v_lstProductoCantidadSucursal.First().vMagnitudAbreviada
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property v_CodBarProducto As String
        Get
            Return Producto.cod_bar
        End Get
    End Property

    Public ReadOnly Property v_CantidadStock As Decimal 'se usa para controlar desde EjecutarPedido el stockStkConn de la sucursal que envia
        Get
            Return Producto.vSucursalStock
        End Get
    End Property

    Public ReadOnly Property v_CantidadErrorImagen As Image
        Get
            ' Shows the notification image when the requested cantidad exceeds the product's
            ' branch stock, and the blank image otherwise.
            If cantidad > v_CantidadStock Then
                Return My.Resources.Resources.notificaciones
            End If
            Return My.Resources.Resources.vacio
        End Get
    End Property

    Public ReadOnly Property v_CantidadPendienteEnPedidoLinea As Decimal
        Get
            Dim r As Decimal
            ' Pending delivery of the linked order line, converted to Decimal.
            r = New Decimal(Me.Pedido_Linea.v_PendienteEntrega)
            Return r
        End Get
    End Property

    Public Function getDiferenciaLineaNCyRemito() As String
        'AGREGO DIFERENCIAS DE LINEA PRODUCTO DE FACTURA A/B Y NC/B, CON EL PRODUCTO DEL REMITO
        If Me.Factura_Linea.id = 0 Then
            Return ""
        End If
        Return Me.Factura_Linea.getDiferenciaLineaNCyRemito()
    End Function

    ''' <summary>
    ''' Clone copies column values through dbTABLAS. The related objects are then assigned by
    ''' reference, so the clone and the original share those instances and edits to one show in the
    ''' other. Reading them here triggers any pending lazy load on the original first. Lists such as
    ''' the invoice links are not passed on and load again on the clone.
    ''' </summary>
    Public Function CloneAll() As remito_linea
        Dim Lista As remito_linea = Clone()
        'como en el Load se hacen con New() entonces debo pasarle al objeto padre-encolumnado, el objeto padre ya leido antes.
        With Lista
            .Producto_Stk = Producto_Stk
            .Producto = Producto
            .Factura_Linea = Factura_Linea
            .Remito = Remito
            .Deposito_Origen = Deposito_Origen
            .Deposito_Destino = Deposito_Destino
            .cod_bar = cod_bar
            .Servicio = Servicio
            .Pedido_Linea = Pedido_Linea
            .gasto_tipo_id = gasto_tipo_id
            .GastoTipo = GastoTipo
        End With

        Return Lista
    End Function

#Region "Funciones propias"

    ''' <summary>
    ''' Single-key filter passed as a bound parameter; the table is aliased with prefijo so CAMPOS,
    ''' already rewritten to "rl.", resolves.
    ''' </summary>
    Public Shared Function FillListByProducto_stk(producto_stk_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of remito_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of remito_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM remito_linea  " & prefijo _
                & vbCrLf & " WHERE producto_stk_id = ?producto_stk_id"
                .Parameters.AddWithValue("producto_stk_id", producto_stk_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' The integer ids are joined into an IN list. An empty list returns an empty result without
    ''' running a query, because "IN ()" is not valid SQL.
    ''' </summary>
    Public Shared Function FillListByFacturaLineaIds(ByVal FacturaLineaIDs As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of remito_linea)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of remito_linea)
            If FacturaLineaIDs.Count > 0 Then
                With cmd
                    Dim ids As String = String.Join(",", FacturaLineaIDs.Select(Function(x) x.ToString))
                    .CommandText = "SELECT " & CAMPOS & " FROM remito_linea  " & prefijo _
                                & vbCrLf & " WHERE factura_linea_id IN (" & ids & ")"
                    .Connection = _Conexion
                    Dim Da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Same IN-list pattern keyed on remito_id; an empty list skips the query.
    ''' </summary>
    Public Shared Function FillListByRemitoIds(ByVal RemitoIDs As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of remito_linea)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of remito_linea)
            If RemitoIDs.Count > 0 Then
                With cmd
                    Dim ids As String = ""
                    ids = String.Join(",", RemitoIDs.Select(Function(x) x.ToString))
                    .CommandText = "SELECT " & CAMPOS & " FROM remito_linea  " & prefijo _
                                & vbCrLf & " WHERE remito_id IN (" & ids & ")"
                    .Connection = _Conexion
                    Dim Da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByRemitoIdsAgrupado(ByVal RemitoIDs As List(Of Integer)) As List(Of remito_linea)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of remito_linea)
            If RemitoIDs.Any Then

                With cmd
                    Dim ids As String = ""
                    ids = String.Join(",", RemitoIDs.Select(Function(x) x.ToString))

                    Dim s As String = CAMPOS
                    ' Removes the plain cantidad column so the SUM alias below is the only
                    ' cantidad. This relies on CAMPOS containing exactly "rl.cantidad,".
                    s = s.Replace("rl.cantidad,", "")
                    ' GROUP_CONCAT output is cut at MySQL's group_concat_max_len, so very large
                    ' groups can yield an incomplete id list.
                    s = s & ",GROUP_CONCAT(rl.id) as vGroupConcatIds"

                    ' In MySQL, columns outside the aggregates, id included, take their values
                    ' from one row of each group, so they describe a single member of the group.
                    .CommandText = "SELECT " & s & _
                    "
                       , sum(rl.cantidad) AS cantidad
                    FROM
	                    remito r
                    JOIN remito_linea rl ON rl.remito_id = r.id
                    LEFT JOIN producto_stk ps ON ps.id = rl.producto_stk_id
                    LEFT JOIN producto p ON p.id = rl.producto_id                    
                    WHERE rl.remito_id IN (" & ids & ")
                    GROUP BY rl.remito_id, IFNULL(rl.producto_id, ps.producto_id), rl.gasto_tipo_id, rl.descripcion"

                    .Connection = ClsVariablesSesion.Instancia.getConn()
                    Dim Da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    CargarListaAgrupado(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Like CargarLista, but each row also fills vGroupConcatIds.
    ''' </summary>
    Private Shared Sub CargarListaAgrupado(ByRef Dt As DataTable, ByRef Lista As List(Of remito_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim Obj As New remito_linea
                CargarFilaAgrupado(Fila, Obj)
                Lista.Add(Obj)
            Next
        End If
    End Sub

    Private Shared Sub CargarFilaAgrupado(ByRef Fila As DataRow, ByRef O As remito_linea)
        dbTABLAS.CargarFila(O, tabla, Fila)
        ' The column check lets rows from queries without GROUP_CONCAT pass through, leaving
        ' vGroupConcatIds as Nothing. A NULL value becomes "", which still counts as not grouped.
        If Fila.Table.Columns("vGroupConcatIds") IsNot Nothing Then
            If Fila("vGroupConcatIds") IsNot DBNull.Value Then
                O._vGroupConcatIds = Fila("vGroupConcatIds")
            Else
                O._vGroupConcatIds = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads lines by their own ids using the same IN-list pattern; an empty list returns an empty
    ''' list.
    ''' </summary>
    Public Shared Function FillListByIds(ByVal RemitoLineaIDs As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of remito_linea)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of remito_linea)
            If RemitoLineaIDs.Count > 0 Then
                With cmd
                    Dim ids As String = String.Join(",", RemitoLineaIDs.Select(Function(x) x.ToString))
                    .CommandText = "SELECT " & CAMPOS & " FROM remito_linea  " & prefijo _
                                & vbCrLf & " WHERE id IN (" & ids & ")"
                    .Connection = _Conexion
                    Dim Da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Lines of the given products on remitos still in transit to a branch: destination equal to
    ''' sucursalDestinoId, entregado NULL, an origin branch set, not annulled, and pertenece other
    ''' than 'VNL'. Only rl.producto_id is matched, so stock-item lines are not returned.
    ''' </summary>
    Public Shared Function FillListProductosEnTraslado(productosIDs As List(Of Integer), sucursalDestinoId As Integer) As List(Of remito_linea)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of remito_linea)
            If productosIDs.Count > 0 Then
                With cmd
                    Dim ids As String = ""
                    ids = String.Join(",", productosIDs.Select(Function(x) x.ToString))
                    .CommandText = "SELECT " & CAMPOS & " FROM remito_linea  " & prefijo _
                                & vbCrLf & " JOIN remito r ON r.id=rl.remito_id" _
                                & vbCrLf & " WHERE r.sucursal_destino_id = ?sucursalDestinoId" _
                                & vbCrLf & " AND rl.producto_id IN (" & ids & ")" _
                                & vbCrLf & " AND ISNULL(r.entregado)" _
                                & vbCrLf & " AND r.sucursal_origen_id > 0" _
                                & vbCrLf & " AND (ISNULL(r.anulado) OR r.anulado=0)" _
                                & vbCrLf & " AND r.pertenece <> 'VNL'"

                    .Parameters.AddWithValue("sucursalDestinoId", sucursalDestinoId)

                    .Connection = ClsVariablesSesion.Instancia.getConn()
                    Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' IN-list lookup by order line, run on the session connection; an empty list skips the query.
    ''' </summary>
    Public Shared Function FillListByPedidoLineaIds(ByVal PedidoLineaIDs As List(Of Integer)) As List(Of remito_linea)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of remito_linea)
            If PedidoLineaIDs.Count > 0 Then
                With cmd
                    Dim ids As String = String.Join(",", PedidoLineaIDs.Select(Function(x) x.ToString))
                    .CommandText = "SELECT " & CAMPOS & " FROM remito_linea  " & prefijo _
                                & vbCrLf & " WHERE pedido_linea_id IN (" & ids & ")"
                    .Connection = ClsVariablesSesion.Instancia.getConn()
                    Dim Da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Filters only on factura_linea_id, with no condition on the remito, and uses the caller's
    ''' connection.
    ''' </summary>
    Public Shared Function FillListByVNLFacturaLineaIds(ByVal FacturaLineaIDs As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of remito_linea)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of remito_linea)
            If FacturaLineaIDs.Count > 0 Then
                With cmd
                    Dim ids As String = String.Join(",", FacturaLineaIDs.Select(Function(x) x.ToString))
                    .CommandText = "SELECT " & CAMPOS & " FROM remito_linea  " & prefijo _
                        & vbCrLf & " WHERE factura_linea_id IN (" & ids & ")"

                    .Connection = _Conexion
                    Dim Da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' The column properties below only read and write their backing fields, with no checks. The
    ''' lazy loaders further down read those fields, so changing an id after the related object was
    ''' loaded does not reload it.
    ''' </summary>
    Public Overloads Property id() As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property

    Public Overloads Property remito_id() As Integer
        Get
            Return _remito_id
        End Get
        Set(value As Integer)
            _remito_id = value
        End Set
    End Property

    Public Overloads Property descripcion() As String
        Get
            Return _descripcion
        End Get
        Set(value As String)
            _descripcion = value
        End Set
    End Property

    Public Overloads Property cantidad() As Decimal
        Get
            Return _cantidad
        End Get
        Set(value As Decimal)
            _cantidad = value
        End Set
    End Property

    Public Overloads Property precio() As Decimal
        Get
            Return _precio
        End Get
        Set(value As Decimal)
            _precio = value
        End Set
    End Property

    Public Overloads Property adicionales() As String
        Get
            Return _adicionales
        End Get
        Set(value As String)
            _adicionales = value
        End Set
    End Property

    Public Overloads Property producto_stk_id() As Integer
        Get
            Return _producto_stk_id
        End Get
        Set(value As Integer)
            _producto_stk_id = value
        End Set
    End Property

    Public Overloads Property deposito_origen_id() As Integer
        Get
            Return _deposito_origen_id
        End Get
        Set(value As Integer)
            _deposito_origen_id = value
        End Set
    End Property

    Public Overloads Property deposito_destino_id() As Integer
        Get
            Return _deposito_destino_id
        End Get
        Set(value As Integer)
            _deposito_destino_id = value
        End Set
    End Property

    Public Overloads Property factura_linea_id() As Integer
        Get
            Return _factura_linea_id
        End Get
        Set(value As Integer)
            _factura_linea_id = value
        End Set
    End Property

    Public Overloads Property producto_id() As Integer
        Get
            Return _producto_id
        End Get
        Set(value As Integer)
            _producto_id = value
        End Set
    End Property

    Public Overloads Property cod_bar() As String
        Get
            Return _cod_bar
        End Get
        Set(value As String)
            _cod_bar = value
        End Set
    End Property

    Public Overloads Property servicio_id() As Integer
        Get
            Return _servicio_id
        End Get
        Set(value As Integer)
            _servicio_id = value
        End Set
    End Property

    Public Overloads Property trabajo_precio_id() As Integer
        Get
            Return _trabajo_precio_id
        End Get
        Set(value As Integer)
            _trabajo_precio_id = value
        End Set
    End Property

    Public Overloads Property remito_linea_id() As Integer
        Get
            Return _remito_linea_id
        End Get
        Set(value As Integer)
            _remito_linea_id = value
        End Set
    End Property

    Public Overloads Property pedido_linea_id() As Integer
        Get
            Return _pedido_linea_id
        End Get
        Set(value As Integer)
            _pedido_linea_id = value
        End Set
    End Property

    Public Overloads Property gasto_tipo_id() As Integer
        Get
            Return _gasto_tipo_id
        End Get
        Set(value As Integer)
            _gasto_tipo_id = value
        End Set
    End Property

    ''' <summary>
    ''' Date's default value means "not annulled"; vEstaAnulada depends on that.
    ''' </summary>
    Public Overloads Property anulada() As Date
        Get
            Return _anulada
        End Get
        Set(value As Date)
            _anulada = value
        End Set
    End Property


    ''' <summary>
    ''' Date's default value means "not delivered yet"; vCargada compares against it.
    ''' </summary>
    Public Overloads Property fecha_entrega() As Date
        Get
            Return _fecha_entrega
        End Get
        Set(value As Date)
            _fecha_entrega = value
        End Set
    End Property


    Public Overloads Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded once by remito_id on first read; with remito_id 0 an empty remito is cached instead.
    ''' </summary>
    Private _Remito As remito
    Public Overloads Property Remito() As remito
        Get
            If _Remito Is Nothing Then
                _Remito = New remito
                If _remito_id > 0 Then
                    _Remito.FillByremito(_remito_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Remito
        End Get
        Set(value As remito)
            _Remito = value
        End Set
    End Property

    Private _Producto_Stk As producto_stk
    ''' <summary>
    ''' Loading the stock item also loads its parent product straight away, so properties that read
    ''' Producto_Stk.Producto find it filled.
    ''' </summary>
    Public Overloads Property Producto_Stk() As producto_stk
        Get
            If _Producto_Stk Is Nothing Then
                _Producto_Stk = New producto_stk
                If _producto_stk_id > 0 Then
                    _Producto_Stk.FillByproducto_stk(_producto_stk_id, ClsVariablesSesion.Instancia.getConn)
                    _Producto_Stk.Producto.FillByproducto(_Producto_Stk.producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Producto_Stk
        End Get
        Set(value As producto_stk)
            _Producto_Stk = value
        End Set
    End Property

    Private _ProductoCantidad As producto_cantidad
    ''' <summary>
    ''' Built in memory, not read from the database. Only a plain product (no stock item, product
    ''' not es_producto_stk) gets product, deposit and quantity; the origin deposit is used when
    ''' set, otherwise the destination. cantidad is copied at first read, so later changes to the
    ''' line do not reach it.
    ''' </summary>
    Public Overloads Property ProductoCantidad() As producto_cantidad
        Get
            If _ProductoCantidad Is Nothing Then
                _ProductoCantidad = New producto_cantidad
                If producto_stk_id = 0 AndAlso producto_id > 0 AndAlso Producto.es_producto_stk = False Then
                    _ProductoCantidad.producto_id = producto_id
                    If deposito_origen_id > 0 Then
                        _ProductoCantidad.deposito_id = deposito_origen_id
                    Else
                        _ProductoCantidad.deposito_id = deposito_destino_id
                    End If
                    _ProductoCantidad.cantidad = cantidad
                End If
            End If
            Return _ProductoCantidad
        End Get
        Set(value As producto_cantidad)
            _ProductoCantidad = value
        End Set
    End Property


    Private _Deposito_Origen As deposito

    ''' <summary>
    ''' Deposits come from the cached enumerated list, not from a query.
    ''' </summary>
    Public Overloads Property Deposito_Origen() As deposito
        Get
            If _Deposito_Origen Is Nothing Then
                _Deposito_Origen = New deposito
                If _deposito_origen_id > 0 Then
                    ' An id not in the cached deposit list leaves the empty deposito.
                    _Deposito_Origen = If(ClsEnumerados.Instancia.lst_Deposito.FirstOrDefault(Function(d) d.id = _deposito_origen_id), _Deposito_Origen)
                End If
            End If
            Return _Deposito_Origen
        End Get
        Set(value As deposito)
            _Deposito_Origen = value
        End Set
    End Property

    Private _Deposito_Destino As deposito
    Public Overloads Property Deposito_Destino() As deposito
        Get
            If _Deposito_Destino Is Nothing Then
                _Deposito_Destino = New deposito
                If _deposito_destino_id > 0 Then
                    ' Same lookup as the origin deposit, by destination id, falling back to the
                    ' empty deposito created just above.
                    _Deposito_Destino = If(ClsEnumerados.Instancia.lst_Deposito.FirstOrDefault(Function(d) d.id = _deposito_destino_id), _Deposito_Destino)
                End If
            End If
            Return _Deposito_Destino
        End Get
        Set(value As deposito)
            _Deposito_Destino = value
        End Set
    End Property


    Private _Factura_Linea As factura_linea
    ''' <summary>
    ''' Loaded once by factura_linea_id; lines without one keep an empty invoice line whose id is 0.
    ''' </summary>
    Public Overloads Property Factura_Linea() As factura_linea
        Get
            If _Factura_Linea Is Nothing Then
                _Factura_Linea = New factura_linea
                If _factura_linea_id > 0 Then
                    If _factura_linea_id > 0 Then
                        _Factura_Linea.FillByfactura_linea(Me.factura_linea_id, ClsVariablesSesion.Instancia.getConn)
                    End If
                End If
            End If
            Return _Factura_Linea
        End Get
        Set(value As factura_linea)
            _Factura_Linea = value
        End Set
    End Property

    Private _Producto As producto
    Public Overloads Property Producto() As producto
        Get
            If _Producto Is Nothing Then
                _Producto = New producto
                If _producto_id > 0 Then
                    _Producto.FillByproducto(_producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Producto
        End Get
        Set(value As producto)
            _Producto = value
        End Set
    End Property

    Private _OrdenEntregaRetiroLinea As orden_entrega_retiro_linea
    ''' <summary>
    ''' Keyed by this line's own id, so an unsaved line gets an empty object, and it stays cached
    ''' after Insert assigns an id.
    ''' </summary>
    Public Overloads Property OrdenEntregaRetiroLinea() As orden_entrega_retiro_linea
        Get
            If _OrdenEntregaRetiroLinea Is Nothing Then
                _OrdenEntregaRetiroLinea = New orden_entrega_retiro_linea
                If _id > 0 Then
                    _OrdenEntregaRetiroLinea.FillByRemitoLinea(_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _OrdenEntregaRetiroLinea
        End Get
        Set(value As orden_entrega_retiro_linea)
            _OrdenEntregaRetiroLinea = value
        End Set
    End Property


    Private _lst_ordencompra_linea_comprobante_linea As List(Of ordencompra_linea_comprobante_linea)
    ''' <summary>
    ''' An unsaved line caches an empty list. Since the cache is checked for Nothing only, the list
    ''' is not reloaded after Insert unless the setter clears it.
    ''' </summary>
    Public Overloads Property lst_ordencompra_linea_comprobante_linea() As List(Of ordencompra_linea_comprobante_linea)
        Get
            If _lst_ordencompra_linea_comprobante_linea Is Nothing Then
                _lst_ordencompra_linea_comprobante_linea = New List(Of ordencompra_linea_comprobante_linea)
                If _id > 0 Then
                    _lst_ordencompra_linea_comprobante_linea = ordencompra_linea_comprobante_linea.FillListByRemito_linea(Me.id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_ordencompra_linea_comprobante_linea
        End Get
        Set(value As List(Of ordencompra_linea_comprobante_linea))
            _lst_ordencompra_linea_comprobante_linea = value
        End Set
    End Property


    Private _lst_Factura_Linea_Remito_Linea As List(Of factura_linea_remito_linea)
    ''' <summary>
    ''' Same caching rule. This list feeds the invoice numbers and the pending quantities whenever
    ''' the row is not grouped.
    ''' </summary>
    Public Overloads Property lst_factura_Linea_Remito_Linea() As List(Of factura_linea_remito_linea)
        Get
            If _lst_Factura_Linea_Remito_Linea Is Nothing Then
                _lst_Factura_Linea_Remito_Linea = New List(Of factura_linea_remito_linea)
                If _id > 0 Then
                    _lst_Factura_Linea_Remito_Linea = factura_linea_remito_linea.FillListByRemito_linea(Me.id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_Factura_Linea_Remito_Linea
        End Get
        Set(value As List(Of factura_linea_remito_linea))
            _lst_Factura_Linea_Remito_Linea = value
        End Set
    End Property

    Private _Servicio As servicio
    ''' <summary>
    ''' Resolved from the cached service list; an id missing from that list leaves the empty
    ''' servicio.
    ''' </summary>
    Public Overloads Property Servicio() As servicio
        Get
            If _Servicio Is Nothing Then
                _Servicio = New servicio
                If _servicio_id > 0 Then

                    Dim x = ClsEnumerados.Instancia.lstServicio.Find(Function(p) p.id = _servicio_id)
                    If x IsNot Nothing Then
                        _Servicio = x
                    End If
                End If
            End If
            Return _Servicio
        End Get
        Set(value As servicio)
            _Servicio = value
        End Set
    End Property

    Private _Pedido_Linea As pedido_linea
    Public Overloads Property Pedido_Linea() As pedido_linea
        Get
            If _Pedido_Linea Is Nothing Then
                _Pedido_Linea = New pedido_linea
                If _pedido_linea_id > 0 Then
                    _Pedido_Linea.FillBypedido_linea(_pedido_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Pedido_Linea
        End Get
        Set(value As pedido_linea)
            _Pedido_Linea = value
        End Set
    End Property


    Private _Trabajo_Precio As trabajo_precio
    Public Overloads Property Trabajo_Precio() As trabajo_precio
        Get
            If _Trabajo_Precio Is Nothing Then
                _Trabajo_Precio = New trabajo_precio
                If _trabajo_precio_id > 0 Then
                    _Trabajo_Precio.FillBytrabajo_precio(_trabajo_precio_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Trabajo_Precio
        End Get
        Set(value As trabajo_precio)
            _Trabajo_Precio = value
        End Set
    End Property


    Private _Remito_Linea As remito_linea
    ''' <summary>
    ''' Another remito_linea referenced by remito_linea_id, loaded by the same class's
    ''' FillByremito_linea.
    ''' </summary>
    Public Overloads Property Remito_Linea() As remito_linea
        Get
            If _Remito_Linea Is Nothing Then
                _Remito_Linea = New remito_linea
                If _remito_linea_id > 0 Then

                    If _remito_linea_id > 0 Then
                        _Remito_Linea.FillByremito_linea(Me.remito_linea_id, ClsVariablesSesion.Instancia.getConn)
                    End If
                End If
            End If
            Return _Remito_Linea
        End Get
        Set(value As remito_linea)
            _Remito_Linea = value
        End Set
    End Property

    Private _GastoTipo As gasto_tipo

    Public Overloads Property GastoTipo() As gasto_tipo
        Get
            If _GastoTipo Is Nothing Then
                _GastoTipo = New gasto_tipo
                If _gasto_tipo_id > 0 Then

                    If _gasto_tipo_id > 0 Then
                        _GastoTipo.FillBygasto_tipo(_gasto_tipo_id, ClsVariablesSesion.Instancia.getConn)
                    End If
                End If
            End If
            Return _GastoTipo
        End Get
        Set(value As gasto_tipo)
            _GastoTipo = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Table name that every dbTABLAS call and SELECT in the class is keyed on.
    ''' </summary>
    Private Shared ReadOnly Property tabla() As String
        Get
            Return "remito_linea"
        End Get
    End Property

    ''' <summary>
    ''' Alias used in every FROM clause; the SQL in the Fill methods refers to columns as "rl.".
    ''' </summary>
    Protected Shared ReadOnly Property prefijo() As String
        Get
            Return "rl"
        End Get
    End Property

    Protected Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Nullable(Of Boolean) = Nothing, Optional ByVal esAutoIncrement As Nullable(Of Boolean) = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    Protected Shared ReadOnly Property CAMPOS As String
        Get
            ' Rewrites the column list's registered table prefix to "rl." so it matches the alias
            ' the queries here put on remito_linea.
            Return dbTABLAS.CAMPOS(tabla).Replace(dbTABLAS.prefijo(tabla) & ".", prefijo & ".")
        End Get
    End Property

    ''' <summary>
    ''' Initial column values come from dbTABLAS.Nuevo for this table.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Copies only the table's column values into a new instance; CloneAll adds the related
    ''' objects.
    ''' </summary>
    Public Function Clone() As remito_linea

        Dim Lista As New remito_linea

        dbTABLAS.Clone(Me, tabla, Lista)

        Return Lista

    End Function


    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of remito_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim Obj As New remito_linea
                CargarFila(Fila, Obj)
                Lista.Add(Obj)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Maps one row onto the object's columns through dbTABLAS. Public so other loaders can reuse
    ''' it; it does not touch vGroupConcatIds.
    ''' </summary>
    Public Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As remito_linea)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Reads the whole table with no filter.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of remito_linea)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of remito_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByRemito(ByVal remito_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of remito_linea)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of remito_linea)
            With cmd
                ' The empty vbCrLf piece puts a line break after the alias, so the WHERE appended
                ' next is kept apart from it.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo _
                & vbCrLf & ""
                .CommandText &= "WHERE remito_id = ?remito_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("remito_id", remito_id)
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByFacturaLinea(ByVal factura_linea_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of remito_linea)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of remito_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo _
                & vbCrLf & ""
                .CommandText &= "WHERE factura_linea_id = ?factura_linea_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("factura_linea_id", factura_linea_id)
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByServicio(ByVal servicio_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of remito_linea)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of remito_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo _
                & vbCrLf & ""
                ' The caller's connection is used, and the parameter is named with its "?" prefix,
                ' which the MySQL connector accepts like the bare name.
                .CommandText &= "WHERE rl.servicio_id = ?servicio_id " & vbCrLf
                .Parameters.AddWithValue("?servicio_id", servicio_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByPedido_Linea_Id(ByVal pedido_linea_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of remito_linea)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of remito_linea)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo _
                & vbCrLf & ""
                .CommandText &= "WHERE rl.pedido_linea_id = ?pedido_linea_id " & vbCrLf
                .Parameters.AddWithValue("?pedido_linea_id", pedido_linea_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Fills this instance from the first matching row; when none matches, the object keeps its
    ''' current values.
    ''' </summary>
    Public Sub FillByremito_linea(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo _
                & vbCrLf & ""
                .CommandText &= "WHERE id =?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Stores the new id on the instance, so the lazy loaders keyed by id work on it afterwards.
    ''' </summary>
    Public Overloads Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    Public Overloads Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Overloads Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim n As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' The id is replaced only when dbTABLAS returns a positive number; otherwise the current
        ' id is kept and returned.
        If n > 0 Then id = n
        Return id
    End Function

    ''' <summary>
    ''' Delegates the delete of this row to dbTABLAS, inside the caller's transaction when one is
    ''' given.
    ''' </summary>
    Public Overloads Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function



End Class
