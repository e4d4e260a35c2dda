''' <summary>
''' The ground the stock tests stand on: a company with one branch, a sector and two depots, the
''' movement states that put an item in (INGRESO) and take it out (EGRESO), and the price component
''' types. Rows are named with this run's mark, so other tests' rows do not count.
''' </summary>
Public Module StockDatos
    ''' <summary>
    ''' A time of day to the millisecond, taken once per run and added to the names of the rows this
    ''' run creates, so its queries can be told apart from rows of other runs.
    ''' </summary>
    Public ReadOnly Sello As String = "S" & Now.ToString("HHmmssfff")
    ''' <summary>
    ''' Set by the first call to Cn and reused by every later test of the run; Nothing means the
    ''' fixture is not yet built.
    ''' </summary>
    Public LaEmpresa As empresa
    Public LaSucursal As sucursal
    Public Depo1 As deposito
    Public Depo2 As deposito
    Public Ingreso As movimiento_estado
    Public Egreso As movimiento_estado
    ''' <summary>
    ''' Price component types already saved in this run, keyed by tipo followed by forma, e.g. IVA
    ''' and Porcentaje give the key IVAPorcentaje.
    ''' </summary>
    Private ReadOnly _tipos As New Dictionary(Of String, tipo_producto_calculo)

    ''' <summary>The session's connection, with this company and branch as the session's.</summary>
    Public Function Cn() As MySqlConnection
        Dim c = Sesion.Conn()
        ' The fixture is built once; every other module field is set in this same block, so
        ' testing LaEmpresa alone is enough.
        If LaEmpresa Is Nothing Then
            LaEmpresa = New empresa With {.nombre = "Empresa " & Sello}
            LaEmpresa.Insert(c)
            LaSucursal = New sucursal With {.nombre = "Sucursal " & Sello, .empresa_id = LaEmpresa.id, .activa = True}
            LaSucursal.Insert(c)
            ' The sector is written in SQL, and LAST_INSERT_ID in the same command gives its key.
            Dim sectorId = CInt(Escalar("INSERT INTO sector (nombre, sucursal_id, tipo) VALUES (?n, ?s, 'VENTA'); SELECT LAST_INSERT_ID()", "?n", "Sector " & Sello, "?s", LaSucursal.id))
            Depo1 = New deposito With {.nombre = "D1 " & Sello, .sucursal_id = LaSucursal.id, .sector_id = sectorId}
            Depo1.Insert(c)
            Depo2 = New deposito With {.nombre = "D2 " & Sello, .sucursal_id = LaSucursal.id, .sector_id = sectorId}
            Depo2.Insert(c)
            ' The movement states are written by Fila and only their ids are kept; tests compare
            ' movimiento_estado_id with these.
            Ingreso = New movimiento_estado With {.id = Fila("movimiento_estado", "nombre", "ALTA " & Sello, "efecto", "INGRESO")}
            Egreso = New movimiento_estado With {.id = Fila("movimiento_estado", "nombre", "BAJA " & Sello, "efecto", "EGRESO")}
        End If
        ' Set on every call, not just the first, because other tests may have put another company
        ' or branch in the session.
        ClsVariablesSesion.Instancia.Empresa = LaEmpresa
        ClsVariablesSesion.Instancia.Sucursal = LaSucursal
        Return c
    End Function

    ''' <summary>
    ''' Arguments come in name, value pairs, so their count must be even; each pair becomes one
    ''' parameter.
    ''' </summary>
    Public Function Escalar(sql As String, ParamArray nombresValores() As Object) As Object
        ' Each call takes the connection from Sesion.Conn, which activates the station again when
        ' its credential no longer connects.
        Using cmd As New MySqlCommand(sql, Sesion.Conn())
            For i = 0 To nombresValores.Length - 1 Step 2
                cmd.Parameters.AddWithValue(CStr(nombresValores(i)), nombresValores(i + 1))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Writes a row in SQL (column, value, column, value...), for the tables whose class has no
    ''' insert of its own, and gives the key the table generates.
    ''' </summary>
    Public Function Fila(tabla As String, ParamArray columnasValores() As Object) As Integer
        Dim columnas As New List(Of String), args As New List(Of Object)
        For i = 0 To columnasValores.Length - 1 Step 2
            columnas.Add(CStr(columnasValores(i)))
            ' The parameter number is the args count halved before adding: empty gives ?p0, after
            ' one pair (two items) ?p1, matching the column's position.
            args.AddRange({"?p" & args.Count \ 2, columnasValores(i + 1)})
        Next
        ' Table and column names go into the text as given and only the values are bound, in
        ' column order; with no pairs the column and value lists are empty, as in
        ' Fila("calendario").
        Return CInt(Escalar("INSERT INTO " & tabla & " (" & String.Join(", ", columnas) & ") VALUES (" &
                            String.Join(", ", columnas.Select(Function(c, n) "?p" & n)) & "); SELECT LAST_INSERT_ID()", args.ToArray))
    End Function

    ''' <summary>Saves a price component.</summary>
    Public Sub Guardar(c As producto_calculo)
        ' An unset fechahora (Nothing, the minimum Date) is written as NULL; CObj gives both
        ' branches of If the type Object, so DBNull and a Date can share it.
        c.id = Fila("producto_calculo", "producto_id", c.producto_id, "tipo_producto_calculo_id", c.tipo_producto_calculo_id, "empresa_id", c.empresa_id,
                    "importe", c.importe, "fechahora", If(c.fechahora = Nothing, CObj(DBNull.Value), c.fechahora))
    End Sub

    ''' <summary>A saved price component type (one per tipo and forma de calculo in a run).</summary>
    Public Function Tipo(tipoCalculo As String, forma As String) As tipo_producto_calculo
        ' Each tipo and forma pair is saved once per run, so every test that asks for it gets the
        ' same row and id.
        If Not _tipos.ContainsKey(tipoCalculo & forma) Then
            Dim t As New tipo_producto_calculo With {.descripcion = tipoCalculo & " " & Sello, .tipo = tipoCalculo, .formacalculo = forma}
            ' Goes through Cn so the fixture exists and the session's company is set before the
            ' insert.
            t.Insert(Cn())
            _tipos(tipoCalculo & forma) = t
        End If
        Return _tipos(tipoCalculo & forma)
    End Function

    ''' <summary>A price component of the session's company for no supplier and every price list.</summary>
    Public Function Componente(tipoCalculo As String, forma As String, importe As Decimal, Optional productoId As Integer = 0) As producto_calculo
        Dim t = Tipo(tipoCalculo, forma)
        ' The type object is attached along with its id, so the row carries the type's tipo and
        ' formacalculo in memory; the company is the run's.
        Return New producto_calculo With {.producto_id = productoId, .tipo_producto_calculo_id = t.id, .Tipo_producto_calculo = t,
                                          .empresa_id = LaEmpresa.id, .importe = importe}
    End Function

    Public Function NuevoProducto(nombre As String, Optional rubroId As Integer = 0, Optional laMarca As marca = Nothing) As producto
        ' Description and both codes carry the name and the run stamp, so they differ from other
        ' runs' products and from each other within the run.
        Dim p As New producto With {.descripcion = nombre & " " & Sello, .cod_bar = "CB" & nombre & Sello, .cod_bar_proveedor = "CP" & nombre & Sello,
                                    .es_producto_stk = True, .rubro_id = rubroId}
        If laMarca IsNot Nothing Then
            p.marca_id = laMarca.id
            ' The brand is set both as id and as object.
            p.MarKa = laMarca
        End If
        p.Insert(Cn())
        Return p
    End Function

    ''' <summary>A stock item of the product that came into the depot at that time.</summary>
    Public Function NuevaUnidad(p As producto, dep As deposito, fecha As Date, Optional precio As Decimal = 100) As producto_stk
        ' Cost 60, margin 40 and a price of 100 unless another is given.
        Dim u As New producto_stk With {.producto_id = p.id, .costo = 60, .precio = precio, .utilidad = 40}
        u.Insert(Cn())
        ' The unit only counts as stock once it has an INGRESO movement into the depot.
        Mover(u, dep, Ingreso, fecha)
        Return u
    End Function

    Public Function Mover(u As producto_stk, dep As deposito, estado As movimiento_estado, fecha As Date) As movimiento
        Dim m As New movimiento With {.producto_stk_id = u.id, .deposito_id = dep.id, .movimiento_estado_id = estado.id, .fechahora = fecha}
        ' InsertConFecha is used so the movement carries the given fecha; the date ranges and
        ' last-movement checks in the tests depend on these times.
        m.InsertConFecha(Cn())
        Return m
    End Function
End Module

Public Class StockProductoTests

    ''' <summary>
    ''' Finds one product by barcode, by supplier code and by either code, lists it by supplier
    ''' codes, then checks a duplicate code, the combined filter and that a product with baja set is
    ''' no longer found.
    ''' </summary>
    <Fact>
    Public Sub UnProductoSeEncuentraPorCodigoPorCodigoDeBarrasYPorCodigoDeProveedor()
        Dim cn = StockDatos.Cn()
        Dim p = NuevoProducto("Busca")

        Dim porCodBar As New producto
        ' The spaces around the searched code are trimmed before matching.
        porCodBar.FillproductoByCodBar(" " & p.cod_bar & " ", cn)
        Assert.Equal(p.id, porCodBar.id)

        Dim porProveedor As New producto
        porProveedor.FillproductoByCodProveedor(p.cod_bar_proveedor, cn)
        Assert.Equal(p.id, porProveedor.id)

        Dim porCualquiera As New producto
        ' FillproductoByCod receives the supplier code here and still finds the product.
        porCualquiera.FillproductoByCod(p.cod_bar_proveedor, cn)
        Assert.Equal(p.id, porCualquiera.id)

        Assert.Equal({p.id}, producto.FillListByLstCodBarProveedor(New List(Of String) From {p.cod_bar_proveedor}, cn).Select(Function(x) x.id))
        Assert.True(p.isExistCodigo = False)
        Dim otro = NuevoProducto("Otro")
        otro.cod_bar = p.cod_bar
        ' Only changed in memory: another product holding p's barcode is enough for isExistCodigo
        ' to report it.
        Assert.True(otro.isExistCodigo)

        ' The filter finds it by a supplier's catalogue, its last update and that supplier at once.
        Dim m As New marca With {.descripcion = "Busca " & Sello}
        m.Insert(cn)
        p.marca_id = m.id
        p.Update(cn)
        ' A supplier cost row for supplier 990001, stamped now, written in SQL.
        Fila("producto_calculo", "producto_id", p.id, "tipo_producto_calculo_id", Tipo("COSTO BRUTO", "Importe").id, "empresa_id", LaEmpresa.id,
             "proveedor_id", 990001, "importe", 100, "fechahora", Now)
        ' All filters at once: the catalogue of 990001, updated since today began, supplier 990001
        ' and the product id.
        Assert.Equal({p.id}, producto.FillListByFilter(cn, idProveedorCatalogo:=990001, actualizadosDespuesDe:=Today, ProveedorID:=990001, productoId:=p.id).Select(Function(x) x.id))

        ' A product given up (baja) is no longer found.
        p.baja = Now
        p.Update(cn)
        Dim dadoDeBaja As New producto
        dadoDeBaja.FillproductoByCodBar(p.cod_bar, cn)
        ' With baja set the product is not loaded by barcode and keeps id 0.
        Assert.Equal(0, dadoDeBaja.id)
    End Sub

    ''' <summary>
    ''' Builds a price from cost, IVA and margin rows and checks it against another company's row, a
    ''' wholesale row, a category promotion and a history of rows.
    ''' </summary>
    <Fact>
    Public Sub ElPrecioDelProductoSaleDeSusComponentesParaLaEmpresaYPorCategoriaDeCliente()
        Dim cn = StockDatos.Cn()
        Dim p = NuevoProducto("Precio")
        ' Cost 100 as an amount, IVA 21% and margin 30%, all of the product and the run's company.
        For Each c In {Componente("COSTO BRUTO", "Importe", 100, p.id), Componente("IVA", "Porcentaje", 21, p.id), Componente("UTILIDAD", "Porcentaje", 30, p.id)}
            Guardar(c)
        Next
        Dim leido As New producto
        leido.FillByproducto(p.id, cn)
        ' Cost and taxes: 100 + 21% of it.
        Assert.Equal(121D, CDec(leido.obtenerCostoMasImpuestos(leido, 990001)))

        ' A row of another company does not count.
        Dim ajena = Componente("COSTO BRUTO", "Importe", 500, p.id)
        ' A company id 1000 above the run's stands as another company.
        ajena.empresa_id = LaEmpresa.id + 1000
        Guardar(ajena)
        leido = New producto
        leido.FillByproducto(p.id, cn)
        ' The loaded list holds all four rows, the other company's included; the values below
        ' leave that row out.
        Assert.Equal(4, leido.lstProductoCalculo.Count)
        ' The other company's 500 does not count: cost stays 100.
        Assert.Equal(100D, leido.vCostoBruto)
        Assert.Equal(21D, leido.vIva)
        ' (100 + 21) + 30% of it.
        Assert.Equal(157.3D, leido.vPrecioVta)
        ' With no wholesale row and no promotion, every route to the price gives 157.3.
        Assert.Equal(157.3D, leido.ObtenerPrecioActual(leido, 990001))
        Assert.Equal(157.3D, leido.ObtenerPrecioVtaByCategoriaCliente(0))
        ' A new cliente with default values gets the default list's price.
        Assert.Equal(157.3D, leido.ObtenerPrecioVtaCliente(leido.lstProductoCalculo.FindAll(Function(x) x.empresa_id = LaEmpresa.id), New cliente))
        ' With no client, the default price list.
        Assert.Equal(157.3D, leido.ObtenerPrecioVtaCliente(leido.lstProductoCalculo.FindAll(Function(x) x.empresa_id = LaEmpresa.id), Nothing))

        ' With a wholesale price, the category price is the wholesale one.
        Guardar(Componente("MAYORISTA", "Importe", 140, p.id))
        Dim conMayorista As New producto
        conMayorista.FillByproducto(p.id, cn)
        ' A MAYORISTA row is an amount, so the wholesale price is its 140 as is.
        Assert.Equal(140D, conMayorista.ObtenerPrecioMayorista(conMayorista.lstProductoCalculo.FindAll(Function(x) x.empresa_id = LaEmpresa.id)))
        ' Category 0 now gets the wholesale 140 instead of 157.3.
        Assert.Equal(140D, conMayorista.ObtenerPrecioVtaByCategoriaCliente(0))

        ' A promotion of a customer category takes its discount off for that category only.
        Dim promo = CInt(Escalar("INSERT INTO promocion (descripcion, cliente_categoria_id) VALUES (?d, 900001); SELECT LAST_INSERT_ID()", "?d", "Promo " & Sello))
        ' A 10 percent discount on this product for customer category 900001.
        Escalar("INSERT INTO promocion_linea (promocion_id, producto_id, descuento, tipo) VALUES (?p, ?pr, 10, 'PORCENTAJE')", "?p", promo, "?pr", p.id)
        Dim conPromocion As New producto
        conPromocion.FillByproducto(p.id, cn)
        ' 10% off the wholesale 140 gives 126 for the promotion's category.
        Assert.Equal(126D, conPromocion.ObtenerPrecioVtaByCategoriaCliente(900001))
        ' Category 900002 has no promotion and keeps 140.
        Assert.Equal(140D, conPromocion.ObtenerPrecioVtaByCategoriaCliente(900002))

        ' The historic final price is built from the rows that stood then.
        Dim historia = {Componente("COSTO BRUTO", "Importe", 200), Componente("IVA", "Porcentaje", 21), Componente("UTILIDAD", "Porcentaje", 30)}.
            Select(Function(c) New producto_calculo_historico With {.producto_id = p.id, .tipo_producto_calculo_id = c.tipo_producto_calculo_id,
                                                                     .Tipo_Producto_Calculo = c.Tipo_producto_calculo, .importe = c.importe}).ToList
        ' An empty producto: the historic price depends only on the rows passed in.
        Dim vacio As New producto
        ' Cost 200, plus 21% is 242, plus 30% is 314.6.
        Assert.Equal(314.6D, vacio.ObtenerPrecioFinalHistorico(historia, 990001))
        ' No rows give 0.
        Assert.Equal(0D, vacio.ObtenerPrecioFinalHistorico(New List(Of producto_calculo_historico), 990001))
    End Sub

    <Fact>
    Public Sub LosDescuentosSeEncadenanYElFleteYLosImpuestosEntranEnLaBaseDelMargen()
        StockDatos.Cn()
        Dim p As New producto
        ' Component rows without a product id, used only in memory; nothing is stored.
        Dim filas = New List(Of producto_calculo) From {Componente("COSTO BRUTO", "Importe", 100), Componente("BONIF1", "Porcentaje", 10),
            Componente("BONIF2", "Porcentaje", 5), Componente("FLETE", "Porcentaje", 10), Componente("IVA", "Porcentaje", 21),
            Componente("SUNTUARIO", "Porcentaje", 10), Componente("UTILIDAD", "Porcentaje", 30)}
        ' 100 less 10% then less 5% is 85.5, not 85.
        Assert.Equal(85.5D, p.ObtenerCostoBruto(filas, False, 0, Nothing, 990001, 0))
        ' Percentage freight on the discounted cost: 85.5 * 10% = 8.55.
        Assert.Equal(8.55D, p.ObtenerFletePorcentaje(filas, False, 0, Nothing, 990001, 0))
        ' IVA is taken on cost plus freight: (85.5 + 8.55) * 21%.
        Assert.Equal(19.7505D, p.ObtenerIVA(filas, False, 0, Nothing, 990001, 0))
        ' The luxury tax on the same base: (85.5 + 8.55) * 10%.
        Assert.Equal(9.405D, p.ObtenerSUNTUARIO(filas, False, 0, Nothing, 990001, 0))
        ' The margin on cost, taxes and freight: (85.5 + 19.7505 + 9.405 + 8.55) * 30%.
        Assert.Equal(36.96165D, p.ObtenerUtilidad(filas, False, Nothing, 990001, 0))
        ' 85.5 + 8.55 + 19.7505 + 9.405 + 36.96165 = 160.16715, given at two decimals as 160.17.
        Assert.Equal(160.17D, p.ObtenerPrecioVta(filas, False, 0, 990001))
        ' A financial cost of 5% stacks on everything before it, margin included.
        filas.Add(Componente("COSTO FINANCIERO", "Porcentaje", 5))
        ' 5% on top of about 160.17 gives 168.18 at two decimals.
        Assert.Equal(168.18D, p.ObtenerPrecioVta(filas, False, 0, 990001))
        ' A fixed freight adds its amount and joins the tax base.
        filas.Add(Componente("FLETE", "Importe", 10))
        ' A fixed freight comes back as its amount, 10.
        Assert.Equal(10D, p.ObtenerFleteImporte(filas, True, 0, Nothing, 990001, 0))
        ' The tax base grows by the fixed 10: (85.5 + 8.55 + 10) * 21% = 21.8505.
        Assert.Equal(21.8505D, p.ObtenerIVA(filas, False, 0, Nothing, 990001, 0))
    End Sub

    <Fact>
    Public Sub SinMargenNoHayPrecioYUnPrecioDeVentaCargadoReemplazaAlCalculado()
        StockDatos.Cn()
        Dim p As New producto
        Dim filas = New List(Of producto_calculo) From {Componente("COSTO BRUTO", "Importe", 100), Componente("IVA", "Porcentaje", 21)}
        ' Without a UTILIDAD row the sale price is 0, cost and IVA notwithstanding.
        Assert.Equal(0D, p.ObtenerPrecioVta(filas, False, 0, 990001))
        filas.Add(Componente("UTILIDAD", "Porcentaje", 30))
        ' (100 + 21) * 1.3 = 157.3.
        Assert.Equal(157.3D, p.ObtenerPrecioVta(filas, False, 0, 990001))
        filas.Add(Componente("PRECIO VENTA", "Importe", 199.99D))
        Assert.True(p.TienePrecioVenta(filas, 990001))
        ' The stored sale price of 199.99 replaces the computed 157.3.
        Assert.Equal(199.99D, p.ObtenerPrecioVta(filas, False, 0, 990001))
        ' A stored sale price of another list is that list's price only.
        Dim deOtraLista = Componente("PRECIO VENTA", "Importe", 250)
        deOtraLista.lista_precio_id = 990002
        filas.Add(deOtraLista)
        ' Asking for list 990002 gives that list's stored 250.
        Assert.Equal(250D, p.ObtenerPrecioVta(filas, False, 0, 990002))
        ' List 990001 keeps its own stored price; the other list's row does not touch it.
        Assert.Equal(199.99D, p.ObtenerPrecioVta(filas, False, 0, 990001))
        ' No MAYORISTA row, so the wholesale price is 0.
        Assert.Equal(0D, p.ObtenerPrecioMayorista(filas))
        ' Rows of a supplier count only when that supplier is asked for, and a currency filter keeps
        ' only the rows of that currency.
        Dim deProveedor = Componente("COSTO BRUTO", "Importe", 80)
        deProveedor.proveedor_id = 7
        ' With supplier 0 asked for, supplier 7's row is left out and the cost is 100.
        Assert.Equal(100D, p.ObtenerCostoBruto(New List(Of producto_calculo) From {filas(0), deProveedor}, False, 0, Nothing, 990001, 0))
        ' Asking for supplier 7 adds its 80 to the common 100: 180.
        Assert.Equal(180D, p.ObtenerCostoBruto(New List(Of producto_calculo) From {filas(0), deProveedor}, False, 7, Nothing, 990001, 0))
        ' The cost row is moved to currency 2 for the currency filter.
        filas(0).moneda_id = 2
        Assert.Equal(100D, p.ObtenerCostoBruto(filas, False, 0, Nothing, 990001, 2))
        ' No row is in currency 3, so the cost is 0.
        Assert.Equal(0D, p.ObtenerCostoBruto(filas, False, 0, Nothing, 990001, 3))
    End Sub

    ''' <summary>
    ''' Loads properties and their values onto a product, builds a combo and looks it up several
    ''' ways, then checks that UpdateTimeStampNow touches only updated_at.
    ''' </summary>
    <Fact>
    Public Sub CombosPropiedadesYSusValoresYLaHoraDeActualizacion()
        Dim cn = StockDatos.Cn()
        Dim p = NuevoProducto("Prop")
        Dim talle As New propiedad With {.nombre = "TALLE " & Sello, .tipo = "SELECCION", .codifica = True}
        talle.Insert(cn)
        ' The id from LastIDPropiedadValor is given explicitly in the INSERT below, so the value
        ' row's id is set by the test.
        Dim grande = talle.LastIDPropiedadValor
        Escalar("INSERT INTO propiedad_valor (propiedad_id, id, nombre, codigo) VALUES (?p, ?id, 'GRANDE', 'G')", "?p", talle.id, "?id", grande)
        Dim peso As New propiedad With {.nombre = propiedad.VALOR_PESO, .tipo = "TEXTO"}
        peso.Insert(cn)
        ' Two property rows: the size with its value id and text, the weight with no value id
        ' (NULL) and the text '3'.
        Escalar("INSERT INTO propiedad_producto (producto_id, propiedad_id, propiedad_valor_id, valor) VALUES (?p, ?t, ?v, 'GRANDE'), (?p, ?pe, NULL, '3')",
                "?p", p.id, "?t", talle.id, "?v", grande, "?pe", peso.id)

        Dim lst As New List(Of producto) From {producto.FillListByIds(New List(Of Integer) From {p.id}, cn).Single}
        ' CargarRelaciones fills the related lists of each product in the list, here its property
        ' rows with their values.
        producto.CargarRelaciones(lst)
        Dim leido = lst.Single
        Assert.Equal(2, leido.lst_PropiedadProducto.Count)
        Assert.Equal("G", leido.lst_PropiedadProducto.Find(Function(x) x.propiedad_id = talle.id).Propiedad_valor.codigo)
        ' Properties are rendered as name=value, so the size shows with its value GRANDE.
        Assert.Contains("TALLE " & Sello & "=GRANDE", leido.v_Propiedades)
        ' The weight's text '3' is read as the number 3.
        Assert.Equal(3D, leido.vPropiedadProductoPesoValor)
        ' Saving after a Refresh removes no value.
        talle.Refresh()
        talle.RemoverValorPropiedades()
        ' One value is still listed, the GRANDE written above.
        Assert.Single(talle.lst_PropiedadValor)

        ' A combo of two products, two of the first.
        Dim combo As New combo With {.producto_id = p.id, .tipo_descuento = "PORCENTAJE", .valor_descuento = 10}
        combo.Insert(cn)
        Dim otro = NuevoProducto("Comp")
        ' combo_id holds the combo's product id, the key the combo row was stored under.
        Dim cp1 As New combo_producto With {.combo_id = p.id, .producto_id = otro.id, .cantidad = 2}
        cp1.Insert(cn)
        Dim elCombo As New combo
        elCombo.FillByCombo(p.id, cn)
        Assert.Equal(p.id, elCombo.producto_id)
        Assert.Equal({otro.id}, elCombo.lstComboProducto.Select(Function(x) x.producto_id))
        Dim elProducto As New producto With {.id = p.id}
        ' A producto with only its id set is enough for v_EsCombo to find the combo row.
        Assert.True(elProducto.v_EsCombo)
        ' Empty filters list every combo; the product's own description and codes also find it.
        Assert.Contains(producto.FillListCombos("", "", ""), Function(x) x.id = p.id)
        Assert.Contains(producto.FillListCombos(p.descripcion, p.cod_bar, p.cod_bar_proveedor), Function(x) x.id = p.id)
        ' A description that does not match leaves it out.
        Assert.DoesNotContain(producto.FillListCombos("otro " & Sello, "", ""), Function(x) x.id = p.id)
        ' The inactive bundles asked for by product are only that product's.
        Dim deBaja As New combo With {.producto_id = otro.id}
        deBaja.Insert(cn)
        Escalar("UPDATE producto SET baja=NOW() WHERE id=?p", "?p", otro.id)
        ' False asks for inactive combos; the inactive one is otro's, so none comes back for p.
        Assert.Empty(combo.FillListByFiltros(False, comboProdId:=p.id))
        deBaja.Delete(cn)

        ' UpdateTimeStampNow sets updated_at and nothing else.
        Dim antes = p.descripcion
        p.descripcion = "cambiada"
        Assert.True(p.UpdateTimeStampNow(cn))
        Dim tocado As New producto
        tocado.FillByproducto(p.id, cn)
        ' The in-memory change of descripcion was not written.
        Assert.Equal(antes, tocado.descripcion)
        ' updated_at lies within two minutes of the session's time.
        Assert.True(Math.Abs((tocado.updated_at - ClsVariablesSesion.Instancia.FechaHora).TotalMinutes) < 2)
    End Sub

    <Fact>
    Public Sub NingunPadreNoTieneHijos()
        ' An empty parent list gives an empty result.
        Assert.Empty(producto.FillListByPadreProducto(New List(Of Integer), StockDatos.Cn()))
    End Sub

    <Fact>
    Public Sub UnLoteVencidoSinCantidadSeLista()
        StockDatos.Cn()
        Dim p = NuevoProducto("Lote")
        ' One day of warning before expiry.
        Escalar("UPDATE producto SET dias_aviso_lote=1 WHERE id=?p", "?p", p.id)
        ' A lot ten days past expiry with cantidad NULL.
        Dim lote = Fila("producto_lote", "producto_id", p.id, "deposito_id", Depo1.id, "cantidad", DBNull.Value, "vencimiento", Today.AddDays(-10))
        Try
            ' The product is listed even though its lot's quantity is NULL.
            Assert.Contains(producto.FillListByProductosAVencer(0), Function(x) x.id = p.id)
        Finally
            Escalar("DELETE FROM producto_lote WHERE id=?l", "?l", lote)
            Escalar("DELETE FROM producto WHERE id=?p", "?p", p.id)
        End Try
    End Sub
End Class

Public Class StockUnidadesTests

    ''' <summary>
    ''' Three units enter at t0 and one leaves; the counts by product, category, brand, depot and
    ''' branch must all agree on the two left.
    ''' </summary>
    <Fact>
    Public Sub LaCantidadEnStockSeCuentaPorDepositoPorCategoriaYPorMarca()
        Dim cn = StockDatos.Cn()
        Dim r As New rubro With {.descripcion = "Rubro " & Sello}
        r.Insert(cn)
        Dim m As New marca With {.descripcion = "Sello " & Sello}
        m.Insert(cn)
        ' The category and brand are made for this product alone, so their counts cover just its
        ' units.
        Dim p = NuevoProducto("Stock", r.id, m)
        Dim t0 = New Date(2024, 3, 1, 10, 0, 0)
        ' Two units enter Depo1 and one Depo2, all at t0.
        Dim u1 = NuevaUnidad(p, Depo1, t0)
        Dim u2 = NuevaUnidad(p, Depo1, t0)
        Dim u3 = NuevaUnidad(p, Depo2, t0)
        ' u2 leaves: its last movement is now an EGRESO.
        Mover(u2, Depo1, Egreso, t0.AddHours(1))

        ' u1 and u3 remain, u2's last movement took it out, so by product, category or brand name
        ' the count is 2.
        Assert.Equal(2, producto_stk.GetCantidadStock(0, "", cn, p.id))
        Assert.Equal(2, producto_stk.GetCantidadStock(r.id, "", cn))
        Assert.Equal(2, producto_stk.GetCantidadStock(0, m.descripcion, cn))
        ' In stock and out of stock by category (a product with units in stock is left out of the
        ' second list), and available by category and by brand.
        Dim enStock = producto_stk.FillStockListByLstRubro(CStr(r.id), LaSucursal.id)
        ' One row for the product, with quantity 2.
        Assert.Equal(2, enStock.Single.cantidad)
        ' With no products excluded, the product appears in the out-of-stock list by category.
        Assert.Equal({p.id}, producto_stk.FillSinStockListByLstRubro(New List(Of Integer), CStr(r.id), LaSucursal.id).Select(Function(x) x.producto_id))
        ' Passing the in-stock product ids removes them from the out-of-stock list.
        Assert.Empty(producto_stk.FillSinStockListByLstRubro(enStock.Select(Function(x) x.producto_id).ToList, CStr(r.id), LaSucursal.id))
        Assert.Equal(2, producto_stk.FillListStockDisponibleByRubros(New List(Of rubro) From {r}, True, True).Single.cantidad)
        Assert.Equal(2, producto_stk.FillListStockDisponibleByMarcas(New List(Of marca) From {m}, True, False).Single.cantidad)
        ' In Depo1 only u1 is left.
        Assert.Equal({u1.id}, producto_stk.BuscarStockEnDepositos(p.id, New List(Of Integer) From {Depo1.id}, 0).Select(Function(x) x.id))
        Assert.Equal(2, producto_stk.BuscarStockEnDepositos(p.id, New List(Of Integer) From {Depo1.id, Depo2.id}, 0).Count)
        ' With 1 as the last argument one unit comes back instead of two.
        Assert.Equal(1, producto_stk.BuscarStockEnDepositos(p.id, New List(Of Integer) From {Depo1.id, Depo2.id}, 1).Count)
        ' Quantity per product over both depots: with 2 as last argument the row of 2 is returned,
        ' with 3 none is.
        Dim porDeposito = producto_stk.FillListDepositosCantidad(New List(Of Integer) From {p.id}, New List(Of Integer) From {Depo1.id, Depo2.id}, 2)
        Assert.Equal(2, porDeposito.Single.cantidad)
        Assert.Empty(producto_stk.FillListDepositosCantidad(New List(Of Integer) From {p.id}, New List(Of Integer) From {Depo1.id, Depo2.id}, 3))
        ' An empty depot list gives no rows here, unlike FillListStockDisponibleByProductos below.
        Assert.Empty(producto_stk.FillListDepositosCantidad(New List(Of Integer) From {p.id}, New List(Of Integer), 0))

        ' The last movement of an item, and the units available in the branch between two dates.
        Assert.Equal(Egreso.id, movimiento.FillLastMovimientoByProducto_stk(u2.id).movimiento_estado_id)
        ' Unit id 0 has no movement, so Nothing comes back.
        Assert.Null(movimiento.FillLastMovimientoByProducto_stk(0))
        ' From the day before t0 to the day after, two units are available; a range after t0 finds
        ' 0.
        Assert.Equal(2, movimiento.CantDisponibleByFechasSucursal(cn, t0.AddDays(-1), t0.AddDays(1), LaSucursal.id, p.id))
        Assert.Equal(0, movimiento.CantDisponibleByFechasSucursal(cn, t0.AddDays(1), t0.AddDays(2), LaSucursal.id, p.id))
        Dim tercera As New producto_stk With {.id = u3.id}
        ' A producto_stk with only its id set loads its last movement: u3 entered Depo2.
        Assert.Equal(Depo2.id, tercera.vUltimoMovimiento.deposito_id)

        ' The egress of u2 is listed by its state (the state's name) and depot. u1 moved on to
        ' Depo2 is a relocation egress from Depo1, where it came from.
        Assert.Equal(u2.id, movimiento.FillListByParameters(deposito_id:=Depo1.id, estado:="BAJA " & Sello, producto_id:=p.id).Single.producto_stk_id)
        ' u1 enters Depo2 two hours after t0.
        Mover(u1, Depo2, Ingreso, t0.AddHours(2))
        ' A range from t0 to t0 still covers the movement two hours after t0, and the relocation's
        ' depot is Depo1.
        Assert.Equal(Depo1.id, movimiento.FillEgresosPorReubicacion(cn, t0, t0, producto_id:=p.id).Single.deposito_id)

        ' Stock by product and deposit counts each item where its latest movement left it: u1,
        ' moved on, is no longer in Depo1, and u2's egress leaves Depo1 at 0.
        Dim porDepositoYProducto = producto_stk.GetStockCantidadBulk(cn, New List(Of Integer) From {p.id}, New List(Of Integer) From {Depo1.id, Depo2.id})
        ' Keys are "product|depot"; a pair with no stock left holds 0.
        Assert.Equal(0D, porDepositoYProducto(p.id & "|" & Depo1.id))
        Assert.Equal(2D, porDepositoYProducto(p.id & "|" & Depo2.id))
        ' An empty deposit list filters no deposit, as Nothing does.
        Assert.Equal(2, producto_stk.FillListStockDisponibleByProductos(New List(Of producto) From {p}, True, False, New List(Of Integer)).Single.cantidad)
        ' The caller's minimum stock holds also when no product filter is given.
        Assert.Contains(producto_stk.FillListByParameters(True, "", idSuc:=LaSucursal.id, stockMin:=2), Function(x) x.producto_id = p.id)
        ' A minimum of 3 is above the 2 units, so the product is left out.
        Assert.DoesNotContain(producto_stk.FillListByParameters(True, "", idSuc:=LaSucursal.id, stockMin:=3), Function(x) x.producto_id = p.id)
    End Sub

    <Fact>
    Public Sub LasUnidadesPedidasPorUnClienteVanDeLaDeSuPedidoMasRecienteALaMasAntigua()
        Dim cn = StockDatos.Cn()
        Dim p = NuevoProducto("Pedida")
        Dim t0 = New Date(2024, 3, 3, 10, 0, 0)
        Dim a = NuevaUnidad(p, Depo1, t0)
        Dim b = NuevaUnidad(p, Depo1, t0)
        ' A customer id built from unit a's id, so this run's orders do not share a customer with
        ' other runs.
        Dim cliente = 800000000 + a.id
        Dim ordenes As New List(Of Integer)
        Try
            ' a was ordered first and again last, b in between.
            For Each pedido In {({a.id, 0}), ({b.id, 1}), ({a.id, 2})}
                ' Each order is dated t0 plus its day offset: a on day 0, b on day 1, a again on
                ' day 2.
                ordenes.Add(Fila("orden", "cliente_id", cliente, "fecha_hora", t0.AddDays(pedido(1))))
                ' Each order holds one unit, as a customer's line.
                Fila("orden_producto_stk", "orden_id", ordenes.Last, "producto_stk_id", pedido(0), "tipo", "CLIENTE")
            Next
            ' Each unit once, by its latest order: a (day 2) before b (day 1).
            Assert.Equal({a.id, b.id}, producto_stk.FillListByOrdenesCliente(cliente, cn).Select(Function(x) x.id))
        Finally
            For Each o In ordenes
                ' Lines are deleted before their order.
                Escalar("DELETE FROM orden_producto_stk WHERE orden_id=?o", "?o", o)
                Escalar("DELETE FROM orden WHERE id=?o", "?o", o)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub ElPrecioCambiaSoloEnLasUnidadesNoVendidasYElMargenSoloSiSeDa()
        Dim cn = StockDatos.Cn()
        Dim p = NuevoProducto("Actualiza")
        Dim t0 = New Date(2024, 3, 2, 10, 0, 0)
        Dim u1 = NuevaUnidad(p, Depo1, t0)
        Dim u2 = NuevaUnidad(p, Depo1, t0)
        ' u2 is marked sold.
        u2.vendido = True
        u2.Update(cn)

        ' The items of a product whose price components last changed on or after a date.
        Dim cambio = Componente("COSTO BRUTO", "Importe", 60, p.id)
        ' Stamped at t0, the cost row counts as changed on or after t0.
        cambio.fechahora = t0
        Guardar(cambio)
        ' Both units are in stock, so one row with quantity 2.
        Assert.Equal(2, producto_stk.FillListByParameters(True, New List(Of Integer) From {p.id}, actualizadosDespuesDe:=t0).Single.cantidad)
        ' From the next day on, no change is found.
        Assert.Empty(producto_stk.FillListByParameters(True, New List(Of Integer) From {p.id}, actualizadosDespuesDe:=t0.AddDays(1)))

        ' The new price reaches only the unsold unit; u2, sold, keeps 100.
        producto_stk.UpdatePrecio(150, p.id, cn)
        Assert.Equal(150D, CDec(Escalar("SELECT precio FROM producto_stk WHERE id=?id", "?id", u1.id)))
        Assert.Equal(100D, CDec(Escalar("SELECT precio FROM producto_stk WHERE id=?id", "?id", u2.id)))

        ' The price of both units becomes 120, sold or not, and a margin of 0 leaves utilidad as
        ' it was, 40.
        producto_stk.UpdatePrecioUtilidad(New List(Of producto_stk) From {u1, u2}, 120, 0, cn)
        Assert.Equal(120D, CDec(Escalar("SELECT precio FROM producto_stk WHERE id=?id", "?id", u2.id)))
        Assert.Equal(40D, CDec(Escalar("SELECT utilidad FROM producto_stk WHERE id=?id", "?id", u2.id)))
        ' A non-zero margin of 25 is written.
        producto_stk.UpdatePrecioUtilidad(New List(Of producto_stk) From {u1}, 130, 25, cn)
        Assert.Equal(25D, CDec(Escalar("SELECT utilidad FROM producto_stk WHERE id=?id", "?id", u1.id)))

        ' A conversion records which item replaced which, and data hang from the item.
        Dim conv As New producto_stk_conversion With {.fechahora = t0, .producto_stk_alta_id = u1.id, .producto_stk_baja_id = u2.id}
        conv.Insert(cn)
        Assert.Equal(u2.id, producto_stk_conversion.FillListByProducto_stk_alta(u1.id, cn).Single.producto_stk_baja_id)
        Dim datos As New producto_stk_datos With {.producto_stk_id = u1.id, .numeroserie = "NS" & Sello}
        ' With no stored row yet, the upsert inserts the data row.
        datos.InsertUpdate(cn)
        Assert.Equal("NS" & Sello, producto_stk_datos.FillListByProducto_stk(u1.id, cn).Single.numeroserie)
        ' Saved again, the item's row changes and the data keep their key.
        datos.mac = "M" & Sello
        ' Saved again, the same row is updated.
        datos.InsertUpdate(cn)
        Assert.Equal(u1.id, datos.producto_stk_id)
        Assert.Equal("M" & Sello, producto_stk_datos.FillListByProducto_stk(u1.id, cn).Single.mac)
        ' Saving an item again writes the producto_stk row, not the product's.
        u1.precio = 99
        ' The stored unit is updated through InsertUpdate.
        u1.InsertUpdate(cn)
        Assert.Equal(99D, CDec(Escalar("SELECT precio FROM producto_stk WHERE id=?id", "?id", u1.id)))
    End Sub
End Class

Public Class StockDepositoTests

    ''' <summary>
    ''' An inventory line with a difference stays listed until its difference is recorded, and a
    ''' depot check is compared with the depot's live stock until it gets its explanation.
    ''' </summary>
    <Fact>
    Public Sub UnInventarioMuestraLasDiferenciasHastaQueSeRegistranYUnControlIgual()
        Dim cn = StockDatos.Cn()
        Dim p = NuevoProducto("Inventario")
        Dim inv As New inventario With {.fechahora = Now, .pertenece = inventario.pertenece_inventario, .sucursal_id = LaSucursal.id}
        inv.Insert(cn)
        Dim invDep As New inventario_deposito With {.inventario_id = inv.id, .deposito_id = Depo1.id}
        invDep.Insert(cn)
        Dim linea As New inventario_deposito_producto With {.inventario_id = inv.id, .deposito_id = Depo1.id, .producto_id = p.id, .fisico = 3, .sistema = 5, .fecha_carga = New Date(2024, 3, 4, 9, 30, 0)}
        ' The line object keeps the values, but the row is written through Fila and only its id is
        ' copied back.
        linea.id = Fila("inventario_deposito_producto", "inventario_id", inv.id, "deposito_id", Depo1.id, "producto_id", p.id, "fisico", 3, "sistema", 5, "fecha_carga", linea.fecha_carga)

        ' fisico 3 and sistema 5 differ with nothing explained, so the inventory is listed.
        Assert.Contains(inventario.FillListByFilterDiferencias(cn), Function(x) x.id = inv.id)
        ' The depot's totals come from its lines: 3 counted and 5 in the system.
        Assert.Equal(3, invDep.vFisico)
        Assert.Equal(5, invDep.vSistema)

        Dim err As New error_stock With {.id = Fila("error_stock", "tipo", "FALTANTE", "descripcion", "Robo " & Sello)}
        ' The difference takes its keys from the line it explains.
        Dim dif As New inventario_diferencia(linea) With {.error_stock_id = err.id, .situacion = "falta", .solucion = "ajuste", .fechahora = Now}
        dif.Insert(cn)
        ' With the difference explained, the inventory leaves the list.
        Assert.DoesNotContain(inventario.FillListByFilterDiferencias(cn), Function(x) x.id = inv.id)
        Dim recargado As New inventario
        recargado.FillByinventario(inv.id, cn)
        ' Fills the inventory's depots, their lines and their differences down the tree.
        inventario.CargarRelaciones(recargado)
        Assert.Equal(dif.id, recargado.lstInventarioDeposito.Single.lst_InventarioDepositoProducto.Single.lst_InventarioDiferencia.Single.id)
        ' With random stock control on, the product shows when its stock was last counted.
        parametro.SetValor("USA CONTROL ALEATORIO DE STOCK", "1")
        Try
            ' The last count of the product is the line's fecha_carga.
            Assert.Equal(New Date?(linea.fecha_carga), New producto With {.id = p.id}.vFechaUltimoControlStock)
        Finally
            parametro.SetValor("USA CONTROL ALEATORIO DE STOCK", "0")
        End Try

        ' A depot check is made against the system's stock of the depot, read anew each time, and
        ' a difference waits for its explanation.
        Dim dep As New deposito With {.nombre = "D3 " & Sello, .sucursal_id = LaSucursal.id, .sector_id = Depo1.sector_id}
        dep.Insert(cn)
        ' The unit entered a minute ago, so it counts at Now.
        Dim unidad = NuevaUnidad(p, dep, Now.AddMinutes(-1))
        Dim grupo As New grupo_dep With {.id = Fila("grupo_dep", "descripcion", "Grupo " & Sello, "pertenece", "PRODUCTO", "sucursal_id", LaSucursal.id)}
        Dim gdd As New grupo_dep_deposito With {.grupo_dep_id = grupo.id, .deposito_id = dep.id, .activo = True}
        gdd.Insert(cn)
        Assert.Equal({dep.id}, grupo_dep_deposito.FillListByGrupo_dep(cn, grupo.id).Select(Function(x) x.deposito_id))
        ' The cached depot and group lists are cleared so the new depot and group are seen.
        ClsEnumerados.Instancia.lst_Deposito = Nothing
        ClsEnumerados.Instancia.lst_GruposDepSucursal = Nothing
        ClsEnumerados.Instancia.lst_GrupoDepDeposito = Nothing
        Dim control As New control_deposito With {.fecha = Now, .fisico = 4, .sistema = 6, .deposito_id = dep.id, .grupo_dep_id = grupo.id, .grupo_linea_id = gdd.id}
        ' The system stock comes from the depot's current units, not the stored sistema 6: one
        ' unit.
        Assert.Equal(1, control.GetStockSistemaActual)
        Mover(unidad, dep, Egreso, Now)
        ' Read again after the EGRESO: 0.
        Assert.Equal(0, control.GetStockSistemaActual)
        control.Insert(cn)
        ' fisico 4 against sistema 6 differ, and no explanation exists yet.
        Assert.Contains(control_deposito.FillListByDiferencias(cn), Function(x) x.id = control.id)
        Dim explicacion As New control_deposito_diferencia With {.control_deposito_id = control.id, .error_stock_id = err.id, .situacion = "falta"}
        explicacion.Insert(cn)
        Assert.DoesNotContain(control_deposito.FillListByDiferencias(cn), Function(x) x.id = control.id)
        Assert.Equal(err.id, control_deposito_diferencia.FillListByControl_deposito(control.id, cn).Single.error_stock_id)
        ' The explanations are listed by the depot group the check was made for.
        Assert.Equal({explicacion.id}, control_deposito_diferencia.FillListDiferencias(cn, grupo.id).Select(Function(x) x.id))
        ' Filtered by the check's day as both start and end, and by its group.
        Assert.Equal({explicacion.id}, control_deposito_diferencia.FillListDiferenciaByFecha(cn, control.fecha.Date, control.fecha.Date, grupo.id).Select(Function(x) x.id))
    End Sub

    <Fact>
    Public Sub UnaTransferenciaEntreSucursalesSeNumeraPorOrigenYTotalizaSusLineasPorClase()
        Dim cn = StockDatos.Cn()
        Dim destino As New sucursal With {.nombre = "Destino " & Sello, .empresa_id = LaEmpresa.id, .activa = True}
        destino.Insert(cn)
        Dim pesos As New moneda With {.nombre = "PESO " & Sello, .simbolo = "$", .cotizacion = 1}
        pesos.Insert(cn)
        Dim dolar As New moneda With {.nombre = "DOLAR T " & Sello, .simbolo = "U$S", .cotizacion = 10}
        dolar.Insert(cn)
        ' The currency list is cleared so the two new currencies are known.
        ClsEnumerados.Instancia.lst_Moneda = Nothing

        ' Numbers run per origin branch.
        Dim t As New transferencia With {.nro_transferencia = transferencia.UltimoNro, .sucursal_origen = LaSucursal.id, .sucursal_destino = destino.id, .fechahora_origen = Now}
        ' UltimoNro is given no branch; the session branch, set by Cn to the run's branch, has no
        ' transfer yet, and the next number is 1.
        Assert.Equal(1, t.nro_transferencia)
        Assert.False(t.isExists)
        t.Insert(cn)
        Assert.True(t.isExists)
        ' After one insert the next number is 2.
        Assert.Equal(2, transferencia.UltimoNro)
        ' Its lines (written by the treasury's screens): a cheque, a coupon, a voucher, an account
        ' payment, and cash in dollars.
        Escalar("INSERT INTO transferencia_linea (transferencia_id, moneda_id, importe, cheque_id, pago_tarjeta_id, pago_vale_id, pago_cuenta_id) VALUES " &
                "(?t, ?p, 10, 1, 0, 0, 0), (?t, ?p, 20, 0, 1, 0, 0), (?t, ?p, 30, 0, 0, 1, 0), (?t, ?p, 40, 0, 0, 0, 1), (?t, ?d, 5, 0, 0, 0, 0)",
                "?t", t.id, "?p", pesos.id, "?d", dolar.id)

        ' The destination branch finds it unconfirmed, with its lines totalled by kind in pesos.
        Dim recibida = transferencia.FillListByFilter(cn, sucursal_destino:=destino.id, sinConfirmar:=True, conContabilidad:=Nothing).Single
        Assert.Equal(t.id, recibida.id)
        Assert.Equal(10D, recibida.v_total_Cheques)
        Assert.Equal(20D, recibida.v_total_Cupones)
        Assert.Equal(30D, recibida.v_total_Vales)
        Assert.Equal(40D, recibida.v_total_transferencia_a_rendir)
        ' Cash is the line with no cheque, coupon, voucher or account payment: 5 dollars at rate
        ' 10 = 50 pesos.
        Assert.Equal(50D, recibida.v_total_Efectivo)
        ' 10 + 20 + 30 + 40 + 50 = 150.
        Assert.Equal(150D, recibida.v_total_transferencia)
        ' The receiving user is the seeded test user.
        recibida.usuario_recibio = CInt(Escalar("SELECT id FROM sf_guard_user WHERE username=?u", "?u", Sesion.UsuarioPrueba))
        recibida.fechahora_recibido = Now
        recibida.Update(cn)
        ' Once received it is no longer unconfirmed.
        Assert.Empty(transferencia.FillListByFilter(cn, sucursal_destino:=destino.id, sinConfirmar:=True, conContabilidad:=Nothing))
    End Sub
End Class

Public Class StockMaterialTests

    <Fact>
    Public Sub ElCostoDeUnMaterialSeCotizaEnSuMonedaYSuMargenVaPorCantidad()
        Dim cn = StockDatos.Cn()
        Dim dolar As New moneda With {.nombre = "DOLAR " & Sello, .simbolo = "U$S", .cotizacion = 10}
        dolar.Insert(cn)
        Dim cuero As New material With {.material = "CUERO " & Sello, .moneda_id = dolar.id}
        cuero.Insert(cn)
        ' The session's lists are read again, as after a change in the program.
        ClsEnumerados.Instancia.lst_Moneda = Nothing
        ' The material list is cleared too, so the new material is known.
        ClsEnumerados.Instancia.lstMaterial = Nothing
        Dim p = NuevoProducto("Material")
        Dim unidad = NuevaUnidad(p, Depo1, Now)
        Dim cm As New costo_material With {.material_id = cuero.id, .producto_stk_id = unidad.id, .cantidad = 2.5D}
        cm.Insert(cn)
        Dim u As New producto_stk With {.id = unidad.id}
        ' 2.5 of material at the dollar's rate of 10 = 25.
        Assert.Equal(25D, u.lst_CostoMaterial.Single.v_costo)

        ' The cost in pesos at a sale date takes the rate of that day.
        Assert.Equal(25D, u.vCostoVariableFechaVentaPeso(Today))
        ' A history row with rate 12; a sale the following day uses it: 2.5 * 12 = 30.
        Escalar("INSERT INTO moneda_historico (moneda_id, fechahora, cotizacion) VALUES (?m, ?f, 12)", "?m", dolar.id, "?f", New Date(2024, 1, 1))
        Assert.Equal(30D, u.vCostoVariableFechaVentaPeso(New Date(2024, 1, 2)))

        ' Tiers by quantity: up to 10 gives 30%, up to 50 gives 20%.
        For Each tramo In {New material_utilidad With {.material_id = cuero.id, .cantidad_hasta = 10, .utilidad = 30},
                           New material_utilidad With {.material_id = cuero.id, .cantidad_hasta = 50, .utilidad = 20}}
            tramo.Insert(cn)
        Next
        Dim leido As New material
        leido.FillBymaterial(cuero.id, cn)
        Assert.Equal(30D, leido.vUtilidadAplicable(5).utilidad)
        ' 20 is above the first tier's 10, so the second tier applies.
        Assert.Equal(20D, leido.vUtilidadAplicable(20).utilidad)
        ' Above the last tier none applies and an empty one (id 0) comes back.
        Assert.Equal(0, leido.vUtilidadAplicable(100).id)

        ' A price change is kept with the price it had.
        Dim vp As New variacion_precio With {.tipo = "PRECIO", .valor = 110, .precio_ant = 100, .prodcuto_stk_id = unidad.id}
        vp.Insert(cn)
        Assert.Equal(100D, variacion_precio.FillListByProducto_stk(unidad.id, cn).Single.precio_ant)
    End Sub

    <Fact>
    Public Sub TrabajosConSusPartesCalendariosYGarantias()
        Dim cn = StockDatos.Cn()
        Dim cat As New trabajo_categoria With {.nombre = "Cat" & Sello}
        cat.Insert(cn)
        ' Two jobs share the CHAPA group.
        For Each g In {"CHAPA", "PINTURA", "CHAPA"}
            Fila("trabajo", "trabajo", g & " " & Sello, "grupo", g & Sello, "trabajo_categoria_id", cat.id)
        Next
        ' All three jobs belong to the category.
        Assert.Equal(3, cat.lst_Trabajo.Count)
        ClsEnumerados.Instancia.lstTrabajoGrupos = Nothing
        ' The group list, read again, holds each group once: CHAPA and PINTURA, not CHAPA twice.
        Assert.Equal({"CHAPA" & Sello, "PINTURA" & Sello}, ClsEnumerados.Instancia.lstTrabajoGrupos.FindAll(Function(x) x.EndsWith(Sello)))

        Dim f As New fornitura With {.descripcion = "Tornillo " & Sello, .costo = 1, .precio = 2}
        f.Insert(cn)
        ' A job price id of 900000 plus the fitting's id, used again in the lookup below.
        Dim tf As New trabajo_fornitura With {.trabajo_precio_id = 900000 + f.id, .fornitura_id = f.id}
        tf.Insert(cn)
        Assert.Equal({f.id}, trabajo_fornitura.FillListByTrabajo_precio(900000 + f.id, cn).Select(Function(x) x.fornitura_id))

        ' A calendar row of defaults only; Fila with no pairs writes empty column and value lists.
        Dim cal = Fila("calendario")
        Dim p = NuevoProducto("Menu")
        Dim cp As New calendario_producto With {.calendario_id = cal, .producto_id = p.id}
        cp.Insert(cn)
        Assert.Equal({p.id}, calendario_producto.FillListByCalendario(cal, cn).Select(Function(x) x.producto_id))

        Dim gar As New garantia With {.nro_garantia = 1, .fechahora = Today, .fechafin = Today.AddYears(1), .linea_factura_id = 800000 + cp.id}
        gar.Insert(cn)
        Assert.Equal(Today.AddYears(1), garantia.FillListByFactura_linea(800000 + cp.id, cn).Single.fechafin)
    End Sub

    <Fact>
    Public Sub UnEnlaceConUnModeloSeCargaPorSuPar()
        Dim cn = StockDatos.Cn()
        Dim m = Fila("modelo", "nombre", "Modelo " & Sello)
        Dim p = NuevoProducto("Modelo")
        Dim pm As New producto_modelo With {.producto_id = p.id, .modelo_id = m}
        pm.Insert(cn)
        ' Called with 0, the object still holds p and m afterwards.
        pm.FillByproducto_modelo(0)
        Assert.Equal({p.id, m}, {pm.producto_id, pm.modelo_id})
        Dim tm As New trabajo_modelo With {.trabajo_precio_id = 900000 + m, .modelo_id = m}
        tm.Insert(cn)
        tm.FillBytrabajo_modelo(0)
        Assert.Equal({900000 + m, m}, {tm.trabajo_precio_id, tm.modelo_id})
    End Sub
End Class

''' <summary>
''' Each stock table whose class writes it makes the round trip through that class: insert,
''' list and load back, update, upsert (still one row), clone and delete.
''' </summary>
Public Class StockTablasTests

    ''' <summary>
    ''' Calls FillList on the object late bound and turns the typed list it returns into a list of
    ''' Object.
    ''' </summary>
    Private Shared Function Lista(o As Object) As List(Of Object)
        Return DirectCast(o.FillList(StockDatos.Cn()), IEnumerable).Cast(Of Object)().ToList
    End Function

    ''' <summary>With no campo the table holds keys only, and there is nothing to update.</summary>
    Private Shared Sub IdaYVuelta(o As Object, esEl As Func(Of Object, Boolean), campo As String, valor1 As Object, valor2 As Object, Optional conUpsert As Boolean = True)
        Dim cn = StockDatos.Cn()
        Dim nombre = o.GetType.Name
        ' CallByName sets the named property late bound before the insert.
        If campo IsNot Nothing Then CallByName(o, campo, CallType.Let, valor1)
        o.Insert(cn)
        ' esEl picks this row out of the whole table's list.
        Dim leido = Lista(o).Find(Function(x) esEl(x))
        Assert.True(leido IsNot Nothing, nombre & ": not listed after Insert")
        If campo IsNot Nothing Then
            Assert.Equal(valor1, CallByName(leido, campo, CallType.Get))
            CallByName(o, campo, CallType.Let, valor2)
            o.Update(cn)
            ' Read back from a fresh list after Update.
            Assert.Equal(valor2, CallByName(Lista(o).Find(Function(x) esEl(x)), campo, CallType.Get))
            ' The clone carries the updated value.
            Assert.Equal(valor2, CallByName(o.Clone(), campo, CallType.Get))
        End If
        If conUpsert Then
            o.InsertUpdate(cn)
            ' Upsert of the stored row must leave exactly one matching row.
            Assert.Equal(1, Lista(o).FindAll(Function(x) esEl(x)).Count)
        End If
        o.Delete(cn)
        Assert.True(Lista(o).Find(Function(x) esEl(x)) Is Nothing, nombre & ": still listed after Delete")
    End Sub

    ''' <summary>A table keyed by id is also loaded back by its own FillBy (id and connection in either order).</summary>
    Private Shared Sub PorId(o As Object, campo As String, valor1 As Object, valor2 As Object, Optional conUpsert As Boolean = True)
        IdaYVuelta(o, Function(x)
                          ' Looks for a public FillBy followed by the type name with two
                          ' parameters; when there is none, the load check is skipped.
                          Dim carga = x.GetType.GetMethods.FirstOrDefault(Function(m) m.Name = "FillBy" & x.GetType.Name AndAlso m.GetParameters.Length = 2)
                          If carga IsNot Nothing AndAlso x.id = o.id Then
                              Dim cargado = Activator.CreateInstance(x.GetType)
                              ' Arguments are built by type, the Integer one getting the id and
                              ' the other the connection, so either parameter order works.
                              carga.Invoke(cargado, carga.GetParameters.Select(Function(pa) If(pa.ParameterType Is GetType(Integer), CObj(o.id), StockDatos.Cn())).ToArray)
                              Assert.Equal(CallByName(x, campo, CallType.Get), CallByName(cargado, campo, CallType.Get))
                          End If
                          ' The row is matched by id whether or not a FillBy was found.
                          Return x.id = o.id
                      End Function, campo, valor1, valor2, conUpsert)
    End Sub

    <Fact>
    Public Sub CadaTablaDelStockHaceElViajeDeIdaYVuelta()
        StockDatos.Cn()
        Dim p = NuevoProducto("Tablas")
        Dim u = NuevaUnidad(p, Depo1, Now)
        Dim prop As New propiedad With {.nombre = "P" & Sello, .tipo = "TEXTO"}
        prop.Insert(StockDatos.Cn())
        Dim a = "a" & Sello, b = "b" & Sello

        PorId(New producto, "descripcion", a, b)
        PorId(New tipo_producto_calculo, "descripcion", a, b)
        PorId(New propiedad, "nombre", a, b)
        PorId(New producto_grupo, "nombre", a, b)
        PorId(New producto_stock_objetivo_deposito With {.producto_id = p.id, .deposito_id = Depo1.id}, "stock_objetivo", 1D, 2D)
        PorId(New lista_precio_marca, "porcentaje", 1D, 2D)
        PorId(New calendario_producto, "producto_id", 1, 2)
        PorId(New movimiento With {.producto_stk_id = u.id, .movimiento_estado_id = Ingreso.id}, "deposito_id", Depo1.id, Depo2.id)
        PorId(New movimiento_comprobante, "pago_vale_id", 1, 2)
        PorId(New producto_stk_conversion, "producto_stk_alta_id", 1, 2)
        PorId(New variacion_precio, "valor", 1D, 2D)
        PorId(New garantia, "nro_garantia", 1, 2)
        PorId(New transferencia, "nro_transferencia", 1, 2)
        PorId(New grupo_dep_deposito, "orden", 1, 2)
        PorId(New control_deposito, "fisico", 1, 2)
        PorId(New control_deposito_diferencia With {.control_deposito_id = 1}, "situacion", a, b)
        PorId(New inventario, "pertenece", a, b)
        PorId(New inventario_diferencia, "situacion", a, b)
        PorId(New material, "material", a, b)
        PorId(New material_utilidad, "utilidad", 1D, 2D)
        PorId(New costo_material, "cantidad", 1D, 2D)
        PorId(New trabajo_categoria, "nombre", a, b)
        PorId(New fornitura, "descripcion", a, b)
        ' proceso_cat goes through without the upsert step.
        PorId(New proceso_cat, "descripcion", a, b, conUpsert:=False)

        ' Tables whose key is not one generated id.
        IdaYVuelta(New combo With {.producto_id = p.id}, Function(x) x.producto_id = p.id, "tipo_descuento", "IMPORTE", "PORCENTAJE")
        IdaYVuelta(New combo_producto With {.combo_id = p.id, .producto_id = p.id}, Function(x) x.combo_id = p.id, "cantidad", 1D, 2D)
        IdaYVuelta(New producto_sucursal With {.producto_id = p.id, .sucursal_id = LaSucursal.id}, Function(x) x.producto_id = p.id, "stockminimo", 1D, 2D)
        ' Matched by both key columns, inventario_id and deposito_id.
        IdaYVuelta(New inventario_deposito With {.inventario_id = p.id, .deposito_id = Depo1.id}, Function(x) x.inventario_id = p.id AndAlso x.deposito_id = Depo1.id, "registrado", 1, 2)
        ' The last Nothing converts to False for conUpsert, so only insert, listing and delete are
        ' checked.
        IdaYVuelta(New trabajo_fornitura With {.trabajo_precio_id = p.id, .fornitura_id = 1}, Function(x) x.trabajo_precio_id = p.id, Nothing, Nothing, Nothing)
        IdaYVuelta(New propiedad_producto_stk With {.producto_stk_id = u.id, .propiedad_id = prop.id, .fecha_hora = New Date(2024, 1, 1)},
                   Function(x) x.producto_stk_id = u.id, "valor", a, b)
    End Sub
End Class
