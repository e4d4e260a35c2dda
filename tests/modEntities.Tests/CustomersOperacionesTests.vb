''' <summary>
''' Customers, operations: cases, tasks, procedures, route agenda, network nodes, equipment
''' status, e-commerce records, dealers, menus; and the load/list/insert/update/delete round trip
''' of the simple tables around them.
''' </summary>
Public Class CustomersOperacionesTests

    ''' <summary>
    ''' Runs the SQL on the session connection by handing the values to CustomersTests.Escalar,
    ''' which binds them in order as ?p0, ?p1 and so on.
    ''' </summary>
    Private Shared Function Escalar(sql As String, ParamArray valores() As Object) As Object
        Return CustomersTests.Escalar(sql, valores)
    End Function

    <Fact>
    Public Sub LaUltimaLineaDeUnCasoEsLaMasReciente()
        ' Each test gets its connection from Sesion.Conn() and makes its own rows. Random numbers
        ' in names and keys keep repeated runs from finding rows left by earlier runs.
        Dim cn = Sesion.Conn()
        Dim c = CustomersTests.NuevoCliente("Caso" & CustomersTests.Azar.Next())
        Dim caso As New caso With {.descripcion = "No enfría", .entidad_id = c.id, .fechahora = Now}
        ' ReturnLastNro gives the next free case number. The case takes it before Insert, so
        ' afterwards the next free number is one higher, as the assert checks.
        caso.nro = caso.ReturnLastNro()
        caso.Insert(cn)
        Assert.Equal(caso.nro + 1, caso.ReturnLastNro())
        ' The two lines are dated 1 March and 2 March. The second one, "RESUELTO", is the latest
        ' by date and also the last one inserted.
        Dim primera As New caso_linea With {.caso_id = caso.id, .estado = "ABIERTO", .fechahora = New Date(2024, 3, 1, 9, 0, 0)}
        primera.Insert(cn)
        Dim ultima As New caso_linea With {.caso_id = caso.id, .estado = "RESUELTO", .fechahora = New Date(2024, 3, 2, 9, 0, 0)}
        ultima.Insert(cn)

        Dim leido As New caso
        leido.FillBycaso(caso.id, cn)
        ' FillBycaso does not load the lines here. The test fills lstCasoLinea itself before it
        ' asks for UltimaLineaCaso.
        leido.lstCasoLinea = caso_linea.FillListByCaso(caso.id, cn)
        Assert.Equal("RESUELTO", leido.UltimaLineaCaso.estado)
        ' A case with no lines gives an empty line with id 0, not Nothing, so callers can read it
        ' without a null check.
        Assert.Equal(0, (New caso).UltimaLineaCaso.id)
    End Sub

    <Fact>
    Public Sub SoloLosCasosSinFechaDeResolucionEstanAbiertos()
        Dim cn = Sesion.Conn()
        Dim abierto As New caso With {.descripcion = "Abierto", .fechahora = Now}
        abierto.Insert(cn)
        Dim resuelto As New caso With {.descripcion = "Resuelto", .fechahora = Now, .fecha_resolucion = Today}
        resuelto.Insert(cn)
        Dim abiertos = caso.FillListByAbiertos(cn)
        Assert.Contains(abiertos, Function(x) x.id = abierto.id)
        Assert.DoesNotContain(abiertos, Function(x) x.id = resuelto.id)
        ' The last argument picks resolved ("Si") or unresolved ("No") cases. Both calls use today
        ' as the range, which is the resolution date of the resolved case.
        Dim resueltos = caso.FillListByFilter(cn, Today, Today, 0, "Si")
        Assert.Contains(resueltos, Function(x) x.id = resuelto.id)
        Assert.DoesNotContain(resueltos, Function(x) x.id = abierto.id)
        Assert.DoesNotContain(caso.FillListByFilter(cn, Today, Today, 0, "No"), Function(x) x.id = resuelto.id)
    End Sub

    <Fact>
    Public Sub LasTablasDeClaveDobleSeCarganPorSuPar()
        Dim cn = Sesion.Conn()
        Dim n = CustomersTests.Azar.Next(100000, 999999)
        ' The pair table is written with no id of its own. The random category value keeps this
        ' pair from matching rows left by other tests.
        Call New cliente_categoria_forma_pago With {.cliente_categoria_id = n, .forma_pago_id = 4}.Insert(cn)
        Dim ccfp As New cliente_categoria_forma_pago With {.cliente_categoria_id = n, .forma_pago_id = 4}
        ' The id argument is 0, so the row is found by the category and payment pair already set
        ' on the instance. The payment value 4 comes back from that row.
        ccfp.FillBycliente_categoria_forma_pago(0, cn)
        Assert.Equal(4, ccfp.forma_pago_id)
        Call New encuesta_linea With {.encuesta_id = n, .nro_pregunta = 2, .pregunta = "¿Cuándo?"}.Insert(cn)
        Dim el As New encuesta_linea With {.encuesta_id = n, .nro_pregunta = 2}
        ' It works the same way here: survey n and question number 2 find the row, and the
        ' question text is filled from it.
        el.FillByencuesta_linea(0, cn)
        Assert.Equal("¿Cuándo?", el.pregunta)
    End Sub

    <Fact>
    Public Sub UnaTareaOfreceSusRepeticionesYGuardaSusFinalizaciones()
        Dim cn = Sesion.Conn()
        ' The task time is 15 July 2024 at 9:05. The repetition texts are built from that time.
        Dim t As New tarea With {.descripcion = "Llamar", .fecha_hora = Now, .fecha_hora_tarea = New Date(2024, 7, 15, 9, 5, 0), .estado = "PENDIENTE"}
        t.Insert(cn)
        ' The daily text prints hour and minute with no padding, so it reads "9:5". The monthly
        ' text uses day 15. The yearly text joins the Date to a string, so the expected value
        ' follows the same culture-dependent conversion.
        Assert.Equal(New String() {"No", "Diariamente (a las 9:5)", "De lunes a viernes", "Mensualmente (el primer LUNES)",
                                   "Mensualmente (el día 15)", "Anualmente (el " & New Date(2024, 7, 15) & ")"}, t.lst_Repeticiones())

        Dim fin As New tarea_finalizacion With {.descripcion = "Contestó"}
        fin.Insert(cn)
        Dim otra As New tarea_finalizacion With {.descripcion = "No atendió"}
        otra.Insert(cn)
        Dim ttf As New tarea_tarea_finalizacion With {.tarea_id = t.id, .tarea_finalizacion_id = fin.id}
        ttf.Insert(cn)
        Assert.Equal(t.id, ttf.tarea_id)
        Dim ttf2 As New tarea_tarea_finalizacion With {.tarea_id = t.id, .tarea_finalizacion_id = otra.id}
        ttf2.Insert(cn)
        ' After the first link is deleted, only the second one is left. Single() fails if the
        ' delete leaves nothing or does not remove a row.
        ttf.Delete(cn)
        ' Tarea_finalizacion is resolved from tarea_finalizacion_id. It brings back the
        ' description of the remaining finalization.
        Assert.Equal("No atendió", tarea_tarea_finalizacion.FillListByTarea(t.id, cn).Single().Tarea_finalizacion.descripcion)
    End Sub

    <Fact>
    Public Sub LaPrefacturaDeUnaTareaEsLaDeSuLineaDeComunicacion()
        Dim cn = Sesion.Conn()
        Dim linea = CustomersTests.Azar.Next(100000, 999999)
        ' The prefactura row is inserted with raw SQL and points at a random communication line.
        ' The SELECT in the same command returns its new id.
        Dim pf = CInt(Escalar("INSERT INTO prefactura (comunicacion_linea_id) VALUES (?p0); SELECT LAST_INSERT_ID()", linea))
        Dim t As New tarea With {.descripcion = "Facturar", .fecha_hora = Now, .comunicacion_linea_id = linea}
        Try
            t.Insert(cn)
            ' vPrefactura is found through the task's comunicacion_linea_id, not through any key
            ' on the task itself.
            Assert.Equal(pf, t.vPrefactura.id)
        Finally
            ' Both rows are removed even when the assert fails. Otherwise a later run that draws
            ' the same random line could find this prefactura.
            Escalar("DELETE FROM tarea WHERE id=?p0", t.id)
            Escalar("DELETE FROM prefactura WHERE id=?p0", pf)
        End Try
    End Sub

    <Fact>
    Public Sub UnTramiteRechazaSuNumeroRepetidoYSabeDeQuienSonSusPresupuestos()
        Dim cn = Sesion.Conn()
        Dim titular = CustomersTests.NuevoCliente("Titular" & CustomersTests.Azar.Next())
        Dim beneficiario = CustomersTests.NuevoCliente("Beneficiario" & CustomersTests.Azar.Next())
        Dim nro = "T" & CustomersTests.Azar.Next()
        Dim t As New tramite With {.numero = nro, .cliente_id = titular.id, .cliente_beneficiario_id = beneficiario.id, .fechahora = Now, .estado = tramite.ESTADO_SIN_FACTURAR}
        ' The number is only repeated for the same client. The same number under the beneficiary's
        ' id counts as new.
        Assert.False(t.NroRepetido())
        t.Insert(cn)
        Assert.True((New tramite With {.numero = nro, .cliente_id = titular.id}).NroRepetido())
        Assert.False((New tramite With {.numero = nro, .cliente_id = beneficiario.id}).NroRepetido())
        ' A branch missing from the session's list gives an empty branch.
        Assert.Equal(0, (New tramite With {.sucursal_id = Integer.MaxValue}).Sucursal.id)

        ' The budget belongs to the beneficiary's entity. It is reached from the tramite through a
        ' tramite_linea, so only the beneficiary check is true.
        Dim pres = CInt(Escalar("INSERT INTO presupuesto (entidad_id) VALUES (?p0); SELECT LAST_INSERT_ID()", beneficiario.id))
        Dim linea As New tramite_linea With {.tramite_id = t.id, .presupuesto_id = pres, .fechahora = Now}
        linea.Insert(cn)
        Dim leido As New tramite
        leido.FillBytramite(t.id, cn)
        Assert.True(leido.TienePresupuestoBeneficiario())
        Assert.False(leido.TienePresupuestoCliente())
        ' The filter takes a list of states. The tramite is listed under ESTADO_SIN_FACTURAR and
        ' left out under ESTADO_FACTURADO.
        Assert.Contains(tramite.FillListByFiltros(Nothing, Nothing, titular.id, False, 0, False, New List(Of String) From {tramite.ESTADO_SIN_FACTURAR}), Function(x) x.id = t.id)
        Assert.DoesNotContain(tramite.FillListByFiltros(Nothing, Nothing, titular.id, False, 0, False, New List(Of String) From {tramite.ESTADO_FACTURADO}), Function(x) x.id = t.id)
    End Sub

    <Fact>
    Public Sub UnaAgendaDeRutaTieneSusLineasYSeBuscaPorDia()
        Dim cn = Sesion.Conn()
        Dim codigo = "R" & CustomersTests.Azar.Next(1000, 9999)
        ' dias holds a comma-separated list of day names. FillListByNombreDia matches a day inside
        ' that list, so "JUEVES" finds the row and "MARTES" does not.
        Dim a As New agenda_ruta With {.codigo = codigo, .dias = "LUNES,JUEVES", .hora = 8, .inicio = Today, .fin = Today.AddMonths(1)}
        a.Insert(cn)
        ' Today plus 8.5 hours is 08:30. The read-back only compares TimeOfDay.
        Dim l As New agenda_ruta_linea With {.agenda_ruta_id = a.id, .horario = Today.AddHours(8.5)}
        l.Insert(cn)

        Dim leida As New agenda_ruta
        leida.FillByagenda_ruta(a.id, cn)
        Assert.Equal(New TimeSpan(8, 30, 0), leida.lstAgendaRutaLinea.Single().horario.TimeOfDay)
        Assert.Contains(agenda_ruta.FillListByNombreDia("JUEVES", cn), Function(x) x.codigo = codigo)
        Assert.DoesNotContain(agenda_ruta.FillListByNombreDia("MARTES", cn), Function(x) x.codigo = codigo)
    End Sub

    <Fact>
    Public Sub UnNodoTieneEstadoDeEnlaceYCoordenadas()
        Dim cn = Sesion.Conn()
        Dim caido As New estado_enlace With {.descripcion = "Caído", .estado = "C"}
        caido.Insert(cn)
        Dim idCaido = caido.id
        ' InsertUpdate on a row that already exists keeps its id rather than inserting a copy.
        caido.InsertUpdate(cn)
        Assert.Equal(idCaido, caido.id)
        Dim n As New nodo With {.descripcion = "Torre " & CustomersTests.Azar.Next(), .estado_enlace_id = caido.id}
        n.Insert(cn)
        ' For a nodo, InsertUpdate also returns the id, and the id is the same as after the first
        ' Insert.
        Assert.Equal(n.id, n.InsertUpdate(cn))
        Assert.Equal(n.id, nodo.FillListByEstado_enlace(caido.id, cn).Single().id)
        Assert.Single((New nodo).FillListByFilter(cn, n.descripcion))
        ' Setting Punto splits the point into PuntoLat and PuntoLong, with the decimals unchanged.
        n.Punto = New punto(-31.42D, -64.18D)
        Assert.Equal(-31.42D, n.PuntoLat)
        Assert.Equal(-64.18D, n.PuntoLong)
    End Sub

    <Fact>
    Public Sub ElEstadoVigenteDeUnEquipoVenceConLosDiasConfiguradosYElProximoServicioSeAvisa()
        Sesion.Conn()
        ' With a 30-day validity, a status covers 30 days from its own date and time.
        parametro.SetValor("VIGENCIA DE ESTADO EQUIPO", "30")
        Dim corte As New Date(2024, 5, 31)
        Dim viejo As New equipo_estado With {.fechahora = New Date(2024, 4, 1)}
        Dim nuevo As New equipo_estado With {.fechahora = New Date(2024, 5, 2, 10, 0, 0)}
        Dim lst As New List(Of equipo_estado) From {nuevo, viejo}
        ' The newest status is dated 2 May 10:00. It is valid until 1 June 10:00, so it is the one
        ' in force on 31 May and again on 1 June.
        Assert.Same(nuevo, equipo_estado.getVigenteHasta(lst, corte))
        ' On 30 April the 2 May status does not exist yet. The 1 April status, valid until 1 May,
        ' is returned.
        Assert.Same(viejo, equipo_estado.getVigenteHasta(lst, New Date(2024, 4, 30)))
        Assert.Same(nuevo, equipo_estado.getVigenteHasta(lst, New Date(2024, 6, 1)))
        ' By 2 June neither status is still valid. A new instance is returned, not Nothing.
        Dim vencido = equipo_estado.getVigenteHasta(lst, New Date(2024, 6, 2))
        Assert.NotSame(nuevo, vencido)
        Assert.NotSame(viejo, vencido)

        Dim cn = Sesion.Conn()
        Dim c = CustomersTests.NuevoCliente("Equipo" & CustomersTests.Azar.Next())
        ' The equipment row is inserted directly. The link below ties it to the client from today
        ' with no end date, which makes that client the active one.
        Dim eq = CInt(Escalar("INSERT INTO equipo (codigo, activo) VALUES ('AA-1', 1); SELECT LAST_INSERT_ID()"))
        Dim vinculo As New cliente_equipo With {.cliente_id = c.id, .equipo_id = eq, .alta = Today}
        vinculo.Insert(cn)
        Dim hace200 = Today.AddDays(-200)
        Dim estado As New equipo_estado With {.equipo_id = eq, .fechahora = hace200, .json = ""}
        estado.Insert(cn)
        ' The status is 200 days old and the next service comes 180 days after a status. The query
        ' is given the status's own date as its range and must list it.
        parametro.SetValor("DIAS PARA PROXIMO SERVICIO", "180")
        Assert.Contains(equipo_estado.FillListProximosServicios(hace200, hace200), Function(x) x.id = estado.id)
        Dim eqLeido As New equipo
        eqLeido.FillByequipo(eq, cn)
        Assert.Equal(c.id, eqLeido.ClienteActivo.id)
        Assert.Equal(estado.id, eqLeido.lstEquipoEstado.Single().id)

        ' The status shows a notice once a greeting was sent for it after it was recorded.
        Assert.False(estado.v_TieneAviso)
        ' Statuses are looked up by the column name passed as the second argument. With no
        ' greeting yet, the result is Nothing.
        Assert.Null(salutacion_linea.GetLastSalutacionVehiculo(estado.id, "equipo_estado_id"))
        Dim saludo As New salutacion_linea With {.salutacion_id = CustomersTests.Azar.Next(100000, 999999), .numero = 1, .cliente_id = c.id, .equipo_estado_id = estado.id, .fecha_salutacion = Today}
        saludo.Insert(cn)
        ' The same instance now reports a notice. The value is read again after the greeting is
        ' inserted and is not kept from the earlier false.
        Assert.True(estado.v_TieneAviso)
    End Sub

    <Fact>
    Public Sub LasAltasDeComercioElectronicoPendientesSeEnvianYRegistranSuResultado()
        Dim cn = Sesion.Conn()
        Dim entero As Integer, deci As String = ""
        ' PartirImporte splits 1234.5 into an integer part and a decimal text. v_ImporteCuota
        ' joins them back into 1234.5.
        ecom_alta.PartirImporte(1234.5D, entero, deci)
        ' The random jurisdiction lets the list queries below see only this one record.
        Dim a As New ecom_alta With {.dni = 30123456, .nya = "PEREZ JUAN", .entero = entero, .deci = deci, .vencimiento = New Date(2031, 1, 10), .jurisdiccion = "J" & CustomersTests.Azar.Next(100, 999)}
        a.Insert(cn)
        Assert.Equal(1234.5D, a.v_ImporteCuota)
        Assert.Contains(ecom_alta.FillListAEnviar(cn, jurisdiccion:=a.jurisdiccion), Function(x) x.id = a.id)

        ' The result is given a 1200-character response. It is stored cut to 1000 characters, and
        ' the attempt count goes up to 1.
        a.RegistrarResultado(ecom_alta.ESTADO_ENVIADA, New String("x"c, 1200), cn)
        ' Once sent, the record is only listed when incluirEnviadas is True. The default call
        ' afterwards returns nothing for this jurisdiction.
        Dim leida = ecom_alta.FillListAEnviar(cn, jurisdiccion:=a.jurisdiccion, incluirEnviadas:=True).Single()
        Assert.Equal(ecom_alta.ESTADO_ENVIADA, leida.estado)
        Assert.Equal(1000, leida.respuesta.Length)
        Assert.Equal(1, leida.intentos)
        Assert.Empty(ecom_alta.FillListAEnviar(cn, jurisdiccion:=a.jurisdiccion))
    End Sub

    <Theory>
    <InlineData("D.N.I.", 3)>
    <InlineData("L.C.", 2)>
    <InlineData("LE", 1)>
    <InlineData("CUIT", 0)>
    Public Sub ElTipoDeDocumentoSeTraduceAlCodigoDelComercio(tipo As String, codigo As Integer)
        ' Each document type becomes a numeric code: 3, 2 and 1 for the known types, and 0 for a
        ' type outside the list, such as CUIT.
        Assert.Equal(codigo, ecom_alta.TipoDocEcom(tipo))
    End Sub

    <Fact>
    Public Sub ElSaldoDeUnConcesionarioSumaSuCuentaCorrienteAlVencimiento()
        Dim cn = Sesion.Conn()
        Dim conc As New concesionario
        conc.Entidad.apellido = "Concesionario " & CustomersTests.Azar.Next()
        ' Insert creates the dealer's entity from the Entidad it holds and sets entidad_id.
        conc.Insert(cn)
        Assert.True(conc.entidad_id > 0)
        Dim cuenta = CInt(Escalar("INSERT INTO cuenta (descripcion, madre_id) VALUES ('Deudores', 11410100); SELECT LAST_INSERT_ID()"))
        Dim vence As New Date(2024, 8, 10)
        ' Two rows fall due on 10 August, a 500 debit and a 120 credit. A 999 debit falls due on
        ' 11 August.
        Escalar("INSERT INTO libro_diario (entidad_id, cuenta_id, debe, haber, vencimiento) VALUES (?p0, ?p1, 500, 0, ?p2), (?p0, ?p1, 0, 120, ?p2), (?p0, ?p1, 999, 0, ?p3)",
                conc.entidad_id, cuenta, vence, vence.AddDays(1))
        ' Only rows due on the given date are summed: 500 - 120 = 380. On 12 August no row is due,
        ' so the balance is 0, and the 999 row counts in neither case.
        Assert.Equal(380D, conc.saldo(vence))
        Assert.Equal(0D, conc.saldo(vence.AddDays(2)))
    End Sub

    <Fact>
    Public Sub UnMenuMuestraSusPlatosYLosSustitutosEntreParentesis()
        Dim cn = Sesion.Conn()
        ' The description ends in two spaces, which shows how each form treats it.
        Dim p As New plato With {.descripcion = "Sopa  "}
        p.Insert(cn)
        Dim mp As New menu_plato With {.menu_id = 1, .plato_id = p.id, .sustituto = True}
        mp.Plato = p
        ' A substitute dish is shown trimmed and in parentheses. A normal dish is shown exactly as
        ' stored, spaces included.
        Assert.Equal("(Sopa)", mp.vPlatoSust)
        mp.sustituto = False
        Assert.Equal("Sopa  ", mp.vPlatoSust)
        ' The menu id 1 is fixed. The check below therefore matches this row by its own id and
        ' dish, not by the size of the list.
        mp.Insert(cn)
        Assert.Contains(menu_plato.FillListByMenu(1, cn), Function(x) x.id = mp.id AndAlso x.plato_id = p.id)
    End Sub

    <Fact>
    Public Sub LasTablasSimplesHacenElCicloDeAltaLecturaCambioYBaja()
        Dim cn = Sesion.Conn()
        Dim n = CustomersTests.Azar.Next(1000, 9999)

        ' hobbie takes its fields as arguments. Insert returns the new id, and Update takes that
        ' id as its last argument.
        Dim h As Integer = hobbie.Insert(cn, "Pesca" & n, New Date(2000, 6, 1))
        hobbie.Update(cn, "Caza" & n, New Date(2000, 6, 2), h)
        Dim hl As New hobbie
        hl.FillByhobbie(h, cn)
        Assert.Equal("Caza" & n, hl.nombre)
        hl.Delete(cn)
        Assert.DoesNotContain(hobbie.FillList(cn), Function(x) x.id = h)

        Dim v As New via With {.nombre = "Teléfono" & n, .tipo = "LLAMADA"}
        v.Insert(cn)
        v.nombre = "Mail" & n
        v.Update(cn)
        Dim vl As New via
        vl.FillByvia(v.id, cn)
        Assert.Equal("Mail" & n, vl.nombre)
        v.Delete(cn)
        Assert.DoesNotContain(via.FillList(cn), Function(x) x.id = v.id)

        Dim m As New marketing With {.descripcion = "Verano" & n, .fecha = Today}
        m.Insert(cn)
        m.descripcion = "Invierno" & n
        m.Update(cn)
        Dim ml As New marketing
        ml.FillBymarketing(m.id, cn)
        Assert.Equal("Invierno" & n, ml.descripcion)
        m.Delete(cn)
        Assert.DoesNotContain(marketing.FillList(cn), Function(x) x.id = m.id)

        Dim r As New recurso With {.nombre = "Sala" & n}
        r.Insert(cn)
        Dim r2 As New recurso With {.nombre = "Proyector" & n}
        r2.Insert(cn)
        ' The cita id is the random number and no cita row is made. The link table is checked only
        ' on its two ids.
        Dim cr As New cita_recurso With {.cita_id = n, .recurso_id = r.id}
        cr.Insert(cn)
        Assert.Equal(n, cr.cita_id)
        Assert.Contains(cita_recurso.FillListByRecurso(r.id, cn), Function(x) x.cita_id = n)
        Dim cr2 As New cita_recurso With {.cita_id = n, .recurso_id = r2.id}
        cr2.Insert(cn)
        ' Update reports success as a Boolean.
        Assert.True(cr2.Update(cn))
        cr2.InsertUpdate(cn)
        ' After the first link is deleted, the first resource has none left. The cita keeps only
        ' the link to the second resource.
        cr.Delete(cn)
        Assert.Empty(cita_recurso.FillListByRecurso(r.id, cn))
        Assert.Equal(r2.id, cita_recurso.FillListByCita(n, cn).Single().recurso_id)

        Dim pc As New personal_categoria With {.nombre = "Mozo" & n, .basico = 1000D}
        pc.Insert(cn)
        Dim categorias As New List(Of personal_categoria)
        ' This FillList fills a list passed in, instead of returning a new one.
        personal_categoria.FillList(categorias, cn)
        Assert.Contains(categorias, Function(x) x.nombre = "Mozo" & n)

        ' The dealer and client values are random and no such rows exist. The pair is itself the
        ' key for FillList and Delete.
        Dim cc As New concesionario_cliente With {.concesionario_id = n, .cliente_id = n + 1}
        cc.Insert(cn)
        Assert.Equal(n, cc.concesionario_id)
        Assert.Contains(concesionario_cliente.FillList(cn), Function(x) x.concesionario_id = n AndAlso x.cliente_id = n + 1)
        cc.Update(cn)
        cc.InsertUpdate(cn)
        cc.Delete(cn)
        Assert.DoesNotContain(concesionario_cliente.FillList(cn), Function(x) x.concesionario_id = n)

        Dim pcat As New promocion_categoria With {.descripcion = "Vip" & n}
        ' Extra values are kept as key and value pairs. Once the row is saved, they are read back
        ' by key.
        pcat.setAdicional("color", "rojo")
        pcat.Insert(cn)
        Dim pcatLeida As New promocion_categoria
        pcatLeida.FillBypromocion_categoria(pcat.id, cn)
        Assert.Equal("rojo", pcatLeida.getAdicional("color"))
        pcat.Delete(cn)
        Assert.DoesNotContain(promocion_categoria.FillList(cn), Function(x) x.id = pcat.id)

        Dim pr As New proyecto With {.nombre = "Caja" & n, .ensamblado = "caja.dll"}
        pr.Insert(cn)
        pr.ensamblado = "caja2.dll"
        pr.Update(cn)
        Dim prl As New proyecto
        prl.FillByproyecto(pr.id, cn)
        Assert.Equal("caja2.dll", prl.ensamblado)

        Dim est As New estado With {.estado = "Moroso" & n, .negativo = 1}
        ' estado.Insert returns the new id, and the test loads the row by that id.
        Dim estId = est.Insert(cn)
        Dim estl As New estado
        estl.FillByestado(estId, cn)
        Assert.Equal("Moroso" & n, estl.estado)

        Dim ccfp As New cliente_categoria_forma_pago With {.cliente_categoria_id = n, .forma_pago_id = 2}
        ccfp.Insert(cn)
        Assert.Equal(2, cliente_categoria_forma_pago.FillListByCliente_categoria(n, cn).Single().forma_pago_id)
        ccfp.Update(cn)
        ccfp.InsertUpdate(cn)
        ccfp.Delete(cn)
        Assert.Empty(cliente_categoria_forma_pago.FillListByCliente_categoria(n, cn))

        Dim ce As New carrito_estado With {.carrito_id = n, .fechahora = Now, .estado_datos = "{}"}
        ce.Insert(cn)
        ' For carrito_estado, FillListByCarrito is called on an instance and not on the type.
        Assert.Equal("{}", (New carrito_estado).FillListByCarrito(n, cn).Single().estado_datos)

        Dim sl As New salutacion_linea With {.salutacion_id = n, .numero = 1, .cliente_id = 3, .fecha_salutacion = New Date(2024, 2, 3)}
        sl.Insert(cn)
        Dim sll As New salutacion_linea
        ' The line is found by its number (1) first and then its salutacion_id (n). This is the
        ' reverse of the order on the Insert above.
        sll.FillBysalutacion_linea(1, n, cn)
        Assert.Equal(3, sll.cliente_id)
        sl.Delete(cn)
        Assert.Empty(salutacion_linea.FillListBySalutacion(n, cn))
    End Sub
End Class
