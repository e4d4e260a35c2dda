''' <summary>
''' Part sales: invoices, delivery notes, work orders, purchase orders, bookings. Each job goes
''' through the entity classes on the session's connection, as the program joins them.
''' </summary>
Public Class SalesTests

    Private Shared Function NuevaFactura(nro As String, conciliado As Boolean) As factura
        Dim f As New factura With {.fecha = Date.Today, .tipo = "FACTURA B", .tipo_factura = factura.TIPO_VENTA,
                                   .nro_factura = nro, .conciliado = conciliado}
        f.Insert(Sesion.Conn())
        Return f
    End Function

    <Fact>
    Public Sub Factura_ConLineas_SeLeeConSusTotales()
        Dim f = NuevaFactura("T-" & Guid.NewGuid.ToString("N").Substring(0, 8), True)
        Dim l1 As New factura_linea With {.factura_id = f.id, .cantidad = 2, .precio = 121, .iva = 21, .descripcion = "A"}
        Dim l2 As New factura_linea With {.factura_id = f.id, .cantidad = 1, .precio = 110, .iva = 10, .suntuario = 0, .descripcion = "B"}
        l1.Insert(Sesion.Conn())
        l2.Insert(Sesion.Conn())

        Dim leida As New factura
        leida.FillByfactura(f.id, Sesion.Conn())
        Assert.Equal(f.nro_factura, leida.nro_factura)
        Assert.Equal(2, leida.lst_FacturaLinea.Count)
        ' VAT of a line is taken out of its price: 2 x 121 at 21% holds 42 of VAT, 110 at 10% holds 10.
        Assert.Equal(52D, leida.lst_FacturaLinea.Sum(Function(x) x.v_montoIva))
    End Sub

    <Fact>
    Public Sub Factura_NumeroRepetido_SeRechaza()
        Dim nro = "R-" & Guid.NewGuid.ToString("N").Substring(0, 8)
        NuevaFactura(nro, True)
        Dim otra As New factura With {.tipo = "FACTURA B", .nro_factura = nro, .conciliado = True}
        Assert.True(otra.nroRepetido)
        otra.nro_factura = nro & "X"
        Assert.False(otra.nroRepetido)
    End Sub

    <Fact>
    Public Sub Iva_YSuntuario_SoloEnFacturaConciliada()
        Dim f = NuevaFactura("S-" & Guid.NewGuid.ToString("N").Substring(0, 8), False)
        Dim l As New factura_linea With {.factura_id = f.id, .cantidad = 1, .precio = 130, .iva = 21, .suntuario = 9}
        l.Insert(Sesion.Conn())
        Dim leida As New factura_linea
        leida.FillByfactura_linea(l.id, Sesion.Conn())
        Assert.Equal(0D, leida.v_montoIva)
        f.conciliado = True
        f.Update(Sesion.Conn())
        leida = New factura_linea
        leida.FillByfactura_linea(l.id, Sesion.Conn())
        Assert.Equal(21D, leida.v_montoIva)
        Assert.Equal(9D, leida.v_montoSuntuario)
    End Sub

    <Fact>
    Public Sub Remito_ConLineas_SeLeeConSusLineas()
        Dim r As New remito With {.num_remito = "0001-" & Date.Now.Ticks Mod 100000000, .fechahora = Date.Now, .pertenece = "INTERNO", .tipo = "EGRESO"}
        r.Insert(Sesion.Conn())
        Dim rl As New remito_linea With {.remito_id = r.id, .descripcion = "X", .cantidad = 3, .precio = 10}
        rl.Insert(Sesion.Conn())
        Dim leido As New remito
        leido.FillByremito(r.id, Sesion.Conn())
        Assert.Equal(r.num_remito, leido.num_remito)
        Assert.Equal(3D, leido.lst_RemitoLinea.Single.cantidad)
    End Sub

    <Fact>
    Public Sub Orden_NumeroRepetido_SoloConOtroId()
        Dim o As New orden With {.nro_orden = "1-" & Date.Now.Ticks Mod 100000000, .sucursal_id = 1, .fecha_hora = Date.Now}
        o.Insert(Sesion.Conn())
        Assert.False(o.NroRepetido)
        Dim otra As New orden With {.nro_orden = o.nro_orden, .sucursal_id = 1}
        Assert.True(otra.NroRepetido)
    End Sub

    <Fact>
    Public Sub Sellado_RedondeaAlCentavoHaciaAfuera()
        ' 1001 at 5 per mil is 5.005: halves round away from zero.
        Assert.Equal(5.01D, ordencompra.GetImporteSellado(1001D, 5D))
        Assert.Equal(0D, ordencompra.GetImporteSellado(0D, 5D))
    End Sub

    <Fact>
    Public Sub FiscalLote_IdaYVueltaDeSusLineas()
        Dim fl As New fiscal_lote_linea With {.fiscal_lote_id = 7, .factura_id = NuevaFactura("L-" & Guid.NewGuid.ToString("N").Substring(0, 8), True).id}
        fl.Insert(Sesion.Conn())
        Assert.Contains(fiscal_lote_linea.FillListByFiscalLote(7, Sesion.Conn()), Function(x) x.factura_id = fl.factura_id)
        fl.Delete(Sesion.Conn())
        Assert.DoesNotContain(fiscal_lote_linea.FillListByFiscalLote(7, Sesion.Conn()), Function(x) x.factura_id = fl.factura_id)
    End Sub
End Class
