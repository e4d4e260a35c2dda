' Computes one part of a product's price from its producto_calculo rows, chosen by a type string:
' gross cost after stacked discounts, VAT, luxury tax, freight, margin, financial cost, wholesale
' price or final sale price. The rows are first narrowed to the supplier and quote date, or to
' generic rows, and optionally to one currency; then the rows of the requested type are summed. A
' percentage part returns either the raw summed rate or, when an amount is wanted, that rate
' applied to a base built from other parts fetched through the ObtenerX helpers. A price list that
' depends on another list takes that list's result and marks it up.
Imports MySql.Data.MySqlClient
Partial Public Class producto
    ''' <summary>
    ''' The importe flag picks between the stored figure (True, the summed rate or amount as
    ''' entered) and a computed amount (False) for IVA, SUNTUARIO, UTILIDAD, COSTO FINANCIERO and
    ''' FLETE%. COSTO BRUTO, FLETE$, PRECIO VTA and MAYORISTA ignore it.
    ''' </summary>
    Private Function ObtenerCalculo(tipo As String, LstProductoCalculoEmpresa As List(Of producto_calculo), importe As Boolean, Optional proveedor_id As Integer = 0, Optional cotizadoAFecha As Date = Nothing, Optional idListaPrecio As Integer = 0, Optional monedaId As Integer = 0) As Decimal
        If idListaPrecio = 0 Then idListaPrecio = parametro.GetIdListaPrecioDefecto()
        ' Keeps rows for the exact supplier and quote date, plus generic rows that have no
        ' supplier, no date and no price list. The first branch does not look at lista_precio_id,
        ' so supplier rows of every list pass. With the default arguments, any row with supplier 0
        ' and no date passes, whatever its list.
        Dim LstProductoCalculoPorMoneda = LstProductoCalculoEmpresa.FindAll(Function(x) ((x.proveedor_id = proveedor_id AndAlso x.cotizado_a_fecha = cotizadoAFecha) OrElse (x.proveedor_id = 0 AndAlso x.cotizado_a_fecha = Nothing _
                                                                                  AndAlso x.lista_precio_id = 0))) '0=Todas las lista de precio
        ' A currency id of 0 or less skips this filter, so rows in every currency are summed
        ' together.
        If monedaId > 0 Then
            LstProductoCalculoPorMoneda = LstProductoCalculoPorMoneda.FindAll(Function(x) x.moneda_id = monedaId)   'Si el producto tiene items filtrados, valores = 0. Ej.: FLETE hasta X fecha.
        End If

        Dim lp As New lista_precio
        ' If the id is not among the loaded price lists, lp stays the fresh instance created
        ' above.
        If ClsEnumerados.Instancia.lstListaPrecio.Exists(Function(x) x.id = idListaPrecio) Then
            lp = ClsEnumerados.Instancia.lstListaPrecio.Find(Function(x) x.id = idListaPrecio)
        End If
        If lp.lista_precio_depende_id <> 0 Then
            ' The recursion gets the unfiltered company list and the same arguments, changing only
            ' the list to the one this list depends on. It repeats down the chain until it reaches
            ' a list with no parent.
            Dim PrecioVtaPrecio = Me.ObtenerCalculo(tipo, LstProductoCalculoEmpresa, importe, proveedor_id, cotizadoAFecha, lp.ListaPrecioDepende.id, monedaId)
            Select Case tipo
                Case "PRECIO VTA"
                    Dim PorcentajePrecio = lp.vPorcentajeDependeProducto(Me.marca_id, Me.rubro_id)
                    ' The markup is rounded to 2 decimals away from zero. For example, a parent
                    ' price of 100 with 12.345% gives 112.345, which becomes 112.35, where
                    ' banker's rounding would give 112.34.
                    Return Math.Round(PrecioVtaPrecio + (PrecioVtaPrecio * PorcentajePrecio / 100), 2, MidpointRounding.AwayFromZero)
                Case "UTILIDAD"
                    ' Unlike the sale price, the dependent margin is not rounded.
                    Return PrecioVtaPrecio + (PrecioVtaPrecio * lp.porcentaje_depende_trabajo / 100)
                Case Else
                    ' Every other type is taken unchanged from the parent list.
                    Return PrecioVtaPrecio
            End Select
        End If


        Select Case tipo
            Case "COSTO BRUTO"
                If LstProductoCalculoPorMoneda.Find(Function(x) x.Tipo_producto_calculo.tipo = "COSTO BRUTO") IsNot Nothing Then
                    ' Several COSTO BRUTO rows are added together before any discount is applied.
                    Dim CostoBruto = LstProductoCalculoPorMoneda.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "COSTO BRUTO").Sum(Function(x) x.importe)

                    ' Each discount level compounds on the cost already discounted. For example,
                    ' 1000 with BONIF1 10 and BONIF2 5 gives 1000 × 0.90 = 900, then 900 × 0.95 =
                    ' 855. The rates of one level are summed first, so two BONIF1 rows of 5 act as
                    ' a single 10.
                    If LstProductoCalculoPorMoneda.Find(Function(x) x.Tipo_producto_calculo.tipo = "BONIF1") IsNot Nothing Then
                        Dim bonif1 = LstProductoCalculoPorMoneda.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "BONIF1").Sum(Function(x) x.importe)
                        CostoBruto = CostoBruto * (1 - (bonif1 / 100))
                    End If
                    If LstProductoCalculoPorMoneda.Find(Function(x) x.Tipo_producto_calculo.tipo = "BONIF2") IsNot Nothing Then
                        Dim bonif2 = LstProductoCalculoPorMoneda.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "BONIF2").Sum(Function(x) x.importe)
                        CostoBruto = CostoBruto * (1 - (bonif2 / 100))
                    End If
                    If LstProductoCalculoPorMoneda.Find(Function(x) x.Tipo_producto_calculo.tipo = "BONIF3") IsNot Nothing Then
                        Dim bonif3 = LstProductoCalculoPorMoneda.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "BONIF3").Sum(Function(x) x.importe)
                        CostoBruto = CostoBruto * (1 - (bonif3 / 100))
                    End If
                    If LstProductoCalculoPorMoneda.Find(Function(x) x.Tipo_producto_calculo.tipo = "BONIF4") IsNot Nothing Then
                        Dim bonif4 = LstProductoCalculoPorMoneda.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "BONIF4").Sum(Function(x) x.importe)
                        CostoBruto = CostoBruto * (1 - (bonif4 / 100))
                    End If
                    Return CostoBruto
                End If
                ' With no gross cost row the result is 0, which zeroes every amount computed on a
                ' base built from it.
                Return 0
            Case "IVA"
                If LstProductoCalculoPorMoneda.Find(Function(x) x.Tipo_producto_calculo.tipo = "IVA") IsNot Nothing Then
                    Dim iva = LstProductoCalculoPorMoneda.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "IVA").Sum(Function(x) x.importe)
                    Dim porcentaje_iva As Decimal
                    ' As an amount, VAT is taken on gross cost plus both freights. For example,
                    ' 855 plus 45 fixed freight at 21% gives 900 × 0.21 = 189. With importe True,
                    ' the summed rate itself (21) is returned.
                    If importe = False Then
                        Dim cbruto = ObtenerCostoBruto(LstProductoCalculoPorMoneda, False, proveedor_id, cotizadoAFecha, idListaPrecio, monedaId)
                        Dim porcentaje_flete As Decimal = ObtenerFletePorcentaje(LstProductoCalculoPorMoneda, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                        Dim importe_flete As Decimal = ObtenerFleteImporte(LstProductoCalculoPorMoneda, True, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                        porcentaje_iva = ((cbruto + importe_flete + porcentaje_flete) * iva / 100)

                    Else
                        porcentaje_iva = iva
                    End If
                    Return porcentaje_iva
                End If
                Return 0
            Case "SUNTUARIO"
                If LstProductoCalculoPorMoneda.Find(Function(x) x.Tipo_producto_calculo.tipo = "SUNTUARIO") IsNot Nothing Then
                    Dim suntuario = LstProductoCalculoPorMoneda.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "SUNTUARIO").Sum(Function(x) x.importe)
                    Dim porcentaje_suntuario As Decimal
                    ' Same base as VAT, gross cost plus both freights, so the luxury tax is not
                    ' compounded on VAT.
                    If importe = False Then
                        Dim cbruto = ObtenerCostoBruto(LstProductoCalculoPorMoneda, False, proveedor_id, cotizadoAFecha, idListaPrecio, monedaId)
                        Dim porcentaje_flete As Decimal = ObtenerFletePorcentaje(LstProductoCalculoPorMoneda, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                        Dim importe_flete As Decimal = ObtenerFleteImporte(LstProductoCalculoPorMoneda, True, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                        porcentaje_suntuario = ((cbruto + importe_flete + porcentaje_flete) * suntuario / 100)
                    Else
                        porcentaje_suntuario = suntuario
                    End If
                    Return porcentaje_suntuario
                End If
                Return 0
            Case "UTILIDAD"
                If LstProductoCalculoPorMoneda.Find(Function(x) x.Tipo_producto_calculo.tipo = "UTILIDAD") IsNot Nothing Then
                    Dim utilidad = LstProductoCalculoPorMoneda.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "UTILIDAD").Sum(Function(x) x.importe)
                    Dim porcentaje_utilidad As Decimal = 0
                    If importe = False Then
                        Dim cbruto As Decimal = ObtenerCostoBruto(LstProductoCalculoPorMoneda, False, proveedor_id, cotizadoAFecha, idListaPrecio, monedaId)
                        Dim iva As Decimal = 0
                        Dim suntuario As Decimal = 0
                        ' Taxes enter the margin base only when this parameter reads "1". For
                        ' example, 855 + 189 VAT + 45 freight = 1089, and a 30% margin gives
                        ' 326.70; with the parameter at "0" the base is 900 and the margin is 270.
                        If parametro.GetValor("FORMULA PRECIO VENTA CON IMPUESTOS", "1", "1=El sistema TIENE en cuenta los impuestos para calcular el precio de venta de un producto. Precio=(Costo+Iva)*Utilidad. 0=No tiene en cuenta. Precio=Costo*Utilidad.") = "1" Then
                            iva = ObtenerIVA(LstProductoCalculoPorMoneda, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                            suntuario = ObtenerSUNTUARIO(LstProductoCalculoPorMoneda, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0) 'tiene suntuario
                        End If
                        Dim porcentaje_flete As Decimal = ObtenerFletePorcentaje(LstProductoCalculoPorMoneda, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                        Dim importe_flete As Decimal = ObtenerFleteImporte(LstProductoCalculoPorMoneda, True, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                        porcentaje_utilidad = (cbruto + iva + suntuario + importe_flete + porcentaje_flete) * (utilidad / 100)
                    Else
                        porcentaje_utilidad = utilidad
                    End If
                    Return porcentaje_utilidad
                End If
                Return 0
            Case "COSTO FINANCIERO"  'el costo financiero se calcula sobre cbruto, iva, suntuario, flete y utilidad
                If LstProductoCalculoPorMoneda.Find(Function(x) x.Tipo_producto_calculo.tipo = "COSTO FINANCIERO") IsNot Nothing Then
                    Dim costoFinanciero = LstProductoCalculoPorMoneda.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "COSTO FINANCIERO").Sum(Function(x) x.importe)
                    Dim porcentaje_financiero As Decimal = 0
                    If importe = False Then
                        ' Gross cost here is requested with price list 0 rather than
                        ' idListaPrecio.
                        Dim cbruto As Decimal = ObtenerCostoBruto(LstProductoCalculoPorMoneda, False, proveedor_id, cotizadoAFecha, 0, monedaId)
                        Dim iva As Decimal = 0
                        Dim suntuario As Decimal = 0
                        If parametro.GetValor("FORMULA PRECIO VENTA CON IMPUESTOS", "1", "1=El sistema TIENE en cuenta los impuestos para calcular el precio de venta de un producto. Precio=(Costo+Iva)*Utilidad. 0=No tiene en cuenta. Precio=Costo*Utilidad.") = "1" Then
                            iva = ObtenerIVA(LstProductoCalculoPorMoneda, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                            suntuario = ObtenerSUNTUARIO(LstProductoCalculoPorMoneda, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                        End If
                        Dim porcentaje_flete As Decimal = ObtenerFletePorcentaje(LstProductoCalculoPorMoneda, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                        Dim importe_flete As Decimal = ObtenerFleteImporte(LstProductoCalculoPorMoneda, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                        ' This FindAll works on the full company list and keeps only rows with no
                        ' price list and the same quote date, so the supplier and currency filters
                        ' do not reach the margin used in the base.
                        Dim LstProductoCalculoEmpresa_SinLista = LstProductoCalculoEmpresa.FindAll(Function(x) x.lista_precio_id = 0 AndAlso x.cotizado_a_fecha = cotizadoAFecha) 'utilidad  valor Fijo, no dependiente de lista de precio, info de formulario, guardada en producto_calculo 
                        Dim porcentaje_ganancia As Decimal = ObtenerUtilidad(LstProductoCalculoEmpresa_SinLista, False, cotizadoAFecha, 0, 0)
                        ' The financial cost is applied to everything before it, margin included.
                        ' For example, (1089 + 326.70) × 2% = 28.314.
                        porcentaje_financiero = (cbruto + iva + suntuario + porcentaje_flete + importe_flete + porcentaje_ganancia) * (costoFinanciero / 100)
                    Else
                        porcentaje_financiero = costoFinanciero
                    End If
                    Return porcentaje_financiero
                End If
                Return 0
            Case "FLETE%"
                If LstProductoCalculoPorMoneda.Find(Function(x) x.Tipo_producto_calculo.tipo = "FLETE" And x.Tipo_producto_calculo.formacalculo = "Porcentaje") IsNot Nothing Then
                    Dim flete_porcentaje = LstProductoCalculoPorMoneda.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "FLETE" And x.Tipo_producto_calculo.formacalculo = "Porcentaje").Sum(Function(x) x.importe)
                    Dim porcentaje_flete As Decimal = 0
                    If importe = False Then
                        Dim cbruto As Decimal = ObtenerCostoBruto(LstProductoCalculoPorMoneda, False, proveedor_id, cotizadoAFecha, idListaPrecio, monedaId)


                        ' Percentage freight is applied to gross cost only, so 855 at 5% gives
                        ' 42.75.
                        porcentaje_flete = cbruto * (flete_porcentaje / 100)
                    Else
                        porcentaje_flete = flete_porcentaje
                    End If
                    Return porcentaje_flete
                End If
                Return 0
            Case "FLETE$"
                If LstProductoCalculoPorMoneda.Find(Function(x) x.Tipo_producto_calculo.tipo = "FLETE" And x.Tipo_producto_calculo.formacalculo = "Importe") IsNot Nothing Then

                    ' The rows were already narrowed by currency above, so both branches sum the
                    ' same fixed freight rows. If no fixed freight row exists, the Select is left
                    ' without a Return and the function returns the Decimal default, 0.
                    If monedaId = 0 Then 'no se especifica moneda
                        Return LstProductoCalculoPorMoneda.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "FLETE" And x.Tipo_producto_calculo.formacalculo = "Importe").Sum(Function(x) x.importe)
                    Else
                        Return LstProductoCalculoPorMoneda.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "FLETE" And x.Tipo_producto_calculo.formacalculo = "Importe").Sum(Function(x) x.importe)
                    End If
                End If
            Case "PRECIO VTA" 'el valor final 
                ' A stored sale price for the list replaces the computed one. Only the first
                ' PRECIO VENTA row of that list counts.
                If TienePrecioVenta(LstProductoCalculoPorMoneda, idListaPrecio) Then
                    ' If no PRECIO VENTA row belongs to idListaPrecio, the first PRECIO VENTA row
                    ' of any list is used instead.
                    Return If(LstProductoCalculoPorMoneda.Find(Function(x) x.Tipo_producto_calculo.tipo = "PRECIO VENTA" AndAlso x.lista_precio_id = idListaPrecio), LstProductoCalculoPorMoneda.Find(Function(x) x.Tipo_producto_calculo.tipo = "PRECIO VENTA")).importe
                End If
                Dim cbrutoAux = ObtenerCostoBruto(LstProductoCalculoPorMoneda, False, proveedor_id, cotizadoAFecha, idListaPrecio, monedaId)
                Dim IvaAux As Decimal = 0
                Dim SuntuarioAux As Decimal = 0
                If parametro.GetValor("FORMULA PRECIO VENTA CON IMPUESTOS", "1", "1=El sistema TIENE en cuenta los impuestos para calcular el precio de venta  
                                                 de un producto. Precio=(Costo+Iva)*Utilidad. 0=No tiene en cuenta. Precio=Costo*Utilidad.") = "1" Then
                    IvaAux = ObtenerIVA(LstProductoCalculoPorMoneda, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0) 'monto si lleva iva
                    SuntuarioAux = ObtenerSUNTUARIO(LstProductoCalculoPorMoneda, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                End If

                ' This FindAll narrows only by price list 0; it does not narrow by supplier, date
                ' or currency.
                Dim LstProductoCalculoPorMoneda_SinLista = LstProductoCalculoEmpresa.FindAll(Function(x) x.lista_precio_id = 0) 'utilidad  valor Fijo, no dependiente de lista de precio, info de formulario, guardada en producto_calculo 
                Dim porcentaje_utilidad = ObtenerUtilidad(LstProductoCalculoPorMoneda_SinLista, False, cotizadoAFecha, idListaPrecio, 0)
                ' A product without a positive margin gets a sale price of 0, not a price at cost.
                If (porcentaje_utilidad <= 0) Then Return 0
                Dim porcentaje_financiero = ObtenerCostoFinanciero(LstProductoCalculoPorMoneda, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                Dim porcentaje_flete As Decimal = ObtenerFletePorcentaje(LstProductoCalculoPorMoneda, False, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                Dim importe_flete As Decimal = ObtenerFleteImporte(LstProductoCalculoPorMoneda, True, proveedor_id, cotizadoAFecha, idListaPrecio, 0)
                ' All parts are summed and rounded to 2 decimals with Math.Round's default
                ' banker's rounding, unlike the away-from-zero rounding used for dependent lists.
                ' With the figures above, 855 + 189 + 0 + 45 + 0 + 326.70 + 28.314 = 1444.014,
                ' which becomes 1444.01.
                Return Math.Round(cbrutoAux + IvaAux + SuntuarioAux + importe_flete + porcentaje_flete + porcentaje_utilidad + porcentaje_financiero, 2)
            Case "MAYORISTA"
                If TieneMayorista(LstProductoCalculoPorMoneda) Then
                    ' Only the first MAYORISTA row is returned; further rows are not summed as
                    ' they are for the other parts.
                    Return LstProductoCalculoPorMoneda.Find(Function(x) x.Tipo_producto_calculo.tipo = "MAYORISTA").importe
                Else
                    Return 0
                End If

            Case Else
                ' Any type string not listed above, including a misspelled one, yields 0 rather
                ' than an error.
                Return 0
        End Select
    End Function

End Class
