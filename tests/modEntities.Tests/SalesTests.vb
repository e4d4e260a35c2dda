''' <summary>
''' Part sales: invoices, delivery notes, work and payment orders, purchase orders, promotions,
''' fiscal lots, bookings. Each job goes through the entity classes on the session's connection, as
''' the program joins them. Rows that no class of the part inserts are written with SQL. The test
''' currencies are 9801 (pesos, rate 1) and 9802 (rate 10).
''' </summary>
Public Class SalesTests
    Private Const PESOS As Integer = 9801
    Private Const DOLAR As Integer = 9802

    Public Sub New()
        Sesion.Conn()
    End Sub

    Private Shared Sub Ejecutar(sql As String, ParamArray valores() As Object)
        Using cmd As New MySqlCommand(sql, Sesion.Conn())
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("?p" & i, valores(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function Insertar(sql As String, ParamArray valores() As Object) As Integer
        Ejecutar(sql, valores)
        Using cmd As New MySqlCommand("SELECT LAST_INSERT_ID()", Sesion.Conn())
            Return CInt(cmd.ExecuteScalar())
        End Using
    End Function

    Private Shared Function Sello() As String
        Return Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    ''' <summary>The test currencies, and the session's list of currencies read again.</summary>
    Private Shared Sub PrepararMonedas()
        Ejecutar("INSERT INTO moneda (id, nombre, simbolo, cotizacion) VALUES (?p0,'PESO PRUEBA','$',1),(?p1,'DOLAR PRUEBA','U$S',10) ON DUPLICATE KEY UPDATE cotizacion=VALUES(cotizacion)", PESOS, DOLAR)
        ClsEnumerados.Instancia.lst_Moneda = Nothing
    End Sub

    Private Shared Function NuevaFactura(conciliado As Boolean, Optional tipo_factura As String = factura.TIPO_VENTA) As factura
        Dim f As New factura With {.fecha = Date.Today, .tipo = "B", .tipo_factura = tipo_factura, .nro_factura = "0001-" & Sello(),
                                   .conciliado = conciliado, .sucursal_id = 1, .pto_vta_id = 1}
        f.Insert(Sesion.Conn())
        Return f
    End Function

    Private Shared Function NuevaLinea(f As factura, moneda_id As Integer, cantidad As Decimal, precio As Decimal, iva As Decimal, Optional suntuario As Decimal = 0,
                                       Optional bonificacion As Decimal = 0, Optional interes As Decimal = 0) As factura_linea
        Dim l As New factura_linea With {.factura_id = f.id, .moneda_id = moneda_id, .cantidad = cantidad, .precio = precio, .iva = iva,
                                         .suntuario = suntuario, .bonificacion = bonificacion, .interes = interes, .descripcion = "Prueba"}
        l.Insert(Sesion.Conn())
        Return l
    End Function

    Private Shared Function Leer(f As factura) As factura
        Dim leida As New factura
        leida.FillByfactura(f.id, Sesion.Conn())
        Return leida
    End Function

    <Fact>
    Public Sub Factura_ConLineas_SeLeeConSusTotalesEnPesosYEnLaMonedaDeCarga()
        PrepararMonedas()
        Dim f = NuevaFactura(True)
        ' 2 x 121 at 21% with 24.20 off and 12.10 of interest: 229.90, whose VAT is 42 - 4.20 + 2.10.
        NuevaLinea(f, PESOS, 2, 121, 21, bonificacion:=24.2D, interes:=12.1D)
        ' 11 dollars at 10%: 110 pesos, 10 of them VAT.
        NuevaLinea(f, DOLAR, 1, 11, 10)
        ' 130 with 21% VAT and 9% luxury tax hold 21 and 9.
        NuevaLinea(f, PESOS, 1, 130, 21, suntuario:=9)
        f.setAdicional(factura.vNombreAdicCotizacion, "10")
        f.Update(Sesion.Conn())

        Dim leida = Leer(f)
        Assert.Equal(3, leida.lst_FacturaLinea.Count)
        Assert.Equal(469.9D, leida.v_TotalFactura)
        Assert.Equal(70.9D, leida.v_TotalIva)
        Assert.Equal(9D, leida.v_TotalSuntuario)
        Assert.Equal(46.99D, leida.v_TotalEnCambios)
    End Sub

    <Fact>
    Public Sub Factura_NoConciliada_NoTieneIvaNiSuntuario()
        PrepararMonedas()
        Dim f = NuevaFactura(False)
        NuevaLinea(f, PESOS, 1, 130, 21, suntuario:=9)
        Dim leida = Leer(f)
        Assert.Equal(130D, leida.v_TotalFactura)
        Assert.Equal(0D, leida.v_TotalIva)
        Assert.Equal(0D, leida.v_TotalSuntuario)
    End Sub

    <Fact>
    Public Sub Factura_NumeroRepetido_SeRechaza()
        Dim f = NuevaFactura(True)
        Dim otra As New factura With {.tipo = f.tipo, .tipo_factura = factura.TIPO_VENTA, .nro_factura = f.nro_factura, .conciliado = True,
                                      .sucursal_id = f.sucursal_id, .pto_vta_id = f.pto_vta_id}
        Assert.True(otra.nroRepetido)
        Assert.False(f.nroRepetido)
        otra.nro_factura &= "X"
        Assert.False(otra.nroRepetido)
    End Sub

    <Fact>
    Public Sub Remito_QueDifiereDeLaNotaDeCredito_LoSenala()
        PrepararMonedas()
        Dim nc = NuevaFactura(True, factura.TIPO_NC_VENTA)
        Dim l = NuevaLinea(nc, PESOS, 3, 10, 21)
        Dim r As New remito With {.num_remito = "0001-" & Sello(), .fechahora = Date.Now, .pertenece = "INTERNO", .tipo = "INGRESO"}
        r.Insert(Sesion.Conn())
        Dim rl As New remito_linea With {.remito_id = r.id, .factura_linea_id = l.id, .descripcion = "Prueba", .cantidad = 2, .precio = 10}
        rl.Insert(Sesion.Conn())

        Dim leida As New factura_linea
        leida.FillByfactura_linea(l.id, Sesion.Conn())
        Assert.Equal(1D, leida.v_CantidadPendienteRemitoLinea)
        Assert.Equal("NC: 3 / Remito: 2", leida.getDiferenciaLineaNCyRemito)
        Dim leido As New remito
        leido.FillByremito(r.id, Sesion.Conn())
        Assert.Equal("El Remito difiere de la NC", leido.vDiferenciaNCyRemito)

        rl.cantidad = 3
        rl.Update(Sesion.Conn())
        leida = New factura_linea
        leida.FillByfactura_linea(l.id, Sesion.Conn())
        Assert.Equal("", leida.getDiferenciaLineaNCyRemito)
    End Sub

    <Fact>
    Public Sub Remito_ConLineas_SeLeeConSusLineas()
        Dim r As New remito With {.num_remito = "0001-" & Sello(), .fechahora = Date.Now, .pertenece = "INTERNO", .tipo = "EGRESO"}
        r.Insert(Sesion.Conn())
        Dim rl As New remito_linea With {.remito_id = r.id, .descripcion = "X", .cantidad = 3, .precio = 10}
        rl.Insert(Sesion.Conn())
        Dim leido As New remito
        leido.FillByremito(r.id, Sesion.Conn())
        Assert.Equal(r.num_remito, leido.num_remito)
        Assert.Equal(3D, leido.lst_RemitoLinea.Single.cantidad)
    End Sub

    <Fact>
    Public Sub Orden_PrecioDeSusTrabajos_YNumeroRepetido()
        Dim o As New orden With {.nro_orden = "1-" & Sello(), .sucursal_id = 1, .fecha_hora = Date.Now}
        o.Insert(Sesion.Conn())
        Assert.False(o.NroRepetido)
        Dim otra As New orden With {.nro_orden = o.nro_orden, .sucursal_id = 1}
        Assert.True(otra.NroRepetido)

        ' Each job is its agreed price less the customer's discount.
        Ejecutar("INSERT INTO orden_trabajo (orden_id, precio_pactado, bonificacion_cliente, costo_pactado) VALUES (?p0,500,50,300),(?p0,200,0,120)", o.id)
        Dim leida As New orden
        leida.FillByorden(o.id, Sesion.Conn())
        Assert.Equal(650D, leida.vPrecioTotalTrabajos)
        Assert.Equal(420D, leida.v_costoTrabajos)
    End Sub

    <Fact>
    Public Sub OrdenPago_RetencionAsignada_ConciliadaYReal()
        Dim op = Insertar("INSERT INTO orden_pago (fechahora) VALUES (NOW())")
        Dim ret = Insertar("INSERT INTO orden_pago_retencion (fecha, nro_retencion, importe_retenido, orden_pago_id, retencion_id) VALUES (NOW(), ?p0, 100, ?p1, 7)", Sello(), op)
        Ejecutar("INSERT INTO pago_prov_proceso (orden_pago_id, retencion_id, importe, conciliado, reg_real) VALUES (?p0,7,30,1,0),(?p0,7,20,0,1),(?p0,8,40,1,1)", op)
        Dim r = orden_pago_retencion.FillListByOrden_pago(op, Sesion.Conn()).Single
        Assert.Equal(ret, r.id)
        Assert.Equal(30D, r.v_AsignadoC)
        Assert.Equal(70D, r.v_DisponibleC)
        Assert.Equal(20D, r.v_AsignadoR)
        Assert.Equal(80D, r.v_DisponibleR)
    End Sub

    <Fact>
    Public Sub Promocion_Generica_SoloLasVigentesDeLaCategoria()
        Dim categoria = 990000 + CInt(Date.Now.Ticks Mod 9999)
        Dim vigente = Insertar("INSERT INTO promocion (descripcion, tipo, cliente_categoria_id, desde, hasta) VALUES ('Vigente','NORMAL',?p0,?p1,?p2)", categoria, Date.Today.AddDays(-1), Date.Today.AddDays(1))
        Dim vencida = Insertar("INSERT INTO promocion (descripcion, tipo, cliente_categoria_id, desde, hasta) VALUES ('Vencida','NORMAL',?p0,?p1,?p2)", categoria, Date.Today.AddDays(-10), Date.Today.AddDays(-1))
        Dim generica = Insertar("INSERT INTO promocion_linea (promocion_id, descuento, tipo) VALUES (?p0, 15, 'PORCENTAJE')", vigente)
        Ejecutar("INSERT INTO promocion_linea (promocion_id, descuento, tipo) VALUES (?p0, 20, 'PORCENTAJE')", vencida)
        Ejecutar("INSERT INTO promocion_linea (promocion_id, producto_id, descuento, tipo) VALUES (?p0, 1, 25, 'PORCENTAJE')", vigente)

        Dim lst = promocion_linea.FindPromoGenerica(New List(Of Integer) From {categoria})
        Assert.Equal(generica, lst.Single.id)
        Assert.Equal(15D, lst.Single.descuento)
    End Sub

    <Fact>
    Public Sub Reserva_CheckIn_SoloConLaHabitacionDisponible()
        Dim habitacion_id = Insertar("INSERT INTO habitacion (sucursal_id) VALUES (1)")
        Dim ocupa As New reserva With {.nro_reserva = "0001-" & Sello(), .habitacion_id = habitacion_id, .inicio = Date.Now.AddDays(-2), .fin = Date.Now, .checkin = Date.Now.AddDays(-2)}
        ocupa.Insert(Sesion.Conn())
        Dim llega As New reserva With {.nro_reserva = "0001-" & Sello(), .habitacion_id = habitacion_id, .inicio = Date.Now.AddHours(-1), .fin = Date.Now.AddDays(2)}
        llega.Insert(Sesion.Conn())
        Assert.False(llega.HaveToIniciarCheckIn)

        ocupa.checkout = Date.Now
        ocupa.Update(Sesion.Conn())
        llega.Habitacion = Nothing
        Assert.True(llega.HaveToIniciarCheckIn)
    End Sub

    <Fact>
    Public Sub Sellado_RedondeaAlCentavoHaciaAfuera()
        ' 1001 at 5 per mil is 5.005: halves round away from zero.
        Assert.Equal(5.01D, ordencompra.GetImporteSellado(1001D, 5D))
        Assert.Equal(0D, ordencompra.GetImporteSellado(0D, 5D))
    End Sub

    <Fact>
    Public Sub FiscalLote_IdaYVueltaDeSusLineas()
        Dim fl As New fiscal_lote_linea With {.fiscal_lote_id = 7, .factura_id = NuevaFactura(True).id}
        fl.Insert(Sesion.Conn())
        Assert.Contains(fiscal_lote_linea.FillListByFiscalLote(7, Sesion.Conn()), Function(x) x.factura_id = fl.factura_id)
        fl.Delete(Sesion.Conn())
        Assert.DoesNotContain(fiscal_lote_linea.FillListByFiscalLote(7, Sesion.Conn()), Function(x) x.factura_id = fl.factura_id)
    End Sub
End Class
