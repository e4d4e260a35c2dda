' Computes a product's price components from its calculation rows, builds its human-readable code
' from its category chain and coded properties, loads products that belong to combos from MySQL,
' and holds the product's plain fields. ObtenerCalculoHistorico calls itself: gross cost is the
' base, and IVA, profit, freight and financial cost are each worked out from it before PRECIO VTA
' adds them all up. codigoHumano reads a system parameter to choose between vRubroCodigo and
' ArmarCodigoProducto. obtenerCostoMasImpuestos follows the same idea through the product's own
' Obtener methods for a given price list.
Imports modFunciones
Imports modEntities.ClsRecursos.Excepciones
Imports MySql.Data.MySqlClient
Imports modRecursos
Partial Public Class producto

    ''' <summary>
    ''' Returns one component, chosen by tipo, computed only from the rows whose proveedor_id equals
    ''' the argument (0 by default). An unknown tipo returns 0, and so does a known tipo that has no
    ''' rows of its own, except PRECIO VTA. Amounts that come from other components are found by
    ''' calling this method again, so gross cost is computed several times for a single sale price.
    ''' </summary>
    Private Function ObtenerCalculoHistorico(ByVal tipo As String, ByVal LstProductoCalculoEmpresa As List(Of producto_calculo_historico), Optional proveedor_id As Integer = 0) As Decimal
        ' A row for another supplier is ignored. With the default of 0, only rows stored with
        ' proveedor_id 0 count.
        Dim LstProdCalculo = LstProductoCalculoEmpresa.FindAll(Function(x)
                                                                   Return x.proveedor_id = proveedor_id
                                                               End Function)
        Select Case tipo
            Case "COSTO BRUTO"
                ' Without a COSTO BRUTO row the result is 0, and IVA and the percentage part of
                ' freight then come out as 0 too, because both multiply this base.
                If LstProdCalculo.Find(Function(x)
                                           Return x.Tipo_Producto_Calculo.tipo = "COSTO BRUTO"
                                       End Function) IsNot Nothing Then
                    Dim Calculo As Decimal
                    Dim ListaPreciosParaUsarComoBase = LstProdCalculo.FindAll(Function(x)
                                                                                  Return x.Tipo_Producto_Calculo.tipo = "COSTO BRUTO"
                                                                              End Function)
                    ' If there are several COSTO BRUTO rows, their vImportePeso values are added
                    ' to form the base before any discount.
                    Calculo = ListaPreciosParaUsarComoBase.Sum(Function(x)
                                                                   Return x.vImportePeso
                                                               End Function)

                    ' The four discounts compound, each applied to the result of the one before.
                    ' Base 1000 with BONIF1 10 and BONIF2 5 gives 1000*0.90=900, then
                    ' 900*0.95=855. Two BONIF1 rows of 10 and 5 are summed into 15%, giving 850. A
                    ' total of 100 gives 0 and a total above 100 gives a negative value.
                    If LstProdCalculo.Find(Function(x)
                                               Return x.Tipo_Producto_Calculo.tipo = "BONIF1"
                                           End Function) IsNot Nothing Then
                        Dim bonificacion1 = LstProdCalculo.FindAll(Function(x)
                                                                       Return x.Tipo_Producto_Calculo.tipo = "BONIF1"
                                                                   End Function)
                        Dim bonificacion1Importe = bonificacion1.Sum(Function(x)
                                                                         Return x.importe
                                                                     End Function)
                        Calculo = Calculo * (1 - (bonificacion1Importe / 100))
                    End If
                    ' Same step for the second discount level, applied after BONIF1.
                    If LstProdCalculo.Find(Function(x)
                                               Return x.Tipo_Producto_Calculo.tipo = "BONIF2"
                                           End Function) IsNot Nothing Then
                        Dim bonificacion2 = LstProdCalculo.FindAll(Function(x)
                                                                       Return x.Tipo_Producto_Calculo.tipo = "BONIF2"
                                                                   End Function)
                        Dim bonificacion2Importe = bonificacion2.Sum(Function(x)
                                                                         Return x.importe
                                                                     End Function)
                        Calculo = Calculo * (1 - (bonificacion2Importe / 100))
                    End If
                    ' Same step for the third discount level.
                    If LstProdCalculo.Find(Function(x)
                                               Return x.Tipo_Producto_Calculo.tipo = "BONIF3"
                                           End Function) IsNot Nothing Then
                        Dim bonificacion3 = LstProdCalculo.FindAll(Function(x)
                                                                       Return x.Tipo_Producto_Calculo.tipo = "BONIF3"
                                                                   End Function)
                        Dim bonificacion3Importe = bonificacion3.Sum(Function(x)
                                                                         Return x.importe
                                                                     End Function)
                        Calculo = Calculo * (1 - (bonificacion3Importe / 100))
                    End If
                    ' Same step for the fourth and last discount level.
                    If LstProdCalculo.Find(Function(x)
                                               Return x.Tipo_Producto_Calculo.tipo = "BONIF4"
                                           End Function) IsNot Nothing Then
                        Dim bonificacion4 = LstProdCalculo.FindAll(Function(x)
                                                                       Return x.Tipo_Producto_Calculo.tipo = "BONIF4"
                                                                   End Function)
                        Dim bonificacion4Importe = bonificacion4.Sum(Function(x)
                                                                         Return x.importe
                                                                     End Function)
                        Calculo = Calculo * (1 - (bonificacion4Importe / 100))
                    End If
                    ' Not rounded here. Only the PRECIO VTA branch rounds.
                    Return Calculo
                Else
                    Return 0
                End If
            ' IVA is the discounted gross cost times the summed IVA percentages over 100. With
            ' cost 855 and 21%: 855*21/100 = 179.55.
            Case "IVA"
                If LstProdCalculo.Find(Function(x)
                                           Return x.Tipo_Producto_Calculo.tipo = "IVA"
                                       End Function) IsNot Nothing Then
                    ' Nested calls pass the same proveedor_id, so filtering the already-filtered
                    ' list again keeps the same rows.
                    Dim CostoBruto = ObtenerCalculoHistorico("COSTO BRUTO", LstProdCalculo, proveedor_id)
                    Dim ivaporcentaje = LstProdCalculo.FindAll(Function(x)
                                                                   Return x.Tipo_Producto_Calculo.tipo = "IVA"
                                                               End Function).Sum(Function(x)
                                                                                     Return x.importe
                                                                                 End Function)
                    Return CostoBruto * ivaporcentaje / 100
                Else : Return 0
                End If
            ' Profit is a percentage of cost plus IVA plus freight. With 855 + 179.55 + 71.7275
            ' and 30%, the result is 1106.2775*30/100 = 331.88325.
            Case "UTILIDAD"
                If LstProdCalculo.Find(Function(x)
                                           Return x.Tipo_Producto_Calculo.tipo = "UTILIDAD"
                                       End Function) IsNot Nothing Then
                    Dim CostoBruto = ObtenerCalculoHistorico("COSTO BRUTO", LstProdCalculo, proveedor_id)
                    Dim ivaporcentaje = ObtenerCalculoHistorico("IVA", LstProdCalculo, proveedor_id)
                    Dim flete = ObtenerCalculoHistorico("FLETE", LstProdCalculo, proveedor_id)
                    Dim utilidadPorcentaje = LstProdCalculo.FindAll(Function(x)
                                                                        Return x.Tipo_Producto_Calculo.tipo = "UTILIDAD"
                                                                    End Function).Sum(Function(x)
                                                                                          Return x.importe
                                                                                      End Function)
                    Return (CostoBruto + ivaporcentaje + flete) * utilidadPorcentaje / 100
                Else
                    Return 0
                End If
            ' Financial cost is a percentage of cost, IVA, freight and profit together, using the
            ' summed COSTO FINANCIERO percentages.
            Case "COSTO FINANCIERO"
                If LstProdCalculo.Find(Function(x)
                                           Return x.Tipo_Producto_Calculo.tipo = "COSTO FINANCIERO"
                                       End Function) IsNot Nothing Then
                    Dim CostoBruto = ObtenerCalculoHistorico("COSTO BRUTO", LstProdCalculo, proveedor_id)
                    Dim ivaporcentaje = ObtenerCalculoHistorico("IVA", LstProdCalculo, proveedor_id)
                    Dim flete = ObtenerCalculoHistorico("FLETE", LstProdCalculo, proveedor_id)
                    ' Profit is taken from the full list with the default proveedor_id 0. It
                    ' therefore always uses the supplier-0 rows, whichever supplier was asked for.
                    Dim utilidadPorcentaje = ObtenerCalculoHistorico("UTILIDAD", LstProductoCalculoEmpresa)
                    Dim costofinancierofinal = LstProdCalculo.FindAll(Function(x)
                                                                          Return x.Tipo_Producto_Calculo.tipo = "COSTO FINANCIERO"
                                                                      End Function).Sum(Function(x)
                                                                                            Return x.importe
                                                                                        End Function)
                    Return (CostoBruto + ivaporcentaje + flete + utilidadPorcentaje) * costofinancierofinal / 100
                Else
                    Return 0
                End If
            ' Freight can have two parts that are added together: a percentage of cost plus IVA,
            ' and fixed amounts. Both kinds can exist at once.
            Case "FLETE"
                If LstProdCalculo.Find(Function(x)
                                           Return x.Tipo_Producto_Calculo.tipo = "FLETE"
                                       End Function) IsNot Nothing Then
                    Dim fleteImporteFinal As Decimal = 0
                    ' Keeps the Decimal default of 0 when no percentage freight row exists, so the
                    ' final sum still holds.
                    Dim fleteporcentajefinalSinIva As Decimal
                    If LstProdCalculo.Find(Function(x)
                                               Return x.Tipo_Producto_Calculo.tipo = "FLETE" And x.Tipo_Producto_Calculo.formacalculo = "Porcentaje"
                                           End Function) IsNot Nothing Then
                        Dim Costosincalculos = ObtenerCalculoHistorico("COSTO BRUTO", LstProdCalculo, proveedor_id)

                        Dim ivaporcentajeparaflete = ObtenerCalculoHistorico("IVA", LstProdCalculo, proveedor_id)
                        'calculo cuando es porcentaje=========
                        Dim fletefinalporcentajeparticipacion = LstProdCalculo.FindAll(Function(x)
                                                                                           Return x.Tipo_Producto_Calculo.tipo = "FLETE" And x.Tipo_Producto_Calculo.formacalculo = "Porcentaje"
                                                                                       End Function).Sum(Function(x)
                                                                                                             Return x.importe
                                                                                                         End Function)
                        ' With cost 855, IVA 179.55 and 5%, this gives 1034.55*5/100 = 51.7275.
                        fleteporcentajefinalSinIva = (Costosincalculos + ivaporcentajeparaflete) * fletefinalporcentajeparticipacion / 100
                    End If
                    If LstProdCalculo.Find(Function(x)
                                               Return x.Tipo_Producto_Calculo.tipo = "FLETE" And x.Tipo_Producto_Calculo.formacalculo = "Importe"
                                           End Function) IsNot Nothing Then
                        'calculo cuando es importe=============
                        Dim fleteImporte = LstProdCalculo.FindAll(Function(x)
                                                                      Return x.Tipo_Producto_Calculo.tipo = "FLETE" And x.Tipo_Producto_Calculo.formacalculo = "Importe"
                                                                  End Function).Sum(Function(x)
                                                                                        ' Fixed freight uses vImportePeso, the same field as
                                                                                        ' gross cost, not the importe that holds the
                                                                                        ' percentages.
                                                                                        Return x.vImportePeso
                                                                                    End Function)
                        fleteImporteFinal += fleteImporte
                    End If
                    ' With the 51.7275 percentage part and a fixed amount of 20, freight is
                    ' 71.7275.
                    Return fleteporcentajefinalSinIva + fleteImporteFinal
                Else : Return 0
                End If
            ' No existence check here: each part returns 0 by itself when it has no rows. With the
            ' figures above and no financial cost, 855 + 179.55 + 71.7275 + 331.88325 + 0 =
            ' 1438.16075, which rounds to 1438.16.
            Case "PRECIO VTA"
                Dim costoFinal = ObtenerCalculoHistorico("COSTO BRUTO", LstProdCalculo, proveedor_id)
                Dim ivaFinal = ObtenerCalculoHistorico("IVA", LstProdCalculo, proveedor_id)
                ' Like the financial-cost branch, profit comes from the supplier-0 rows of the
                ' full list.
                Dim utilidadFinal = ObtenerCalculoHistorico("UTILIDAD", LstProductoCalculoEmpresa)
                Dim costofinancieroFinal = ObtenerCalculoHistorico("COSTO FINANCIERO", LstProdCalculo, proveedor_id)
                Dim fleteFinal = ObtenerCalculoHistorico("FLETE", LstProdCalculo, proveedor_id)
                Return Math.Round(costoFinal + ivaFinal + fleteFinal + utilidadFinal + costofinancieroFinal, 2)
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Only the parameter value "1" returns the configured code. Any other value, including the
    ''' default "0", builds the code from categories and properties.
    ''' </summary>
    Public Function codigoHumano() As String
        If parametro.GetValor("CODIGO HUMANO CONFIGURADO", "0", "1=Si el código humano se configura por el usuario. 0=El código humano se toma automáticamente según las propiedades y rubros.", ClsEnumerados.Acceso.ALTO, "SISTEMA") = "1" Then
            Return vRubroCodigo
        Else
            Return ArmarCodigoProducto(Me)
        End If
    End Function
    ''' <summary>
    ''' The code is built in this order: parent category codes in RubrosPadres order, then the
    ''' product's own category code, then, for each category in that same order, the coded property
    ''' values sorted by orden. Parents "01" and "05", own "12", and one SELECCION value with code
    ''' "R" give "010512R". Properties whose category is not in the chain add nothing.
    ''' </summary>
    Protected Function ArmarCodigoProducto(ByVal Pro As producto) As String
        ' Starts as Nothing. VB's &= treats Nothing as an empty string, so the first append works.
        Dim codigoArmado As String
        For Each rub In Pro.Rubro.RubrosPadres
            codigoArmado &= rub.cod_bar
        Next
        ' Reads the category of Me, not of Pro. These match when the call comes from codigoHumano,
        ' which passes Me.
        codigoArmado &= Rubro.cod_bar
        ' ToList makes a new list, so adding the product's own category below leaves RubrosPadres
        ' unchanged.
        Dim listaRubros = Pro.Rubro.RubrosPadres.Select(Function(rub)
                                                            Return rub
                                                        End Function).ToList
        listaRubros.Add(Pro.Rubro)
        For Each rub In listaRubros

            For Each pp In Pro.lst_PropiedadProducto.Where(Function(x)
                                                                   Return x.Propiedad.rubro_id = rub.id
                                                               End Function).OrderBy(Function(x)
                                                                                         Return x.Propiedad.orden
                                                                                     End Function).ToList
                ' Properties not marked codifica are skipped. SELECCION properties add the chosen
                ' value's codigo; other types add the raw valor text.
                If pp.Propiedad.codifica Then
                    If pp.Propiedad.tipo = "SELECCION" Then
                        codigoArmado &= pp.Propiedad_valor.codigo
                    Else
                        codigoArmado &= pp.valor
                    End If
                End If
            Next
        Next
        Return codigoArmado
    End Function
    ''' <summary>
    ''' Returns whatever rubro_codigo.get_vCodigo gives for this product. codigoHumano uses it when
    ''' the human code is configured by the user.
    ''' </summary>
    Public ReadOnly Property vRubroCodigo() As String
        Get
            Return rubro_codigo.get_vCodigo(Me)
        End Get
    End Property

    ''' <summary>
    ''' Returns only products joined to combo rows. Because it is an inner join without DISTINCT, a
    ''' product with several combo rows appears once per row. Each filter is a substring match and
    ''' is skipped when its argument is null or empty, so passing all three empty returns every
    ''' combo product.
    ''' </summary>
    Public Shared Function FillListCombos(ByVal desc As String, ByVal cod As String, ByVal codProv As String) As List(Of producto)
        Using cmd As New MySqlCommand
            Dim r As New List(Of producto)
            cmd.CommandText = "SELECT " + CAMPOS + " FROM producto p" + vbCrLf
            cmd.CommandText += " JOIN combo c on c.producto_id = p.id" + vbCrLf
            ' The constant true condition lets every optional filter start with AND, whichever of
            ' them are present.
            cmd.CommandText += " WHERE 1=1" + vbCrLf
            If Not String.IsNullOrEmpty(desc) Then
                cmd.CommandText += " AND p.descripcion LIKE ?desc" + vbCrLf
                ' The wildcards go into the parameter value rather than the SQL text, so the
                ' user's text is sent as a bound value.
                cmd.Parameters.AddWithValue("?desc", "%" & desc & "%")
            End If
            If Not String.IsNullOrEmpty(cod) Then
                cmd.CommandText += " AND p.cod_bar LIKE ?cod" + vbCrLf
                cmd.Parameters.AddWithValue("?cod", "%" & cod & "%")
            End If
            If Not String.IsNullOrEmpty(codProv) Then
                cmd.CommandText += " AND p.cod_bar_proveedor LIKE ?codProv" + vbCrLf
                cmd.Parameters.AddWithValue("?codProv", "%" & codProv & "%")
            End If
            ' Uses the shared session connection. The Using block disposes only the command, not
            ' this connection. The adapter opens and closes the connection itself if it is closed.
            cmd.Connection = ClsVariablesSesion.Instancia.getConn
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            ' CargarLista turns each DataTable row into a producto and adds it to r.
            CargarLista(dt, r)
            FillListCombos = r
        End Using
    End Function
    ''' <summary>
    ''' In-memory flag backed by _seleccionado.
    ''' </summary>
    Public Property vSeleccionado() As Boolean
        Get
            Return _seleccionado
        End Get
        Set(ByVal Value As Boolean)
            _seleccionado = Value
        End Set
    End Property
    ''' <summary>
    ''' Adds gross cost, freight (both percentage and fixed), financial cost and, when the parameter
    ''' is "1" (its default), IVA and the luxury tax, then rounds to 2 decimals. No return type is
    ''' declared, so the Decimal is returned as Object. When the parameter is not "1", ivaFinal and
    ''' sunFinal stay at their Decimal default of 0.
    ''' </summary>
    Public Function obtenerCostoMasImpuestos(ByVal prod As producto, ByVal listaPrecioId As Integer)
        Dim costoFinal = prod.ObtenerCostoBruto(prod.lstProductoCalculo, False, 0, Date.MinValue, listaPrecioId, 0)
        Dim ivaFinal As Decimal
        Dim sunFinal As Decimal
        If parametro.GetValor("FORMULA PRECIO VENTA CON IMPUESTOS", "1", "1=El sistema TIENE en cuenta los impuestos para calcular el precio de venta  " & vbCrLf & "                                                     de un producto. Precio=(Costo+Iva)*Utilidad. 0=No tiene en cuenta. Precio=Costo*Utilidad.") = "1" Then
            ivaFinal = prod.ObtenerIVA(prod.lstProductoCalculo, False, 0, Date.MinValue, listaPrecioId, 0)
            sunFinal = prod.ObtenerSUNTUARIO(prod.lstProductoCalculo, False, 0, Date.MinValue, listaPrecioId, 0)
        End If
        Dim utilidadFinal = prod.ObtenerUtilidad(prod.lstProductoCalculo.FindAll(Function(x)
                                                                                     Return x.proveedor_id = 0 Or x.Tipo_producto_calculo.tipo = "UTILIDAD"
                                                                                 End Function), False, Date.MinValue, listaPrecioId, 0)
        Dim costofinancieroFinal = prod.ObtenerCostoFinanciero(prod.lstProductoCalculo, False, 0, Date.MinValue, listaPrecioId, 0)
        Dim fleteFinal = prod.ObtenerFletePorcentaje(prod.lstProductoCalculo, False, 0, Date.MinValue, listaPrecioId, 0)
        Dim fleteimporte = prod.ObtenerFleteImporte(prod.lstProductoCalculo, True, 0, Date.MinValue, listaPrecioId, 0)
        Return Math.Round(costoFinal + ivaFinal + sunFinal + fleteimporte + fleteFinal + costofinancieroFinal, 2)
    End Function
    ''' <summary>
    ''' Wraps the field __detalles_html. The public detalles_html property reads and writes through
    ''' this property, so both names share one value.
    ''' </summary>
    Public Property _detalles_html() As String
        Get
            Return __detalles_html
        End Get
        Set(ByVal Value As String)
            __detalles_html = Value
        End Set
    End Property
    ''' <summary>
    ''' Plain date backed by _updated_at.
    ''' </summary>
    Public Property updated_at() As Date
        Get
            Return _updated_at
        End Get
        Set(ByVal Value As Date)
            _updated_at = Value
        End Set
    End Property
    ''' <summary>
    ''' Integer identifier backed by _id.
    ''' </summary>
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property
    ''' <summary>
    ''' Plain text backed by _descripcion.
    ''' </summary>
    Public Property descripcion() As String
        Get
            Return _descripcion
        End Get
        Set(ByVal Value As String)
            _descripcion = Value
        End Set
    End Property
    ''' <summary>
    ''' Reading returns v_Marca, while writing stores into _marca, which this getter never reads. A
    ''' value assigned here is therefore not what the next read returns.
    ''' </summary>
    <Obsolete("Usar la propiedad v_Marca que trae la marca de la relacion con la tabla Marca")>
    Public Property marca() As String
        Get
            Return v_Marca
        End Get
        Set(ByVal Value As String)
            _marca = Value
        End Set
    End Property
    ''' <summary>
    ''' Barcode backed by _cod_bar. The code is not built from it: ArmarCodigoProducto reads the
    ''' cod_bar of categories.
    ''' </summary>
    Public Property cod_bar() As String
        Get
            Return _cod_bar
        End Get
        Set(ByVal Value As String)
            _cod_bar = Value
        End Set
    End Property
    ''' <summary>
    ''' Plain backing-field property. FillListCombos filters on the matching column in SQL, not on
    ''' this property.
    ''' </summary>
    <Obsolete("Usar la propiedad vCodBarProveedores que trae el codigo de barras del proveedor")>
    Public Property cod_bar_proveedor() As String
        Get
            Return _cod_bar_proveedor
        End Get
        Set(ByVal Value As String)
            _cod_bar_proveedor = Value
        End Set
    End Property
    ''' <summary>
    ''' Plain text backed by _detalles.
    ''' </summary>
    Public Property detalles() As String
        Get
            Return _detalles
        End Get
        Set(ByVal Value As String)
            _detalles = Value
        End Set
    End Property
    ''' <summary>
    ''' Passes straight through to _detalles_html, so setting either name changes __detalles_html.
    ''' </summary>
    Public Property detalles_html() As String
        Get
            Return _detalles_html
        End Get
        Set(ByVal Value As String)
            _detalles_html = Value
        End Set
    End Property
    ''' <summary>
    ''' Plain backing-field property kept with its Obsolete marker.
    ''' </summary>
    <Obsolete("No se usa mas, proximamente eliminaremos la columna de la base de datos 2015-01-10")>
    Public Property garantia() As Integer
        Get
            Return _garantia
        End Get
        Set(ByVal Value As Integer)
            _garantia = Value
        End Set
    End Property
    ''' <summary>
    ''' Plain text backed by _magnitud.
    ''' </summary>
    Public Property magnitud() As String
        Get
            Return _magnitud
        End Get
        Set(ByVal Value As String)
            _magnitud = Value
        End Set
    End Property
    ''' <summary>
    ''' Plain flag backed by _externo.
    ''' </summary>
    Public Property externo() As Boolean
        Get
            Return _externo
        End Get
        Set(ByVal Value As Boolean)
            _externo = Value
        End Set
    End Property
    ''' <summary>
    ''' Plain text backed by _adicionales.
    ''' </summary>
    Public Property adicionales() As String
        Get
            Return _adicionales
        End Get
        Set(ByVal Value As String)
            _adicionales = Value
        End Set
    End Property
    ''' <summary>
    ''' Plain text backed by _seo_titulo.
    ''' </summary>
    Public Property seo_titulo() As String
        Get
            Return _seo_titulo
        End Get
        Set(ByVal Value As String)
            _seo_titulo = Value
        End Set
    End Property
    ''' <summary>
    ''' Plain text backed by _seo_descripcion.
    ''' </summary>
    Public Property seo_descripcion() As String
        Get
            Return _seo_descripcion
        End Get
        Set(ByVal Value As String)
            _seo_descripcion = Value
        End Set
    End Property
    ''' <summary>
    ''' Plain text backed by _tags.
    ''' </summary>
    Public Property tags() As String
        Get
            Return _tags
        End Get
        Set(ByVal Value As String)
            _tags = Value
        End Set
    End Property
    ''' <summary>
    ''' Integer backed by _rubro_id.
    ''' </summary>
    Public Property rubro_id() As Integer
        Get
            Return _rubro_id
        End Get
        Set(ByVal Value As Integer)
            _rubro_id = Value
        End Set
    End Property
    ''' <summary>
    ''' Integer backed by _marca_id.
    ''' </summary>
    Public Property marca_id() As Integer
        Get
            Return _marca_id
        End Get
        Set(ByVal Value As Integer)
            _marca_id = Value
        End Set
    End Property
    ''' <summary>
    ''' Integer backed by _padre_producto_id.
    ''' </summary>
    Public Property padre_producto_id() As Integer
        Get
            Return _padre_producto_id
        End Get
        Set(ByVal Value As Integer)
            _padre_producto_id = Value
        End Set
    End Property
    ''' <summary>
    ''' Integer backed by _id_web.
    ''' </summary>
    Public Property id_web() As Integer
        Get
            Return _id_web
        End Get
        Set(ByVal Value As Integer)
            _id_web = Value
        End Set
    End Property
    ''' <summary>
    ''' Each field backs the property of the same name without its leading underscore. The double
    ''' underscore on __detalles_html is needed because _detalles_html is already the name of a
    ''' property.
    ''' </summary>
    Private _seleccionado As Boolean
    Private _id As Integer
    Private _descripcion As String
    Private _marca As String
    Private _cod_bar As String
    Private _cod_bar_proveedor As String
    Private _detalles As String
    Private __detalles_html As String
    Private _garantia As Integer
    Private _magnitud As String
    Private _externo As Boolean
    Private _adicionales As String
    Private _rubro_id As Integer
    Private _marca_id As Integer
    Private _padre_producto_id As Integer
    Private _id_web As Integer
    Private _updated_at As Date
    Private _seo_titulo As String
    Private _seo_descripcion As String
    Private _tags As String
End Class
