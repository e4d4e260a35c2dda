''' <summary>
''' What the accounting tests stand on: a company with one reconciled branch as the session's, the
''' test accounts (91000000 and its children for customers, 92000000 and its child for suppliers,
''' 93000000 and its children for cash, bank, VAT and penalties), entity 990001 and the forms of
''' payment of each test. The journal lines of the test accounts are deleted before each test.
''' </summary>
Public MustInherit Class ContabilidadBase
    Implements IDisposable
    Protected Const CTA_MADRE As Integer = 91000000
    Protected Const CTA_A As Integer = 91000001
    Protected Const CTA_B As Integer = 91000002
    Protected Const CTA_PROV_MADRE As Integer = 92000000
    Protected Const CTA_PROV As Integer = 92000001
    Protected Const CTA_CAJA As Integer = 93000001
    Protected Const CTA_BANCO As Integer = 93000002
    Protected Const CTA_IVA As Integer = 93000003
    Protected Const CTA_PUNITORIO As Integer = 93000004
    Protected Const ENTIDAD As Integer = 990001
    Private Shared _empresa As empresa
    Private Shared _sucursal As sucursal

    Public Sub New()
        Conn()
    End Sub

    ''' <summary>The test's forms of payment and its company leave the program's lists and the session.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Ejecutar("DELETE FROM forma_pago WHERE nombre='PRUEBA contabilidad'")
        ClsEnumerados.Instancia.Formas_Pago = Nothing
        ClsVariablesSesion.Instancia.Empresa = Nothing
        ClsVariablesSesion.Instancia.Sucursal = Nothing
    End Sub

    ''' <summary>The session's connection, with the test company and branch as the session's.</summary>
    Protected Shared Function Conn() As MySqlConnection
        Dim c = Sesion.Conn()
        If _empresa Is Nothing Then
            _empresa = New empresa With {.nombre = "PRUEBA contabilidad"}
            _empresa.Insert(c)
            _sucursal = New sucursal With {.nombre = "PRUEBA contabilidad", .empresa_id = _empresa.id, .activa = True, .conciliado = True}
            _sucursal.Insert(c)
        End If
        ClsVariablesSesion.Instancia.Empresa = _empresa
        ClsVariablesSesion.Instancia.Sucursal = _sucursal
        Return c
    End Function

    Protected Shared Sub Ejecutar(sql As String, ParamArray valores() As Object)
        Using cmd As New MySqlCommand(sql, Conn())
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("?p" & i, valores(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The currency and the accounts that the journal queries join with, read again by the lists
    ''' of the program; no journal line of them is left.
    ''' </summary>
    Protected Shared Sub PrepararCuentas()
        Ejecutar("INSERT INTO moneda (id, moneda_base_id) VALUES (1, 0) ON DUPLICATE KEY UPDATE id=id")
        Ejecutar("INSERT INTO cuenta (id, descripcion, madre_id, moneda_id, imputable) VALUES " &
                 "(?p0,'Prueba madre',0,1,'N'),(?p1,'Prueba A',?p0,1,'S'),(?p2,'Prueba B',?p0,1,'S')," &
                 "(?p3,'Prueba proveedores',0,1,'N'),(?p4,'Prueba proveedor',?p3,1,'S')," &
                 "(93000000,'Prueba valores',0,1,'N'),(?p5,'Prueba caja',93000000,1,'S'),(?p6,'Prueba banco',93000000,1,'S')," &
                 "(?p7,'Prueba IVA',93000000,1,'S'),(?p8,'Prueba punitorios',93000000,1,'S') ON DUPLICATE KEY UPDATE id=id",
                 CTA_MADRE, CTA_A, CTA_B, CTA_PROV_MADRE, CTA_PROV, CTA_CAJA, CTA_BANCO, CTA_IVA, CTA_PUNITORIO)
        ClsEnumerados.Instancia.Cuentas = Nothing
        Ejecutar("DELETE FROM libro_diario WHERE cuenta_id BETWEEN 91000000 AND 93999999")
    End Sub

    ''' <summary>The forms of payment given are saved and are the program's only ones.</summary>
    Protected Shared Sub FormasDePago(ParamArray formas() As forma_pago)
        Ejecutar("DELETE FROM forma_pago WHERE nombre='PRUEBA contabilidad'")
        For Each f In formas
            f.nombre = "PRUEBA contabilidad"
            f.Insert(Conn())
        Next
        ClsEnumerados.Instancia.Formas_Pago = forma_pago.FillList(Conn()).FindAll(Function(f) f.nombre = "PRUEBA contabilidad")
    End Sub

    ''' <summary>Processes of a test category, each at its date and time.</summary>
    Protected Shared Sub Procesos(ParamArray idsYFechas() As Object)
        Ejecutar("INSERT INTO proceso_cat (id, descripcion) VALUES (99000001,'PRUEBA') ON DUPLICATE KEY UPDATE id=id")
        For i = 0 To idsYFechas.Length - 1 Step 2
            Ejecutar("INSERT INTO proceso (id, fechahora, proceso_cat_id) VALUES (?p0,?p1,99000001) ON DUPLICATE KEY UPDATE fechahora=VALUES(fechahora), proceso_cat_id=99000001", idsYFechas(i), idsYFechas(i + 1))
        Next
    End Sub

    Protected Shared Function Linea(cuenta_id As Integer, debe As Decimal, haber As Decimal, comprobante As String, vencimiento As Date,
                                    Optional proceso_id As Integer = 0, Optional cuota As Integer = 0) As libro_diario
        Dim l As New libro_diario With {.cuenta_id = cuenta_id, .debe = debe, .haber = haber, .comprobante = comprobante,
            .vencimiento = vencimiento, .moneda_id = 1, .entidad_id = ENTIDAD, .reg_real = True, .conciliado = True,
            .proceso_id = proceso_id, .cuota = cuota, .sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id}
        l.Cuenta = New cuenta With {.id = cuenta_id, .imputable = "S", .descripcion = "Prueba " & cuenta_id}
        Return l
    End Function

    Protected Shared Sub Grabar(ParamArray lineas() As libro_diario)
        For Each l In lineas
            l.Insert(Conn())
        Next
    End Sub

    Protected Shared Function Leer(comprobante As String) As List(Of libro_diario)
        Return libro_diario.FillListByComprobantes(New List(Of String) From {comprobante}, Conn())
    End Function
End Class

''' <summary>
''' The journal: entries, balances, customer and supplier statements, debts, the
''' cash sheet, cash and bank balances, cash flow, VAT purchases pending and the export.
''' </summary>
Public Class AccountingTests
    Inherits ContabilidadBase

    <Fact>
    Public Sub AsientoContable_GrabaElAsientoBalanceado()
        PrepararCuentas()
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

        ' The lines go in the caller's connection and transaction: its rollback leaves none.
        Using otra = Conn().Clone()
            otra.Open()
            Dim trn = otra.BeginTransaction()
            libro_diario.AsientoContable(New List(Of libro_diario) From {
                Linea(CTA_A, 10D, 0D, "PRUEBA-TRN", Today), Linea(CTA_B, 0D, 10D, "PRUEBA-TRN", Today)}, otra, trn)
            trn.Rollback()
        End Using
        Assert.Empty(Leer("PRUEBA-TRN"))
    End Sub

    <Fact>
    Public Sub AsientoContable_RechazaAsientoDescuadradoCuentaNoImputableYLineaSinCuenta()
        PrepararCuentas()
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
    Public Sub AsientoContableTodo_GrabaLosCerosYAjustaLaDiferenciaTolerada()
        PrepararCuentas()
        parametro.SetValor("TOLERANCIA AJUSTE CONTABLE", "0.99")
        parametro.SetValor("cuenta_ajuste_redondeo", CStr(CTA_B))
        libro_diario.AsientoContableTodo(New List(Of libro_diario) From {
            Linea(CTA_A, 100D, 0D, "PRUEBA-TODO", Today), Linea(CTA_B, 0D, 99.7D, "PRUEBA-TODO", Today),
            Linea(CTA_B, 0D, 0D, "PRUEBA-TODO", Today)}, Conn(), Nothing)

        ' The zero line is written too, and the 0.30 of difference goes to the adjustment account.
        Dim leidas = Leer("PRUEBA-TODO")
        Assert.Equal(4, leidas.Count)
        Assert.Equal(CTA_B, leidas.Single(Function(l) l.haber = 0.3D).cuenta_id)
        Assert.Equal(0D, libro_diario.DiferenciaDebeHaber(leidas))
    End Sub

    <Fact>
    Public Sub AsientoContable_EnLoteGrabaJuntasYPasaLosNegativosAlOtroLado()
        PrepararCuentas()
        Dim lst As New List(Of libro_diario) From {
            Linea(CTA_A, 50D, 0D, "PRUEBA-LOTE", Today, 99000007), Linea(CTA_B, -50D, 0D, "PRUEBA-LOTE", Today, 99000007)}
        libro_diario.AsentarEnLote = True
        Try
            libro_diario.AsientoContable(lst, Conn(), Nothing)
        Finally
            libro_diario.AsentarEnLote = False
        End Try

        ' Each line gets its own id back, and the negative debit is written as a credit.
        Dim leidas = Leer("PRUEBA-LOTE")
        Assert.Equal(lst.Select(Function(l) l.id).OrderBy(Function(i) i), leidas.Select(Function(l) l.id).OrderBy(Function(i) i))
        Dim b = leidas.Single(Function(l) l.cuenta_id = CTA_B)
        Assert.Equal(b.id, lst(1).id)
        Assert.Equal(0D, b.debe)
        Assert.Equal(50D, b.haber)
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
        Grabar(Linea(CTA_A, 100D, 0D, "PRUEBA-SALDO", #3/1/2020#), Linea(CTA_A, 0D, 30D, "PRUEBA-SALDO", #3/10/2020#),
               Linea(CTA_B, 50D, 0D, "PRUEBA-SALDO", #3/10/2020#), Linea(CTA_A, 7D, 0D, "PRUEBA-SALDO", #3/20/2020#))

        ' The cut-off is strict: the line due on 20 March is not in the balance at that date.
        Assert.Equal(70D, libro_diario.getSaldoAFecha(Conn(), CTA_A, #3/20/2020#, entidad_id:=ENTIDAD))
        Assert.Equal(77D, libro_diario.getSaldoAFecha(Conn(), CTA_A, entidad_id:=ENTIDAD))
        Assert.Equal(120D, libro_diario.getSaldoAFechaCtaMadre(New List(Of Integer) From {CTA_MADRE}, #3/20/2020#, entidad_id:=ENTIDAD))
        ' No parent account has no balance.
        Assert.Equal(0D, libro_diario.getSaldoAFechaCtaMadre(New List(Of Integer), entidad_id:=ENTIDAD))
        ' A debit balance is no credit in favour: it comes back negative.
        Assert.Equal(-77D, libro_diario.getCreditoAFavorDisponible(Conn(), CTA_A, ENTIDAD))
    End Sub

    <Fact>
    Public Sub EstadoDeCuentaCliente_SaldoDeCadaCuotaConSuComprobante()
        PrepararCuentas()
        FormasDePago(New forma_pago With {.tipo = "CTA CTE", .aplicable = "CLIENTE", .cuenta_id = CTA_MADRE, .moneda_id = 1})
        Procesos(99000011, #4/1/2020 10:00:00 AM#, 99000012, #4/2/2020 10:00:00 AM#)
        Ejecutar("DELETE FROM factura WHERE proceso_id=?p0", 99000011)
        Ejecutar("INSERT INTO factura (fecha, nro_factura, proceso_id, entidad_id) VALUES (?p0,'0001-00000123',?p1,?p2)", #4/1/2020#, 99000011, ENTIDAD)
        Dim pago = Linea(CTA_A, 0D, 100D, "PRUEBA-EC1", #4/10/2020#, 99000011, 1)
        Dim otra = Linea(CTA_A, 50D, 0D, "PRUEBA-EC2", #4/15/2020#, 99000012, 1)
        Grabar(Linea(CTA_A, 100D, 0D, "PRUEBA-EC1", #4/10/2020#, 99000011, 1), Linea(CTA_A, 100D, 0D, "PRUEBA-EC1", #5/10/2020#, 99000011, 2), pago, otra)

        ' One row per process and instalment that still owes; each counts its own process's
        ' instalments, and the invoice names the row.
        Dim estado = libro_diario.FillListByEstadoCuenta(Conn(), ENTIDAD, #4/1/2020#, #5/31/2020#)
        Assert.Equal(2, estado.Count)
        Dim factura = estado.Single(Function(x) x.comprobante = "Factura N° 0001-00000123")
        Assert.Equal({2, 2, 100}, {factura.cuota, factura.cuotas, CInt(factura.saldo)})
        Dim sinFactura = estado.Single(Function(x) x.comprobante = "0")
        Assert.Equal({1, 1, 50}, {sinFactura.cuota, sinFactura.cuotas, CInt(sinFactura.saldo)})
        ' A range from the 1900s into the 2000s holds the same rows.
        Assert.Equal(2, libro_diario.FillListByEstadoCuenta(Conn(), ENTIDAD, #12/1/1999#, #5/31/2020#).Count)
        ' Settled instalments are listed too when asked, and the lines left out are out of the sums.
        Dim todo = libro_diario.FillListByEstadoCuenta(Conn(), ENTIDAD, #4/1/2020#, #5/31/2020#, False, pago.id & "," & otra.id)
        Assert.Equal({100D, 100D}, todo.Select(Function(x) x.saldo).ToArray())

        ' By date of operation the invoice's lines take its id and date, the others the process's.
        Dim lineas = libro_diario.FillEstCtaCliFechaOperacion(ENTIDAD, #4/1/2020#, #5/31/2020#, lstCuentaIds:=New List(Of Integer) From {CTA_A})
        Assert.Equal(4, lineas.Count)
        ' An empty branch list filters as no list: the company's branches.
        Assert.Equal(4, libro_diario.FillEstCtaCliFechaOperacion(ENTIDAD, #4/1/2020#, #5/31/2020#, lstSucursalesIds:=New List(Of Integer), lstCuentaIds:=New List(Of Integer) From {CTA_A}).Count)
        Assert.Equal(3, lineas.Where(Function(l) l.vencimiento = #4/1/2020# AndAlso l.proceso_id = 99000011).Count)
        Assert.Equal(99000012, lineas.Last.id)
        Dim saldo = Assert.Single(libro_diario.FillEstCtaCliFechaOperacion(ENTIDAD, #4/1/2020#, #5/31/2020#, agruparParaSaldo:=True, lstCuentaIds:=New List(Of Integer) From {CTA_A}))
        Assert.Equal(150D, saldo.debe - saldo.haber)
        Assert.StartsWith("Saldo al ", saldo.comprobante)
    End Sub

    <Fact>
    Public Sub EstadoDeCuentaProveedor_FechaDelComprobanteYSaldo()
        PrepararCuentas()
        Procesos(99000021, #5/1/2020 9:00:00 AM#, 99000022, #5/20/2020 9:00:00 AM#)
        Ejecutar("DELETE FROM factura WHERE proceso_id=?p0", 99000021)
        Ejecutar("DELETE FROM orden_pago WHERE proceso_id=?p0", 99000022)
        Ejecutar("INSERT INTO factura (fecha, nro_factura, proceso_id, entidad_id) VALUES (?p0,'A-1',?p1,?p2)", #5/1/2020#, 99000021, ENTIDAD)
        Ejecutar("INSERT INTO orden_pago (fechahora, nro_orden, proceso_id) VALUES (?p0,99000022,?p1)", #5/20/2020 9:00:00 AM#, 99000022)
        Grabar(Linea(CTA_PROV, 0D, 300D, "PRUEBA-FC", #6/1/2020#, 99000021), Linea(CTA_PROV, 100D, 0D, "PRUEBA-OP", #7/1/2020#, 99000022))

        ' The invoice is dated with the invoice and the payment with its order, not by due date.
        Dim mayo = libro_diario.FillListCuentaProveedor(Conn(), New List(Of Integer) From {CTA_PROV_MADRE}, #5/1/2020#, #5/31/2020#, ENTIDAD)
        Assert.Equal({#5/1/2020#, #5/20/2020 9:00:00 AM#}, mayo.Select(Function(l) l.vencimiento).ToArray())
        Dim saldo = Assert.Single(libro_diario.FillListCuentaProveedor(Conn(), New List(Of Integer) From {CTA_PROV_MADRE}, entidad_id:=ENTIDAD, agrupar:=True))
        Assert.Equal(200D, saldo.haber - saldo.debe)
        ' Garsania's statement keeps the whole last day: the order of 20 May at 9:00 is in 20 May to 20 May.
        parametro.SetValor("CUENTA MADRE PROVEEDOR", CStr(CTA_PROV_MADRE))
        Dim dia = libro_diario.FillListCuentaProvGarsania(Conn(), #5/20/2020#, #5/20/2020#, ENTIDAD, anticipos:=True)
        Assert.Equal(#5/20/2020 9:00:00 AM#, Assert.Single(dia).vencimiento)
        ' An advance form applicable to customers and suppliers brings its account's lines.
        FormasDePago(New forma_pago With {.tipo = "ANTICIPO", .aplicable = "CLIENTE,PROVEEDOR", .cuenta_id = CTA_B, .moneda_id = 1})
        Procesos(99000023, #5/21/2020 9:00:00 AM#)
        Grabar(Linea(CTA_B, 40D, 0D, "PRUEBA-ANT", #5/21/2020#, 99000023))
        Dim anticipo = libro_diario.FillListCuentaProvGarsania(Conn(), #5/21/2020#, #5/21/2020#, ENTIDAD, anticipos:=True)
        Assert.Equal("PRUEBA-ANT", Assert.Single(anticipo).comprobante)
    End Sub

    <Fact>
    Public Sub Deudas_CuotasImpagasDelClienteYFacturasPendientesDelProveedor()
        PrepararCuentas()
        FormasDePago(New forma_pago With {.tipo = "CTA CTE", .aplicable = "CLIENTE", .cuenta_id = CTA_MADRE, .moneda_id = 1})
        Dim cuota2 = Linea(CTA_A, 100D, 0D, "PRUEBA-CUOTAS", #4/10/2020#, 0, 2)
        Grabar(Linea(CTA_A, 100D, 0D, "PRUEBA-CUOTAS", #3/10/2020#, 0, 1), Linea(CTA_A, 0D, 100D, "PRUEBA-CUOTAS", #3/10/2020#, 0, 1), cuota2)
        Dim impaga = Assert.Single(libro_diario.FillListByCuotasCliente(Conn(), ENTIDAD))
        Assert.Equal(2, impaga.cuota)
        Assert.Equal(100D, impaga.debe - impaga.haber)
        Assert.Empty(libro_diario.FillListByCuotasCliente(Conn(), ENTIDAD, New List(Of Integer) From {cuota2.id}))

        ' A supplier's invoice paid in full is no longer pending; one with no payment keeps its process.
        Procesos(99000031, #6/1/2020#)
        Ejecutar("DELETE FROM factura WHERE proceso_id=?p0", 99000031)
        Ejecutar("INSERT INTO factura (fecha, nro_factura, proceso_id, entidad_id) VALUES (?p0,'A-2',?p1,?p2)", #6/1/2020#, 99000031, ENTIDAD)
        Grabar(Linea(CTA_PROV, 0D, 300D, "PRUEBA-FC1", #6/1/2020#), Linea(CTA_PROV, 300D, 0D, "PRUEBA-FC1", #6/1/2020#),
               Linea(CTA_PROV, 0D, 80D, "PRUEBA-FC2", #6/15/2020#, 99000031))
        Dim pendiente = Assert.Single(libro_diario.FillListDeudaPendienteProv(ENTIDAD, cuentaProvId:=CTA_PROV_MADRE))
        Assert.Equal("PRUEBA-FC2", pendiente.comprobante)
        Assert.Equal(80D, pendiente.haber)
        Assert.Equal(99000031, pendiente.proceso_id)
    End Sub

    <Fact>
    Public Sub SaldosCtaCtePorVendedor_CuotaPagadaEnOtraMonedaQuedaSaldada()
        PrepararCuentas()
        FormasDePago(New forma_pago With {.tipo = "CTA CTE", .aplicable = "CLIENTE", .cuenta_id = CTA_A, .moneda_id = 1})
        Ejecutar("INSERT INTO moneda (id, moneda_base_id) VALUES (99000041, 1) ON DUPLICATE KEY UPDATE moneda_base_id=1")
        Ejecutar("DELETE FROM moneda_historico WHERE moneda_id=99000041")
        Ejecutar("INSERT INTO moneda_historico (moneda_id, fechahora, cotizacion) VALUES (99000041, ?p0, 2)", #1/1/2020#)
        Procesos(99000061, #4/1/2020#)
        Dim pago = Linea(CTA_A, 0D, 50D, "PRUEBA-VEND", #4/10/2020#, 99000061, 1)
        pago.moneda_id = 99000041
        Grabar(Linea(CTA_A, 100D, 0D, "PRUEBA-VEND", #4/10/2020#, 99000061, 1), pago, Linea(CTA_A, 100D, 0D, "PRUEBA-VEND", #5/10/2020#, 99000061, 2))

        ' 50 of a currency worth 2 settle the first instalment; only the second is still open.
        Dim abiertas = libro_diario.FillSaldosCtaCtexVendedor(#6/1/2020#).FindAll(Function(l) l.comprobante = "PRUEBA-VEND")
        Assert.Equal(2, Assert.Single(abiertas).cuota)
    End Sub

    <Fact>
    Public Sub PlanillaCaja_MovimientosYSaldoDelDia()
        PrepararCuentas()
        Procesos(99000001, #5/4/2020 10:00:00 AM#, 99000002, #5/5/2020 9:00:00 AM#)
        Grabar(Linea(CTA_A, 50D, 0D, "PRUEBA-CAJA", #5/4/2020#, 99000001), Linea(CTA_A, 0D, 20D, "PRUEBA-CAJA", #5/4/2020#, 99000001),
               Linea(CTA_A, 5D, 0D, "PRUEBA-CAJA", #5/5/2020#, 99000002))
        Dim suc = ClsVariablesSesion.Instancia.Sucursal.id
        ' The day is that of the process; one row per process and account, dated with the process.
        Dim movimiento = Assert.Single(libro_diario.FillListPlanillaCaja(Conn(), New List(Of Integer) From {CTA_A}, #5/4/2020#, #5/4/2020#, suc))
        Assert.Equal(#5/4/2020 10:00:00 AM#, movimiento.vencimiento)
        Assert.Equal(30D, movimiento.debe - movimiento.haber)
        Dim saldo = Assert.Single(libro_diario.FillListPlanillaCaja(Conn(), New List(Of Integer) From {CTA_A}, #5/4/2020#, #5/5/2020#, suc, agruparSaldos:=True))
        Assert.Equal(35D, saldo.debe - saldo.haber)
    End Sub

    ''' <summary>
    ''' Cash in the till (a customer's cash form of payment) and a bank account of the company, each
    ''' with a debit and a credit on 1 June; only the bank's debit is reconciled.
    ''' </summary>
    Private Shared Function CajaYBanco() As libro_diario
        PrepararCuentas()
        FormasDePago(New forma_pago With {.tipo = "EFECTIVO", .aplicable = "CLIENTE", .cuenta_id = CTA_CAJA, .moneda_id = 1, .planilla_caja = "SI"})
        Ejecutar("DELETE FROM banco_sucursal_cuenta WHERE numero='PRUEBA'")
        Ejecutar("INSERT INTO banco_sucursal_cuenta (numero, cuenta_id, moneda_id, empresa_id) VALUES ('PRUEBA',?p0,1,?p1)", CTA_BANCO, ClsVariablesSesion.Instancia.Empresa.id)
        Procesos(99000041, #6/1/2020 9:00:00 AM#)
        Dim deposito = Linea(CTA_BANCO, 1000D, 0D, "PRUEBA-BCO", #6/1/2020#, 99000041)
        Grabar(Linea(CTA_CAJA, 500D, 0D, "PRUEBA-EFE", #6/1/2020#, 99000041), Linea(CTA_CAJA, 0D, 120D, "PRUEBA-EFE", #6/1/2020#, 99000041),
               deposito, Linea(CTA_BANCO, 0D, 200D, "PRUEBA-BCO", #6/1/2020#, 99000041))
        Ejecutar("INSERT INTO banco_conciliacion (libro_diario_id, banco_conciliado) VALUES (?p0,?p1)", deposito.id, #6/5/2020#)
        Return deposito
    End Function

    <Fact>
    Public Sub SaldosDeCajaYBancos_EfectivoDeLaSucursalYBancosConciliados()
        Dim deposito = CajaYBanco()
        Dim efectivo = Assert.Single(libro_diario.FillListSaldosEfectivo(Conn()))
        Assert.Equal(380D, efectivo.debe - efectivo.haber)
        ' Only processes from the day given on count.
        Assert.Empty(libro_diario.FillListSaldosEfectivo(Conn(), #6/2/2020#))

        Dim banco = Assert.Single(libro_diario.FillListBancos(Conn(), agruparParaSaldo:=True))
        Assert.Equal(800D, banco.debe - banco.haber)
        Assert.Equal(deposito.id, Assert.Single(libro_diario.FillListBancos(Conn(), conciliadoBanco:=True)).id)
        Dim conciliado = Assert.Single(libro_diario.FillListSaldosConciliadoBancos(Conn()))
        Assert.Equal(1000D, conciliado.debe - conciliado.haber)
    End Sub

    <Fact>
    Public Sub FlujoDeFondos_EfectivoYBancoConciliado()
        CajaYBanco()
        Dim flujo = libro_diario.FillListFlujoFondos(#6/1/2020#, #6/30/2020#).FindAll(Function(l) l.comprobante.StartsWith("PRUEBA-"))
        Assert.Equal(2, flujo.Count)
        Assert.Equal(380D, flujo.Single(Function(l) l.cuenta_id = CTA_CAJA).v_Importe)
        ' The bank's credit is not reconciled yet, so it is no flow.
        Assert.Equal(1000D, flujo.Single(Function(l) l.cuenta_id = CTA_BANCO).v_Importe)
    End Sub

    <Fact>
    Public Sub IvaCompras_PendienteYLibroDeIvaDelPeriodo()
        PrepararCuentas()
        Ejecutar("DELETE FROM impuesto WHERE nombre='PRUEBA IVA'")
        Ejecutar("INSERT INTO impuesto (nombre, tipo, cuenta_id) VALUES ('PRUEBA IVA','CREDITO',?p0)", CTA_IVA)
        Ejecutar("DELETE FROM libro_iva WHERE empresa_id=?p0", ClsVariablesSesion.Instancia.Empresa.id)
        Ejecutar("INSERT INTO libro_iva (id, empresa_id, periodo) VALUES (99000001,?p0,'2020-06-01') ON DUPLICATE KEY UPDATE empresa_id=VALUES(empresa_id)", ClsVariablesSesion.Instancia.Empresa.id)
        Dim enLibro = Linea(CTA_IVA, 21D, 0D, "PRUEBA-IVA1", #6/5/2020#)
        Grabar(enLibro, Linea(CTA_IVA, 10.5D, 0D, "PRUEBA-IVA2", #6/6/2020#))
        Ejecutar("DELETE FROM libro_iva_linea WHERE libro_iva_id=99000001")
        Dim iva As New libro_iva_linea With {.libro_diario_id = enLibro.id, .conciliado = True, .fechahora = #6/30/2020#, .libro_iva_id = 99000001}
        iva.Insert(Conn())

        Assert.Equal(2, libro_diario.FillListIvaCompra(Conn(), #6/1/2020#, #6/30/2020#).Count)
        Dim pendiente = Assert.Single(libro_diario.FillListIvaCompra(Conn(), #6/1/2020#, #6/30/2020#, NoConciliados:=True))
        Assert.Equal("PRUEBA-IVA2", pendiente.comprobante)
        Assert.Equal(10.5D, libro_diario.getIvaCompraPendienteAFecha(Conn(), #7/1/2020#))
        ' The VAT book of June holds the line, whatever the days asked within the month.
        Assert.Equal(enLibro.id, Assert.Single(libro_iva_linea.FillListByFilter(Conn(), #6/15/2020#, #6/15/2020#, True)).libro_diario_id)
        Assert.Empty(libro_iva_linea.FillListByFilter(Conn(), #7/1/2020#, #7/31/2020#))

        ' A reconciled process with two bank expenses keeps its line once.
        Dim conGastos = Linea(CTA_IVA, 5D, 0D, "PRUEBA-IVA3", #6/7/2020#, 99000051)
        Grabar(conGastos)
        Ejecutar("DELETE FROM banco_gasto WHERE proceso_id=99000051")
        Ejecutar("INSERT INTO banco_gasto (proceso_id) VALUES (99000051),(99000051)")
        Ejecutar("INSERT INTO banco_conciliacion (libro_diario_id) VALUES (?p0)", conGastos.id)
        Assert.Single(libro_diario.FillListIvaCompra(Conn(), #6/1/2020#, #6/30/2020#, controlarConcilBanc:=True).FindAll(Function(l) l.comprobante = "PRUEBA-IVA3"))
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
End Class
