' Adds pricing helpers to the partial producto class: it rebuilds a sale price from historical
' calculation records, filters promotion lines and applies a promotion discount, reads single
' calculation components, and checks whether a calculation list defines a sale price or a
' wholesale amount. Most helpers delegate to ObtenerCalculo or ObtenerPrecioVta, passing a type
' key string and a producto_calculo list. Records are matched by the tipo text of their
' Tipo_producto_calculo. ObtenerPrecioFinalHistorico first turns producto_calculo_historico
' records into a temporary producto's lstProductoCalculo, so the price logic receives
' producto_calculo items. The company id comes from the session singleton ClsVariablesSesion.
Imports System.ComponentModel.DataAnnotations
Partial Public Class producto

    ''' <summary>
    ''' Recomputes a sale price from stored historical components by copying them into a throwaway
    ''' producto and running the normal ObtenerPrecioVta path on them, so the price follows the same
    ''' rules as a live product.
    ''' </summary>
    Public Function ObtenerPrecioFinalHistorico(lstPCH As List(Of producto_calculo_historico), idListaPrecio As Integer) As Decimal
        ' An empty list returns Nothing, which as a Decimal is 0, so callers cannot tell "no
        ' history" from a zero price.
        If lstPCH.Any Then
            Dim productoTemporal As New producto
            ' Find keeps only the first record of each type, so duplicates are ignored. Record
            ' types other than these six, such as SUNTUARIO or COSTO FINANCIERO, are not carried
            ' into the recalculation.
            Dim pchCBrutoHistorico As producto_calculo_historico = lstPCH.Find(Function(x) x.Tipo_Producto_Calculo.tipo = "COSTO BRUTO")
            Dim pchIVAHistorico As producto_calculo_historico = lstPCH.Find(Function(x) x.Tipo_Producto_Calculo.tipo = "IVA")
            Dim pchUtilidadHistorico As producto_calculo_historico = lstPCH.Find(Function(x) x.Tipo_Producto_Calculo.tipo = "UTILIDAD")
            Dim pchPrecioVentaHistorico As producto_calculo_historico = lstPCH.Find(Function(x) x.Tipo_Producto_Calculo.tipo = "PRECIO VENTA")

            ' Freight is looked up twice and split by formacalculo, so a fixed amount and a
            ' percentage freight can both be present and both get copied.
            Dim pchFleteImporteHistorico As producto_calculo_historico = lstPCH.Find(Function(x) x.Tipo_Producto_Calculo.tipo = "FLETE" AndAlso x.Tipo_Producto_Calculo.formacalculo = "Importe")
            Dim pchFletePorcentajeHistorico As producto_calculo_historico = lstPCH.Find(Function(x) x.Tipo_Producto_Calculo.tipo = "FLETE" AndAlso x.Tipo_Producto_Calculo.formacalculo = "Porcentaje")

            Dim pc As New producto_calculo

            If Not IsNothing(pchCBrutoHistorico) Then
                ' Only the type, amount, currency and price list are copied from history;
                ' empresa_id is taken from the current session company, not from the historical
                ' record.
                pc = New producto_calculo With {
                    .tipo_producto_calculo_id = pchCBrutoHistorico.tipo_producto_calculo_id,
                    .importe = pchCBrutoHistorico.importe,
                    .moneda_id = pchCBrutoHistorico.moneda_id,
                    .empresa_id = ClsVariablesSesion.Instancia.Empresa.id,
                    .lista_precio_id = pchCBrutoHistorico.lista_precio_id
                }
                ' A copied record whose type id is 0 or negative is dropped instead of being added
                ' to the calculation list.
                If pc.tipo_producto_calculo_id > 0 Then
                    productoTemporal.lstProductoCalculo.Add(pc)
                End If
            End If

            If Not IsNothing(pchIVAHistorico) Then
                pc = New producto_calculo With {
                    .tipo_producto_calculo_id = pchIVAHistorico.tipo_producto_calculo_id,
                    .importe = pchIVAHistorico.importe,
                    .moneda_id = pchIVAHistorico.moneda_id,
                    .empresa_id = ClsVariablesSesion.Instancia.Empresa.id,
                    .lista_precio_id = pchIVAHistorico.lista_precio_id
                }
                If pc.tipo_producto_calculo_id > 0 Then
                    productoTemporal.lstProductoCalculo.Add(pc)
                End If
            End If

            If Not IsNothing(pchUtilidadHistorico) Then
                pc = New producto_calculo With {
                    .tipo_producto_calculo_id = pchUtilidadHistorico.tipo_producto_calculo_id,
                    .importe = pchUtilidadHistorico.importe,
                    .moneda_id = pchUtilidadHistorico.moneda_id,
                    .empresa_id = ClsVariablesSesion.Instancia.Empresa.id,
                    .lista_precio_id = pchUtilidadHistorico.lista_precio_id
                }
                If pc.tipo_producto_calculo_id > 0 Then
                    productoTemporal.lstProductoCalculo.Add(pc)
                End If
            End If

            If Not IsNothing(pchPrecioVentaHistorico) Then
                pc = New producto_calculo With {
                    .tipo_producto_calculo_id = pchPrecioVentaHistorico.tipo_producto_calculo_id,
                    .importe = pchPrecioVentaHistorico.importe,
                    .moneda_id = pchPrecioVentaHistorico.moneda_id,
                    .empresa_id = ClsVariablesSesion.Instancia.Empresa.id,
                    .lista_precio_id = pchPrecioVentaHistorico.lista_precio_id
                }
                If pc.tipo_producto_calculo_id > 0 Then
                    productoTemporal.lstProductoCalculo.Add(pc)
                End If
            End If

            If Not IsNothing(pchFleteImporteHistorico) Then
                pc = New producto_calculo With {
                    .tipo_producto_calculo_id = pchFleteImporteHistorico.tipo_producto_calculo_id,
                    .importe = pchFleteImporteHistorico.importe,
                    .moneda_id = pchFleteImporteHistorico.moneda_id,
                    .empresa_id = ClsVariablesSesion.Instancia.Empresa.id,
                    .lista_precio_id = pchFleteImporteHistorico.lista_precio_id
                }
                If pc.tipo_producto_calculo_id > 0 Then
                    productoTemporal.lstProductoCalculo.Add(pc)
                End If
            End If

            If Not IsNothing(pchFletePorcentajeHistorico) Then
                pc = New producto_calculo With {
                    .tipo_producto_calculo_id = pchFletePorcentajeHistorico.tipo_producto_calculo_id,
                    .importe = pchFletePorcentajeHistorico.importe,
                    .moneda_id = pchFletePorcentajeHistorico.moneda_id,
                    .empresa_id = ClsVariablesSesion.Instancia.Empresa.id,
                    .lista_precio_id = pchFletePorcentajeHistorico.lista_precio_id
                }
                If pc.tipo_producto_calculo_id > 0 Then
                    productoTemporal.lstProductoCalculo.Add(pc)
                End If
            End If

            ' The product id is taken from the first historical record, whatever the other records
            ' hold, so ObtenerPrecioVta can resolve product-specific data.
            productoTemporal.id = lstPCH.First.producto_id

            ' The temporary list is passed explicitly, with False and 0 for the second and third
            ' arguments, and with the caller's price list id.
            Return productoTemporal.ObtenerPrecioVta(productoTemporal.lstProductoCalculo, False, 0, idListaPrecio)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns the promotion lines of this product that apply to the given target and customer
    ''' category. The two FindAll passes act as an AND of both filters, and an empty source list
    ''' yields an empty result.
    ''' </summary>
    Public Function getLstPromocionLinea(aplicable As String, cliente_categoria_id_opcional As Integer) As List(Of promocion_linea)
        Dim lst As New List(Of promocion_linea)
        ' Or evaluates both sides, with no short-circuit. A line is kept when it targets the
        ' ClsPromocionesTipoConfig.Cliente value or the caller's aplicable value.
        lst = lst_Promocion_linea.FindAll(Function(x) x.aplica_a = ClsPromocionesTipoConfig.Cliente Or x.aplica_a = aplicable)
        ' Among those, lines whose aplica_a equals Nothing pass regardless of category, and the
        ' rest must match cliente_categoria_id_opcional exactly.
        lst = lst.FindAll(Function(x) x.aplica_a = Nothing Or x.cliente_categoria_id = cliente_categoria_id_opcional)
        Return lst

    End Function

    ''' <summary>
    ''' Applies one promotion line to the customer's list price. A null or unsaved promotion (id 0
    ''' or less) leaves the base price unchanged.
    ''' </summary>
    Public Function getPrecioVentaParaCLiente(PromocionLinea As promocion_linea, Cliente As cliente) As Decimal
        Dim precio_base As Decimal = 0
        Dim precio_con_descuento As Decimal = 0
        ' The base price comes from ObtenerCalculo using this instance's calculation list and the
        ' customer's price list, with True as the importe flag.
        precio_base = ObtenerCalculo("PRECIO VTA", Me.lstProductoCalculo, True, 0, Nothing, Cliente.lista_precio_id, 0)
        If PromocionLinea IsNot Nothing AndAlso PromocionLinea.id > 0 Then


            ' Any tipo other than "PORCENTAJE" is treated as a fixed amount. For example, base 200
            ' with descuento 15 gives 200 × 0.85 = 170 as a percentage, or 200 − 15 = 185 as an
            ' amount.
            If PromocionLinea.tipo = "PORCENTAJE" Then
                precio_con_descuento = precio_base * (1 - (PromocionLinea.descuento / 100))
            Else
                'es importe
                precio_con_descuento = precio_base - PromocionLinea.descuento
            End If
        Else
            'no hay promocion
            precio_con_descuento = precio_base
        End If
        ' The result is not bounded: an amount discount of 15 on a base of 10 returns −5.
        Return precio_con_descuento
    End Function


    ''' <summary>
    ''' This and the following Obtener methods are thin wrappers that differ only in the type key
    ''' handed to ObtenerCalculo. Optional ids default to 0, and cotizadoAFecha defaults to
    ''' Date.MinValue.
    ''' </summary>
    Public Function ObtenerUtilidad(listProdCalculoEmrpesa As List(Of producto_calculo), importe As Boolean, Optional cotizadoAFecha As Date = Nothing,
                                    Optional idListaPrecio As Integer = Nothing, Optional monedaId As Integer = 0) As Decimal

        ' UTILIDAD always passes proveedor 0, because this wrapper takes no supplier parameter.
        Return ObtenerCalculo("UTILIDAD", listProdCalculoEmrpesa, importe, 0, cotizadoAFecha, idListaPrecio, monedaId)
    End Function
    Public Function ObtenerIVA(listProdCalculoEmrpesa As List(Of producto_calculo), importe As Boolean, Optional proveedor_id As Integer = 0, Optional cotizadoAFecha As Date = Nothing,
                               Optional idListaPrecio As Integer = Nothing, Optional monedaId As Integer = 0) As Decimal
        Return ObtenerCalculo("IVA", listProdCalculoEmrpesa, importe, proveedor_id, cotizadoAFecha, idListaPrecio, monedaId)
    End Function

    Public Function ObtenerSUNTUARIO(listProdCalculoEmrpesa As List(Of producto_calculo), importe As Boolean, Optional proveedor_id As Integer = 0, Optional cotizadoAFecha As Date = Nothing,
                                     Optional idListaPrecio As Integer = Nothing, Optional monedaId As Integer = 0) As Decimal
        Return ObtenerCalculo("SUNTUARIO", listProdCalculoEmrpesa, importe, proveedor_id, cotizadoAFecha, idListaPrecio, monedaId)
    End Function

    Public Function ObtenerCostoFinanciero(listProdCalculoEmrpesa As List(Of producto_calculo), importe As Boolean, Optional proveedor_id As Integer = 0, Optional cotizadoAFecha As Date = Nothing,
                                           Optional idListaPrecio As Integer = Nothing, Optional monedaId As Integer = 0) As Decimal
        Return ObtenerCalculo("COSTO FINANCIERO", listProdCalculoEmrpesa, importe, proveedor_id, cotizadoAFecha, idListaPrecio, monedaId)
    End Function
    Public Function ObtenerFletePorcentaje(listProdCalculoEmrpesa As List(Of producto_calculo), importe As Boolean, Optional proveedor_id As Integer = 0, Optional cotizadoAFecha As Date = Nothing,
                                           Optional idListaPrecio As Integer = Nothing, Optional monedaId As Integer = 0) As Decimal
        ' Percentage freight uses the key "FLETE%", while the amount variant below uses "FLETE$".
        ' ObtenerCalculo distinguishes them by these strings.
        Return ObtenerCalculo("FLETE%", listProdCalculoEmrpesa, importe, proveedor_id, cotizadoAFecha, idListaPrecio, monedaId)
    End Function
    Public Function ObtenerFleteImporte(listProdCalculoEmrpesa As List(Of producto_calculo), importe As Boolean, Optional proveedor_id As Integer = 0, Optional cotizadoAFecha As Date = Nothing,
                                        Optional idListaPrecio As Integer = Nothing, Optional monedaId As Integer = 0) As Decimal
        Return ObtenerCalculo("FLETE$", listProdCalculoEmrpesa, importe, proveedor_id, cotizadoAFecha, idListaPrecio, monedaId)
    End Function
    Public Function TienePrecioVenta(ListaProductoCalculoEmpresa As List(Of producto_calculo)) As Boolean
        ' Uses the instance's own listaPrecioId as the price list to check against.
        Return TienePrecioVenta(ListaProductoCalculoEmpresa, listaPrecioId)
    End Function
    ''' <summary>
    ''' Decides whether the list yields a sale price. If any record is flagged define_precio, that
    ''' flag decides the answer; otherwise any PRECIO VENTA with a positive amount counts.
    ''' </summary>
    Public Function TienePrecioVenta(ListaProductoCalculoEmpresa As List(Of producto_calculo), listaPrecioId As Integer) As Boolean
        ' A positive list id also requires the defining record to belong to that price list. A
        ' value of 0 or less skips the list check.
        If listaPrecioId > 0 Then
            If ListaProductoCalculoEmpresa.Exists(Function(x) x.define_precio = True) Then
                ' Only the first record with define_precio is inspected. For example, if that
                ' first record is UTILIDAD, the result is False even when a PRECIO VENTA record
                ' with an amount exists.
                If ListaProductoCalculoEmpresa.Find(Function(x) x.define_precio = True).Tipo_producto_calculo.tipo = "PRECIO VENTA" _
                   AndAlso ListaProductoCalculoEmpresa.Find(Function(x) x.define_precio = True).lista_precio_id = listaPrecioId Then
                    Return True
                Else
                    Return False
                End If
            Else
                ' With no defining record, a PRECIO VENTA on any price list counts here, even
                ' though a list id was given.
                If ListaProductoCalculoEmpresa.Exists(Function(x) x.Tipo_producto_calculo.tipo = "PRECIO VENTA" AndAlso x.importe > 0) Then
                    Return True
                Else
                    Return False
                End If
            End If
        Else
            ' Same decision as above, without comparing price lists.
            If ListaProductoCalculoEmpresa.Exists(Function(x) x.define_precio = True) Then
                If ListaProductoCalculoEmpresa.Find(Function(x) x.define_precio = True).Tipo_producto_calculo.tipo = "PRECIO VENTA" Then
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

    ''' <summary>
    ''' Returns True when the first MAYORISTA record has a positive amount.
    ''' </summary>
    Public Function TieneMayorista(listaProductoCalculoEmpresa As List(Of producto_calculo)) As Boolean
        ' AndAlso stops before reading importe when no record exists. Only the first MAYORISTA
        ' record is checked, so a later one with an amount is ignored.
        If listaProductoCalculoEmpresa.Find(Function(x) x.Tipo_producto_calculo.tipo = "MAYORISTA") IsNot Nothing _
            AndAlso listaProductoCalculoEmpresa.Find(Function(x) x.Tipo_producto_calculo.tipo = "MAYORISTA").importe > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
