''' <summary>
''' Sales: invoices, delivery notes, work, delivery, picking, production and payment orders,
''' purchase orders, order notes, fiscal lots, contracts, characteristics, bookings. Each job goes
''' through the entity classes on the session's connection, as the program joins them. Rows that
''' no sales class inserts are written with SQL. The test currencies are 9801 (pesos, rate 1)
''' and 9802 (rate 10); currency 1 is the pesos that payment orders count withholdings in.
''' </summary>
Public Class SalesTests
    ''' <summary>
    ''' Checks the sales entities' derived values, lookups and numbering against rows in the
    ''' database reached through Sesion.Conn. Ejecutar and Insertar write rows with SQL, binding
    ''' ?p0, ?p1 and so on by position. Sello and Numero give numbers and ids that change from run
    ''' to run. Several tests set the session's branch, company or user through ClsVariablesSesion
    ''' and reset them in Finally blocks. They do so because that instance is shared by every later
    ''' test.
    ''' </summary>
    Private Const PESOS As Integer = 9801
    Private Const DOLAR As Integer = 9802

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the currencies are prepared again before every
    ''' test.
    ''' </summary>
    Public Sub New()
        Sesion.Conn()
        PrepararMonedas()
    End Sub

    ''' <summary>
    ''' Binds each value to ?p0, ?p1 and onward in order, so one SQL string may use the same ?pN
    ''' more than once, as several inserts here do. Each call builds a new command on the session
    ''' connection.
    ''' </summary>
    Private Shared Sub Ejecutar(sql As String, ParamArray valores() As Object)
        Using cmd As New MySqlCommand(sql, Sesion.Conn())
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("?p" & i, valores(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' MySQL's LAST_INSERT_ID is kept per connection, so it returns the key of the insert just run
    ''' because both commands use Sesion.Conn(). For a multi-row insert it gives the first row's
    ''' key.
    ''' </summary>
    Private Shared Function Insertar(sql As String, ParamArray valores() As Object) As Integer
        Ejecutar(sql, valores)
        Using cmd As New MySqlCommand("SELECT LAST_INSERT_ID()", Sesion.Conn())
            Return CInt(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Eight hexadecimal characters from a new Guid, appended to invoice, note and order numbers so
    ''' each call gives a different number.
    ''' </summary>
    Private Shared Function Sello() As String
        Return Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    ''' <summary>A number no other test uses, for branches, companies and points of sale.</summary>
    Private Shared Function Numero() As Integer
        ' Static keeps one Random alive across calls. The bounds keep every result between 10000
        ' and 59999.
        Static azar As New Random()
        Return azar.Next(10000, 60000)
    End Function

    ''' <summary>The test currencies, and the session's list of currencies read again.</summary>
    Private Shared Sub PrepararMonedas()
        ' Upserts currency 1 and the two test currencies. On a duplicate key only cotizacion is
        ' rewritten, so a rate changed by an earlier run is set back. Clearing lst_Moneda makes
        ' the next read of the currency list go back to the table.
        Ejecutar("INSERT INTO moneda (id, nombre, simbolo, cotizacion) VALUES (1,'PESO','$',1),(?p0,'PESO PRUEBA','$',1),(?p1,'DOLAR PRUEBA','U$S',10) ON DUPLICATE KEY UPDATE cotizacion=VALUES(cotizacion)", PESOS, DOLAR)
        ClsEnumerados.Instancia.lst_Moneda = Nothing
    End Sub

    ''' <summary>A branch of the database, made the session's.</summary>
    Private Shared Function SucursalDeSesion() As sucursal
        Dim nro = Numero()
        ' The same ?p0 fills both nro and empresa_id, so the branch's number and its company id
        ' are one value.
        Dim s As New sucursal With {.id = Insertar("INSERT INTO sucursal (nro, nombre, empresa_id) VALUES (?p0, 'Prueba', ?p0)", nro), .nro = nro, .empresa_id = nro}
        ' Every caller must clear the session's Sucursal and Empresa afterwards, as those tests'
        ' Finally blocks do.
        ClsVariablesSesion.Instancia.Sucursal = s
        ClsVariablesSesion.Instancia.Empresa = New empresa With {.id = nro}
        Return s
    End Function

    Private Shared Function NuevaFactura(conciliado As Boolean, Optional tipo_factura As String = factura.TIPO_VENTA, Optional tipo As String = "B",
                                         Optional sucursal_id As Integer = 1) As factura
        ' Each invoice is dated today, at point of sale 1, and numbered "0001-" plus a Sello. By
        ' default it is a type B sale on branch 1.
        Dim f As New factura With {.fecha = Date.Today, .tipo = tipo, .tipo_factura = tipo_factura, .nro_factura = "0001-" & Sello(),
                                   .conciliado = conciliado, .sucursal_id = sucursal_id, .pto_vta_id = 1}
        f.Insert(Sesion.Conn())
        Return f
    End Function

    Private Shared Function NuevaLinea(f As factura, moneda_id As Integer, cantidad As Decimal, precio As Decimal, iva As Decimal, Optional suntuario As Decimal = 0,
                                       Optional bonificacion As Decimal = 0, Optional interes As Decimal = 0) As factura_linea
        ' iva and suntuario are percentages, while bonificacion and interes are amounts. The first
        ' line of the totals test shows this, taking 24.2 off 2 x 121.
        Dim l As New factura_linea With {.factura_id = f.id, .moneda_id = moneda_id, .cantidad = cantidad, .precio = precio, .iva = iva,
                                         .suntuario = suntuario, .bonificacion = bonificacion, .interes = interes, .descripcion = "Prueba"}
        l.Insert(Sesion.Conn())
        Return l
    End Function

    ''' <summary>
    ''' Loads the invoice by id into a new instance, so its lines and totals come from the database
    ''' and not from the object the test built.
    ''' </summary>
    Private Shared Function Leer(f As factura) As factura
        Dim leida As New factura
        leida.FillByfactura(f.id, Sesion.Conn())
        Return leida
    End Function

#Region "Facturas"
    <Fact>
    Public Sub Factura_ConLineas_SeLeeConSusTotalesEnPesosYEnLaMonedaDeCarga()
        Dim f = NuevaFactura(True)
        ' 2 x 121 at 21% with 24.20 off and 12.10 of interest: 229.90, whose VAT is 42 - 4.20 + 2.10.
        NuevaLinea(f, PESOS, 2, 121, 21, bonificacion:=24.2D, interes:=12.1D)
        ' 11 dollars at 10%: 110 pesos, 10 of them VAT.
        NuevaLinea(f, DOLAR, 1, 11, 10)
        ' 130 with 21% VAT and 9% luxury tax hold 21 and 9.
        NuevaLinea(f, PESOS, 1, 130, 21, suntuario:=9)
        ' The additional exchange rate of 10 is what v_TotalEnCambios divides by: 469.9 / 10 =
        ' 46.99.
        f.setAdicional(factura.vNombreAdicCotizacion, "10")
        f.Update(Sesion.Conn())

        Dim leida = Leer(f)
        Dim l = leida.lst_FacturaLinea
        ' Subtotals are in pesos: the dollar line's 11 at rate 10 is 110.
        Assert.Equal({229.9D, 110D, 130D}, l.Select(Function(x) x.v_Subtotal))
        ' Counted for the other settled flag, the discounted line adds nothing, not minus its discount.
        Assert.Equal(0D, l(0).v_Subtotal(False))
        Assert.Equal({39.9D, 10D, 21D}, l.Select(Function(x) x.vMontoTotalIvaPeso))
        Assert.Equal(9D, l(2).v_montoSuntuarioPeso)
        ' In its own currency the dollar line is 11; a line in another currency counts nothing there.
        Dim enDolares = ClsEnumerados.Instancia.lst_Moneda.Find(Function(m) m.id = DOLAR)
        Assert.Equal(11D, l(1).v_Subtotal(enDolares))
        Assert.Equal(0D, l(0).v_Subtotal(enDolares))
        ' Total 229.9 + 110 + 130 = 469.9; VAT 39.9 + 10 + 21 = 70.9; only the third line has
        ' luxury tax.
        Assert.Equal(469.9D, leida.v_TotalFactura)
        Assert.Equal(70.9D, leida.v_TotalIva)
        Assert.Equal(9D, leida.v_TotalSuntuario)
        Assert.Equal(46.99D, leida.v_TotalEnCambios)
    End Sub

    <Fact>
    Public Sub Factura_NoConciliada_NoTieneIvaNiSuntuario()
        Dim f = NuevaFactura(False)
        NuevaLinea(f, PESOS, 1, 130, 21, suntuario:=9)
        Dim leida = Leer(f)
        ' Not conciliado, the 130 line counts whole and no VAT or luxury tax is split out of it.
        Assert.Equal(130D, leida.v_TotalFactura)
        Assert.Equal(0D, leida.v_TotalIva)
        Assert.Equal(0D, leida.v_TotalSuntuario)
    End Sub

    <Fact>
    Public Sub Factura_EnPesosAUnaFecha_TomaLaCotizacionDeEseDia()
        Dim f = NuevaFactura(True)
        Dim l = NuevaLinea(f, DOLAR, 1, 11, 10)
        ' Gives the dollar a historic rate of 4 dated before the day the test asks about.
        ' Rerunning rewrites the same row to 4.
        Ejecutar("INSERT INTO moneda_historico (moneda_id, fechahora, cotizacion) VALUES (?p0, '2001-01-01', 4) ON DUPLICATE KEY UPDATE cotizacion=4", DOLAR)
        Dim leida As New factura_linea
        leida.FillByfactura_linea(l.id, Sesion.Conn())
        ' At that rate the line's 11 dollars are 44 pesos and its 1 dollar of VAT is 4.
        Assert.Equal(44D, leida.vSubtotalAFecha(New Date(2001, 6, 1)))
        Assert.Equal(4D, leida.vMontoTotalIvaPesoAFecha(New Date(2001, 6, 1)))
    End Sub

    <Fact>
    Public Sub Factura_PreciosDeLineaYExtras_SeSumanEnPesos()
        Dim f = NuevaFactura(True)
        Dim l = NuevaLinea(f, PESOS, 1, 121, 21)
        ' A price of 12.10 dollars counted as conciliado adds 121 pesos and their VAT; one that is not adds only the amount.
        For Each p In {New factura_linea_precio With {.factura_linea_id = l.id, .moneda_id = DOLAR, .conciliado = True, .importe = 12.1D},
                       New factura_linea_precio With {.factura_linea_id = l.id, .moneda_id = PESOS, .conciliado = False, .importe = 60.5D}}
            p.Insert(Sesion.Conn())
        Next
        Dim extra As New factura_extra With {.factura_id = f.id, .moneda_id = DOLAR, .importe = 5}
        extra.Insert(Sesion.Conn())
        ' Saving and deleting the invoice's extra in another currency leaves the dollar one as it is.
        Dim enPesos As New factura_extra With {.factura_id = f.id, .moneda_id = PESOS, .importe = 7}
        enPesos.Insert(Sesion.Conn())
        enPesos.importe = 8
        enPesos.Update(Sesion.Conn())
        enPesos.Delete(Sesion.Conn())

        Dim leida = Leer(f)
        Dim linea = leida.lst_FacturaLinea.Single
        ' 302.5 = the line's own 121 + the 12.1-dollar price at rate 10 (121) + the peso price of
        ' 60.5.
        Assert.Equal(302.5D, linea.v_Subtotal)
        ' 42 = 21 from the line's 121 and 21 from the conciliado price's 121; the other price adds
        ' no VAT.
        Assert.Equal(42D, linea.vMontoTotalIvaPeso)
        ' 121 pesos without 21% VAT is 100.
        Assert.Equal(100D, linea.lst_Factura_Linea_Precio.Single(Function(p) p.conciliado).v_importePesoSinIva)
        Assert.Equal(302.5D, leida.v_TotalFactura)
        ' Only the 5-dollar extra is left, and at rate 10 it is 50 pesos.
        Assert.Equal(50D, leida.lst_FacturaExtra.Single.v_ImportePeso)
    End Sub

    <Fact>
    Public Sub Factura_NumeroRepetido_SeRechazaEnSuNumeracion()
        Dim f = NuevaFactura(True)
        Dim otra As New factura With {.tipo = f.tipo, .tipo_factura = factura.TIPO_VENTA, .nro_factura = f.nro_factura, .conciliado = True,
                                      .sucursal_id = f.sucursal_id, .pto_vta_id = f.pto_vta_id}
        ' An unsaved invoice carrying f's number, type, branch and point of sale counts as a
        ' repeat. f itself is saved, and it is not its own repeat.
        Assert.True(otra.nroRepetido)
        Assert.False(f.nroRepetido)
        ' A non-fiscal point of sale numbers sales and credit notes in one series; another branch has its own.
        otra.tipo_factura = factura.TIPO_NC_VENTA
        Assert.True(otra.nroRepetido)
        ' Moving the copy to branch 2 puts it in another series.
        otra.sucursal_id = 2
        Assert.False(otra.nroRepetido)
        otra.nro_factura &= "X"
        Assert.False(otra.nroRepetido)

        ' A purchase number is the supplier's: any branch, and only that supplier's when one is given.
        Dim compra = NuevaFactura(True, factura.TIPO_COMPRA)
        ' entidad_id 77 is the supplier the purchase is saved under.
        compra.entidad_id = 77
        compra.Update(Sesion.Conn())
        ' A purchase debit note on branch 9 with the purchase's number; the branch does not matter
        ' for purchases.
        Dim otraCompra As New factura With {.tipo = compra.tipo, .tipo_factura = factura.TIPO_ND_COMPRA, .nro_factura = compra.nro_factura, .conciliado = True, .sucursal_id = 9}
        Assert.True(otraCompra.nroRepetido)
        ' Given a supplier id, nroRepetido looks only at that supplier's invoices: 77 matches and
        ' 78 does not.
        Assert.True(otraCompra.nroRepetido(77))
        Assert.False(otraCompra.nroRepetido(78))
        otraCompra.tipo_factura = factura.TIPO_NC_COMPRA
        ' The purchase credit note is expected not to clash with the purchase's number.
        Assert.False(otraCompra.nroRepetido)
    End Sub

    <Fact>
    Public Sub Factura_LineasPendientes_PorSucursalYPorProducto()
        ' suc serves as the branch and as the product id of both pending rows, so both lookups
        ' return only this test's rows.
        Dim suc = Numero()
        Dim f = NuevaFactura(True, sucursal_id:=suc)
        Dim pendiente = NuevaLinea(f, PESOS, 3, 1, 21)
        Dim entregada = NuevaLinea(f, PESOS, 2, 1, 21)
        For Each fp In {New factura_pendiente With {.factura_linea_id = pendiente.id, .producto_id = suc, .pendiente = True, .cantidad = 3},
                        New factura_pendiente With {.factura_linea_id = entregada.id, .producto_id = suc, .pendiente = False, .cantidad = 2}}
            fp.Insert(Sesion.Conn())
        Next
        ' Only the row flagged pendiente is listed for the branch.
        Assert.Equal(pendiente.id, factura_pendiente.FillListPendientesBySucursal(suc, Sesion.Conn()).Single.factura_linea_id)
        Assert.Equal(2, factura_pendiente.FillListByProducto(suc, Sesion.Conn()).Count)
        ' With the "0" filter only the row not pending is returned, which is the delivered line.
        Assert.Equal(entregada.id, factura_pendiente.FillListByProducto(suc, Sesion.Conn(), "0").Single.factura_linea_id)
        ' The invoice line reaches its factura_pendiente row through FacturaPendiente, which holds
        ' the quantity 3.
        Assert.Equal(3D, pendiente.FacturaPendiente.cantidad)
    End Sub

    <Fact>
    Public Sub Factura_LineasEnlazadasARemitosYAOrdenes()
        Dim o As New orden With {.nro_orden = "1-" & Sello(), .sucursal_id = 1, .fecha_hora = Date.Now}
        o.Insert(Sesion.Conn())
        ' The job row is written with SQL, with an agreed price of 100, and Insertar returns its
        ' id for the link below.
        Dim trabajo = Insertar("INSERT INTO orden_trabajo (orden_id, precio_pactado) VALUES (?p0, 100)", o.id)
        Dim material As New orden_material With {.orden_id = o.id, .cantidad = 1, .importe = 50, .pertenece = "ESTUDIO"}
        material.Insert(Sesion.Conn())
        Dim f = NuevaFactura(True)
        Dim fl As New factura_linea With {.factura_id = f.id, .moneda_id = PESOS, .cantidad = 1, .precio = 150, .orden_id = o.id, .descripcion = "Orden"}
        fl.Insert(Sesion.Conn())
        ' Two links from the same invoice line: one to the job and one to the material.
        For Each flo In {New factura_linea_orden With {.factura_linea_id = fl.id, .orden_trabajo_id = trabajo},
                         New factura_linea_orden With {.factura_linea_id = fl.id, .orden_material_id = material.id}}
            flo.Insert(Sesion.Conn())
        Next

        Dim leida As New factura_linea
        leida.FillByfactura_linea(fl.id, Sesion.Conn())
        Assert.Equal(2, leida.lst_Factura_Linea_Orden.Count)
        ' Listing links by the order's id finds both, since the invoice line carries orden_id.
        Assert.Equal(2, factura_linea_orden.FillListByOrdenIds(New List(Of Integer) From {o.id}, Sesion.Conn()).Count)
        Dim porMaterial As New factura_linea_orden
        ' The link is found from the material's side too and points back to the invoice line.
        porMaterial.FillByOrdenMaterial(material.id, Sesion.Conn())
        Assert.Equal(fl.id, porMaterial.factura_linea_id)
        Dim leida2 As New orden
        leida2.FillByorden(o.id, Sesion.Conn())
        Assert.Equal(fl.id, leida2.lst_FacturaLinea.Single.id)
        ' v_NroFacturasCliente here is the single invoice's prefix, type and number, followed by a
        ' space and CR LF.
        Assert.Equal(f.v_PrefijoTipoNro & " " & vbCrLf, leida2.v_NroFacturasCliente)
    End Sub

    <Fact>
    Public Sub Factura_UltimaDeCadaEntidadYPorLineaDePromocion()
        ' One random number serves as the customer id and as the promotion line id.
        Dim entidad = Numero()
        Dim vieja = NuevaFactura(True)
        vieja.entidad_id = entidad
        ' The older invoice is dated yesterday, so the newer one is the customer's last.
        vieja.fecha = Date.Today.AddDays(-1)
        vieja.Update(Sesion.Conn())
        Dim ultima = NuevaFactura(True)
        ultima.entidad_id = entidad
        ultima.Update(Sesion.Conn())
        Assert.Equal(ultima.id, factura.FillListUltimaFacturaByEntidadIds(New List(Of Integer) From {entidad}, Sesion.Conn()).Single.id)

        ' Empty seller and branch lists filter nothing.
        Dim l As New factura_linea With {.factura_id = ultima.id, .moneda_id = PESOS, .cantidad = 1, .precio = 1, .promocion_linea_id = entidad}
        l.Insert(Sesion.Conn())
        ' Both dates are today.
        Dim porPromocion = factura.FillListByPromocionLineas(Sesion.Conn(), Date.Today, Date.Today, New List(Of Integer) From {entidad}, New List(Of Integer), New List(Of Integer))
        Assert.Contains(ultima.id, porPromocion.Select(Function(x) x.id))
        ' Only invoices that have a promotion line are listed as such.
        Dim sinPromocion = NuevaFactura(True)
        NuevaLinea(sinPromocion, PESOS, 1, 1, 21)
        Dim conPromocion = factura.FillListByFacConLineasPromocion(Sesion.Conn(), Date.Today, Date.Today).Select(Function(x) x.id)
        Assert.Contains(ultima.id, conPromocion)
        Assert.DoesNotContain(sinPromocion.id, conPromocion)
        ' A branch missing from the session's list gives an empty branch.
        Assert.Equal(0, (New factura With {.sucursal_id = entidad}).Sucursal.id)
    End Sub
#End Region

#Region "Caracteristicas"
    <Fact>
    Public Sub Caracteristicas_DeFacturaReciboPresupuestoYOrden_SeLeenPorSuComprobante()
        ' One random n serves as the invoice, receipt, budget and order id, so each lookup below
        ' returns only this test's rows.
        Dim n = Numero()
        For Each c In {New factura_caracteristica With {.factura_id = n, .caracteristica_id = 1, .usuario_fin_id = 3},
                       New factura_caracteristica With {.factura_id = n, .caracteristica_id = 2}}
            c.Insert(Sesion.Conn())
        Next
        Dim rc As New recibo_caracteristica With {.recibo_id = n, .caracteristica_id = 1, .usuario_fin_id = 3}
        rc.Insert(Sesion.Conn())
        Dim pc As New presupuesto_caracteristica With {.presupuesto_id = n, .caracteristica_id = 1}
        pc.Insert(Sesion.Conn())
        Dim oc As New orden_caracteristica With {.orden_id = n, .caracteristica_id = 1}
        oc.Insert(Sesion.Conn())

        Dim ids As New List(Of Integer) From {n}
        ' Ordered by characteristic, the first has a finishing user and reads as finalizada; the
        ' second has none.
        Assert.Equal({True, False}, factura_caracteristica.fillListFactura(n, Sesion.Conn()).OrderBy(Function(x) x.caracteristica_id).Select(Function(x) x.vFinalizada))
        Assert.Equal(2, factura_caracteristica.FillListByfacturaIds(ids, Sesion.Conn()).Count)
        Assert.True(recibo_caracteristica.fillListrecibo(n, Sesion.Conn()).Single.vFinalizada)
        Assert.Equal(rc.id, recibo_caracteristica.FillListByreciboIds(ids, Sesion.Conn()).Single.id)
        ' presupuesto_caracteristica's list is called without a connection argument.
        Assert.Equal(pc.id, presupuesto_caracteristica.FillListByPresupuestoIds(ids).Single.id)
        Assert.False(orden_caracteristica.FillListByOrdenIds(ids, Sesion.Conn()).Single.vFinalizada)
    End Sub
#End Region

#Region "Remitos"
    Private Shared Function NuevoRemito(num As String, Optional sucursal_origen_id As Integer = 0, Optional sucursal_destino_id As Integer = 0,
                                        Optional entidad_origen_id As Integer = 0, Optional entidad_destino_id As Integer = 0, Optional pertenece As String = "INTERNO") As remito
        ' Each note is stamped now. Branches and entities not given stay 0, and pertenece defaults
        ' to INTERNO.
        Dim r As New remito With {.num_remito = num, .fechahora = Date.Now, .pertenece = pertenece, .sucursal_origen_id = sucursal_origen_id,
                                  .sucursal_destino_id = sucursal_destino_id, .entidad_origen_id = entidad_origen_id, .entidad_destino_id = entidad_destino_id}
        r.Insert(Sesion.Conn())
        Return r
    End Function

    <Fact>
    Public Sub Remito_SiguienteNumeroYExistencia()
        Dim suc = Numero()
        ' ReturnLastNro and ReturnLastNroReposicion are called on empty notes, so the session's
        ' branch is set to suc and cleared in Finally.
        ClsVariablesSesion.Instancia.Sucursal = New sucursal With {.id = suc}
        Try
            ' Three notes from suc: number 41 toward another branch, 9 toward an entity, and 5
            ' toward suc itself.
            NuevoRemito("0001-00000041", sucursal_origen_id:=suc, sucursal_destino_id:=suc + 1)
            NuevoRemito("0001-00000009", sucursal_origen_id:=suc, entidad_destino_id:=5)
            NuevoRemito("0001-00000005", sucursal_origen_id:=suc, sucursal_destino_id:=suc)
            Dim deProveedor = NuevoRemito("R" & Sello() & "-7", entidad_origen_id:=suc, pertenece:="PROVEEDOR")
            ' The next number of the branch follows its highest one; the supplier's series is its own.
            Assert.Equal(42, New remito().ReturnLastNro())
            ' With entidad_origen_id set to suc, the supplier's note ending in -7 gives 7 + 1 = 8.
            Assert.Equal(8, New remito With {.entidad_origen_id = suc}.ReturnLastNro())
            ' Only the note from suc to itself counts as restocking, so the next restocking number
            ' is 5 + 1 = 6.
            Assert.Equal(6, New remito().ReturnLastNroReposicion())

            ' The same number from the same branch exists only toward the same kind of destination.
            Assert.True(New remito With {.num_remito = "0001-00000041", .sucursal_origen_id = suc, .sucursal_destino_id = 1}.isExist)
            Assert.False(New remito With {.num_remito = "0001-00000041", .sucursal_origen_id = suc, .entidad_destino_id = 1}.isExist)
            ' isExistOnlyNro compares the number alone.
            Assert.True(New remito With {.num_remito = deProveedor.num_remito}.isExistOnlyNro)
            ' A saved note is not its own repeat; another one of the same supplier is.
            Assert.True(deProveedor.isExistDeEntidadOrigen)
            Assert.False(deProveedor.ExisteRemitoOrigenIgual)
            Assert.True(New remito With {.num_remito = deProveedor.num_remito, .entidad_origen_id = suc}.ExisteRemitoOrigenIgual)
        Finally
            ClsVariablesSesion.Instancia.Sucursal = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub Remito_LineaFacturadaEnParte_PendienteCostoYPrecio()
        Dim f = NuevaFactura(True)
        Dim fl = NuevaLinea(f, PESOS, 3, 100, 21)
        Dim r = NuevoRemito("0001-" & Sello(), entidad_destino_id:=5, pertenece:="CLIENTE")
        ' The note line of 3 points at the invoice line. It is also linked for 2 units through
        ' factura_linea_remito_linea.
        Dim rl As New remito_linea With {.remito_id = r.id, .factura_linea_id = fl.id, .descripcion = "X", .cantidad = 3}
        rl.Insert(Sesion.Conn())
        Dim enlace As New factura_linea_remito_linea With {.factura_linea_id = fl.id, .remito_linea_id = rl.id, .cantidad = 2}
        enlace.Insert(Sesion.Conn())
        ' A unit of the same invoice line came back on a note from the customer.
        Dim devolucion = NuevoRemito("0001-" & Sello(), entidad_origen_id:=5, pertenece:="CLIENTE")
        ' The returned unit's note comes from the customer, so it is an incoming note.
        Dim rlDevuelta As New remito_linea With {.remito_id = devolucion.id, .factura_linea_id = fl.id, .descripcion = "X", .cantidad = 1}
        rlDevuelta.Insert(Sesion.Conn())
        Dim enlaceDevuelto As New factura_linea_remito_linea With {.factura_linea_id = fl.id, .remito_linea_id = rlDevuelta.id, .cantidad = 1}
        enlaceDevuelto.Insert(Sesion.Conn())

        Dim leido As New remito
        leido.FillByremito(r.id, Sesion.Conn())
        Dim linea = leido.lst_RemitoLinea.Single
        Assert.Equal(1D, linea.v_CantidadPendienteFacturaLinea)
        ' Of the invoice line's notes only those that go out count against what is still to go out.
        Assert.Equal(1D, linea.v_CantidadPendienteEgrFacturaLinea)
        ' Without a product the line is valued at its invoice line's unit price: 300 / 3.
        Assert.Equal(300D, linea.v_CostoLinea)
        Assert.Equal(300D, linea.vSubTotal)
        Assert.Equal(300D, leido.v_totalCosto)
        Assert.Equal(100D, leido.v_totalPrecio)
        ' v_FacturasNro shows the linked invoice's prefix, type and number.
        Assert.Equal(f.v_PrefijoTipoNro, linea.v_FacturasNro)

        ' The line passes to another invoice line.
        Dim otra = NuevaLinea(f, PESOS, 1, 50, 21)
        linea.factura_linea_id = otra.id
        ' UpdateFacturaLinea is passed Nothing instead of a connection; the reload below shows the
        ' new invoice line was saved.
        linea.UpdateFacturaLinea(Nothing)
        Dim releida As New remito_linea
        releida.FillByremito_linea(rl.id, Sesion.Conn())
        Assert.Equal(otra.id, releida.factura_linea_id)

        ' An invoice line of no quantity values the line at its subtotal times the quantity, as its cost does.
        Dim sinCantidad As New remito_linea With {.factura_linea_id = NuevaLinea(f, PESOS, 0, 50, 21).id, .cantidad = 2}
        Assert.Equal(sinCantidad.v_CostoLinea, sinCantidad.vSubTotal)
    End Sub

    <Fact>
    Public Sub RemitoLinea_DeVariasLineasDeFactura_SeLeenPorSusIds()
        Dim f = NuevaFactura(True)
        Dim ids As New List(Of Integer)
        For Each fl In {NuevaLinea(f, PESOS, 1, 10, 21), NuevaLinea(f, PESOS, 2, 10, 21)}
            ' These lines have no note; they are tied only to their invoice lines, one with
            ' quantity 1 and one with 2.
            Dim rl As New remito_linea With {.factura_linea_id = fl.id, .descripcion = "X", .cantidad = fl.cantidad}
            rl.Insert(Sesion.Conn())
            ids.Add(fl.id)
        Next
        Dim leidas = remito_linea.FillListByVNLFacturaLineaIds(ids, Sesion.Conn())
        ' The ids read back, sorted, must equal the two invoice line ids. Those were added in the
        ' order they were inserted, so they are ascending.
        Assert.Equal(ids, leidas.Select(Function(x) x.factura_linea_id).OrderBy(Function(x) x))
    End Sub

    <Fact>
    Public Sub Remito_DeProveedor_PendienteDeRecibirSoloPorSusFacturasDeCompra()
        Dim compra = NuevaFactura(True, factura.TIPO_COMPRA)
        Dim venta = NuevaFactura(True)
        Dim r = NuevoRemito("0001-" & Sello(), entidad_origen_id:=5, pertenece:="PROVEEDOR")
        Dim rl As New remito_linea With {.remito_id = r.id, .descripcion = "X", .cantidad = 10}
        rl.Insert(Sesion.Conn())
        For Each fl In {NuevaLinea(compra, PESOS, 4, 1, 21), NuevaLinea(venta, PESOS, 1, 1, 21)}
            ' Each invoice line links to the same note line for its full quantity: 4 from the
            ' purchase and 1 from the sale.
            Dim enlace As New factura_linea_remito_linea With {.factura_linea_id = fl.id, .remito_linea_id = rl.id, .cantidad = fl.cantidad}
            enlace.Insert(Sesion.Conn())
        Next

        Dim leido As New remito
        leido.FillByremito(r.id, Sesion.Conn())
        ' 10 received less the purchase invoice's 4 leaves 6; the sale's 1 is not subtracted.
        Assert.Equal(6D, leido.lst_RemitoLinea.Single.v_CantPendienteIngr)
        Assert.True(leido.vPendiente)
        Assert.False(leido.v_entregadoTotal)
    End Sub

    <Fact>
    Public Sub Remito_NumeroDeOrdenDeEntrega_SeLeePorLaLineaQueLaTiene()
        Dim r = NuevoRemito("0001-" & Sello(), entidad_destino_id:=5, pertenece:="CLIENTE")
        Dim nro = "OE-" & Sello()
        ' The delivery order is written with SQL. The Finally block removes it along with its
        ' lines, their pickup links, the note's lines and the note.
        Dim oe = Insertar("INSERT INTO orden_entrega (nro_orden) VALUES (?p0)", nro)
        Try
            ' The first line is a manual one; the second came from the delivery order.
            Dim manual As New remito_linea With {.remito_id = r.id, .descripcion = "Manual", .cantidad = 1}
            manual.Insert(Sesion.Conn())
            Dim deOrden As New remito_linea With {.remito_id = r.id, .descripcion = "X", .cantidad = 1}
            deOrden.Insert(Sesion.Conn())
            Dim oel = Insertar("INSERT INTO orden_entrega_linea (orden_entrega_id) VALUES (?p0)", oe)
            ' The same ?p0 fills the pickup id and the delivery line id; the pickup row points at
            ' the second note line.
            Ejecutar("INSERT INTO orden_entrega_retiro_linea (orden_entrega_retiro_id, orden_entrega_linea_id, remito_linea_id) VALUES (?p0, ?p0, ?p1)", oel, deOrden.id)

            Dim leido As New remito
            leido.FillByremito(r.id, Sesion.Conn())
            Assert.Equal(nro, leido.v_NroOrdenEntrega)
        Finally
            ' The multi-table DELETE with LEFT JOIN removes the delivery lines even when they have
            ' no pickup row.
            Ejecutar("DELETE oerl, oel FROM orden_entrega_linea oel LEFT JOIN orden_entrega_retiro_linea oerl ON oerl.orden_entrega_linea_id = oel.id WHERE oel.orden_entrega_id = ?p0", oe)
            Ejecutar("DELETE FROM orden_entrega WHERE id = ?p0", oe)
            Ejecutar("DELETE FROM remito_linea WHERE remito_id = ?p0", r.id)
            r.Delete(Sesion.Conn())
        End Try
    End Sub

    <Fact>
    Public Sub Remito_InternosDeLaSucursalDeSesion_PendientesDelDiaSinAnular()
        Dim suc = Numero()
        ClsVariablesSesion.Instancia.Sucursal = New sucursal With {.id = suc}
        ' One from a customer, one delivered, one voided and one of another day are left out.
        Dim notas = {NuevoRemito("0001-" & Sello(), sucursal_origen_id:=suc + 1, sucursal_destino_id:=suc),
                     NuevoRemito("0001-" & Sello(), sucursal_destino_id:=suc, entidad_origen_id:=5, pertenece:="CLIENTE"),
                     NuevoRemito("0001-" & Sello(), sucursal_origen_id:=suc, sucursal_destino_id:=suc + 1),
                     NuevoRemito("0001-" & Sello(), sucursal_origen_id:=suc, sucursal_destino_id:=suc + 1),
                     NuevoRemito("0001-" & Sello(), sucursal_origen_id:=suc + 1, sucursal_destino_id:=suc)}
        Try
            ' notas(2) is marked delivered, notas(3) voided and notas(4) moved ten days back;
            ' notas(0) enters suc from another branch today.
            notas(2).entregado = Date.Now
            notas(3).anulado = True
            notas(4).fechahora = Date.Now.AddDays(-10)
            For Each r In notas
                r.Update(Sesion.Conn())
            Next
            ' With "IntAmbos" and "si", only notas(0) is expected among today's notes.
            Assert.Equal({notas(0).id}, remito.FillListByTipoSucSesion("IntAmbos", "si", Date.Today, Date.Today).Select(Function(x) x.id))
            ' Asking for voided notes with "ambos" returns notas(3), which leaves suc, so
            ' "IntAmbos" also covers notes going out of the branch.
            Assert.Equal({notas(3).id}, remito.FillListByTipoSucSesion("IntAmbos", "ambos", Date.Today, Date.Today, anulado:=True).Select(Function(x) x.id))
        Finally
            ClsVariablesSesion.Instancia.Sucursal = Nothing
            For Each r In notas
                r.Delete(Sesion.Conn())
            Next
        End Try
    End Sub

    <Fact>
    Public Sub RemitoLinea_DeUnaUnidadDeStock_TomaLaUtilidadDeSuProductoYSusMovimientosYCostos()
        StockDatos.Cn()
        Dim p = StockDatos.NuevoProducto("Remito")
        Dim u As New producto_stk With {.producto_id = p.id}
        Try
            u.Insert(Sesion.Conn())
            ' A UTILIDAD component of 30 on the product gives a note line naming that unit a
            ' utilidad of 30.
            StockDatos.Guardar(StockDatos.Componente("UTILIDAD", "Importe", 30, p.id))
            Assert.Equal(30.0, New remito_linea With {.producto_stk_id = u.id}.vUtilidad)

            ' Loaded with its note's relations, the unit holds its movements and material costs.
            Dim r = NuevoRemito("0001-" & Sello())
            Dim rl As New remito_linea With {.remito_id = r.id, .producto_stk_id = u.id, .descripcion = "X", .cantidad = 1}
            rl.Insert(Sesion.Conn())
            Dim mov = Insertar("INSERT INTO movimiento (fechahora, estado, producto_stk_id, remito_id) VALUES (NOW(), 'INGRESO', ?p0, ?p1)", u.id, r.id)
            Dim costo = Insertar("INSERT INTO costo_material (cantidad, producto_stk_id, material_id) VALUES (2, ?p0, 1)", u.id)
            ' The unit is reached through the note's line after CargarRelaciones fills the list's
            ' relations; its movement and material cost come with it.
            Dim unidad = remito.CargarRelaciones(New List(Of remito) From {r}).Single.lst_RemitoLinea.Single.Producto_Stk
            Assert.Equal(mov, unidad.lst_Movimiento.Single.id)
            Assert.Equal(costo, unidad.lst_CostoMaterial.Single.id)
        Finally
            ClsVariablesSesion.Instancia.Sucursal = Nothing
            ClsVariablesSesion.Instancia.Empresa = Nothing
            ' Rows are removed children first: movements and costs, the product's calculation
            ' rows, the unit, then the product.
            Ejecutar("DELETE FROM movimiento WHERE producto_stk_id = ?p0", u.id)
            Ejecutar("DELETE FROM costo_material WHERE producto_stk_id = ?p0", u.id)
            Ejecutar("DELETE FROM producto_calculo WHERE producto_id = ?p0", p.id)
            Ejecutar("DELETE FROM producto_stk WHERE producto_id = ?p0", p.id)
            Ejecutar("DELETE FROM producto WHERE id = ?p0", p.id)
        End Try
    End Sub

    <Fact>
    Public Sub Remito_QueDifiereDeLaNotaDeCredito_LoSenala()
        Dim nc = NuevaFactura(True, factura.TIPO_NC_VENTA)
        Dim l = NuevaLinea(nc, PESOS, 3, 10, 21)
        Dim r = NuevoRemito("0001-" & Sello(), pertenece:="INTERNO")
        Dim rl As New remito_linea With {.remito_id = r.id, .factura_linea_id = l.id, .descripcion = "Prueba", .cantidad = 2, .precio = 10}
        rl.Insert(Sesion.Conn())

        Dim leida As New factura_linea
        leida.FillByfactura_linea(l.id, Sesion.Conn())
        ' 3 on the credit note less 2 on the note leaves 1 pending.
        Assert.Equal(1D, leida.v_CantidadPendienteRemitoLinea)
        ' The difference text shows both quantities.
        Assert.Equal("NC: 3 / Remito: 2", leida.getDiferenciaLineaNCyRemito)
        Dim leido As New remito
        leido.FillByremito(r.id, Sesion.Conn())
        Assert.Equal("El Remito difiere de la NC", leido.vDiferenciaNCyRemito)

        ' With the note line at 3 the quantities match, and the text comes back empty.
        rl.cantidad = 3
        rl.Update(Sesion.Conn())
        leida = New factura_linea
        leida.FillByfactura_linea(l.id, Sesion.Conn())
        Assert.Equal("", leida.getDiferenciaLineaNCyRemito)
    End Sub
#End Region

#Region "Ordenes de trabajo"
    <Fact>
    Public Sub Orden_PrecioYCostoDeTrabajosMaterialesYFornituras_NumeroYExistencia()
        Dim suc = SucursalDeSesion()
        Try
            Dim o As New orden With {.nro_orden = "1-00000041", .sucursal_id = suc.id, .fecha_hora = Date.Now}
            o.Insert(Sesion.Conn())
            ' The saved order is not its own repeat. A new one with the same number and branch is,
            ' isExists checks the number alone, and the next number is 41 + 1.
            Assert.False(o.NroRepetido)
            Assert.True(New orden With {.nro_orden = o.nro_orden, .sucursal_id = suc.id}.NroRepetido)
            Assert.True(New orden With {.nro_orden = o.nro_orden}.isExists)
            Assert.Equal(42, New orden().ReturnLastNro())

            ' Each job is its agreed price less the customer's discount, and costs what was agreed.
            Ejecutar("INSERT INTO orden_trabajo (orden_id, precio_pactado, bonificacion_cliente, costo_pactado) VALUES (?p0,500,50,300),(?p0,200,0,120)", o.id)
            ' A material costs its quantity at its currency's rate (10); the customer's own costs nothing and is not charged.
            Dim mat = Insertar("INSERT INTO material (material, moneda_id) VALUES ('Prueba', ?p0)", DOLAR)
            ' Clearing lstMaterial makes the material list load again and include the material
            ' just inserted.
            ClsEnumerados.Instancia.lstMaterial = Nothing
            For Each m In {New orden_material With {.orden_id = o.id, .material_id = mat, .cantidad = 2, .importe = 150, .bonificacion = 10, .pertenece = "ESTUDIO"},
                           New orden_material With {.orden_id = o.id, .material_id = mat, .cantidad = 1, .importe = 99, .pertenece = "CLIENTE"},
                           New orden_material With {.orden_id = o.id, .material_id = mat, .cantidad = 3, .importe = 60, .pertenece = "TALLER"}}
                m.Insert(Sesion.Conn())
            Next
            Dim fornitura = Insertar("INSERT INTO fornitura (descripcion, costo, precio) VALUES ('Prueba', 25, 80)")
            ' Clearing lstFornituras makes the parts list load again and include the new part.
            ClsEnumerados.Instancia.lstFornituras = Nothing
            Dim ofo As New orden_fornitura With {.orden_id = o.id, .fornitura_id = fornitura, .bonificacion = 5}
            ofo.Insert(Sesion.Conn())

            Dim leida As New orden
            leida.FillByorden(o.id, Sesion.Conn())
            Assert.Equal(650D, leida.vPrecioTotalTrabajos)
            Assert.Equal(420D, leida.v_costoTrabajos)
            ' The ESTUDIO material's 150 less 10 gives 140 and the TALLER one's 60 counts as is.
            ' The part's price 80 less 5 gives 75, while the CLIENTE material adds nothing.
            Assert.Equal(650D + 140D + 60D + 75D, leida.v_precioTotal)
            ' 20 and 30 are the ESTUDIO material's 2 units and the TALLER one's 3 at rate 10; 25
            ' is the part's cost.
            Assert.Equal(420D + 20D + 30D + 25D, leida.v_costoTotal)
            ' The workshop's cost is the jobs and its own materials; a payment of that much settles it.
            Assert.Equal(450D, leida.v_costoConTalleres)
            ' 450 = the jobs' 420 + the TALLER material's 30. The payment line names the order
            ' with no payment order.
            Ejecutar("INSERT INTO orden_pago_linea (orden_id, importe) VALUES (?p0, 450)", o.id)
            ' Setting lst_OrdenPagoLinea to Nothing lets the next read fetch the payment line
            ' inserted above.
            leida.lst_OrdenPagoLinea = Nothing
            Assert.True(leida.v_Pagada)
        Finally
            ClsVariablesSesion.Instancia.Sucursal = Nothing
            ClsVariablesSesion.Instancia.Empresa = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub Orden_DeUnTaller_SinLasYaIncluidasEnUnaOrdenDePago()
        Dim suc = SucursalDeSesion()
        Try
            Dim taller = Numero()
            Dim pagada As New orden With {.nro_orden = "1-" & Sello(), .sucursal_id = suc.id, .fecha_hora = Date.Now}
            pagada.Insert(Sesion.Conn())
            Dim impaga As New orden With {.nro_orden = "1-" & Sello(), .sucursal_id = suc.id, .fecha_hora = Date.Now}
            impaga.Insert(Sesion.Conn())
            For Each o In {pagada, impaga}
                ' Both orders are sent to the same workshop, on the session's branch, today.
                Dim envio As New orden_linea With {.orden_id = o.id, .proveedor_id = taller, .sucursal_id = suc.id, .estado = orden_linea.ENVIADA, .fechahora = Date.Now}
                envio.Insert(Sesion.Conn())
            Next
            Dim op As New orden_pago With {.proveedor_id = taller, .empresa_id = suc.empresa_id, .fechahora = Date.Now}
            op.Insert(Sesion.Conn())
            ' Only pagada is linked to the workshop's payment order.
            Ejecutar("INSERT INTO orden_pago_linea (orden_pago_id, orden_id, importe) VALUES (?p0, ?p1, 100)", op.id, pagada.id)
            Assert.Equal({impaga.id}, orden.FillListByProveedor(Sesion.Conn(), taller).Select(Function(x) x.id))
            ' With no state chosen, the lines of every state are listed.
            Assert.Equal(2, orden_linea.FillListByFilter(Sesion.Conn(), Date.Today, Date.Today, suc.id, New List(Of String), taller).Count)
        Finally
            ClsVariablesSesion.Instancia.Sucursal = Nothing
            ClsVariablesSesion.Instancia.Empresa = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub Orden_RelacionadasQueSeNombranEntreSi_SeListanUnaVez()
        Dim a As New orden With {.nro_orden = "1-" & Sello(), .sucursal_id = 1}
        a.Insert(Sesion.Conn())
        Dim b As New orden With {.nro_orden = "1-" & Sello(), .sucursal_id = 1}
        b.Insert(Sesion.Conn())
        ' Each order's stock row names the other in its adicionales, so the pair refers to each
        ' other both ways.
        Ejecutar("INSERT INTO orden_producto_stk (orden_id, adicionales) VALUES (?p0, CONCAT('orden_relacionada=', ?p1)), (?p1, CONCAT('orden_relacionada=', ?p0))", a.id, b.id)
        ' The related list of a holds b once, though b is named in both rows.
        Assert.Equal({b.id}, orden.lstOrdenesRelacionadas(a).Select(Function(x) x.id))
    End Sub

    <Fact>
    Public Sub OrdenLinea_ConExtraordinarias_CuestaSusTrabajosYMaterialesDeTaller()
        Dim o As New orden With {.nro_orden = "1-" & Sello(), .sucursal_id = 1}
        o.Insert(Sesion.Conn())
        Dim trabajo = Insertar("INSERT INTO orden_trabajo (orden_id, precio_pactado, costo_pactado) VALUES (?p0, 500, 300)", o.id)
        Dim mat = Insertar("INSERT INTO material (material, moneda_id) VALUES ('Prueba', ?p0)", DOLAR)
        ClsEnumerados.Instancia.lstMaterial = Nothing
        Dim taller As New orden_material With {.orden_id = o.id, .material_id = mat, .cantidad = 3, .pertenece = "TALLER"}
        taller.Insert(Sesion.Conn())
        Dim estudio As New orden_material With {.orden_id = o.id, .material_id = mat, .cantidad = 1, .pertenece = "ESTUDIO"}
        estudio.Insert(Sesion.Conn())
        Dim envio As New orden_linea With {.orden_id = o.id, .estado = orden_linea.ENVIADA, .fechahora = Date.Now}
        envio.Insert(Sesion.Conn())
        ' envio is sent and gets the extraordinary items. sinExtra, received an hour earlier, has
        ' none.
        Dim sinExtra As New orden_linea With {.orden_id = o.id, .estado = orden_linea.INGRESADA, .fechahora = Date.Now.AddHours(-1)}
        sinExtra.Insert(Sesion.Conn())
        For Each e In {New orden_extraordinaria With {.orden_linea_id = envio.id, .orden_trabajo_id = trabajo},
                       New orden_extraordinaria With {.orden_linea_id = envio.id, .orden_material_id = taller.id},
                       New orden_extraordinaria With {.orden_linea_id = envio.id, .orden_material_id = estudio.id}}
            e.Insert(Sesion.Conn())
        Next

        Dim leida As New orden
        leida.FillByorden(o.id, Sesion.Conn())
        Dim lineas = leida.lst_OrdenLinea
        ' 330 = the job's cost of 300 + the TALLER material's 3 units at rate 10. The ESTUDIO
        ' material adds nothing though it is linked.
        Assert.Equal(330D, lineas.Single(Function(x) x.id = envio.id).vCostoLinea)
        ' A line without extraordinary items costs the whole order.
        Assert.Equal(leida.v_costoTotal, lineas.Single(Function(x) x.id = sinExtra.id).vCostoLinea)
        ' The order's state is ENVIADA, the state of envio, whose time is the later one.
        Assert.Equal(orden_linea.ENVIADA, leida.v_Estado)
        ' Linked as an extraordinary item, the ESTUDIO material reads as assigned.
        Assert.True(estudio.vAsignado)
    End Sub

    <Fact>
    Public Sub Material_CalcularPrecio_RedondeaAlEnteroSoloSiElParametroLoPide()
        Try
            parametro.SetValor("PRECIO MATERIAL REDONDO", "0")
            ' With the parameter at "0" the test's values give 26.5, as 10 x 2.65 x 1; with "1"
            ' that is rounded to 27.
            Assert.Equal(26.5D, orden_material.CalcularPrecio(10D, 2.65D, 1D))
            parametro.SetValor("PRECIO MATERIAL REDONDO", "1")
            Assert.Equal(27D, orden_material.CalcularPrecio(10D, 2.65D, 1D))
        Finally
            ' The parameter goes back to "0" even when an assertion fails, so other tests see
            ' unrounded prices.
            parametro.SetValor("PRECIO MATERIAL REDONDO", "0")
        End Try
    End Sub

    <Fact>
    Public Sub OrdenMaterial_SinCantidadNiPertenencia_CoeficienteCeroYPertenenciaVacia()
        Dim mat = Insertar("INSERT INTO material (material, moneda_id) VALUES ('Prueba', ?p0)", DOLAR)
        ClsEnumerados.Instancia.lstMaterial = Nothing
        ' Written with SQL, the row has no pertenece and a quantity of 0, which gives a
        ' coefficient of 0.
        Dim id = Insertar("INSERT INTO orden_material (material_id, cantidad, importe) VALUES (?p0, 0, 50)", mat)
        Dim om As New orden_material
        om.FillByorden_material(id, Sesion.Conn())
        Assert.Equal("", om.pertenece)
        Assert.Equal(0D, om.vCoeficiente)
    End Sub

    <Fact>
    Public Sub Pickeo_SuEstadoSigueLoPendienteDeSusOrdenesDeEntrega()
        Dim oe = Insertar("INSERT INTO orden_entrega (nro_orden, tipo) VALUES (?p0, 'ENTREGA')", Sello())
        Dim oel = Insertar("INSERT INTO orden_entrega_linea (orden_entrega_id, producto_id, cantidad, descripcion) VALUES (?p0, 7, 5, 'X')", oe)
        ' nro_orden is "P-" plus a Numero, and the number after the dash is compared below.
        Dim op As New orden_pickeo With {.nro_orden = "P-" & Numero(), .fechahora = Date.Now}
        op.Insert(Sesion.Conn())
        Insertar("INSERT INTO orden_pickeo_entrega (orden_pickeo_id, orden_entrega_id) VALUES (?p0, ?p1)", op.id, oe)
        ' The next picking number must exceed the number of the order just saved.
        Assert.True(orden_pickeo.ReturnLastNro() > CInt(op.nro_orden.Split("-"c)(1)))
        ' Listed without a state filter, the order with a line is found.
        Insertar("INSERT INTO orden_pickeo_linea (orden_pickeo_id) VALUES (?p0)", op.id)
        Assert.Contains(orden_pickeo.FillListByPropiasBySucursal(Date.Today, Date.Today, Sucursal:=New sucursal With {.id = 1}), Function(x) x.id = op.id)

        Dim leer = Function()
                       Dim x As New orden_pickeo
                       x.FillByOrden_pickeo(op.id, Sesion.Conn())
                       Return x
                   End Function
        Assert.Equal("PENDIENTE", leer().vEstado)
        ' A saved order's pending lines are those no order has taken yet.
        Dim libre = Insertar("INSERT INTO orden_pickeo_linea (orden_pickeo_id) VALUES (NULL)")
        Assert.Contains(leer().v_lstOrdenPickeoLineaPendiente, Function(x) x.id = libre)
        ' Assigning a picking user moves the state to ESTADO_ASIGNADA, and a finish time then
        ' moves it to ESTADO_CONFIRMADA.
        op.usuario_pickeo_id = 3
        op.Update(Sesion.Conn())
        Assert.Equal(orden_pickeo.ESTADO_ASIGNADA, leer().vEstado)
        op.fechahora_fin = Date.Now
        op.Update(Sesion.Conn())
        Assert.Equal(orden_pickeo.ESTADO_CONFIRMADA, leer().vEstado)

        ' Picked up in full through a delivery note line, nothing is left to deliver.
        Dim r = NuevoRemito("0001-" & Sello())
        Dim rl As New remito_linea With {.remito_id = r.id, .descripcion = "X", .cantidad = 5}
        rl.Insert(Sesion.Conn())
        Dim retiro As New orden_entrega_retiro With {.retira = "Prueba", .fecha_retiro = Date.Now, .usuario_id = 987654}
        retiro.Insert(Sesion.Conn())
        Dim retiroLinea As New orden_entrega_retiro_linea With {.orden_entrega_retiro_id = retiro.id, .orden_entrega_linea_id = oel, .remito_linea_id = rl.id}
        retiroLinea.Insert(Sesion.Conn())
        Dim lineaEntrega As New orden_entrega_linea
        lineaEntrega.FillByorden_entrega_linea(oel, Sesion.Conn())
        ' 5 ordered and 5 on the linked note line leave nothing pending.
        Assert.Equal(0D, lineaEntrega.v_CantidadPendienteEntrega)
        Assert.Equal(r.num_remito, orden_entrega_retiro_linea.FillListByOrden_entrega_retiro(retiro.id, Sesion.Conn()).Single.v_RemitoNro)
        ' Picked up by a user missing from the session's list, the line shows no name.
        Assert.True(String.IsNullOrEmpty(orden_entrega_retiro_linea.FillListByOrden_entrega_retiro(retiro.id, Sesion.Conn()).Single.v_UsuarioNombre))
        ' With its delivery order fully picked up, the picking order becomes ESTADO_FINALIZADA.
        Assert.Equal(orden_pickeo.ESTADO_FINALIZADA, leer().vEstado)
    End Sub

    <Fact>
    Public Sub Produccion_CantidadesPorElProductoDeReferenciaDeLaReceta()
        Dim producto = Numero()
        Ejecutar("INSERT INTO receta (producto_id) VALUES (?p0)", producto)
        ' The first line is the recipe's reference (its adicional es_referencia).
        Ejecutar("INSERT INTO receta_producto (receta_id, producto_id, cantidad, adicionales) VALUES (?p0, 77, 2.5, 'es_referencia=1'), (?p0, 78, 9, NULL)", producto)
        Dim opl As New orden_produccion_linea With {.producto_id = producto, .cantidad_solicitada = 10, .cantidad_producida = 12, .vCantProducidaAux = 4}
        ' 25 of the reference product make 25 / 2.5 = 10 units, and 10 units need 25 of it.
        Assert.Equal(10D, opl.getCant(25D))
        Assert.Equal(25D, opl.getCantProdReferencia(10D))
        Assert.Equal(25D, opl.vCantProdReferenciaAux)
        ' Pending 6 is the 10 requested less the auxiliary 4. Surplus -2 is 10 requested less the
        ' 12 produced.
        Assert.Equal(6D, opl.vCantPendiente)
        Assert.Equal(-2D, opl.vCantSobrante)
        ' A product whose recipe marks no reference gives no quantity.
        Assert.Equal(0D, New orden_produccion_linea With {.producto_id = producto + 1}.getCant(25D))
    End Sub
#End Region

#Region "Ordenes de pago"
    <Fact>
    Public Sub OrdenPago_TotalesPagosRetencionesYLiquidacion()
        Dim suc = SucursalDeSesion()
        Try
            Dim ptoVta = Numero()
            Dim op As New orden_pago With {.nro_orden = 7, .pto_vta_id = ptoVta, .empresa_id = suc.empresa_id, .fechahora = Date.Now}
            op.Insert(Sesion.Conn())
            Dim sinPagar As New orden_pago With {.nro_orden = 3, .pto_vta_id = ptoVta, .empresa_id = suc.empresa_id, .fechahora = Date.Now}
            sinPagar.Insert(Sesion.Conn())
            ' The highest number at this point of sale is 7, so the next is 8.
            Assert.Equal(8, orden_pago.ReturnLastNro(ptoVta))
            Assert.True(New orden_pago With {.nro_orden = 7, .pto_vta_id = ptoVta}.nroRepetidoPtoVta)

            ' 1000 pesos of a plain line and an invoice of 2 x 10 dollars (4 of them VAT), less 50 withheld.
            Dim f = NuevaFactura(True)
            NuevaLinea(f, DOLAR, 2, 10, 25)
            Ejecutar("INSERT INTO orden_pago_linea (orden_pago_id, importe) VALUES (?p0, 1000)", op.id)
            Ejecutar("INSERT INTO orden_pago_linea (orden_pago_id, importe, factura_id) VALUES (?p0, 200, ?p1)", op.id, f.id)
            Dim ret = Insertar("INSERT INTO orden_pago_retencion (fecha, nro_retencion, importe_retenido, orden_pago_id, retencion_id) VALUES (NOW(), ?p0, 50, ?p1, 7)", Sello(), op.id)
            Dim leer = Function()
                           Dim x As New orden_pago
                           x.FillByorden_pago(op.id, Sesion.Conn())
                           Return x
                       End Function
            Dim leida = leer()
            ' 1150 = 1000 + 200 less the 50 withheld.
            Assert.Equal(1150D, leida.total_orden)
            ' v_total_orden adds the lines without the withholding: 1000 + 200.
            Assert.Equal(1200D, leida.v_total_orden)
            ' 1110 = 1200 less the 50 withheld and the invoice's 4 dollars of VAT at rate 10.
            Assert.Equal(1110D, leida.v_totalNeto)
            Assert.False(leida.liquidada)
            Assert.False(leida.v_Liquidada)
            Dim sinLiquidar = orden_pago.FillListSinLiquidar(Sesion.Conn()).Select(Function(x) x.id).ToList
            Assert.Contains(sinPagar.id, sinLiquidar)
            Assert.DoesNotContain(op.id, sinLiquidar)

            ' Paid in full, 300 of the payment and 30 of the withholding assigned.
            Dim pago = Insertar("INSERT INTO pago_prov (importe, cotizacion, orden_pago_id, fecha) VALUES (1150, 1, ?p0, CURDATE())", op.id)
            Dim asignaciones As New List(Of Integer) From {
                Insertar("INSERT INTO pago_prov_proceso (pago_prov_id, orden_pago_id, importe, conciliado) VALUES (?p0, ?p1, 300, 1)", pago, op.id),
                Insertar("INSERT INTO pago_prov_proceso (orden_pago_id, retencion_id, importe, conciliado, reg_real) VALUES (?p0, 7, 30, 1, 1)", op.id)}
            ' Reached through both assignments, the order comes once.
            Assert.Equal(op.id, orden_pago.FillListByPagoProvProceso(asignaciones, Sesion.Conn()).Single.id)
            leida = leer()
            Assert.True(leida.liquidada)
            Assert.True(leida.v_Liquidada)
            Dim filas = CType(leida.getPagosRetenciones(), IEnumerable).Cast(Of Object).ToList
            ' v_DisponibleC leaves 1150 - 300 = 850 of the payment and 50 - 30 = 20 of the
            ' withholding.
            Assert.Equal({850D, 20D}, filas.Select(Function(x) CDec(x.v_DisponibleC)))
            ' v_DisponibleR keeps the payment's full 1150 and the withholding's 20.
            Assert.Equal({1150D, 20D}, filas.Select(Function(x) CDec(x.v_DisponibleR)))
            ' The second row carries the withholding itself as its objeto.
            Assert.Equal(ret, CType(filas(1).objeto, orden_pago_retencion).id)

            ' Filtered by two of its withholdings, the order comes once.
            Insertar("INSERT INTO orden_pago_retencion (fecha, nro_retencion, importe_retenido, orden_pago_id, retencion_id) VALUES (NOW(), ?p0, 5, ?p1, 8)", Sello(), op.id)
            Assert.Single(orden_pago.FillListByFilter(Sesion.Conn(), lstRetencionIds:=New List(Of Integer) From {7, 8}), Function(x) x.id = op.id)
            ' A line's journal entry takes its number of instalments, not the instalment it is.
            Dim enCuotas As New orden_pago_linea
            enCuotas.setAdicional("cuota", "2")
            enCuotas.setAdicional("cuotas", "6")
            Assert.Equal(6, enCuotas.crearLibroDiario().cuotas)
        Finally
            ClsVariablesSesion.Instancia.Sucursal = Nothing
            ClsVariablesSesion.Instancia.Empresa = Nothing
        End Try
    End Sub
#End Region

#Region "Compras"
    <Fact>
    Public Sub OrdenCompra_PendienteDeRecibirYDeFacturar_PrecioFinalYEstado()
        Dim suc = SucursalDeSesion()
        Try
            Dim oc As New ordencompra With {.nro_orden = "0001-00000041", .sucursal_id = suc.id, .fecha = Date.Today}
            oc.Insert(Sesion.Conn())
            ' The branch's highest number is 41, so the next is 42.
            Assert.Equal(42, oc.ReturnLastNro(suc.id))
            Assert.True(New ordencompra With {.nro_orden = oc.nro_orden}.Exists)
            ' 121 with 21% VAT, 10% and 5% off in chain: 100 x 0.9 x 0.95 x 1.21 = 103.455.
            Dim ocl As New ordencompra_linea With {.ordencompra_id = oc.id, .producto_id = 7, .descripcion = "X", .cantidad = 10, .importe = 121, .iva = 21, .bonif1 = 10, .bonif2 = 5}
            ocl.Insert(Sesion.Conn())
            ' 103.455 rounds to 103.46.
            Assert.Equal(103.46D, ocl.v_PrecioFinal)
            ' 10 units at 103.46.
            Assert.Equal(1034.6D, ocl.v_totallinea)

            ' Received 4 and 3 on live notes and 2 on a voided one; 3 of them invoiced on a live invoice, 1 on a voided one.
            Dim vivo = NuevoRemito("0001-" & Sello())
            Dim anulado = NuevoRemito("0001-" & Sello())
            anulado.anulado = True
            anulado.Update(Sesion.Conn())
            Dim rlVivo As New remito_linea With {.remito_id = vivo.id, .cantidad = 7, .descripcion = "X"}
            rlVivo.Insert(Sesion.Conn())
            Dim rlAnulado As New remito_linea With {.remito_id = anulado.id, .cantidad = 2, .descripcion = "X"}
            rlAnulado.Insert(Sesion.Conn())
            Dim f = NuevaFactura(True, factura.TIPO_COMPRA)
            Dim fAnulada = NuevaFactura(True, factura.TIPO_COMPRA)
            fAnulada.anulado = 99
            fAnulada.Update(Sesion.Conn())
            Dim fl = NuevaLinea(f, PESOS, 3, 1, 21)
            Dim flAnulada = NuevaLinea(fAnulada, PESOS, 1, 1, 21)
            Ejecutar("INSERT INTO ordencompra_linea_comprobante_linea (ordencompra_linea_id, remito_linea_id, factura_linea_id, cantidad) VALUES " &
                     "(?p0, ?p1, NULL, 4), (?p0, ?p2, NULL, 2), (?p0, ?p1, ?p3, 3), (?p0, ?p1, ?p4, 1)", ocl.id, rlVivo.id, rlAnulado.id, fl.id, flAnulada.id)

            Dim leida As New ordencompra
            leida.FillByordencompra(oc.id, Sesion.Conn())
            Dim linea = leida.lst_OrdencompraLinea.Single
            ' Every link row on the live note counts as received, the voided invoice's included:
            ' 10 - 4 - 3 - 1 = 2. The voided note's 2 do not count.
            Assert.Equal(2D, linea.v_CantidadPendienteRemitoLinea)
            ' Only the live invoice's 3 count as invoiced: 10 - 3 = 7.
            Assert.Equal(7D, linea.v_CantidadPendienteFacturaLinea)
            Assert.Equal(2D, leida.vCantidadPendienteRemito)
            Assert.Equal(ordencompra.ENTREGA_PARCIAL, leida.vEstadoEntrega)
            Assert.Equal("Rem.: " & vivo.num_remito, leida.vNroRemitos)
            Assert.Equal("Fact.: " & f.nro_factura, leida.vNroFacturas)
            Assert.Equal(1034.6D, leida.v_total)

            ' A line whose only invoice is voided shows the order's own invoice.
            oc.factura_id = f.id
            ' Factura is set along with factura_id, so the line's lookup below finds the order's
            ' invoice.
            oc.Factura = f
            oc.Update(Sesion.Conn())
            Dim soloAnulada As New ordencompra_linea With {.ordencompra_id = oc.id, .producto_id = 7, .descripcion = "X", .cantidad = 1, .importe = 1}
            soloAnulada.Insert(Sesion.Conn())
            Ejecutar("INSERT INTO ordencompra_linea_comprobante_linea (ordencompra_linea_id, factura_linea_id, cantidad) VALUES (?p0, ?p1, 1)", soloAnulada.id, flAnulada.id)
            Assert.Equal("Fact.: " & f.nro_factura, soloAnulada.vNroFacturas)
            ' Read again, the order resolves its branch and its invoice.
            ClsEnumerados.Instancia.lst_Sucursal = Nothing
            leida.Refresh()
            Assert.Equal(suc.id, leida.Sucursal.id)
            Assert.Equal(f.id, leida.Factura.id)
        Finally
            ClsVariablesSesion.Instancia.Sucursal = Nothing
            ClsVariablesSesion.Instancia.Empresa = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub OrdenCompra_UsuarioConRoles_NoVeLasDeProveedoresConUnaCategoriaRestringida()
        ' The session user is kept and restored in Finally, since the test swaps in a user with
        ' only its own role.
        Dim usuario = ClsVariablesSesion.Instancia.Usuario
        Dim suc = Insertar("INSERT INTO sucursal (nombre) VALUES ('Prueba')")
        Dim rol = Insertar("INSERT INTO rol (nombre) VALUES ('Compras prueba')")
        Dim categoria = Numero()
        Dim restringido = Insertar("INSERT INTO proveedor (razon_social) VALUES ('Prueba')")
        Dim libre = Insertar("INSERT INTO proveedor (razon_social) VALUES ('Prueba')")
        ' The first category is restricted for the role, the other two are not.
        Ejecutar("INSERT INTO proveedor_proveedor_categoria (proveedor_id, proveedor_categoria_id) VALUES (?p0, ?p2), (?p0, ?p2 + 1), (?p1, ?p2 + 1), (?p1, ?p2 + 2)", restringido, libre, categoria)
        Dim restriccion = Insertar("INSERT INTO rol_restriccion (rol_id) VALUES (?p0)", rol)
        Ejecutar("INSERT INTO rol_restriccion_linea (rol_restriccion_id, proveedor_categoria_id) VALUES (?p0, ?p1)", restriccion, categoria)
        For Each p In {restringido, libre}
            Dim oc As New ordencompra With {.nro_orden = "0001-" & Sello(), .sucursal_id = suc, .fecha = Date.Today, .proveedor_id = p}
            oc.Insert(Sesion.Conn())
        Next
        Try
            ClsVariablesSesion.Instancia.Usuario = New usuario With {.lst_UsuarioRol = New List(Of usuario_rol) From {New usuario_rol With {.rol_id = rol}}}
            ' Only the free supplier's order is listed for the branch.
            Assert.Equal({libre}, ordencompra.FillListOrdenesCompraxSucursal(Sesion.Conn(), suc).Select(Function(x) x.proveedor_id))
        Finally
            ClsVariablesSesion.Instancia.Usuario = usuario
        End Try
    End Sub

    <Fact>
    Public Sub Sellado_AlicuotasSegunElTopeEImportesRedondeados()
        ' 1001 at 5 per mil is 5.005: halves round away from zero.
        Assert.Equal(5.01D, ordencompra.GetImporteSellado(1001D, 5D))
        parametro.SetValor("ALICUOTA SELLO ORDEN COMPRA", "5")
        ' The value is written with a comma decimal, "6,5", and read back as 6.5.
        parametro.SetValor("ALICUOTA TASA ORDEN COMPRA", "6,5")
        parametro.SetValor("ALICUOTA TASA ADICIONAL ORDEN COMPRA", "2")
        parametro.SetValor("TOPE COMPRA DIRECTA ORDEN COMPRA", "1000")
        ' The additional rate applies only above the direct purchase limit.
        Assert.Equal({5D, 6.5D, 0D}, ordencompra.GetAlicuotasSelladoPorMil(1000D))
        Dim alicuotas = ordencompra.GetAlicuotasSelladoPorMil(2000D)
        Assert.Equal({5D, 6.5D, 2D}, alicuotas)
        Assert.Equal(4, ordencompra.GetRenglonesSellado(2000D, alicuotas).Count)

        ' The rates an order was stamped with are kept with it.
        Dim oc As New ordencompra With {.nro_orden = Sello(), .fecha = Date.Today}
        ' The rates are saved on the object before Insert, so they are stored with the new row.
        oc.GuardarAlicuotasSellado(alicuotas)
        oc.Insert(Sesion.Conn())
        Dim leida As New ordencompra
        leida.FillByordencompra(oc.id, Sesion.Conn())
        Assert.Equal(alicuotas, leida.vAlicuotasSelladoGuardadas)
        ' An order never stamped has no saved rates: Nothing, not an empty list.
        Assert.Null(New ordencompra().vAlicuotasSelladoGuardadas)
    End Sub

    <Fact>
    Public Sub NotaPedidoPreordenEImpuestosDePrefactura_SeLeenConSusLineas()
        Dim suc = SucursalDeSesion()
        Try
            Dim np As New nota_pedido With {.nro_pedido = "0001-00000012", .sucursal_origen_id = suc.id, .fecha_hora = Date.Now, .tipo = "PEDIDO"}
            np.Insert(Sesion.Conn())
            ' 12 + 1.
            Assert.Equal(13, New nota_pedido().ReturnLastNro())
            Dim npl As New nota_pedido_linea With {.nota_pedido_id = np.id, .descripcion = "X", .cantidad = 3, .precio = 12.5D}
            npl.Insert(Sesion.Conn())
            Dim leida As New nota_pedido
            leida.FillBynota_pedido(np.id, Sesion.Conn())
            ' 3 x 12.5 = 37.5.
            Assert.Equal(37.5D, CDec(leida.lst_NotaPedidoLinea.Single.SubTot))
        Finally
            ClsVariablesSesion.Instancia.Sucursal = Nothing
            ClsVariablesSesion.Instancia.Empresa = Nothing
        End Try

        Dim pe As New preorden_entrega With {.nro_orden = Sello(), .fechahora = Date.Now}
        pe.Insert(Sesion.Conn())
        ' With no customer, the pre-order still finds its user.
        Dim u As New usuario With {.entidad_id = Insertar("INSERT INTO entidad (nombre) VALUES ('Prueba')")}
        u.Insert(Sesion.Conn())
        Try
            ' Clearing lst_Usuario before and after makes the lookup see the new user, then forget
            ' the deleted one.
            ClsEnumerados.Instancia.lst_Usuario = Nothing
            pe.usuario_id = u.entidad_id
            Assert.Equal(u.entidad_id, pe.Usuario.entidad_id)
        Finally
            u.Delete(Sesion.Conn())
            Ejecutar("DELETE FROM entidad WHERE id=?p0", u.entidad_id)
            ClsEnumerados.Instancia.lst_Usuario = Nothing
        End Try
        Dim n = Numero()
        ' prefactura_linea_id n names no actual row; the lookup by it only has to find this
        ' pre-order line.
        Dim pel As New preorden_entrega_linea With {.preorden_entrega_id = pe.id, .prefactura_linea_id = n, .descripcion = "X", .cantidad = 2}
        pel.Insert(Sesion.Conn())
        Assert.Equal(pel.id, preorden_entrega_linea.FillListByPreorden_entrega(pe.id, Sesion.Conn()).Single.id)
        Assert.Equal(pe.id, preorden_entrega_linea.FillListByPreFacturaLinea(n, Sesion.Conn()).Single.Preorden_entrega.id)

        For Each pi In {New prefactura_impuesto With {.factura_id = n, .impuesto_id = 1, .importe = 10},
                        New prefactura_impuesto With {.factura_id = n, .impuesto_id = 2, .importe = 5}}
            pi.Insert(Sesion.Conn())
        Next
        ' The two taxes of prefactura n: 10 + 5.
        Assert.Equal(15D, prefactura_impuesto.FillListByPrefacturaIDS(New List(Of Integer) From {n}, Sesion.Conn()).Sum(Function(x) x.importe))
    End Sub
#End Region

#Region "Fiscal, contratos, reservas"
    <Fact>
    Public Sub FiscalLote_AbiertosSiguienteNumeroYTotales()
        Dim pv = Numero()
        Dim impresora As New fiscal With {.nombre = "Prueba", .pto_vta_id = pv}
        impresora.Insert(Sesion.Conn())
        Dim cerrado As New fiscal_lote With {.fiscal_id = impresora.id, .nro_lote = 41, .fecha_apertura = Date.Now.AddDays(-1), .fecha_cierre = Date.Now}
        cerrado.Insert(Sesion.Conn())
        Dim abierto As New fiscal_lote With {.fiscal_id = impresora.id, .nro_lote = 42, .fecha_apertura = Date.Now}
        abierto.Insert(Sesion.Conn())
        Assert.Equal(abierto.id, fiscal_lote.FillListAbierto(impresora.id).Single.id)
        ' For the printer at pv, 42 + 1 = 43; at another point of sale its series starts at 1.
        Assert.Equal(43, fiscal_lote.ReturnLastNro(pv, impresora.id))
        Assert.Equal(1, fiscal_lote.ReturnLastNro(pv + 1, impresora.id))
        ' Moved to another point of sale, the printer is saved with that point's branch.
        Dim suc = Numero()
        ' A point of sale whose id, number and branch are all suc.
        Ejecutar("INSERT INTO pto_vta (id, nro, sucursal_id) VALUES (?p0, ?p0, ?p0)", suc)
        ClsEnumerados.Instancia.lstPtoVta = Nothing
        impresora.pto_vta_id = suc
        impresora.Update(Sesion.Conn())
        ' The point of sale is gone before the lookup, so the printer is found by the branch
        ' stored when it was updated.
        Ejecutar("DELETE FROM pto_vta WHERE id=?p0", suc)
        Assert.Equal(impresora.id, fiscal.FillListBySucursal(suc, Sesion.Conn()).Single.id)

        Dim a = NuevaFactura(True, tipo:="A")
        NuevaLinea(a, PESOS, 1, 100, 21)
        Dim x = NuevaFactura(True, tipo:="X")
        NuevaLinea(x, PESOS, 1, 50, 21)
        For Each f In {a, x}
            Dim fll As New fiscal_lote_linea With {.fiscal_lote_id = abierto.id, .factura_id = f.id}
            fll.Insert(Sesion.Conn())
        Next
        Dim leido As New fiscal_lote
        leido.FillByfiscal_lote(abierto.id, Sesion.Conn())
        ' 150 = the type A invoice's 100 + the X invoice's 50.
        Assert.Equal(150D, leido.v_Total)
        ' Only the type A invoice counts as a fiscal document.
        Assert.Equal(1, leido.vDocumentosFiscales)
        Assert.Equal("Prueba", leido.v_Fiscal)
        ' An open lot has no close date and shows an empty string.
        Assert.Equal("", leido.v_Fecha_cierre)
    End Sub

    <Fact>
    Public Sub Contrato_EntregasExcepcionesPorFechaYProductos()
        Dim c = Numero()
        Dim ids As New List(Of Integer) From {c}
        Dim entrega As New contrato_entrega With {.contrato_id = c, .importe = 1500, .modalidad = "Lunes y Jueves", .horario = Date.Now}
        entrega.Insert(Sesion.Conn())
        Dim leida = contrato_entrega.FillListByContratoIds(ids, Sesion.Conn()).Single
        Assert.Equal(1500D, leida.importe)
        ' The modalidad text "Lunes y Jueves" yields Monday and Thursday.
        Assert.Equal(New List(Of DayOfWeek) From {DayOfWeek.Monday, DayOfWeek.Thursday}, leida.vModalidadDays.ToList)

        Dim dia = New Date(2024, 5, 6, 10, 30, 0)
        For Each e In {New contrato_excepcion With {.contrato_id = c, .fecha = dia, .cantidad = 2},
                       New contrato_excepcion With {.contrato_id = c, .fecha = dia.AddDays(1), .cantidad = 3}}
            e.Insert(Sesion.Conn())
        Next
        Assert.Equal(2, contrato_excepcion.FillListByContratoIds(ids, Sesion.Conn()).Count)
        ' The filter passes dia.Date, without the time of day, and finds the exception saved at
        ' that day's hour.
        Assert.Equal(2, contrato_excepcion.FillListByContratoIds(ids, Sesion.Conn(), dia.Date).Single.cantidad)
        Assert.Equal(3, contrato_excepcion.FillContratoExcepcionByFechaContradoID(c, dia.Date.AddDays(1)).Single.cantidad)

        Dim cps As New contrato_producto_stk With {.contrato_id = c, .producto_id = 7, .observacion = "Prueba"}
        cps.Insert(Sesion.Conn())
        Assert.Equal(cps.id, contrato_producto_stk.FillListByContratoIds(ids, Sesion.Conn()).Single.id)
    End Sub

    <Fact>
    Public Sub Reserva_CheckInConLaHabitacionLibre_YNumeroRepetido()
        Dim pv = Numero()
        Dim habitacion_id = Insertar("INSERT INTO habitacion (sucursal_id) VALUES (1)")
        Dim ocupa As New reserva With {.nro_reserva = "0001-00000041", .pto_vta_id = pv, .habitacion_id = habitacion_id, .inicio = Date.Now.AddDays(-2), .fin = Date.Now, .checkin = Date.Now.AddDays(-2)}
        ocupa.Insert(Sesion.Conn())
        Dim llega As New reserva With {.nro_reserva = "0001-00000042", .pto_vta_id = pv, .habitacion_id = habitacion_id, .inicio = Date.Now.AddHours(-1), .fin = Date.Now.AddDays(2)}
        llega.Insert(Sesion.Conn())
        ' ocupa is checked in and not checked out in the same room, so llega's check-in is not due
        ' yet.
        Assert.False(llega.HaveToIniciarCheckIn)

        ocupa.checkout = Date.Now
        ocupa.Update(Sesion.Conn())
        ' Setting Habitacion to Nothing lets the room be read again after ocupa's checkout.
        llega.Habitacion = Nothing
        Assert.True(llega.HaveToIniciarCheckIn)

        ' The highest reservation number at pv is 42, so the next is 43.
        Assert.Equal(43, New reserva().ReturnLastNro(pv))
        Assert.False(llega.NroRepetido)
        Assert.True(New reserva With {.nro_reserva = llega.nro_reserva, .pto_vta_id = pv}.NroRepetido)
        ' The same number at another point of sale is not a repeat.
        Assert.False(New reserva With {.nro_reserva = llega.nro_reserva, .pto_vta_id = pv + 1}.NroRepetido)
    End Sub
#End Region
End Class
