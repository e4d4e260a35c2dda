' Works out a product's sale price and related price components. The client-facing methods take a
' base price from ObtenerCalculo or the product's price properties, pick at most one active
' promotion line (tied to a client category, or a generic one from
' promocion_linea.FindPromoGenerica), subtract it as a percentage or a fixed amount, and round to
' whole units when the PRECIO_REDONDO parameter is 1. A historical price is rebuilt by copying
' stored calculation rows into a temporary producto and pricing that with ObtenerPrecioVta. The
' other members are thin wrappers that pass a calculation-type key to ObtenerCalculo, plus checks
' on whether the calculation rows define a sale or wholesale price.
Partial Public Class producto

    ''' <summary>
    ''' With no Cliente (Nothing) the default price list is used. Only the client's first category
    ''' picks the price type, and "PRECIO VTA" is used when that category has no price type.
    ''' </summary>
    Public Function ObtenerPrecioVtaCliente(ByVal listProdCalculoEmrpesa As List(Of producto_calculo), ByVal Cliente As cliente) As Decimal
        Dim PrecioIncluido As Decimal = 0
        Dim Precio As Decimal
        Dim clientecategoriaid As Integer = 0
        Dim TipoCliente = Nothing
        If Cliente IsNot Nothing AndAlso Cliente.lst_ClienteClienteCat.Any Then
            clientecategoriaid = Cliente.lst_ClienteClienteCat.First.Cliente_categoria.id
            TipoCliente = (From tpc In ClsEnumerados.Instancia.lstTipoProductoCalculo Where tpc.clientes_categoria_id = clientecategoriaid).Select(Function(tpc) tpc).ToList.FirstOrDefault()
        End If
        ' A mapped calculation type with id 0 or below is handled the same as no mapping.
        If TipoCliente IsNot Nothing AndAlso TipoCliente.id > 0 Then
            ' The arguments follow ObtenerCalculo's order as the wrappers below use it: type key,
            ' rows, importe flag True, proveedor 0, Date.MinValue as the quote date, the client's
            ' price list, and moneda 0.
            Precio = Me.ObtenerCalculo(TipoCliente.tipo, listProdCalculoEmrpesa, True, 0, Date.MinValue, If(Cliente Is Nothing, 0, Cliente.lista_precio_id), 0)
        Else
            ' Cliente can be Nothing on this path, so the price list argument falls back to 0.
            Precio = ObtenerCalculo("PRECIO VTA", listProdCalculoEmrpesa, True, 0, Date.MinValue, If(Cliente Is Nothing, 0, Cliente.lista_precio_id), 0)
        End If

        Dim PromocionLinea As promocion_linea = Nothing

        ' Only lines whose promotion reports vPromocionActiva are kept. The generic lookup further
        ' down runs only when this list is empty, so a product with active but non-matching
        ' promotions gets no generic discount.
        Dim PromocionesLineas As List(Of promocion_linea) = Me.lst_Promocion_linea.FindAll(Function(x) x.Promocion.vPromocionActiva)

        ' A new promocion_linea is the starting value when the loop below finds no match. Whether
        ' it then discounts anything depends on the id > 0 check further down.
        PromocionLinea = New promocion_linea()

        If PromocionesLineas.Any Then
            'aqui ponemos una promocion de cliente
            For Each promo In PromocionesLineas
                ' Promotions with cliente_categoria_id 0 are skipped in this loop, so they never
                ' discount this price.
                If promo.Promocion.cliente_categoria_id > 0 Then
                    If Cliente IsNot Nothing Then
                        If Cliente.lst_ClienteClienteCat.Where(Function(cp) cp.Cliente_categoria.id = promo.Promocion.cliente_categoria_id).Count > 0 Then
                            ' The loop does not stop at a match, so when several promotions fit,
                            ' the last one in lst_Promocion_linea wins.
                            PromocionLinea = promo
                        End If
                    Else
                        ' With no client, any active promotion that is bound to a category is
                        ' accepted.
                        PromocionLinea = promo
                    End If
                End If
            Next
        ElseIf clientecategoriaid > 0 Then
            ' Generic promotions are looked up only for the client's first category, which is the
            ' same id used to pick the price type.
            PromocionesLineas = promocion_linea.FindPromoGenerica(New List(Of Integer) From {clientecategoriaid})
            PromocionLinea = PromocionesLineas.FirstOrDefault()
        Else
            PromocionLinea = Nothing
        End If

        If PromocionLinea IsNot Nothing AndAlso PromocionLinea.id > 0 Then
            If PromocionLinea.tipo = "PORCENTAJE" Then
                ' The percent discount is rounded to 4 decimals. For example, Precio 200 with
                ' descuento 15 gives 200 × 0.85 = 170.0000.
                PrecioIncluido = Math.Round(Precio * (1 - PromocionLinea.descuento / 100), 4)
            Else
                ' Any tipo other than PORCENTAJE subtracts descuento as a fixed amount, without
                ' the 4-decimal rounding. For example, 200 − 15 = 185.
                PrecioIncluido = Precio - PromocionLinea.descuento
            End If
        Else
            PrecioIncluido = Precio
        End If
        ' CBool converts the parameter string: the default "0" becomes False and "1" becomes True.
        If CBool(parametro.GetValor("PRECIO_REDONDO", "0", "Indica si los precios seran redondeados 1=SI 0=NO")) Then
            ' Math.Round with 0 digits uses banker's rounding, so 170.5 becomes 170 and 171.5
            ' becomes 172.
            PrecioIncluido = Math.Round(PrecioIncluido, 0)
        End If

        Return PrecioIncluido
    End Function

    ''' <summary>
    ''' Prices the product for a category id, with no client object. The base is vPrecioMayoristaPc,
    ''' or vPrecioVta when that is 0. A base of 0 or less returns 0 with no promotion or rounding
    ''' applied. The discount and rounding rules match ObtenerPrecioVtaCliente.
    ''' </summary>
    Public Function ObtenerPrecioVtaByCategoriaCliente(ByVal clienteCatId As Integer) As Decimal
        Dim PrecioIncluido As Decimal = 0
        Dim Precio = Me.vPrecioMayoristaPc()
        If Precio = 0 Then
            Precio = Me.vPrecioVta
        End If

        If Precio > 0 Then
            Dim PromocionLinea As promocion_linea = Nothing

            Dim PromocionesLineas As List(Of promocion_linea) = Me.lst_Promocion_linea.FindAll(Function(x) x.Promocion.vPromocionActiva)

            PromocionLinea = New promocion_linea()

            If PromocionesLineas.Any Then
                ' Unlike ObtenerPrecioVtaCliente, only the first active promotion line is
                ' examined. If it does not fit the category, no other active line is tried and no
                ' generic lookup happens.
                Dim promo = PromocionesLineas.First()
                If promo.Promocion.cliente_categoria_id > 0 Then
                    ' A clienteCatId of 0 accepts the first promotion whenever that promotion is
                    ' bound to a category.
                    If clienteCatId > 0 Then
                        If promo.Promocion.cliente_categoria_id = clienteCatId Then
                            PromocionLinea = promo
                        End If
                    Else
                        PromocionLinea = promo
                    End If
                End If
            ElseIf clienteCatId > 0 Then
                ' This generic search is reached only when the product has no active promotion
                ' lines at all.
                PromocionesLineas = promocion_linea.FindPromoGenerica(New List(Of Integer) From {clienteCatId})
                PromocionLinea = PromocionesLineas.FirstOrDefault()
            Else
                PromocionLinea = Nothing
            End If

            If PromocionLinea IsNot Nothing AndAlso PromocionLinea.id > 0 Then
                If PromocionLinea.tipo = "PORCENTAJE" Then
                    PrecioIncluido = Math.Round(Precio * (1 - PromocionLinea.descuento / 100), 4)
                Else
                    PrecioIncluido = Precio - PromocionLinea.descuento
                End If
            Else
                PrecioIncluido = Precio
            End If
            If CBool(parametro.GetValor("PRECIO_REDONDO", "0", "Indica si los precios seran redondeados 1=SI 0=NO")) Then
                PrecioIncluido = Math.Round(PrecioIncluido, 0)
            End If
        Else
            PrecioIncluido = 0
        End If

        Return PrecioIncluido
    End Function

    ''' <summary>
    ''' Recomputes a past sale price from stored calculation rows. The first row of each of six
    ''' types is copied into a temporary producto, and that product is priced with ObtenerPrecioVta
    ''' for idListaPrecio. An empty lstPCH returns 0.
    ''' </summary>
    Public Function ObtenerPrecioFinalHistorico(ByVal lstPCH As List(Of producto_calculo_historico), ByVal idListaPrecio As Integer) As Decimal
        Dim PrecioIncluido As Decimal = 0
        If lstPCH.Any Then
            ' prod only carries the copied rows into ObtenerPrecioVta. It is neither saved nor
            ' returned.
            Dim prod As New producto
            'COSTOBRUTO
            Dim pch_CostoBruto As producto_calculo_historico = lstPCH.Find(Function(x) x.Tipo_Producto_Calculo.tipo = "COSTO BRUTO")
            ' Each List.Find here and in the search above keeps only the first row of its type, so
            ' duplicate history rows of one type are ignored. Rows of any type not searched for
            ' are never copied.
            Dim pch_Iva As producto_calculo_historico = lstPCH.Find(Function(x) x.Tipo_Producto_Calculo.tipo = "IVA")
            Dim pch_utilidad As producto_calculo_historico = lstPCH.Find(Function(x) x.Tipo_Producto_Calculo.tipo = "UTILIDAD")
            Dim pch_precioventa As producto_calculo_historico = lstPCH.Find(Function(x) x.Tipo_Producto_Calculo.tipo = "PRECIO VENTA")
            ' FLETE rows are split by formacalculo, so an "Importe" row and a "Porcentaje" row can
            ' both be copied.
            Dim pch_fleteImporte As producto_calculo_historico = lstPCH.Find(Function(x) x.Tipo_Producto_Calculo.tipo = "FLETE" AndAlso x.Tipo_Producto_Calculo.formacalculo = "Importe")
            Dim pch_fletePorcentaje As producto_calculo_historico = lstPCH.Find(Function(x) x.Tipo_Producto_Calculo.tipo = "FLETE" AndAlso x.Tipo_Producto_Calculo.formacalculo = "Porcentaje")

            Dim pch As New producto_calculo
            If pch_CostoBruto IsNot Nothing Then
                ' Each copy keeps the type, importe, currency and price list from the history row.
                ' Its empresa_id comes from the current session's company, not from the row.
                pch = New producto_calculo With {.tipo_producto_calculo_id = pch_CostoBruto.tipo_producto_calculo_id,
                               .importe = pch_CostoBruto.importe,
                               .moneda_id = pch_CostoBruto.moneda_id,
                               .empresa_id = ClsVariablesSesion.Instancia.Empresa.id,
                               .lista_precio_id = pch_CostoBruto.lista_precio_id}
                ' A row whose type id is 0 or less is dropped instead of added.
                If pch.tipo_producto_calculo_id > 0 Then
                    prod.lstProductoCalculo.Add(pch)
                End If
            End If
            If pch_Iva IsNot Nothing Then
                pch = New producto_calculo With {.tipo_producto_calculo_id = pch_Iva.tipo_producto_calculo_id,
                              .importe = pch_Iva.importe,
                              .moneda_id = pch_Iva.moneda_id,
                              .empresa_id = ClsVariablesSesion.Instancia.Empresa.id,
                               .lista_precio_id = pch_Iva.lista_precio_id}
                If pch.tipo_producto_calculo_id > 0 Then
                    prod.lstProductoCalculo.Add(pch)
                End If
            End If
            If pch_utilidad IsNot Nothing Then
                pch = New producto_calculo With {.tipo_producto_calculo_id = pch_utilidad.tipo_producto_calculo_id,
                               .importe = pch_utilidad.importe,
                               .moneda_id = pch_utilidad.moneda_id,
                               .empresa_id = ClsVariablesSesion.Instancia.Empresa.id,
                               .lista_precio_id = pch_utilidad.lista_precio_id}
                If pch.tipo_producto_calculo_id > 0 Then
                    prod.lstProductoCalculo.Add(pch)
                End If
            End If
            If pch_precioventa IsNot Nothing Then
                pch = New producto_calculo With {.tipo_producto_calculo_id = pch_precioventa.tipo_producto_calculo_id,
                                               .importe = pch_precioventa.importe,
                                               .moneda_id = pch_precioventa.moneda_id,
                                               .empresa_id = ClsVariablesSesion.Instancia.Empresa.id,
                                               .lista_precio_id = pch_precioventa.lista_precio_id}
                If pch.tipo_producto_calculo_id > 0 Then
                    prod.lstProductoCalculo.Add(pch)
                End If
            End If
            If pch_fleteImporte IsNot Nothing Then
                pch = New producto_calculo With {.tipo_producto_calculo_id = pch_fleteImporte.tipo_producto_calculo_id,
                               .importe = pch_fleteImporte.importe,
                               .moneda_id = pch_fleteImporte.moneda_id,
                               .empresa_id = ClsVariablesSesion.Instancia.Empresa.id,
                               .lista_precio_id = pch_fleteImporte.lista_precio_id}
                If pch.tipo_producto_calculo_id > 0 Then
                    prod.lstProductoCalculo.Add(pch)
                End If
            End If
            If pch_fletePorcentaje IsNot Nothing Then
                pch = New producto_calculo With {.tipo_producto_calculo_id = pch_fletePorcentaje.tipo_producto_calculo_id,
                               .importe = pch_fletePorcentaje.importe,
                               .moneda_id = pch_fletePorcentaje.moneda_id,
                               .empresa_id = ClsVariablesSesion.Instancia.Empresa.id,
                               .lista_precio_id = pch_fletePorcentaje.lista_precio_id}
                If pch.tipo_producto_calculo_id > 0 Then
                    prod.lstProductoCalculo.Add(pch)
                End If
            End If
            ' Only the first row's producto_id is used, whatever the other rows hold.
            prod.id = lstPCH.First.producto_id
            PrecioIncluido = prod.ObtenerPrecioVta(prod.lstProductoCalculo, False, 0, idListaPrecio)
        Else
            PrecioIncluido = 0
        End If

        Return PrecioIncluido
    End Function

    ''' <summary>
    ''' Returns the lines whose aplicable_a equals aplicable exactly and whose promotion's
    ''' cliente_categoria_id equals the given id. Passing 0 selects only promotions with category 0,
    ''' not all of them. Inactive promotions are not filtered out.
    ''' </summary>
    Public Function getLstPromocionLinea(ByVal aplicable As String, ByVal cliente_categoria_id_opcional As Integer) As List(Of promocion_linea)
        Dim lstProm As New List(Of promocion_linea)
        Return Me.lst_Promocion_linea.FindAll(Function(lpl) lpl.aplicable_a = aplicable).FindAll(Function(lpl) lpl.Promocion.cliente_categoria_id = cliente_categoria_id_opcional)
    End Function

    ''' <summary>
    ''' Applies a promotion line chosen by the caller to the PRECIO VTA price, built from this
    ''' product's own lstProductoCalculo and the client's price list. Cliente is dereferenced, so it
    ''' must not be Nothing. Unlike ObtenerPrecioVtaCliente, the percent result is not rounded to 4
    ''' decimals and PRECIO_REDONDO is not applied.
    ''' </summary>
    Public Function getPrecioVentaParaCLiente(ByVal PromocionLinea As promocion_linea, ByVal Cliente As cliente) As Decimal
        Dim PrecioSinInc As Decimal = 0
        Dim PrecioIncluido As Decimal = 0


        ' The string is converted to a Date. Day and month are both 1, so it gives the same
        ' minimum date the other methods pass whichever order is read.
        PrecioSinInc = Me.ObtenerCalculo("PRECIO VTA", Me.lstProductoCalculo, True, 0, "01-01-0001 00:00:00", Cliente.lista_precio_id, 0)

        'verificar promocion Lineas
        If PromocionLinea IsNot Nothing AndAlso PromocionLinea.id > 0 Then
            If PromocionLinea.tipo = "PORCENTAJE" Then

                PrecioIncluido = PrecioSinInc * (1 - PromocionLinea.descuento / 100)
            Else
                PrecioIncluido = PrecioSinInc - PromocionLinea.descuento
            End If
        Else
            PrecioIncluido = PrecioSinInc
        End If
        Return PrecioIncluido
    End Function

    ''' <summary>
    ''' Each Obtener* wrapper from here on only fixes the calculation-type key passed to
    ''' ObtenerCalculo. ObtenerUtilidad takes no proveedor_id and always passes 0. The default
    ''' #12:00:00 AM# is 1 January of year 1, the same as Date.MinValue.
    ''' </summary>
    Public Function ObtenerUtilidad(ByVal listProdCalculoEmrpesa As List(Of producto_calculo), ByVal importe As Boolean, Optional ByVal cotizadoAFecha As Date = #12:00:00 AM#, Optional ByVal idListaPrecio As Integer = 0, Optional ByVal monedaId As Integer = 0) As Decimal
        Return Me.ObtenerCalculo("UTILIDAD", listProdCalculoEmrpesa, importe, 0, cotizadoAFecha, idListaPrecio, monedaId)
    End Function

    Public Function ObtenerIVA(ByVal listProdCalculoEmrpesa As List(Of producto_calculo), ByVal importe As Boolean, Optional ByVal proveedor_id As Integer = 0, Optional ByVal cotizadoAFecha As Date = #12:00:00 AM#, Optional ByVal idListaPrecio As Integer = 0, Optional ByVal monedaId As Integer = 0) As Decimal
        Return Me.ObtenerCalculo("IVA", listProdCalculoEmrpesa, importe, proveedor_id, cotizadoAFecha, idListaPrecio, monedaId)
    End Function

    Public Function ObtenerSUNTUARIO(ByVal listProdCalculoEmrpesa As List(Of producto_calculo), ByVal importe As Boolean, Optional ByVal proveedor_id As Integer = 0, Optional ByVal cotizadoAFecha As Date = #12:00:00 AM#, Optional ByVal idListaPrecio As Integer = 0, Optional ByVal monedaId As Integer = 0) As Decimal
        Return Me.ObtenerCalculo("SUNTUARIO", listProdCalculoEmrpesa, importe, proveedor_id, cotizadoAFecha, idListaPrecio, monedaId)
    End Function

    Public Function ObtenerCostoFinanciero(ByVal listProdCalculoEmrpesa As List(Of producto_calculo), ByVal importe As Boolean, Optional ByVal proveedor_id As Integer = 0, Optional ByVal cotizadoAFecha As Date = #12:00:00 AM#, Optional ByVal idListaPrecio As Integer = 0, Optional ByVal monedaId As Integer = 0) As Decimal
        Return Me.ObtenerCalculo("COSTO FINANCIERO", listProdCalculoEmrpesa, importe, proveedor_id, cotizadoAFecha, idListaPrecio, monedaId)
    End Function

    Public Function ObtenerFletePorcentaje(ByVal listProdCalculoEmrpesa As List(Of producto_calculo), ByVal importe As Boolean, Optional ByVal proveedor_id As Integer = 0, Optional ByVal cotizadoAFecha As Date = #12:00:00 AM#, Optional ByVal idListaPrecio As Integer = 0, Optional ByVal monedaId As Integer = 0) As Decimal
        ' ObtenerCalculo receives "FLETE%" here and "FLETE$" below, whereas
        ' ObtenerPrecioFinalHistorico matches the type name "FLETE" together with formacalculo.
        Return Me.ObtenerCalculo("FLETE%", listProdCalculoEmrpesa, importe, proveedor_id, cotizadoAFecha, idListaPrecio, monedaId)
    End Function

    Public Function ObtenerFleteImporte(ByVal listProdCalculoEmrpesa As List(Of producto_calculo), ByVal importe As Boolean, Optional ByVal proveedor_id As Integer = 0, Optional ByVal cotizadoAFecha As Date = #12:00:00 AM#, Optional ByVal idListaPrecio As Integer = 0, Optional ByVal monedaId As Integer = 0) As Decimal
        Return Me.ObtenerCalculo("FLETE$", listProdCalculoEmrpesa, importe, proveedor_id, cotizadoAFecha, idListaPrecio, monedaId)
    End Function

    ''' <summary>
    ''' Checks against the product's own listaPrecioId.
    ''' </summary>
    Public Function TienePrecioVenta(ByVal ListaProductoCalculoEmpresa As List(Of producto_calculo)) As Boolean
        Return Me.TienePrecioVenta(ListaProductoCalculoEmpresa, Me.listaPrecioId)
    End Function

    ''' <summary>
    ''' The first row flagged define_precio decides. When a price list is given, that row must be of
    ''' type PRECIO VENTA and belong to listaPrecioId. When the list id is 0 or less, the row's type
    ''' alone decides. If that first row has another type while a list is given, no Return runs and
    ''' the function ends with the Boolean default, False. With no define_precio row, any PRECIO
    ''' VENTA row with importe above 0 is enough.
    ''' </summary>
    Public Function TienePrecioVenta(ByVal ListaProductoCalculoEmpresa As List(Of producto_calculo), ByVal listaPrecioId As Integer) As Boolean
        Dim PrecioVenta As Boolean = False

        'En la ListaProductoCalculoEmpresa debo encontrar si el producto Necesita precio de venta, para eso, verifica el profuctioCalculoLinea.definePrecio
        If listaPrecioId > 0 Then
            'verifica en la lista, si requiere Configuracion de precio de venra
            If ListaProductoCalculoEmpresa.Exists(Function(x) x.define_precio) Then
                'en la lista de productos calculos, si el tipo de calculo si es PRECIO VENTA, veifica si el producto esta ligado a la lista de precio
                If ListaProductoCalculoEmpresa.Find(Function(x) x.define_precio).Tipo_producto_calculo.tipo = "PRECIO VENTA" Then
                    ' For example, a first define_precio row on list 3 with listaPrecioId 3 gives
                    ' True, while listaPrecioId 5 gives False.
                    If ListaProductoCalculoEmpresa.Find(Function(x) x.define_precio).lista_precio_id = listaPrecioId Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Else
                ' In this branch the list id is not compared. A lone PRECIO VENTA row with importe
                ' 0 gives False.
                If ListaProductoCalculoEmpresa.Exists(Function(x) x.Tipo_producto_calculo.tipo = "PRECIO VENTA" AndAlso x.importe > 0) Then
                    Return True
                Else
                    Return False
                End If
            End If
        Else
            If ListaProductoCalculoEmpresa.Exists(Function(x) x.define_precio) Then
                If ListaProductoCalculoEmpresa.Find(Function(x) x.define_precio).Tipo_producto_calculo.tipo = "PRECIO VENTA" Then
                    Return True
                Else
                    Return False
                End If
            Else
                If ListaProductoCalculoEmpresa.Exists(Function(x) x.Tipo_producto_calculo.tipo = "PRECIO VENTA" AndAlso x.importe > 0) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End If

    End Function

    Public Function TieneMayorista(ByVal listaProductoCalculoEmpresa As List(Of producto_calculo)) As Boolean
        ' Only the first MAYORISTA row is checked. A later row with importe above 0 does not count
        ' when the first row's importe is 0.
        If listaProductoCalculoEmpresa.Find(Function(x) x.Tipo_producto_calculo.tipo = "MAYORISTA") IsNot Nothing AndAlso listaProductoCalculoEmpresa.Find(Function(x) x.Tipo_producto_calculo.tipo = "MAYORISTA").importe > 0 Then
            Return True
        End If
        Return False
    End Function

End Class
