' Computes one component of a product's cost or price as a Decimal from the product's calculation
' rows; the components are gross cost, taxes, freight, margin, financial cost, sale price and
' wholesale price. ObtenerCalculo resolves the price list, falling back to the configured default.
' It keeps only the rows for the given provider and quote date, plus generic rows, and optionally
' only one currency. If that list depends on another list, it recurses on the parent list and
' applies a percentage. Otherwise it branches on the requested type. Several percentage types
' either return the stored rate when importe is True, or apply it to a base assembled from helper
' calls that receive the already-filtered rows.
Imports MySql.Data.MySqlClient

Partial Public Class producto

    ''' <summary>
    ''' tipo selects the component by its literal name, and an unknown name yields 0. importe = True
    ''' asks for the raw stored value, such as the rate itself, instead of the computed amount. The
    ''' optional arguments default to "any provider", the default date value, the default price list
    ''' and all currencies.
    ''' </summary>
    Private Function ObtenerCalculo(tipo As String, LstProductoCalculoEmpresa As List(Of modEntities.producto_calculo), importe As Boolean, Optional proveedor_id As Integer = 0,
                                    Optional ByVal cotizadoAFecha As DateTime = #12:00:00 AM#,
                                    Optional ByVal idListaPrecio As Integer = 0, Optional ByVal monedaId As Integer = 0) As Decimal
        Dim resultado As Decimal

        ' An id of 0 means "use the default price list", so every later lookup and filter works
        ' with a concrete list id.
        If idListaPrecio = 0 Then
            idListaPrecio = parametro.GetIdListaPrecioDefecto()
        End If

        'Solo si se le paso proveedor proveedor_id y cotizado a fecha
        'Filtro los que corresponden segun proveedor y fecha 
        Dim ListaProductoCalculo = LstProductoCalculoEmpresa.FindAll(Function(x) (x.cotizado_proveedor_id = proveedor_id Or x.cotizado_proveedor_id = 0) And (x.fechacotizacion = cotizadoAFecha Or x.fechacotizacion = "#12:00:00 AM#"))
        'filtro los que corresponden a la moneda
        If monedaId > 0 Then
            ' Once the currency filter is applied, every sum and helper call below sees only rows
            ' of that currency.
            ListaProductoCalculo = ListaProductoCalculo.FindAll(Function(obj) monedaId = obj.moneda_id)
        End If

        ' A fresh instance stands in when the id is not among the loaded price lists, so the
        ' dependency check below can read its properties without a null test.
        Dim listaActual = New lista_precio
        If (ClsEnumerados.Instancia.lstListaPrecio.Exists(Function(obj) obj.id = idListaPrecio)) Then
            listaActual = ClsEnumerados.Instancia.lstListaPrecio.Find(Function(obj) obj.id = idListaPrecio)
        End If
        'Si la lista de depende tiene seteado un valor quiere decir que en realidad depende de alguna otra lista por ello, el calculo se basa en lo obtenido 
        'en la lista de la que depende
        If listaActual.lista_precio_depende_id <> 0 Then
            'Obtengo el valor de la lista de la que depende
            Dim valor As Decimal = ObtenerCalculo(tipo, LstProductoCalculoEmpresa, importe, proveedor_id, cotizadoAFecha, listaActual.ListaPrecioDepende.id, monedaId)

            ' Only the sale price and margin are scaled, with separate percentages. For example, a
            ' parent-list sale price of 200 with porcentaje_depende_producto 10 gives 200 +
            ' 200*10/100 = 220. Every other type is returned exactly as the parent list computed
            ' it.
            Select Case tipo
                Case "PRECIO VTA"
                    resultado = valor + ((valor * listaActual.porcentaje_depende_producto) / 100)
                Case "UTILIDAD"
                    resultado = valor + ((valor * listaActual.porcentaje_depende_trabajo) / 100)
                Case Else
                    resultado = valor
            End Select

            ' Returning here skips the type branches entirely, so a dependent list never uses its
            ' own rows for any component.
            Return resultado
        End If

        Select Case tipo
            Case "COSTO BRUTO"
                Dim costoBruto As Decimal
                Dim bonifPorc1 As Decimal
                Dim bonifPorc2 As Decimal
                Dim bonifPorc3 As Decimal
                Dim bonifPorc4 As Decimal

                ' Each bonus is applied only when the gross cost exists; without a COSTO BRUTO row
                ' the result is 0 no matter what bonuses are stored.
                If ListaProductoCalculo.Find(Function(x) x.Tipo_producto_calculo.tipo = "COSTO BRUTO") Is Nothing = False Then
                    ' Several rows of the same type are added together. The same holds for the
                    ' BONIF percentages, which are summed per level before being applied once.
                    costoBruto = ListaProductoCalculo.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "COSTO BRUTO").Sum(Function(x) x.importe)
                    If ListaProductoCalculo.Find(Function(x) x.Tipo_producto_calculo.tipo = "BONIF1") Is Nothing = False Then
                        bonifPorc1 = ListaProductoCalculo.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "BONIF1").Sum(Function(x) x.porcentaje)
                        ' The bonus levels compound in sequence instead of adding up. For example,
                        ' 100 with BONIF1 10 and BONIF2 5 gives 100*0.90 = 90, then 90*0.95 =
                        ' 85.5, not 85.
                        costoBruto = costoBruto * (1 - (bonifPorc1 / 100))
                    End If
                    If ListaProductoCalculo.Find(Function(x) x.Tipo_producto_calculo.tipo = "BONIF2") Is Nothing = False Then
                        bonifPorc2 = ListaProductoCalculo.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "BONIF2").Sum(Function(x) x.porcentaje)
                        costoBruto = costoBruto * (1 - (bonifPorc2 / 100))
                    End If
                    If ListaProductoCalculo.Find(Function(x) x.Tipo_producto_calculo.tipo = "BONIF3") Is Nothing = False Then
                        bonifPorc3 = ListaProductoCalculo.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "BONIF3").Sum(Function(x) x.porcentaje)
                        costoBruto = costoBruto * (1 - (bonifPorc3 / 100))
                    End If
                    If ListaProductoCalculo.Find(Function(x) x.Tipo_producto_calculo.tipo = "BONIF4") Is Nothing = False Then
                        bonifPorc4 = ListaProductoCalculo.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "BONIF4").Sum(Function(x) x.porcentaje)
                        costoBruto = costoBruto * (1 - (bonifPorc4 / 100))
                    End If

                    resultado = costoBruto
                Else
                    resultado = 0
                End If
            Case "IVA"
                Dim iva As Decimal
                Dim costoBruto As Decimal
                Dim flete As Decimal
                Dim fleteImporte As Decimal

                If ListaProductoCalculo.Find(Function(x) x.Tipo_producto_calculo.tipo = "IVA") Is Nothing = False Then
                    ' The tax rate is read from the importe field of the rows, not from
                    ' porcentaje, and several IVA rows add up to one rate.
                    iva = ListaProductoCalculo.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "IVA").Sum(Function(x) x.importe)
                    If importe = True Then
                        resultado = iva
                    Else
                        costoBruto = ObtenerCostoBruto(ListaProductoCalculo, False, proveedor_id, cotizadoAFecha, idListaPrecio, monedaId)

                        flete = ObtenerFletePorcentaje(ListaProductoCalculo, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)

                        fleteImporte = ObtenerFleteImporte(ListaProductoCalculo, True, proveedor_id, cotizadoAFecha, idListaPrecio, 0)

                        ' The tax applies to gross cost plus both freight values. For example, a
                        ' cost of 100, freight 5 and freight amount 10 at a rate of 21 give
                        ' 115*21/100 = 24.15.
                        resultado = (costoBruto + fleteImporte + flete) * iva / 100

                    End If
                Else
                    resultado = 0
                End If
            Case "SUNTUARIO"
                Dim sun As Decimal
                Dim flete As Decimal
                Dim fleteImporte As Decimal
                Dim costoBruto As Decimal
                If ListaProductoCalculo.Find(Function(x) x.Tipo_producto_calculo.tipo = "SUNTUARIO") Is Nothing = False Then
                    ' The luxury tax follows the same pattern as IVA, with the rate taken from the
                    ' summed importe of the SUNTUARIO rows.
                    sun = ListaProductoCalculo.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "SUNTUARIO").Sum(Function(x) x.importe)

                    If importe = True Then
                        resultado = sun
                    Else
                        costoBruto = ObtenerCostoBruto(ListaProductoCalculo, False, proveedor_id, cotizadoAFecha, idListaPrecio, monedaId)

                        flete = ObtenerFletePorcentaje(ListaProductoCalculo, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)

                        fleteImporte = ObtenerFleteImporte(ListaProductoCalculo, True, proveedor_id, cotizadoAFecha, idListaPrecio, 0)

                        resultado = (costoBruto + fleteImporte + flete) * sun / 100
                    End If
                Else
                    resultado = 0
                End If
            Case "UTILIDAD"
                Dim utilidad As Decimal
                Dim costoBruto As Decimal
                Dim flete As Decimal
                Dim fleteImporte As Decimal
                Dim iva As Decimal
                Dim sun As Decimal

                If ListaProductoCalculo.Find(Function(x) x.Tipo_producto_calculo.tipo = "UTILIDAD") Is Nothing = False Then
                    utilidad = ListaProductoCalculo.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "UTILIDAD").Sum(Function(x) x.importe)
                    If importe = True Then
                        resultado = utilidad
                    Else
                        costoBruto = ObtenerCostoBruto(ListaProductoCalculo, False, proveedor_id, cotizadoAFecha, idListaPrecio, monedaId)

                        Dim valorConfigurado As String
                        ' The setting is read with a default of "1", so taxes are included in the
                        ' margin base unless it is explicitly configured otherwise.
                        valorConfigurado = parametro.GetValor("FORMULA PRECIO VENTA CON IMPUESTOS", "1", "1=El sistema TIENE en cuenta los impuestos para calcular el precio de venta de un producto. Precio=(Costo+Iva)*Utilidad. 0=No tiene en cuenta. Precio=Costo*Utilidad.")
                        ' When the setting is not "1", iva and sun keep their Decimal default of 0
                        ' and simply drop out of the sum below.
                        If valorConfigurado = "1" Then
                            iva = ObtenerIVA(ListaProductoCalculo, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                            sun = ObtenerSUNTUARIO(ListaProductoCalculo, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                        End If

                        flete = ObtenerFletePorcentaje(ListaProductoCalculo, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)

                        fleteImporte = ObtenerFleteImporte(ListaProductoCalculo, True, proveedor_id, cotizadoAFecha, idListaPrecio, 0)

                        ' For example, a cost of 100 with IVA 21, no luxury tax, no freight and a
                        ' margin rate of 30 gives (100+21)*30/100 = 36.3.
                        resultado = (costoBruto + iva + sun + fleteImporte + flete) * (utilidad / 100)
                    End If
                Else
                    resultado = 0
                End If
            Case "COSTO FINANCIERO"
                If ListaProductoCalculo.Find(Function(x) x.Tipo_producto_calculo.tipo = "COSTO FINANCIERO") Is Nothing = False Then
                    Dim costoFinanciero = ListaProductoCalculo.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "COSTO FINANCIERO").Sum(Function(x) x.importe)

                    If importe = True Then
                        resultado = costoFinanciero
                    Else
                        ' The gross cost here is requested with list id 0 rather than
                        ' idListaPrecio.
                        Dim costoBruto = ObtenerCostoBruto(ListaProductoCalculo, False, proveedor_id, cotizadoAFecha, 0, monedaId)
                        Dim iva As Decimal
                        Dim sun As Decimal
                        Dim valorConfigurado As String = parametro.GetValor("FORMULA PRECIO VENTA CON IMPUESTOS", "1", "1=El sistema TIENE en cuenta los impuestos para calcular el precio de venta de un producto. Precio=(Costo+Iva)*Utilidad. 0=No tiene en cuenta. Precio=Costo*Utilidad.")
                        If valorConfigurado = "1" Then
                            iva = ObtenerIVA(ListaProductoCalculo, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                            sun = ObtenerSUNTUARIO(ListaProductoCalculo, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                        End If

                        Dim flete = ObtenerFletePorcentaje(ListaProductoCalculo, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)

                        Dim fleteImporte = ObtenerFleteImporte(ListaProductoCalculo, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                        ' The margin rows are filtered again from the full company list rather
                        ' than the currency-filtered one. Rows of the current price list or of no
                        ' list (0) are kept, so the margin always reflects the list being priced.
                        Dim LstUtilidad = LstProductoCalculoEmpresa.FindAll(Function(x) (x.cotizado_proveedor_id = proveedor_id Or x.cotizado_proveedor_id = 0) And (x.fechacotizacion = cotizadoAFecha Or x.fechacotizacion = "#12:00:00 AM#") And (x.listaprecio_id = idListaPrecio Or x.listaprecio_id = 0))
                        Dim utilidad = ObtenerUtilidad(LstUtilidad, False, cotizadoAFecha, idListaPrecio, 0)

                        ' The financial rate applies to the full price base, margin included. For
                        ' example, a base of 157.3 with rate 2 gives 3.146.
                        resultado = (costoBruto + iva + sun + flete + fleteImporte + utilidad) * (costoFinanciero / 100)
                    End If
                Else
                    resultado = 0
                End If
            Case "FLETE%"
                ' Freight rows come in two forms told apart by formacalculo. This branch reads
                ' only the "Porcentaje" rows, whose summed importe is a rate.
                If ListaProductoCalculo.Find(Function(x) x.Tipo_producto_calculo.tipo = "FLETE" And x.Tipo_producto_calculo.formacalculo = "Porcentaje") Is Nothing = False Then
                    Dim fle = ListaProductoCalculo.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "FLETE" And x.Tipo_producto_calculo.formacalculo = "Porcentaje").Sum(Function(x) x.importe)

                    If importe = True Then
                        resultado = fle
                    Else
                        Dim costoBruto = ObtenerCostoBruto(ListaProductoCalculo, False, proveedor_id, cotizadoAFecha, idListaPrecio, monedaId)
                        ' For example, a gross cost of 85.5 with a freight rate of 5 gives
                        ' 85.5*5/100 = 4.275.
                        resultado = costoBruto * (fle / 100)
                    End If
                Else
                    resultado = 0
                End If
            Case "FLETE$"
                'Si hay flete entonces retorno el importe
                If ListaProductoCalculo.Find(Function(x) x.Tipo_producto_calculo.tipo = "FLETE" And x.Tipo_producto_calculo.formacalculo = "Importe") Is Nothing = False Then

                    'Si se pide en una moneda extranjera, no se deberia sumar los importes porque cada importe esta asociado a una moneda diferente
                    'lo que habria que hacer es pedir por la moneda elegida y de ahi sacar el importe en particular 
                    'si se quiere sumar el valor de los importes lo tendria que hacer en el calculo de la utilidad donde ya se buscan por moneda 
                    'si es distinta a la moneda por defecto
                    If monedaId = 0 Then
                        ' With no currency requested, all fixed freight amounts are added
                        ' regardless of their currencies.
                        Return ListaProductoCalculo.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "FLETE" And x.Tipo_producto_calculo.formacalculo = "Importe").Sum(Function(x) x.importe)
                    Else
                        'Traigo los costos pedidos a la moneda elegida 
                        Dim flete = ListaProductoCalculo.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "FLETE" And x.Tipo_producto_calculo.formacalculo = "Importe").Sum(Function(x) x.importe)
                        ' The currency filter above has already narrowed the rows, so this sum
                        ' covers only amounts in the requested currency. The value leaves through
                        ' the final Return.
                        resultado = flete
                    End If
                Else
                    Return 0
                End If

            ' "PRECIO VTA" is the requested type, while the stored override rows use the type name
            ' "PRECIO VENTA".
            Case "PRECIO VTA"
                ' A stored PRECIO VENTA row overrides the formula. Only the first matching row is
                ' taken, not a sum, preferring a row of the requested price list.
                If TienePrecioVenta(ListaProductoCalculo, idListaPrecio) Then
                    'Existe el campo precio de venta con un valor >= 0
                    resultado = If(ListaProductoCalculo.Find(Function(x) x.Tipo_producto_calculo.tipo = "PRECIO VENTA" AndAlso x.listaprecio_id = idListaPrecio), ListaProductoCalculo.Find(Function(x) x.Tipo_producto_calculo.tipo = "PRECIO VENTA")).importe
                Else
                    'Calculo en base a los resultados obtenidos anteriormente
                    Dim costoBruto As Decimal = ObtenerCostoBruto(ListaProductoCalculo, False, proveedor_id, cotizadoAFecha, idListaPrecio, monedaId)
                    ' These start at 0 so that they drop out of the sum when the tax setting is
                    ' off.
                    Dim iva As Decimal = 0
                    Dim sun As Decimal = 0
                    Dim flete As Decimal
                    Dim fleteImporte As Decimal
                    Dim costoFinanciero As Decimal
                    Dim valorConfigurado As String = parametro.GetValor("FORMULA PRECIO VENTA CON IMPUESTOS", "1", "1=El sistema TIENE en cuenta los impuestos para calcular el precio de venta  
                                                 de un producto. Precio=(Costo+Iva)*Utilidad. 0=No tiene en cuenta. Precio=Costo*Utilidad.")
                    If valorConfigurado = "1" Then
                        iva = ObtenerIVA(ListaProductoCalculo, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                        sun = ObtenerSUNTUARIO(ListaProductoCalculo, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                    End If

                    Dim LstUtilidad = LstProductoCalculoEmpresa.FindAll(Function(x) (x.cotizado_proveedor_id = proveedor_id Or x.cotizado_proveedor_id = 0) And (x.fechacotizacion = cotizadoAFecha Or x.fechacotizacion = "#12:00:00 AM#") And (x.listaprecio_id = idListaPrecio Or x.listaprecio_id = 0))
                    ' The margin is computed first because it decides whether a formula price
                    ' exists at all. Financial cost and freight are fetched only when it is
                    ' positive.
                    Dim utilidad = ObtenerUtilidad(LstUtilidad, False, cotizadoAFecha, idListaPrecio, 0)

                    'Si la utilidad esta cargada con un valor > 0
                    If utilidad > 0 Then
                        ' Here the financial cost is requested with importe False, so it is an
                        ' amount computed on its own base, not a rate.
                        costoFinanciero = ObtenerCostoFinanciero(ListaProductoCalculo, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                        flete = ObtenerFletePorcentaje(ListaProductoCalculo, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                        fleteImporte = ObtenerFleteImporte(ListaProductoCalculo, True, proveedor_id, cotizadoAFecha, idListaPrecio, 0)

                        'fleteImporte se lo toma en la formula de la suma para que se multiplique por la moneda elegida del precio de venta
                        resultado = Math.Round(
                            costoBruto +
                            iva +
                            sun +
                            fleteImporte +
                            flete +
                            utilidad +
                            costoFinanciero,
                        2)


                    Else
                        'si llego aca no hay forma de calcular los que el precio de venta depende de utilidad 
                        'por lo tanto retorna el valor predeterminado 
                        resultado = 0
                    End If

                End If

                ' The sale price returns early and never reaches the shared Return at the end.
                Return resultado
            Case "MAYORISTA"
                'Si existe retorno el importe
                If TieneMayorista(ListaProductoCalculo) Then
                    ' Only the first MAYORISTA row's amount is returned, with no summing, unlike
                    ' the cost and tax rows.
                    Return ListaProductoCalculo.Find(Function(x) x.Tipo_producto_calculo.tipo = "MAYORISTA").importe
                Else
                    Return 0
                End If
            Case Else
                ' Any type name not listed above, including a misspelled one, yields 0 rather than
                ' an error.
                Return 0
        End Select

        ' This is reached by the branches that only assign resultado: gross cost, taxes, margin,
        ' financial cost, freight percentage, and fixed freight in a specific currency.
        Return resultado

    End Function
End Class
