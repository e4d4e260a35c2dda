''' <summary>
''' The shared layer: a class mapped through dbTABLAS, its extra values, and the rules that the
''' table layer's users rest on.
''' </summary>
Public Class SharedTests

    ''' <summary>
    ''' Runs a one-value query with its single parameter bound as ?v; ExecuteScalar gives Nothing
    ''' when no row comes back.
    ''' </summary>
    Private Shared Function Escalar(conn As MySqlConnection, sql As String, valor As Object) As Object
        Using cmd As New MySqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("?v", valor)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Runs the SQL with ?p0, ?p1... bound to the values and gives its first value.</summary>
    Private Shared Function Sql(conn As MySqlConnection, texto As String, ParamArray valores() As Object) As Object
        Using cmd As New MySqlCommand(texto, conn)
            ' Each value is bound by its position, so the SQL text uses ?p0 for the first, ?p1 for
            ' the second and so on; with no values nothing is bound.
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("?p" & i, valores(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Takes one row through every write of the class, insert, load, update, upsert, clone and
    ''' delete, keeping to rows of one random line id.
    ''' </summary>
    <Fact>
    Public Sub UnaClaseDbTablasInsertaCargaActualizaCopiaYBorra()
        Dim conn = Sesion.Conn()
        ' A random line id from 100000 to 999998 keeps this test's rows apart from other rows, so
        ' the list lookups below see just these.
        Dim linea = New Random().Next(100000, 999999)
        Dim o As New ordencompra_linea_comprobante_linea With {.ordencompra_linea_id = linea, .remito_linea_id = 5, .cantidad = 2.5D}

        ' Insert returns the generated key and also writes it back into o.id.
        Dim id = o.Insert(conn)
        Assert.True(id > 0)
        Assert.Equal(id, o.id)

        Dim leido As New ordencompra_linea_comprobante_linea
        leido.FillByordencompra_linea_comprobante_linea(id, conn)
        Assert.Equal(linea, leido.ordencompra_linea_id)
        Assert.Equal(5, leido.remito_linea_id)
        Assert.Equal(2.5D, leido.cantidad)

        leido.cantidad = 4
        Assert.True(leido.Update(conn))
        ' Single fails if the update had added a row instead of changing the stored one.
        Assert.Equal(4D, ordencompra_linea_comprobante_linea.FillListByOrdencompra_linea(linea, conn).Single.cantidad)

        ' An upsert of a stored row updates it and keeps its key; of a new one, inserts it.
        leido.cantidad = 6
        ' leido already holds a stored id, so InsertUpdate updates and returns that same key.
        Assert.Equal(id, leido.InsertUpdate(conn))
        Dim otro As New ordencompra_linea_comprobante_linea With {.ordencompra_linea_id = linea, .cantidad = 1}
        ' otro has no id (0), so the upsert inserts, and the new key is larger than the first one.
        Dim otroId = otro.InsertUpdate(conn)
        Assert.True(otroId > id)
        ' Both rows share the line id: 1 from the new row, 6 from the updated one; sorting makes
        ' the check independent of row order.
        Assert.Equal({1D, 6D}, ordencompra_linea_comprobante_linea.FillListByOrdencompra_linea(linea, conn).Select(Function(x) x.cantidad).OrderBy(Function(c) c))

        Dim copia = leido.Clone()
        Assert.NotSame(leido, copia)
        Assert.Equal(id, copia.id)
        Assert.Equal(6D, copia.cantidad)

        Assert.True(leido.Delete(conn))
        Assert.True(otro.Delete(conn))
        Assert.Empty(ordencompra_linea_comprobante_linea.FillListByOrdencompra_linea(linea, conn))
        ' The row is already gone, so a second Delete finds nothing and returns False.
        Assert.False(leido.Delete(conn))
    End Sub

    ''' <summary>
    ''' Posts a balanced entry of one process and an entry spanning two processes with batch posting
    ''' on, then checks that each line's id points to its own row.
    ''' </summary>
    <Fact>
    Public Sub UnAsientoEnLoteDaACadaLineaLaClaveDeSuFila()
        Dim conn = Sesion.Conn()
        ' A voucher text unique to this run marks every line of the test, so the cleanup deletes
        ' exactly these rows.
        Dim comprobante = "LOTE-" & Guid.NewGuid.ToString("N").Substring(0, 12)
        Dim proceso = New Random().Next(1000000, 9999999)
        ' Builds one journal line on account 1 with a Cuenta marked imputable, the shared voucher
        ' and today as due date; only debit, credit and process vary.
        Dim linea = Function(debe As Decimal, haber As Decimal, procesoId As Integer)
                        Dim l As New libro_diario With {.cuenta_id = 1, .debe = debe, .haber = haber, .comprobante = comprobante, .proceso_id = procesoId, .vencimiento = Today}
                        l.Cuenta = New cuenta With {.id = 1, .imputable = "S"}
                        Return l
                    End Function
        ' Lines of one process go in one multi-row INSERT; lines of several, one INSERT each in a batch.
        Dim unProceso As New List(Of libro_diario) From {linea(70, 0, proceso), linea(30, 0, proceso), linea(0, 100, proceso)}
        Dim dosProcesos As New List(Of libro_diario) From {linea(5, 0, proceso + 1), linea(0, 5, proceso + 2)}
        ' AsentarEnLote is shared state; the Finally block sets it back to False so other tests
        ' post line by line.
        libro_diario.AsentarEnLote = True
        Try
            ' The first entry balances: 70 + 30 of debit against 100 of credit.
            libro_diario.AsientoContable(unProceso, conn, Nothing)
            libro_diario.AsientoContable(dosProcesos, conn, Nothing)
            Dim todas = unProceso.Concat(dosProcesos).ToList
            ' Five distinct ids for five lines show that no key was repeated or left at 0 by the
            ' batch.
            Assert.Equal(5, todas.Select(Function(l) l.id).Distinct.Count)
            For Each l In todas
                ' Each row, found by its id and its process, must hold that line's debe minus
                ' haber: 70, 30, -100, 5 and -5.
                Assert.Equal(l.debe - l.haber, Convert.ToDecimal(Sql(conn, "SELECT debe - haber FROM libro_diario WHERE id=?p0 AND proceso_id=?p1", l.id, l.proceso_id)))
            Next
        Finally
            libro_diario.AsentarEnLote = False
            ' Deletes the test's rows by the voucher mark whether or not the assertions passed.
            Sql(conn, "DELETE FROM libro_diario WHERE comprobante=?p0", comprobante)
        End Try
    End Sub

    <Fact>
    Public Sub UnValorVacioVaComoNullDondeLaColumnaLoAdmiteYVuelveVacio()
        Dim conn = Sesion.Conn()
        ' Only the line id is set; factura_linea_id and cantidad keep their default 0.
        Dim o As New ordencompra_linea_comprobante_linea With {.ordencompra_linea_id = 1}
        Dim id = o.Insert(conn)
        Try
            ' factura_linea_id admits NULL: 0 goes in as NULL. cantidad does not: 0 goes in as 0.
            Assert.Equal(1L, Convert.ToInt64(Escalar(conn, "SELECT factura_linea_id IS NULL FROM ordencompra_linea_comprobante_linea WHERE id=?v", id)))
            Assert.Equal(0D, Convert.ToDecimal(Escalar(conn, "SELECT cantidad FROM ordencompra_linea_comprobante_linea WHERE id=?v", id)))
            ' Preset to 9 so the check shows the load wrote 0 from the NULL column rather than
            ' leaving the old value.
            Dim leido As New ordencompra_linea_comprobante_linea With {.factura_linea_id = 9}
            leido.FillByordencompra_linea_comprobante_linea(id, conn)
            Assert.Equal(0, leido.factura_linea_id)
        Finally
            o.Delete(conn)
        End Try
    End Sub

    <Fact>
    Public Sub UnValorExtraSeGuardaEnAdicionalesYLoLeeSfGetAdicional()
        Dim conn = Sesion.Conn()
        Dim o As New log_categoria_relacion With {.tipo = "PRUEBA"}
        ' An array is stored as one value joined with '|'.
        o.setAdicional("permiso", {"SIN_LOGIN", "OTRO"})
        o.setAdicional("orden", "3")
        ' Setting a key already present replaces its value in place, so orden goes from 3 to 4
        ' without a second entry.
        o.setAdicional("orden", "4")
        Dim id = o.Insert(conn)
        Try
            Dim leida As New log_categoria_relacion
            leida.FillBylog_categoria_relacion(id, conn)
            ' Entries are key=value pairs joined by commas, in the order their keys were first
            ' set.
            Assert.Equal("permiso=SIN_LOGIN|OTRO,orden=4", leida.adicionales)
            ' The key matches regardless of case: PERMISO finds permiso.
            Assert.True(leida.hasAdicional("PERMISO", "SIN_LOGIN"))
            Assert.Equal({"SIN_LOGIN", "OTRO"}, leida.getAdicionales("permiso"))
            ' An absent key gives an empty string, not Nothing.
            Assert.Equal("", leida.getAdicional("no_esta"))
            ' The database function sfGetAdicional reads the same format and gives the raw
            ' '|'-joined value.
            Assert.Equal("SIN_LOGIN|OTRO", Escalar(conn, "SELECT sfGetAdicional(adicionales, 'permiso') FROM log_categoria_relacion WHERE id=?v", id))
            leida.setAdicional("orden", "")
            ' An empty value removes the key together with its separating comma.
            Assert.Equal("permiso=SIN_LOGIN|OTRO", leida.adicionales)
        Finally
            o.Delete(conn)
        End Try
    End Sub

    <Fact>
    Public Sub UnaClaveQueNoEsAutoincrementalSeEscribeComoEstaYElUpsertLaRespeta()
        Dim conn = Sesion.Conn()
        Dim producto = New Random().Next(1000000, 9999999)
        ' The key (producto_id, deposito_id) goes in as it is, and Insert gives back its first column.
        Dim s As New yg_productos_en_stock With {.producto_id = producto, .deposito_id = 3, .cantidad = 5}
        ' With a key made of two given columns nothing is generated, so Insert returns
        ' producto_id, the first key column.
        Assert.Equal(producto, s.Insert(conn))
        Try
            s.cantidad = 8
            ' The pair (product, 3) is already stored, so the upsert changes cantidad to 8 and
            ' returns the same first key column.
            Assert.Equal(producto, s.InsertUpdate(conn))
            Dim otro As New yg_productos_en_stock With {.producto_id = producto, .deposito_id = 4, .cantidad = 1}
            ' Depot 4 makes a new key, so this upsert inserts a second row.
            otro.InsertUpdate(conn)
            ' Renders the product's stock as depot:quantity pairs ordered by depot, e.g. "3:8
            ' 4:1".
            Dim stock = Function() String.Join(" ", yg_productos_en_stock.FillListByProducto(producto).OrderBy(Function(x) x.deposito_id).Select(Function(x) x.deposito_id & ":" & x.cantidad))
            Assert.Equal("3:8 4:1", stock())
            ' An empty deposit list filters no deposit.
            Assert.Equal(2, yg_productos_en_stock.FillListByProductosDepositos(New List(Of Integer) From {producto}, New List(Of Integer), 0).Count)
            ' A row is found by its whole key.
            Assert.True(s.Delete(conn))
            ' Depot 4's row is still there after deleting s, so Delete matched both key columns
            ' and not producto_id alone.
            Assert.Equal("4:1", stock())
        Finally
            ' Cleanup by producto_id removes whatever rows of the random product are left.
            Sql(conn, "DELETE FROM yg_productos_en_stock WHERE producto_id=?p0", producto)
        End Try
    End Sub

    <Fact>
    Public Sub UnaColumnaSinPropiedadQuedaEnManosDeLaBase()
        Dim conn = Sesion.Conn()
        ' log_acceso has an id column (auto-increment) and no id property: the row goes in, the
        ' database gives the key, and the class's own columns come back.
        Dim nombre = "prueba " & Guid.NewGuid.ToString("N")
        ' A fixed time with whole seconds, so the value read back can be compared exactly.
        Dim l As New log_acceso With {.fechahora = New Date(2024, 5, 6, 7, 8, 9), .tipo = log_acceso.FORMULARIO, .nombre = nombre}
        l.Insert(conn)
        ' Single on the unique name picks this one row out of the whole table.
        Dim leido = log_acceso.FillList(conn).Single(Function(x) x.nombre = nombre)
        Assert.Equal(New Date(2024, 5, 6, 7, 8, 9), leido.fechahora)
        ' origen was never set and reads back as an empty string.
        Assert.Equal("", leido.origen)
        Using cmd As New MySqlCommand("DELETE FROM log_acceso WHERE nombre=?n AND id > 0", conn)
            cmd.Parameters.AddWithValue("?n", nombre)
            ' Exactly one row must go, showing the insert wrote a single row.
            Assert.Equal(1, cmd.ExecuteNonQuery())
        End Using
    End Sub

    <Fact>
    Public Sub UnRubroDaSusPadresDesdeArribaYSuDescripcionConEllos()
        Dim conn = Sesion.Conn()
        Dim abuelo As New rubro With {.descripcion = "Hogar", .cod_bar = "1"}
        ' Each rubro is inserted before its child, so the child can take the parent's generated
        ' id.
        abuelo.Insert(conn)
        Dim padre As New rubro With {.descripcion = "Cocina", .cod_bar = "2", .rubro_padre_id = abuelo.id}
        padre.Insert(conn)
        Dim hijo As New rubro With {.descripcion = "Hornos", .cod_bar = "3", .rubro_padre_id = padre.id}
        hijo.Insert(conn)
        Try
            ' A product's code is built from the parents' codes in this order, then its own.
            Assert.Equal({"1", "2"}, hijo.RubrosPadres.Select(Function(r) r.cod_bar))
            ' The indexer joins the ancestors' descriptions top-down with the first separator and
            ' puts the second before the rubro's own: Hogar, " ", Cocina, ": ", Hornos.
            Assert.Equal("Hogar Cocina: Hornos", hijo(" ", ": "))
            ' With no parents only its own description is left and neither separator appears.
            Assert.Equal("Hogar", abuelo(" ", ": "))
        Finally
            Sql(conn, "DELETE FROM rubro WHERE id IN (?p0, ?p1, ?p2)", hijo.id, padre.id, abuelo.id)
        End Try
    End Sub

    <Fact>
    Public Sub LosRolesYLasZonasDeUnUsuarioSalenDeSusTablas()
        Dim conn = Sesion.Conn()
        Dim u As New usuario With {.entidad_id = New Random().Next(1000000, 9999999)}
        u.Insert(conn)
        ' The command holds two statements; ExecuteScalar returns the first value of the SELECT,
        ' the key LAST_INSERT_ID gives for the insert.
        Dim vendedor = CInt(Sql(conn, "INSERT INTO rol (nombre) VALUES ('Vendedor prueba'); SELECT LAST_INSERT_ID()"))
        Dim chofer = CInt(Sql(conn, "INSERT INTO rol (nombre) VALUES ('Chofer prueba'); SELECT LAST_INSERT_ID()"))
        Dim zonaId = CInt(Sql(conn, "INSERT INTO zona (nombre) VALUES ('Zona prueba'); SELECT LAST_INSERT_ID()"))
        ' ?p0 appears twice in one statement, linking the user to both roles.
        Sql(conn, "INSERT INTO usuario_rol (usuario_id, rol_id) VALUES (?p0, ?p1), (?p0, ?p2)", u.id, vendedor, chofer)
        Sql(conn, "INSERT INTO usuario_zona (usuario_id, zona_id) VALUES (?p0, ?p1)", u.id, zonaId)
        Try
            ' Drops the cached zone list in ClsEnumerados so it is read again and includes the
            ' zone just inserted.
            ClsEnumerados.Instancia.lstZonaTodas = Nothing
            Dim leido As New usuario
            leido.FillByusuario(u.id, conn)
            ' The ids go into an IN list, the names are searched for a role.
            Assert.Equal(vendedor & "," & chofer, leido.StringIdsRoles)
            ' vRoles holds the role names, upper-cased here so the search ignores case.
            Assert.Contains("VENDEDOR", leido.vRoles.ToUpper)
            Assert.Contains("CHOFER", leido.vRoles.ToUpper)
            Assert.Equal(zonaId, leido.lst_Zona.Single.id)
        Finally
            Sql(conn, "DELETE FROM usuario_rol WHERE usuario_id=?p0", u.id)
            Sql(conn, "DELETE FROM usuario_zona WHERE usuario_id=?p0", u.id)
            Sql(conn, "DELETE FROM rol WHERE id IN (?p0, ?p1)", vendedor, chofer)
            Sql(conn, "DELETE FROM zona WHERE id=?p0", zonaId)
            u.Delete(conn)
        End Try
    End Sub

    <Fact>
    Public Sub UnLoteFiscalTomaLaCajaDeLaSesionSoloMientrasElUsuarioLaTieneAbierta()
        Dim conn = Sesion.Conn()
        ' Kept to restore in Finally, since the session user is shared with every other test.
        Dim antes = ClsVariablesSesion.Instancia.Usuario
        Dim u As New usuario With {.entidad_id = New Random().Next(1000000, 9999999)}
        u.Insert(conn)
        ' A cash operation of register 1 for the new user, inserted with no cierre, counts as
        ' open.
        Dim co As New caja_operacion With {.id = CInt(Sql(conn, "INSERT INTO caja_operacion (caja_id, usuario_id) VALUES (1, ?p0); SELECT LAST_INSERT_ID()", u.id))}
        Dim abierto As New fiscal_lote With {.fiscal_id = 1}
        Dim cerrado As New fiscal_lote With {.fiscal_id = 1}
        Try
            ClsVariablesSesion.Instancia.Usuario = u
            ' Both session values are set before the insert, which takes caja_operacion_id from
            ' them.
            ClsVariablesSesion.Instancia.CajaOperacion = co
            abierto.Insert(conn)
            Assert.Equal(co.id, abierto.caja_operacion_id)
            ' Once the register is closed, a new batch is stored with no cash operation.
            Sql(conn, "UPDATE caja_operacion SET cierre=NOW() WHERE id=?p0", co.id)
            ' The session still holds co, yet the batch gets no cash operation: the register's
            ' closed state is read from the database, leaving caja_operacion_id at 0.
            cerrado.Insert(conn)
            Assert.Equal(0, cerrado.caja_operacion_id)
        Finally
            ClsVariablesSesion.Instancia.Usuario = antes
            ' Cleared first, then the rows are removed from the batches down to the user they
            ' refer to.
            ClsVariablesSesion.Instancia.CajaOperacion = Nothing
            abierto.Delete(conn)
            cerrado.Delete(conn)
            Sql(conn, "DELETE FROM caja_operacion WHERE id=?p0", co.id)
            u.Delete(conn)
        End Try
    End Sub

    <Fact>
    Public Sub ElStockDeUnDepositoSeLeeUnaVezHastaQueSeLimpia()
        Dim conn = Sesion.Conn()
        Dim d As New deposito With {.nombre = "Depósito prueba"}
        d.Insert(conn)
        Dim ingreso = CInt(Sql(conn, "INSERT INTO movimiento_estado (nombre, efecto) VALUES ('Alta prueba', 'INGRESO'); SELECT LAST_INSERT_ID()"))
        Dim egreso = CInt(Sql(conn, "INSERT INTO movimiento_estado (nombre, efecto) VALUES ('Baja prueba', 'EGRESO'); SELECT LAST_INSERT_ID()"))
        ' Two stock units with product 0; only their movements matter to the count.
        Dim unidad = CInt(Sql(conn, "INSERT INTO producto_stk (producto_id) VALUES (0); SELECT LAST_INSERT_ID()"))
        Dim otra = CInt(Sql(conn, "INSERT INTO producto_stk (producto_id) VALUES (0); SELECT LAST_INSERT_ID()"))
        Try
            ' Each unit counts where its last movement left it, and only if that movement put it in.
            Sql(conn, "INSERT INTO movimiento (fechahora, producto_stk_id, deposito_id, movimiento_estado_id) VALUES ('2024-01-01', ?p0, ?p1, ?p2), ('2024-01-01', ?p3, ?p1, ?p2)", unidad, d.id, ingreso, otra)
            ' Both units' last movement is an INGRESO into d, so the stock is 2.
            Assert.Equal(2, d.vStockActual)
            Sql(conn, "INSERT INTO movimiento (fechahora, producto_stk_id, deposito_id, movimiento_estado_id) VALUES ('2024-01-02', ?p0, ?p1, ?p2)", unidad, d.id, egreso)
            ' The new EGRESO is not seen: the stock read before is still held on d.
            Assert.Equal(2, d.vStockActual)
            d.clearStockActual()
            ' Read again after clearStockActual: unidad's last movement is now the EGRESO, leaving
            ' only otra, so 1.
            Assert.Equal(1, d.vStockActual)
        Finally
            Sql(conn, "DELETE FROM movimiento WHERE producto_stk_id IN (?p0, ?p1)", unidad, otra)
            Sql(conn, "DELETE FROM producto_stk WHERE id IN (?p0, ?p1)", unidad, otra)
            Sql(conn, "DELETE FROM movimiento_estado WHERE id IN (?p0, ?p1)", ingreso, egreso)
            Sql(conn, "DELETE FROM deposito WHERE id=?p0", d.id)
        End Try
    End Sub

    <Fact>
    Public Sub UnaMonedaSeCotizaPorLaQueDependeYSeCuentaEnSuBase()
        Dim conn = Sesion.Conn()
        Dim dolar As New moneda With {.nombre = "Dólar prueba", .cotizacion = 1000}
        dolar.Insert(conn)
        ' A note worth 95% of the dollar, reckoned in dollars.
        Dim billete As New moneda With {.nombre = "Billete prueba", .cotizacion = 95, .moneda_depende_id = dolar.id, .moneda_base_id = dolar.id}
        billete.Insert(conn)
        Dim peso As New moneda With {.nombre = "Peso prueba", .cotizacion = 1}
        peso.Insert(conn)
        Try
            Dim leido As New moneda(billete.id)
            ' The note's rate is its own percentage of the rate it depends on: 95% of 1000 = 950.
            Assert.Equal(950D, leido.v_cotizacion)
            ' An amount is multiplied by the currency's rate: 2 * 950 = 1900.
            Assert.Equal(1900D, leido.Cotizar(2))
            Assert.Equal(dolar.id, leido.v_Base_o_Moneda.id)
            ' billete's base is dolar, and dolar counts as its own base, so they share one; peso
            ' has another.
            Assert.True(leido.TienenMismaBase(dolar))
            Assert.False(leido.TienenMismaBase(peso))
            ' An amount at a rate of its own; with no rate it stays as it is.
            Assert.Equal(30D, moneda.Cotizar(3, 10))
            ' A rate of 0 counts as no rate and returns the amount unchanged instead of 0.
            Assert.Equal(3D, moneda.Cotizar(3, 0))
        Finally
            ' billete is deleted before dolar, the currency it points to.
            billete.Delete(conn)
            dolar.Delete(conn)
            peso.Delete(conn)
        End Try
    End Sub

End Class
