''' <summary>
''' Part accounting: journal entries and balances, ledger listings, export, accounts of an entity,
''' loans, quota history, commissions, and the load/insert/update/delete round trip of the part's
''' tables. The test rows use their own accounts (91000000 and children), entity 990001 and
''' vouchers starting with "PRUEBA-", and are deleted again.
''' </summary>
Public Class AccountingTests
    Private Const CTA_MADRE As Integer = 91000000
    Private Const CTA_A As Integer = 91000001
    Private Const CTA_B As Integer = 91000002
    Private Const ENTIDAD As Integer = 990001

    Public Sub New()
        Sesion.Conn()
    End Sub

    Private Shared Function Conn() As MySqlConnection
        Return Sesion.Conn()
    End Function

    Private Shared Sub Ejecutar(sql As String, ParamArray valores() As Object)
        Using cmd As New MySqlCommand(sql, Conn())
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("?p" & i, valores(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The currency and the accounts that the journal queries join with.
    ''' </summary>
    Private Shared Sub PrepararCuentas()
        Ejecutar("INSERT INTO moneda (id, moneda_base_id) VALUES (1, 0) ON DUPLICATE KEY UPDATE id=id")
        Ejecutar("INSERT INTO cuenta (id, descripcion, madre_id, moneda_id, imputable) VALUES (?p0,'Prueba madre',0,1,'N'),(?p1,'Prueba A',?p0,1,'S'),(?p2,'Prueba B',?p0,1,'S') ON DUPLICATE KEY UPDATE id=id", CTA_MADRE, CTA_A, CTA_B)
    End Sub

    Private Shared Function Linea(cuenta_id As Integer, debe As Decimal, haber As Decimal, comprobante As String, vencimiento As Date) As libro_diario
        Dim l As New libro_diario With {.cuenta_id = cuenta_id, .debe = debe, .haber = haber, .comprobante = comprobante,
            .vencimiento = vencimiento, .moneda_id = 1, .entidad_id = ENTIDAD, .reg_real = True,
            .sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id}
        l.Cuenta = New cuenta With {.id = cuenta_id, .imputable = "S", .descripcion = "Prueba " & cuenta_id}
        Return l
    End Function

    Private Shared Sub BorrarLineas()
        Ejecutar("DELETE FROM libro_diario WHERE comprobante LIKE 'PRUEBA-%' AND entidad_id=?p0", ENTIDAD)
    End Sub

    Private Shared Function Leer(comprobante As String) As List(Of libro_diario)
        Return libro_diario.FillListByComprobantes(New List(Of String) From {comprobante}, Conn())
    End Function

    <Fact>
    Public Sub AsientoContable_GrabaElAsientoBalanceado()
        PrepararCuentas()
        BorrarLineas()
        Dim lst As New List(Of libro_diario) From {
            Linea(CTA_A, 100D, 0D, "PRUEBA-ASIENTO", Today), Linea(CTA_B, 0D, 100D, "PRUEBA-ASIENTO", Today),
            Linea(CTA_B, 0D, 0D, "PRUEBA-ASIENTO", Today)}
        libro_diario.AsientoContable(lst, Conn(), Nothing)

        ' The zero line is left out; the other two are written with their new ids.
        Dim leidas = Leer("PRUEBA-ASIENTO")
        Assert.Equal(2, leidas.Count)
        Assert.True(lst(0).id > 0 AndAlso lst(1).id > 0)
        Assert.Equal(100D, leidas.Sum(Function(l) l.debe))
        Assert.Equal(0D, libro_diario.DiferenciaDebeHaber(leidas))
        BorrarLineas()
    End Sub

    <Fact>
    Public Sub AsientoContable_RechazaAsientoDescuadradoCuentaNoImputableYLineaSinCuenta()
        PrepararCuentas()
        BorrarLineas()
        ' 5.00 is above the default tolerance of 0.99, so nothing is written.
        Dim ex = Assert.Throws(Of Exception)(Sub() libro_diario.AsientoContable(New List(Of libro_diario) From {
            Linea(CTA_A, 100D, 0D, "PRUEBA-DESCUADRE", Today), Linea(CTA_B, 0D, 95D, "PRUEBA-DESCUADRE", Today)}, Conn(), Nothing))
        Assert.Contains("Diferencia: 5", ex.Message)
        Assert.Empty(Leer("PRUEBA-DESCUADRE"))

        Dim madre = Linea(CTA_MADRE, 10D, 0D, "PRUEBA-MADRE", Today)
        madre.Cuenta = New cuenta With {.id = CTA_MADRE, .imputable = "N", .descripcion = "Prueba madre"}
        ex = Assert.Throws(Of Exception)(Sub() libro_diario.AsientoContable(New List(Of libro_diario) From {
            madre, Linea(CTA_B, 0D, 10D, "PRUEBA-MADRE", Today)}, Conn(), Nothing))
        Assert.Contains("NO IMPUTABLE", ex.Message)

        ex = Assert.Throws(Of Exception)(Sub() libro_diario.AsientoContable(New List(Of libro_diario) From {
            Linea(0, 10D, 0D, "PRUEBA-SINCUENTA", Today), Linea(CTA_B, 0D, 10D, "PRUEBA-SINCUENTA", Today)}, Conn(), Nothing))
        Assert.Contains("sin cuenta contable", ex.Message)
        Assert.Empty(Leer("PRUEBA-MADRE"))
        Assert.Empty(Leer("PRUEBA-SINCUENTA"))
    End Sub

    <Fact>
    Public Sub DiferenciaDebeHaber_RedondeaCadaLadoAlCentavo()
        Dim lst As New List(Of libro_diario) From {New libro_diario With {.debe = 10.004D}, New libro_diario With {.haber = 10.001D}}
        Assert.Equal(0D, libro_diario.DiferenciaDebeHaber(lst))
        lst.Add(New libro_diario With {.debe = 0.3D})
        Assert.Equal(0.3D, libro_diario.DiferenciaDebeHaber(lst))
    End Sub

    <Fact>
    Public Sub SaldoAFecha_DeUnaCuentaYDeSuMadre()
        PrepararCuentas()
        BorrarLineas()
        For Each l In {Linea(CTA_A, 100D, 0D, "PRUEBA-SALDO", #3/1/2020#), Linea(CTA_A, 0D, 30D, "PRUEBA-SALDO", #3/10/2020#),
                       Linea(CTA_B, 50D, 0D, "PRUEBA-SALDO", #3/10/2020#), Linea(CTA_A, 7D, 0D, "PRUEBA-SALDO", #3/20/2020#)}
            l.Insert(Conn())
        Next

        ' The cut-off is strict: the line due on 20 March is not in the balance at that date.
        Assert.Equal(70D, libro_diario.getSaldoAFecha(Conn(), CTA_A, #3/20/2020#, entidad_id:=ENTIDAD))
        Assert.Equal(77D, libro_diario.getSaldoAFecha(Conn(), CTA_A, entidad_id:=ENTIDAD))
        Assert.Equal(120D, libro_diario.getSaldoAFechaCtaMadre(New List(Of Integer) From {CTA_MADRE}, #3/20/2020#, entidad_id:=ENTIDAD))
        ' A debit balance is no credit in favour: it comes back negative.
        Assert.Equal(-77D, libro_diario.getCreditoAFavorDisponible(Conn(), CTA_A, ENTIDAD))
        BorrarLineas()
    End Sub

    <Fact>
    Public Sub EstadoDeCuenta_AgrupaPorComprobanteYQuitaLosSaldados()
        PrepararCuentas()
        BorrarLineas()
        For Each l In {Linea(CTA_A, 100D, 0D, "PRUEBA-F1", #4/1/2020#), Linea(CTA_A, 0D, 100D, "PRUEBA-F1", #4/5/2020#),
                       Linea(CTA_A, 40D, 0D, "PRUEBA-F2", #4/7/2020#), Linea(CTA_A, 0D, 15D, "PRUEBA-F2", #4/9/2020#)}
            l.Insert(Conn())
        Next
        Dim lst = libro_diario.FillListGenerico(Conn(), New List(Of Integer) From {CTA_MADRE}, #4/1/2020#, #4/30/2020#, ENTIDAD,
                                                ClsVariablesSesion.Instancia.Sucursal.id, restringirSaldoCero:=True, agruparPorComprobante:=True)
        Dim abierto = Assert.Single(lst)
        Assert.Equal("PRUEBA-F2", abierto.comprobante)
        Assert.Equal(25D, abierto.debe - abierto.haber)
        BorrarLineas()
    End Sub

    <Fact>
    Public Sub PlanillaCaja_MovimientosYSaldoDelDia()
        PrepararCuentas()
        BorrarLineas()
        Ejecutar("INSERT INTO proceso (id, fechahora) VALUES (?p0,?p1),(?p2,?p3) ON DUPLICATE KEY UPDATE fechahora=VALUES(fechahora)",
                 99000001, #5/4/2020 10:00:00 AM#, 99000002, #5/5/2020 9:00:00 AM#)
        Dim lineas = {Linea(CTA_A, 50D, 0D, "PRUEBA-CAJA", #5/4/2020#), Linea(CTA_A, 0D, 20D, "PRUEBA-CAJA", #5/4/2020#), Linea(CTA_A, 5D, 0D, "PRUEBA-CAJA", #5/5/2020#)}
        lineas(0).proceso_id = 99000001 : lineas(1).proceso_id = 99000001 : lineas(2).proceso_id = 99000002
        For Each l In lineas
            l.Insert(Conn())
        Next
        Dim suc = ClsVariablesSesion.Instancia.Sucursal.id
        ' The day is that of the process; one row per process and account, dated with the process.
        Dim movimiento = Assert.Single(libro_diario.FillListPlanillaCaja(Conn(), New List(Of Integer) From {CTA_A}, #5/4/2020#, #5/4/2020#, suc))
        Assert.Equal(#5/4/2020 10:00:00 AM#, movimiento.vencimiento)
        Assert.Equal(30D, movimiento.debe - movimiento.haber)
        Dim saldo = Assert.Single(libro_diario.FillListPlanillaCaja(Conn(), New List(Of Integer) From {CTA_A}, #5/4/2020#, #5/5/2020#, suc, agruparSaldos:=True))
        Assert.Equal(35D, saldo.debe - saldo.haber)
        BorrarLineas()
        Ejecutar("DELETE FROM proceso WHERE id IN (?p0,?p1)", 99000001, 99000002)
    End Sub

    <Fact>
    Public Sub ExportarATxt_EscribeUnaLineaPorAsiento()
        ' The export goes to the desktop folder, which a test machine may not have yet.
        Dim escritorio = Environment.GetFolderPath(Environment.SpecialFolder.Desktop, Environment.SpecialFolderOption.DoNotVerify)
        IO.Directory.CreateDirectory(escritorio)
        Dim antes = IO.Directory.GetFiles(escritorio, "libro_diario*.txt")
        Dim l1 = Linea(CTA_A, 12.5D, 0D, "PRUEBA-TXT", Today)
        Dim l2 = Linea(CTA_B, 0D, 12.5D, "PRUEBA-TXT", Today)
        For Each l In {l1, l2}
            l.Moneda = New moneda With {.id = 1, .simbolo = "$"}
        Next
        libro_diario.ExportarATxt(New List(Of libro_diario) From {l1, l2})

        Dim nuevo = IO.Directory.GetFiles(escritorio, "libro_diario*.txt").Except(antes).Single()
        Dim renglones = IO.File.ReadAllLines(nuevo)
        IO.File.Delete(nuevo)
        Assert.Equal(2, renglones.Length)
        Assert.StartsWith("$ (1) ;", renglones(0))
        Assert.Contains(CStr(12.5D), renglones(0))
        Assert.EndsWith(l1.Cuenta.v_IdDescripcion, renglones(0))
        Assert.EndsWith(l2.Cuenta.v_IdDescripcion, renglones(1))
    End Sub

    <Fact>
    Public Sub EntidadCuenta_PartesYDigitosVerificadoresDelCbu()
        Dim c As New entidad_cuenta With {.cbu = "2850590940090418135201"}
        Assert.Equal("285", c.v_cbuBanco)
        Assert.Equal("0590", c.v_cbuSucursal)
        Assert.Equal("9", c.v_cbuVerificadorBloque1)
        Assert.Equal("28505909", c.v_cbuBloque1)
        Assert.Equal("4009041813520", c.v_cbuCuenta)
        Assert.Equal("9041813520", c.v_cbuCuentaNro)
        Assert.Equal("40090418135201", c.v_cbuBloque2)
        Assert.Equal("1", c.v_cbuVerificadorBloque2)
        ' Any other length gives no parts at all.
        c.cbu = "285059094009041813520"
        Assert.Equal("", c.v_cbuBanco)
        Assert.Equal("", c.v_cbuVerificadorBloque2)
    End Sub

    <Fact>
    Public Sub Prestamo_CuotasEInteresLaPrimeraLlevaElResto()
        Dim pesos As New moneda With {.id = 1}
        Dim p As New prestamo With {.cuotas = 3, .interes = 10D}
        p.lst_PrestamoLinea = New List(Of prestamo_linea) From {New prestamo_linea With {.importe = 100D, .Forma_pago = New forma_pago With {.Moneda = pesos}}}
        Assert.Equal(100D, p.v_Total(pesos))
        Assert.Equal(33.33D, p.v_ImporteCuota(pesos))
        Assert.Equal(33.34D, p.v_PrimerCuota(pesos))
        Assert.Equal(3.33D, p.v_InteresCuota(pesos))
        Assert.Equal(3.34D, p.v_PrimerInteres(pesos))
        ' Without instalments the loan is paid at once.
        p.cuotas = 0
        Assert.Equal(100D, p.v_ImporteCuota(pesos))
        Assert.Equal(10D, p.v_PrimerInteres(pesos))
    End Sub

    <Fact>
    Public Sub CupoHistorico_ElUltimoYLoDisponible()
        Ejecutar("DELETE FROM cupo_historico WHERE entidad_id=?p0", ENTIDAD)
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
    Public Sub Comision_ValorDevengadoYUpdatePorcentaje()
        Dim c As New comision With {.nombre = "PRUEBA", .porcentaje = 12.5D, .tipo = comision.COMISION_TIPO_PORCENTAJE, .periodo = "MENSUAL"}
        c.Insert(Conn())
        Assert.Equal(187.5D, c.vTotalComision(1500D))
        c.UpdatePorcentaje(Conn(), 3.5D)
        Dim leida As New comision
        leida.FillBycomision(c.id, Conn())
        Assert.Equal(3.5D, leida.porcentaje)
        Assert.Equal(52.5D, leida.vTotalComision(1500D))
        Assert.Contains("MENSUAL", comision.EnumComisionPeriodo())
        ' A fixed amount wins over the percentage and ignores the total.
        Assert.Equal(200D, New comision With {.fijo = 200D, .porcentaje = 10D}.vTotalComision(1500D))
        c.Delete(Conn())

        Dim d As New comision_devengada With {.fecha = #5/2/2020#, .importe = 52.5D, .comision_id = c.id, .usuario_id = 1, .proceso_id = 0}
        d.Insert(Conn())
        Dim devengadas = comision_devengada.FillListByParameters(Conn(), #5/2/2020#, #5/2/2020#, usuario_id:=1)
        Assert.Contains(devengadas, Function(x) x.id = d.id AndAlso x.importe = 52.5D)
        d.Delete(Conn())
    End Sub

    ''' <summary>
    ''' Insert, load, update and delete through each class of the part.
    ''' </summary>
    <Fact>
    Public Sub IdaYVuelta_TablasDeContabilidad()
        Dim cn = Conn()
        ' Rows left by an earlier run that stopped half-way.
        For Each tabla In {"asiento_linea", "centro_costo", "entidad_cuenta", "entidad_caracteristica", "prestamo", "dato_crediticio", "ayuda_cancela_ter"}
            Ejecutar("DELETE FROM " & tabla & " WHERE entidad_id=?p0", ENTIDAD)
        Next
        For Each tabla In {"ayuda_renovacion", "ayuda_renovacion_linea"}
            Ejecutar("DELETE FROM " & tabla & " WHERE ayuda_economica_id=?p0", ENTIDAD)
        Next
        For Each tabla In {"comision_marca", "comision_producto", "comision_rubro", "comision_sucursal", "comision_forma_pago"}
            Ejecutar("DELETE FROM " & tabla & " WHERE comision_id=999")
        Next
        BorrarLineas()

        Dim ld = Linea(CTA_A, 1D, 0D, "PRUEBA-IDA", #6/1/2020#)
        ld.Insert(cn)
        ld.haber = 1D : ld.debe = 0D : ld.Update(cn)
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
        ld.Delete(cn)
        Assert.Empty(Leer("PRUEBA-IDA"))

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
        Assert.Equal(#1/1/1900#, buLeido.fechabaja)
        bu.Delete(cn)

        Dim ec As New entidad_cuenta With {.descripcion = "PRUEBA", .banco = "Banco", .cbu = "2850590940090418135201", .entidad_id = ENTIDAD}
        ec.Insert(cn)
        ec.cuit = "20123456789" : ec.Update(cn)
        Assert.Equal("20123456789", entidad_cuenta.FillByCBU("2850590940090418135201").cuit)
        ec.Delete(cn)
        Assert.Empty(entidad_cuenta.FillListByEntidad(ENTIDAD, cn))

        Dim car As New entidad_caracteristica With {.entidad_id = ENTIDAD, .caracteristica_id = 3, .inicio = #6/1/2020#, .usuario_inicio_id = 1}
        car.Insert(cn)
        car.usuario_fin_id = 1 : car.Update(cn)
        Assert.Equal(1, Assert.Single(entidad_caracteristica.FillListByEntidad(ENTIDAD, cn)).usuario_fin_id)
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
        Assert.Equal(5D, ayuda_economica_tipo.FillList(cn).Single(Function(t) t.id = tipo.id).tasa_interes)
        tipo.Delete(cn)

        Dim ren As New ayuda_renovacion With {.ayuda_economica_id = ENTIDAD, .quita = 10D, .gastos = 5D}
        ren.Insert(cn)
        Dim renLinea As New ayuda_renovacion_linea With {.ayuda_economica_id = ENTIDAD, .libro_diario_id = 1, .importe = 20D}
        renLinea.Insert(cn)
        ren.gastos = 6D : ren.Update(cn)
        Assert.Equal(6D, Assert.Single(ayuda_renovacion.FillListByAyuda_economica(ENTIDAD, cn)).gastos)
        Assert.Equal(20D, Assert.Single(ayuda_renovacion_linea.FillListByAyuda_renovacion(ENTIDAD, cn)).importe)
        renLinea.Delete(cn)
        ren.Delete(cn)
        Assert.Empty(ayuda_renovacion.FillListByAyuda_economica(ENTIDAD, cn))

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
        Dim ccc As New comision_comision_condicion With {.comision_condicion_id = cond.id, .comision_id = ENTIDAD, .orden = 1}
        ccc.Insert(cn)
        Assert.Equal(1, Assert.Single(comision_comision_condicion.FillListByComision_condicion(cond.id, cn)).orden)
        ccc.Delete(cn)
        cond.Delete(cn)
        Assert.Empty(comision_comision_condicion.FillListByComision_condicion(cond.id, cn))

        Const COM As Integer = 999
        Dim cm As New comision_marca With {.comision_id = COM, .marca_id = 4}
        Dim cp As New comision_producto With {.comision_id = COM, .producto_id = 5}
        Dim cr As New comision_rubro With {.comision_id = COM, .rubro_id = 6}
        Dim cs As New comision_sucursal With {.comision_id = COM, .sucursal_id = 7}
        Dim cf As New comision_forma_pago With {.comision_id = COM, .forma_pago_id = 8}
        cm.Insert(cn) : cp.Insert(cn) : cr.Insert(cn) : cs.Insert(cn) : cf.Insert(cn)
        Assert.Equal(4, Assert.Single(comision_marca.FillListByComision(COM, cn)).marca_id)
        Assert.Equal(5, Assert.Single(comision_producto.FillListByComision(COM, cn)).producto_id)
        Assert.Equal(6, Assert.Single(comision_rubro.FillListByComision(COM, cn)).rubro_id)
        Assert.Equal(7, Assert.Single(comision_sucursal.FillListByComision(COM, cn)).sucursal_id)
        Assert.Equal(8, Assert.Single(comision_forma_pago.FillListByComision(COM, cn)).forma_pago_id)
        cm.Delete(cn) : cp.Delete(cn) : cr.Delete(cn) : cs.Delete(cn) : cf.Delete(cn)
        Assert.Empty(comision_marca.FillListByComision(COM, cn))
        Assert.Empty(comision_forma_pago.FillListByComision(COM, cn))

        Dim cv As New convenio With {.nombre = "PRUEBA", .alta_convenio = #6/1/2020#, .comision = 2.5D}
        cv.Insert(cn)
        cv.comision = 3D : cv.Update(cn)
        Dim cvLeido As New convenio
        cvLeido.FillByconvenio(cv.entidad_id, cn)
        Assert.Equal(3D, cvLeido.comision)
        cv.Delete(cn)
        Assert.Empty(convenio.FillListByEntidad(cv.entidad_id, cn))
        Ejecutar("DELETE FROM entidad WHERE id=?p0", cv.entidad_id)
    End Sub
End Class
