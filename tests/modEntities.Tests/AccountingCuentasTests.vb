''' <summary>
''' Accounting beside the journal: accounts of an entity, loans, credit data, economic aid,
''' quota history, commissions, and the load/insert/update/delete round trip of the accounting tables.
''' </summary>
Public Class AccountingCuentasTests
    Inherits ContabilidadBase

    <Fact>
    Public Sub EntidadCuenta_PartesYDigitosVerificadoresDelCbu()
        ' The 22-digit CBU is cut by position: the bank is digits 1–3, the branch digits 4–7 and
        ' the first check digit is digit 8. Block 1 is the first eight digits and the account is
        ' digits 9–21, of which the last ten form the account number. Block 2 is digits 9–22, and
        ' its check digit is digit 22. v_cbuGalicia is pinned as a 26-character string.
        Dim c As New entidad_cuenta With {.cbu = "2850590940090418135201"}
        Assert.Equal("285", c.v_cbuBanco)
        Assert.Equal("0590", c.v_cbuSucursal)
        Assert.Equal("9", c.v_cbuVerificadorBloque1)
        Assert.Equal("28505909", c.v_cbuBloque1)
        Assert.Equal("4009041813520", c.v_cbuCuenta)
        Assert.Equal("9041813520", c.v_cbuCuentaNro)
        Assert.Equal("40090418135201", c.v_cbuBloque2)
        Assert.Equal("1", c.v_cbuVerificadorBloque2)
        Assert.Equal("02850590900040000904181520", c.v_cbuGalicia)
        ' Any other length gives no parts at all.
        c.cbu = "285059094009041813520"
        Assert.Equal("", c.v_cbuBanco)
        Assert.Equal("", c.v_cbuVerificadorBloque2)
    End Sub

    <Fact>
    Public Sub Prestamo_CuotasEInteresEnSuMonedaYEnPesos()
        Dim cn = Conn()
        ' Peso at quote 1 and dollar at quote 1000. The ON DUPLICATE clause resets the quote, so a
        ' repeated run still works with 1000.
        Ejecutar("INSERT INTO moneda (id, nombre, simbolo, cotizacion, moneda_base_id) VALUES (99000001,'Peso PRUEBA','$',1,0),(99000002,'Dolar PRUEBA','U$S',1000,0) " &
                 "ON DUPLICATE KEY UPDATE cotizacion=VALUES(cotizacion)")
        ' The lines below use fps(0) as the peso form and fps(1) as the dollar form.
        FormasDePago(New forma_pago With {.tipo = "EFECTIVO", .aplicable = "CLIENTE", .moneda_id = 99000001},
                     New forma_pago With {.tipo = "EFECTIVO", .aplicable = "CLIENTE", .moneda_id = 99000002})
        Dim fps = ClsEnumerados.Instancia.Formas_Pago
        ' The loan's lines are removed before the loans, since they are found by joining to
        ' prestamo on the entity.
        Ejecutar("DELETE pl FROM prestamo_linea pl JOIN prestamo p ON p.id=pl.prestamo_id WHERE p.entidad_id=?p0", ENTIDAD)
        Ejecutar("DELETE FROM prestamo WHERE entidad_id=?p0", ENTIDAD)
        Dim nuevo As New prestamo With {.nro_prestamo = "PRUEBA", .fecha = #6/1/2020#, .cuotas = 3, .interes = 10D, .tipo = "OTORGADO", .entidad_id = ENTIDAD}
        nuevo.Insert(cn)
        ' 100 paid in pesos and 10 paid in dollars on the same loan.
        Ejecutar("INSERT INTO prestamo_linea (prestamo_id, forma_pago_id, importe) VALUES (?p0,?p1,100),(?p0,?p2,10)", nuevo.id, fps(0).id, fps(1).id)

        Dim p1 = Assert.Single(prestamo.FillListByEntidad(ENTIDAD, cn))
        Dim pesos As New moneda(99000001)
        Dim dolar As New moneda(99000002)
        ' 100 pesos and 10 dollars at 1000.
        Assert.Equal(10100D, p1.v_Total)
        ' v_Total with a currency counts only that currency's lines, here 10. v_TotalPeso converts
        ' them: 10 × 1000 = 10000.
        Assert.Equal(10D, p1.v_Total(dolar))
        Assert.Equal(10000D, p1.v_TotalPeso(dolar))
        ' Three instalments; the first takes what rounding leaves over, of capital and of interest.
        Assert.Equal(33.33D, p1.v_ImporteCuota(pesos))
        Assert.Equal(33.34D, p1.v_PrimerCuota(pesos))
        Assert.Equal(3333.33D, p1.v_ImporteCuotaPeso(dolar))
        Assert.Equal(3333.34D, p1.v_PrimerCuotaPeso(dolar))
        Assert.Equal(3.33D, p1.v_InteresCuota(pesos))
        Assert.Equal(3.34D, p1.v_PrimerInteres(pesos))
        Assert.Equal(333.33D, p1.v_InteresCuotaPeso(dolar))
        ' Without instalments the loan is paid at once.
        p1.cuotas = 0
        ' With zero instalments the whole 10100 is one payment, and its interest is 10% of it,
        ' 1010.
        Assert.Equal(10100D, p1.v_ImporteCuota)
        Assert.Equal(1010D, p1.v_PrimerInteres)

        ' The loan's lines go first, as at the start, then the loan itself.
        Ejecutar("DELETE FROM prestamo_linea WHERE prestamo_id=?p0", p1.id)
        p1.Delete(cn)
    End Sub

    <Fact>
    Public Sub DatoCrediticio_ReferenciasDeCasasDeCredito()
        Dim cn = Conn()
        ' The record is later loaded by entity id, so any row left by an earlier run is removed
        ' first.
        Ejecutar("DELETE FROM dato_crediticio WHERE entidad_id=?p0", ENTIDAD)
        Dim dc As New dato_crediticio With {.entidad_id = ENTIDAD, .lugar_trabajo = "PRUEBA", .ingresos = 1500D}
        Assert.False(dc.vTieneDatosCrediticiosAdic)
        ' Each additional field's name is the prefix with the index 1 appended. It is read back by
        ' that index, through leido(1) and the vTelCrediticio and vDomicilioCrediticio members.
        dc.setAdicional(dato_crediticio.vNombreAdicCasaCrediticio & 1, "Casa Uno")
        dc.setAdicional(dato_crediticio.vNombreAdicTelCrediticio & 1, "4000-0001")
        dc.Insert(cn)

        Dim leido As New dato_crediticio
        leido.FillBydato_crediticio(ENTIDAD, cn)
        Assert.Equal(1500D, leido.ingresos)
        Assert.True(leido.vTieneDatosCrediticiosAdic)
        Assert.Equal("Casa Uno", leido(1))
        Assert.Equal("4000-0001", leido.vTelCrediticio(1))
        ' An additional field that was never set reads as an empty string.
        Assert.Equal("", leido.vDomicilioCrediticio(1))
        leido.Delete(cn)
    End Sub

    <Fact>
    Public Sub AyudaEconomica_PunitoriosPendientesRenovacionYCancelaciones()
        Dim cn = Conn()
        PrepararCuentas()
        Ejecutar("DELETE FROM ayuda_economica_tipo WHERE descripcion='PRUEBA'")
        ' Capital, interest and penalty each go to their own test account.
        Dim tipo As New ayuda_economica_tipo With {.descripcion = "PRUEBA", .cuenta_capital_id = CTA_A, .cuenta_interes_id = CTA_B, .cuenta_punitorio_id = CTA_PUNITORIO}
        tipo.Insert(cn)
        ' Clearing the cached list makes the program read the types again, with this one included.
        ClsEnumerados.Instancia.lstAyudaEconomicaTipo = Nothing
        ' Two first instalments on CTA_A in the same month, 100 and 80. Only the second one,
        ' "PRUEBA-AE2", gets a penalty line of 5 later in that month.
        Dim ae1 = Linea(CTA_A, 100D, 0D, "PRUEBA-AE1", #3/10/2020#, 0, 1), ae2 = Linea(CTA_A, 80D, 0D, "PRUEBA-AE2", #3/12/2020#, 0, 1)
        Grabar(ae1, ae2, Linea(CTA_PUNITORIO, 5D, 0D, "PRUEBA-AE2", #3/20/2020#))

        ' The instalment that has its penalty for the month is no longer pending.
        Dim pendientes = libro_diario.FillListPunitoriosPendientes(#3/31/2020#).FindAll(Function(l) l.comprobante.StartsWith("PRUEBA-"))
        Assert.Equal("PRUEBA-AE1", Assert.Single(pendientes).comprobante)
        Assert.Equal(100D, pendientes(0).debe)

        ' A renewal's line names the journal line it renews.
        Ejecutar("DELETE FROM ayuda_renovacion_linea WHERE ayuda_economica_id=?p0", ENTIDAD)
        Dim renovada As New ayuda_renovacion_linea With {.ayuda_economica_id = ENTIDAD, .libro_diario_id = ae1.id, .importe = 100D}
        renovada.Insert(cn)
        ' vComprobante is read from the journal line the renewal line points to, here ae1.
        Assert.Equal("PRUEBA-AE1", Assert.Single(ayuda_renovacion_linea.FillListByAyudaIds(New List(Of Integer) From {ENTIDAD}, cn)).vComprobante)
        ' Updating or deleting one line of the renewal leaves its other lines alone.
        Dim otra As New ayuda_renovacion_linea With {.ayuda_economica_id = ENTIDAD, .libro_diario_id = ae2.id, .importe = 80D}
        otra.Insert(cn)
        renovada.importe = 90D : renovada.Update(cn)
        renovada.Delete(cn)
        ' After raising the first line to 90 and then deleting it, the only line left is the other
        ' one, still at 80.
        Assert.Equal(80D, Assert.Single(ayuda_renovacion_linea.FillListByAyuda_renovacion(ENTIDAD, cn)).importe)
        otra.Delete(cn)

        ' Cancellations of an aid are numbered one after the other.
        Ejecutar("DELETE FROM ayuda_cancela_ter WHERE ayuda_economica_id=?p0", ENTIDAD)
        Dim cancela As New ayuda_cancela_ter With {.ayuda_economica_id = ENTIDAD, .entidad_id = ENTIDAD, .monto = 30D}
        ' ReturnLastNro gives the next number for the aid: 1 when there is none, and 2 once number
        ' 1 is saved.
        cancela.cancela_ter_id = cancela.ReturnLastNro()
        Assert.Equal(1, cancela.cancela_ter_id)
        cancela.Insert(cn)
        Assert.Equal(2, cancela.ReturnLastNro())
        cancela.Delete(cn)
        tipo.Delete(cn)
    End Sub

    <Fact>
    Public Sub CupoHistorico_ElUltimoYLoDisponible()
        Ejecutar("DELETE FROM cupo_historico WHERE entidad_id=?p0", ENTIDAD)
        ' Two rows for the entity. The one with the later fechahora is "the last", and its
        ' available amount is cupo_ley − utilizado = 1000 − 250 = 750.
        Dim viejo As New cupo_historico With {.entidad_id = ENTIDAD, .fechahora = #1/1/2020#, .cupo_ley = 500D, .utilizado = 100D}
        Dim ultimo As New cupo_historico With {.entidad_id = ENTIDAD, .fechahora = #2/1/2020#, .cupo_ley = 1000D, .utilizado = 250D}
        viejo.Insert(Conn())
        ultimo.Insert(Conn())
        Dim leido As New cupo_historico
        leido.FillByClienteLast(ENTIDAD, Conn())
        Assert.Equal(ultimo.id, leido.id)
        Assert.Equal(750D, leido.v_Disponible)
        viejo.Delete(Conn())
        ultimo.Delete(Conn())
    End Sub

    <Fact>
    Public Sub Comision_CondicionesDevengadoYUpdatePorcentaje()
        Dim cn = Conn()
        Dim c As New comision With {.nombre = "PRUEBA", .porcentaje = 12.5D, .tipo = comision.COMISION_TIPO_PORCENTAJE, .periodo = "MENSUAL"}
        c.Insert(cn)
        ' Percentage type: 12.5% of 1500 = 187.5. After the update to 3.5% it is 52.5.
        Assert.Equal(187.5D, c.vTotalComision(1500D))
        c.UpdatePorcentaje(cn, 3.5D)
        Dim leida As New comision
        ' The commission is read into a new object, so the check sees what UpdatePorcentaje wrote
        ' to the database.
        leida.FillBycomision(c.id, cn)
        Assert.Equal(3.5D, leida.porcentaje)
        Assert.Equal(52.5D, leida.vTotalComision(1500D))
        Assert.Contains("MENSUAL", comision.EnumComisionPeriodo())
        ' A fixed amount wins over the percentage and ignores the total.
        Assert.Equal(200D, New comision With {.fijo = 200D, .porcentaje = 10D}.vTotalComision(1500D))

        ' What the commission applies to: brands, products, categories, forms of payment and branches.
        Dim suc = ClsVariablesSesion.Instancia.Sucursal
        ' The branch link uses the session's real branch, so vStrSucursal and the condition text
        ' can show its name.
        Dim cm As New comision_marca With {.comision_id = c.id, .marca_id = 4}
        Dim cp As New comision_producto With {.comision_id = c.id, .producto_id = 5}
        Dim cr As New comision_rubro With {.comision_id = c.id, .rubro_id = 6}
        Dim cs As New comision_sucursal With {.comision_id = c.id, .sucursal_id = suc.id}
        Dim cf As New comision_forma_pago With {.comision_id = c.id, .forma_pago_id = 8}
        cm.Insert(cn) : cp.Insert(cn) : cr.Insert(cn) : cs.Insert(cn) : cf.Insert(cn)
        ' Saving a link again keeps it once.
        cm.Update(cn) : cp.Update(cn) : cr.Update(cn) : cs.Update(cn) : cf.Update(cn)
        cm.InsertUpdate(cn) : cp.InsertUpdate(cn) : cr.InsertUpdate(cn) : cs.InsertUpdate(cn) : cf.InsertUpdate(cn)
        Dim cond As New comision_condicion With {.descripcion = "PRUEBA", .tipo = "VENTA", .sucursal_id = suc.id, .objetivo = 5000D}
        cond.Insert(cn)
        Dim ccc As New comision_comision_condicion With {.comision_condicion_id = cond.id, .comision_id = c.id, .orden = 1}
        ccc.Insert(cn)
        With ClsEnumerados.Instancia
            ' Cached lists are cleared so that loading the commission reads its links fresh from
            ' the database.
            .lstComisionMarca = Nothing : .lstComisionRubro = Nothing : .lstComisionSucursal = Nothing
            .lstComisionFormaPago = Nothing : .lstComisionComisionCondicion = Nothing : .lstCondicion = Nothing
            .lst_Sucursal = Nothing : .lstComision = Nothing
        End With
        Dim conLinks As New comision
        conLinks.FillBycomision(c.id, cn)
        Assert.Equal(4, Assert.Single(conLinks.lstComisionMarca).marca_id)
        Assert.Equal(5, Assert.Single(conLinks.lstComisionProducto).producto_id)
        Assert.Equal(6, Assert.Single(conLinks.lstComisionRubro).rubro_id)
        Assert.Equal(8, Assert.Single(conLinks.lstComisionFormaPago).forma_pago_id)
        Assert.Equal(suc.nombre, conLinks.vStrSucursal)
        Dim condicion = Assert.Single(conLinks.lstComision_ComisionCondicion).Comision_condicion
        ' The condition's text is its type, " sobre ", and the name of its branch.
        Assert.Equal("VENTA sobre " & suc.nombre, condicion.v_TipoDescripcion)

        ' An accrued commission shows its commission's value and its seller.
        Ejecutar("DELETE FROM entidad WHERE nombre='Vendedor PRUEBA'")
        Ejecutar("INSERT INTO entidad (nombre, apellido) VALUES ('Vendedor PRUEBA','Apellido')")
        ' The seller's entity is found again by name through MAX(id), and the user is linked to
        ' it.
        Dim vendedor As New usuario With {.entidad_id = CInt(New MySqlCommand("SELECT MAX(id) FROM entidad WHERE nombre='Vendedor PRUEBA'", cn).ExecuteScalar())}
        vendedor.Insert(cn)
        ' The cached user list is cleared so v_Vendedor can find the new user.
        ClsEnumerados.Instancia.lst_Usuario = Nothing
        Dim d As New comision_devengada With {.fecha = #5/2/2020#, .importe = 52.5D, .comision_id = c.id, .usuario_id = vendedor.id}
        d.Insert(cn)
        Dim devengada = Assert.Single(comision_devengada.FillListByParameters(cn, #5/2/2020#, #5/2/2020#, usuario_id:=vendedor.id))
        Assert.Equal(52.5D, devengada.importe)
        Assert.Equal("PRUEBA", devengada.v_NombreComision)
        Assert.Equal(leida.v_TipoValor, devengada.v_Valor)
        ' The value shows as the commission's v_TipoValor, which ends in "%" for a percentage
        ' commission.
        Assert.EndsWith("%", devengada.v_Valor)
        ' The seller's name shows as "apellido, nombre".
        Assert.Equal("Apellido, Vendedor PRUEBA", devengada.v_Vendedor)

        ' Links and rows that name the commission are deleted before the commission itself.
        d.Delete(cn) : vendedor.Delete(cn)
        Ejecutar("DELETE FROM entidad WHERE id=?p0", vendedor.entidad_id)
        ccc.Delete(cn) : cond.Delete(cn)
        cm.Delete(cn) : cp.Delete(cn) : cr.Delete(cn) : cs.Delete(cn) : cf.Delete(cn)
        Assert.Empty(comision_marca.FillListByComision(c.id, cn))
        c.Delete(cn)
    End Sub

    <Fact>
    Public Sub Comision_PorCategoriaDeProceso()
        Dim cn = Conn()
        ' A random category keeps this commission from matching rows of other runs.
        Dim cat = New Random().Next(100000, 999999)
        Dim c As New comision With {.nombre = "PRUEBA", .periodo = "MENSUAL", .proceso_cat_id = cat}
        c.Insert(cn)
        Assert.Equal(c.id, Assert.Single(comision.FillListByProceso_cat(cat, cn)).id)
        c.Delete(cn)
    End Sub

    ''' <summary>Each link of a commission loads by the pair that names it.</summary>
    <Fact>
    Public Sub ComisionEnlaces_SeCarganPorSuPar()
        Dim cn = Conn()
        Dim c As New comision With {.nombre = "PRUEBA", .periodo = "MENSUAL"}
        c.Insert(cn)
        Dim cond As New comision_condicion With {.descripcion = "PRUEBA", .tipo = "VENTA"}
        cond.Insert(cn)
        Dim ccc As New comision_comision_condicion With {.comision_condicion_id = cond.id, .comision_id = c.id, .orden = 3}
        Dim cf As New comision_forma_pago With {.comision_id = c.id, .forma_pago_id = 8}
        Dim cm As New comision_marca With {.comision_id = c.id, .marca_id = 4}
        Dim cp As New comision_producto With {.comision_id = c.id, .producto_id = 5}
        Dim cr As New comision_rubro With {.comision_id = c.id, .rubro_id = 6}
        Dim cs As New comision_sucursal With {.comision_id = c.id, .sucursal_id = 7}
        ccc.Insert(cn) : cf.Insert(cn) : cm.Insert(cn) : cp.Insert(cn) : cr.Insert(cn) : cs.Insert(cn)
        ' orden is cleared so that seeing 3 again proves the row was loaded. Each FillBy is given
        ' 0, and the load works from the pair of ids the link already holds.
        ccc.orden = 0
        ccc.FillBycomision_comision_condicion(0, cn)
        Assert.Equal(3, ccc.orden)
        cf.FillBycomision_forma_pago(0, cn) : cm.FillBycomision_marca(0, cn) : cp.FillBycomision_producto(0, cn)
        cr.FillBycomision_rubro(0, cn) : cs.FillBycomision_sucursal(0, cn)
        ccc.Delete(cn) : cf.Delete(cn) : cm.Delete(cn) : cp.Delete(cn) : cr.Delete(cn) : cs.Delete(cn)
        cond.Delete(cn) : c.Delete(cn)
    End Sub

    <Fact>
    Public Sub BienUso_MejorasDeUnBien()
        Dim cn = Conn()
        Dim servidor As New bien_uso With {.fechaalta = #6/1/2020#, .nro_serie = "PRUEBA", .valor_nuevo = 1000D, .vida_util = 5}
        servidor.Insert(cn)
        ' bien_uso_mejora_id ties the improvement to its parent, so the parent's lstBienUsoMejora
        ' lists it.
        Dim mejora As New bien_uso With {.bien_uso_mejora_id = servidor.id, .fechaalta = #6/1/2020#, .nro_serie = "PRUEBA", .valor_nuevo = 100D, .vida_util = 5}
        mejora.Insert(cn)
        Assert.Equal(mejora.id, Assert.Single(servidor.lstBienUsoMejora).id)
        mejora.Delete(cn) : servidor.Delete(cn)
    End Sub

    ''' <summary>
    ''' Insert, load, update and delete through each accounting class.
    ''' </summary>
    <Fact>
    Public Sub IdaYVuelta_TablasDeContabilidad()
        Dim cn = Conn()
        PrepararCuentas()
        ' Rows left by an earlier run that stopped half-way.
        For Each tabla In {"asiento_linea", "centro_costo", "entidad_cuenta", "entidad_caracteristica", "dato_crediticio", "ayuda_cancela_ter"}
            Ejecutar("DELETE FROM " & tabla & " WHERE entidad_id=?p0", ENTIDAD)
        Next
        Ejecutar("DELETE FROM ayuda_renovacion WHERE ayuda_economica_id=?p0", ENTIDAD)

        Dim ld = Linea(CTA_A, 0D, 1D, "PRUEBA-IDA", #6/1/2020#)
        ld.Insert(cn)
        Dim ldLeido As New libro_diario
        ldLeido.FillBylibro_diario(ld.id, cn)
        Assert.Equal(1D, ldLeido.haber)

        Dim iva As New libro_iva_linea With {.libro_diario_id = ld.id, .fechahora = #6/1/2020#, .conciliado = True, .libro_iva_id = 7, .usuario_id = 1}
        iva.Insert(cn)
        Assert.Equal(ld.id, iva.libro_diario_id)
        iva.excluir = True : iva.Update(cn)
        Dim ivaLeida = Assert.Single(libro_iva_linea.FillListByLibro_diario(ld.id, cn))
        Assert.True(ivaLeida.excluir)
        iva.Delete(cn)
        Assert.Empty(libro_iva_linea.FillListByLibro_diario(ld.id, cn))
        ' The journal line is removed with plain SQL once its VAT line is gone.
        Ejecutar("DELETE FROM libro_diario WHERE id=?p0", ld.id)

        Dim al As New asiento_linea With {.asiento_id = 5, .orden = 1, .imputa = "DEBE", .cuenta_id = CTA_A, .entidad_id = ENTIDAD, .moneda_id = 1}
        al.Insert(cn)
        al.orden = 2 : al.Update(cn)
        Assert.Equal(2, Assert.Single(asiento_linea.FillListByEntidad(ENTIDAD, cn)).orden)
        al.Delete(cn)
        Assert.Empty(asiento_linea.FillListByEntidad(ENTIDAD, cn))

        Dim cc As New centro_costo With {.entidad_id = ENTIDAD, .nombre = "PRUEBA"}
        cc.Insert(cn)
        Assert.Equal(ENTIDAD, cc.entidad_id)
        cc.descripcion = "Centro de prueba" : cc.Update(cn)
        Assert.Equal("Centro de prueba", Assert.Single(centro_costo.FillListByEntidad(ENTIDAD, cn)).descripcion)
        cc.Delete(cn)
        Assert.Empty(centro_costo.FillListByEntidad(ENTIDAD, cn))

        Dim bu As New bien_uso With {.fechaalta = #6/1/2020#, .nro_serie = "PRUEBA", .valor_nuevo = 1000D, .vida_util = 5}
        bu.Insert(cn)
        bu.amortizacion = 200D : bu.Update(cn)
        Dim buLeido As New bien_uso
        buLeido.FillBybienes_uso(bu.id, cn)
        Assert.Equal(200D, buLeido.amortizacion)
        ' A fechabaja that was never set reads back as 1/1/1900.
        Assert.Equal(#1/1/1900#, buLeido.fechabaja)
        bu.InsertUpdate(cn)
        ' InsertUpdate on a row that already exists keeps its id.
        Assert.Equal(buLeido.id, bu.id)
        bu.Delete(cn)

        Dim ec As New entidad_cuenta With {.descripcion = "PRUEBA", .banco = "Banco", .cbu = "2850590940090418135201", .entidad_id = ENTIDAD}
        ec.Insert(cn)
        ec.cuit = "20123456789" : ec.Update(cn)
        ' FillByCBU takes no connection and finds the account by its CBU alone.
        Assert.Equal("20123456789", entidad_cuenta.FillByCBU("2850590940090418135201").cuit)
        ec.Delete(cn)
        Assert.Empty(entidad_cuenta.FillListByEntidad(ENTIDAD, cn))

        Dim car As New entidad_caracteristica With {.entidad_id = ENTIDAD, .caracteristica_id = 3, .inicio = #6/1/2020#, .usuario_inicio_id = 1}
        car.Insert(cn)
        car.usuario_fin_id = 1 : car.Update(cn)
        Assert.Equal(1, Assert.Single(entidad_caracteristica.FillListByEntidad(ENTIDAD, cn)).usuario_fin_id)
        ' A start date left empty is saved as NULL, not as 1900-01-01.
        car.inicio = #1/1/1900# : car.Update(cn)
        ' The check reads the column directly, because a load would not tell NULL apart from the
        ' empty date.
        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM entidad_caracteristica WHERE id=?id AND inicio IS NULL", cn)
            cmd.Parameters.AddWithValue("?id", car.id)
            Assert.Equal(1L, CLng(cmd.ExecuteScalar()))
        End Using
        car.Delete(cn)
        Assert.Empty(entidad_caracteristica.FillListByEntidad(ENTIDAD, cn))

        Dim pr As New prestamo With {.nro_prestamo = "PRUEBA", .fecha = #6/1/2020#, .vencimiento = #7/1/2020#, .cuotas = 3, .interes = 10D, .tipo = "OTORGADO", .entidad_id = ENTIDAD}
        pr.Insert(cn)
        pr.cuotas = 6 : pr.Update(cn)
        Assert.Equal(6, Assert.Single(prestamo.FillListByEntidad(ENTIDAD, cn)).cuotas)
        pr.Delete(cn)
        Assert.Empty(prestamo.FillListByEntidad(ENTIDAD, cn))

        Dim dc As New dato_crediticio With {.entidad_id = ENTIDAD, .lugar_trabajo = "PRUEBA", .ingresos = 1500D}
        dc.Insert(cn)
        dc.ingresos = 2000D : dc.Update(cn)
        Dim dcLeido As New dato_crediticio
        dcLeido.FillBydato_crediticio(ENTIDAD, cn)
        Assert.Equal(2000D, dcLeido.ingresos)
        dc.Delete(cn)

        Dim tipo As New ayuda_economica_tipo With {.descripcion = "PRUEBA", .cuota_min = 1, .cuota_max = 12}
        tipo.Insert(cn)
        tipo.tasa_interes = 5D : tipo.Update(cn)
        ' FillList returns every type, and Single picks out the one with this id.
        Assert.Equal(5D, ayuda_economica_tipo.FillList(cn).Single(Function(t) t.id = tipo.id).tasa_interes)
        tipo.Delete(cn)

        Dim ren As New ayuda_renovacion With {.ayuda_economica_id = ENTIDAD, .quita = 10D, .gastos = 5D}
        ren.Insert(cn)
        ren.gastos = 6D : ren.Update(cn)
        Assert.Equal(6D, Assert.Single(ayuda_renovacion.FillListByAyuda_economica(ENTIDAD, cn)).gastos)
        ren.Delete(cn)
        Assert.Empty(ayuda_renovacion.FillListByAyuda_economica(ENTIDAD, cn))

        ' The cancellation number is given directly here rather than taken from ReturnLastNro.
        Dim can As New ayuda_cancela_ter With {.ayuda_economica_id = ENTIDAD, .cancela_ter_id = 2, .monto = 30D, .entidad_id = ENTIDAD}
        can.Insert(cn)
        can.monto = 35D : can.Update(cn)
        Assert.Equal(35D, Assert.Single(ayuda_cancela_ter.FillListByAyuda_economica(ENTIDAD, cn)).monto)
        can.Delete(cn)
        Assert.Empty(ayuda_cancela_ter.FillListByAyuda_economica(ENTIDAD, cn))

        Dim cond As New comision_condicion With {.descripcion = "PRUEBA", .tipo = "VENTA", .limite_inf = 1D, .limite_sup = 10D}
        cond.Insert(cn)
        cond.objetivo = 5D : cond.Update(cn)
        Dim condLeida As New comision_condicion
        condLeida.FillBycomision_condicion(cond.id, cn)
        Assert.Equal(5D, condLeida.objetivo)
        cond.Delete(cn)

        Dim cv As New convenio With {.nombre = "PRUEBA", .alta_convenio = #6/1/2020#, .comision = 2.5D}
        cv.Insert(cn)
        cv.comision = 3D : cv.Update(cn)
        Dim cvLeido As New convenio
        ' The agreement is loaded and listed by cv.entidad_id, which it holds after Insert, and
        ' that entity row is removed at the end.
        cvLeido.FillByconvenio(cv.entidad_id, cn)
        Assert.Equal(3D, cvLeido.comision)
        cv.Delete(cn)
        Assert.Empty(convenio.FillListByEntidad(cv.entidad_id, cn))
        Ejecutar("DELETE FROM entidad WHERE id=?p0", cv.entidad_id)
    End Sub
End Class
