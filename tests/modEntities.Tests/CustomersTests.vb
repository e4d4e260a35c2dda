''' <summary>
''' Customers: the customer (cliente over entidad) and what hangs from it, on the session's
''' connection. Each test makes its own rows, with a random suffix.
''' </summary>
Public Class CustomersTests

    ''' <summary>
    ''' One shared Random gives the suffixes and keys that keep each test's rows apart from older
    ''' ones.
    ''' </summary>
    Friend Shared ReadOnly Azar As New Random()

    ''' <summary>
    ''' Runs any SQL on the session connection and binds each value by position as ?p0, ?p1 and so
    ''' on. It returns the first column of the first row. With "INSERT ...; SELECT LAST_INSERT_ID()"
    ''' that value is the new id.
    ''' </summary>
    Friend Shared Function Escalar(sql As String, ParamArray valores() As Object) As Object
        Using cmd As New MySqlCommand(sql, Sesion.Conn())
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("?p" & i, valores(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Inserts a client named Ana with the given surname. The legajo is empty and the branch is 0
    ''' unless they are given. It returns the instance with its id set by Insert.
    ''' </summary>
    Friend Shared Function NuevoCliente(apellido As String, Optional legajo As String = "", Optional sucursal_id As Integer = 0) As cliente
        Dim cn = Sesion.Conn()
        Dim c As New cliente With {.apellido = apellido, .nombre = "Ana", .legajo = legajo, .sucursal_id = sucursal_id}
        c.Insert(cn)
        Return c
    End Function

    <Fact>
    Public Sub UnClienteSeDaDeAltaConSuFechaYElProximoLegajoYUnLegajoRepetidoSeRechaza()
        Dim cn = Sesion.Conn()
        ' ReturnLastNroLegajo gives the next free legajo number. After this client takes it, the
        ' next one is one higher.
        Dim proximo = (New cliente).ReturnLastNroLegajo()
        Dim c As New cliente With {.apellido = "Alta" & Azar.Next(), .nombre = "Ana", .legajo = CStr(proximo)}
        Dim alta As New Date(2023, 4, 5, 6, 7, 8)
        ' InsertWithFechaAlta returns the new id, also sets c.id, and stores the given date and
        ' time to the second.
        Dim id = c.InsertWithFechaAlta(alta, cn)
        Assert.True(id > 0)
        Assert.Equal(id, c.id)

        Dim leido As New cliente
        leido.FillBycliente(id, cn)
        Assert.Equal(c.apellido, leido.apellido)
        Assert.Equal(alta, leido.fecha_alta)
        Assert.Equal(CStr(proximo), leido.legajo)
        Assert.Equal(proximo + 1, (New cliente).ReturnLastNroLegajo())

        ' The second argument is an id to leave out. With 0 the client's own row counts as a
        ' repeat. With its own id it does not.
        Assert.True(cliente.NroLegajoRepetido(CStr(proximo), 0))
        Assert.False(cliente.NroLegajoRepetido(CStr(proximo), id))

        Dim otro = NuevoCliente("Otro" & Azar.Next())
        ' A plain Insert stamps fecha_alta with ClsMain.FechaHora. The two-minute margin allows
        ' for time passing between the insert and the check.
        Assert.True(Math.Abs((otro.fecha_alta - ClsMain.FechaHora).TotalMinutes) < 2)
    End Sub

    <Fact>
    Public Sub AlRenumerarLosLegajosLosActivosSeNumeranDesdeUnoYLosDeBajaQuedanEnCero()
        Sesion.Conn()
        Dim activo = NuevoCliente("Renum" & Azar.Next(), "900001")
        Dim deBaja = NuevoCliente("Renum" & Azar.Next(), "900002")
        ' The second client is set as deactivated directly in the table, before the renumbering
        ' runs.
        Escalar("UPDATE cliente SET baja_cliente=NOW() WHERE entidad_id=?p0", deBaja.id)

        Dim tran As MySqlTransaction = Nothing
        cliente.ReordenarNumerosDeLegajos(Sesion.Conn(), tran)
        Sesion.Conn().BeginTransaction().Rollback()

        ' Active means no baja_cliente date and an entity that is not deactivated. This count
        ' limits the new numbers.
        Dim activos = CInt(Escalar("SELECT COUNT(*) FROM cliente c JOIN entidad e ON e.id=c.entidad_id WHERE ISNULL(c.baja_cliente) AND e.baja=0"))
        ' A deactivated client's legajo becomes "0".
        Assert.Equal("0", CStr(Escalar("SELECT legajo FROM cliente WHERE entidad_id=?p0", deBaja.id)))
        Dim nro = CInt(Escalar("SELECT legajo FROM cliente WHERE entidad_id=?p0", activo.id))
        Assert.InRange(nro, 1, activos)
        ' Every active client gets a different non-zero legajo from 1 up to the active count.
        Assert.Equal(activos, CInt(Escalar("SELECT COUNT(DISTINCT legajo) FROM cliente WHERE legajo<>'0'")))
    End Sub

    <Fact>
    Public Sub ElConsumidorFinalEsElClienteQueNombraElParametro()
        Sesion.Conn()
        Dim c = NuevoCliente("Consumidor final " & Azar.Next())
        ' The parameter holds the client's id as text. Setting it to "0" gives an empty client
        ' with id 0 instead of an error.
        parametro.SetValor("ID_CLIENTE_CONSUMIDOR_FINAL", CStr(c.id))
        Assert.Equal(c.apellido, cliente.GetClienteCONSUMIDORFINAL().apellido)
        parametro.SetValor("ID_CLIENTE_CONSUMIDOR_FINAL", "0")
        Assert.Equal(0, cliente.GetClienteCONSUMIDORFINAL().id)
    End Sub

    <Fact>
    Public Sub UnClienteSeBuscaPorSusSucursalesYSusZonas()
        Dim cn = Sesion.Conn()
        Dim zona = Azar.Next(100000, 999999)
        Dim c = NuevoCliente("Sucursales" & zona, CStr(zona))
        ' The branch row is named "Depósito " plus the random zone and belongs to that zone. The
        ' client's legajo is the same number.
        Escalar("INSERT INTO cliente_sucursal (cliente_id, nombre, direccion, zona_id) VALUES (?p0, ?p1, 'Ruta 9', ?p2)", c.id, "Depósito " & zona, zona)
        Dim buscador As New cliente
        Dim ninguna As New List(Of Integer)
        ' A text that matches only the branch name still returns the client that owns the branch.
        ' An empty zone list does not filter.
        Assert.Equal(c.id, buscador.FillListByClienteOClienteSucursal(cn, "Depósito " & zona, ninguna, False).Single().id)
        ' Searching by the legajo text inside the branch's zone finds the client. The same search
        ' with a different zone finds nothing.
        Assert.Equal(c.id, buscador.FillListByClienteOClienteSucursal(cn, CStr(zona), New List(Of Integer) From {zona}, False).Single().id)
        Assert.Empty(buscador.FillListByClienteOClienteSucursal(cn, CStr(zona), New List(Of Integer) From {zona + 1}, False))
        Assert.Equal(c.id, buscador.getAll(cn, New List(Of Integer) From {zona}, False).Single().id)
    End Sub

    <Fact>
    Public Sub UnClienteSeBloqueaDesdeSuFechaYSeAvisaLosDiasConfiguradosAntes()
        Sesion.Conn()
        Dim hoy = ClsMain.FechaHoy
        ' The warning starts 5 days before the block date.
        parametro.SetValor("DIAS ADVERTENCIA BLOQUEO CLIENTE", "5")
        Dim c As New cliente
        ' A client with no block date is neither blocked nor near its block.
        Assert.False(c.EstaBloqueado())
        Assert.False(c.EstaProximoASerBloqueado())

        c.fecha_bloqueo = hoy
        ' Blocking starts on the block date itself. A date one day ahead is not blocked yet, but
        ' it falls in the 5-day warning.
        Assert.True(c.EstaBloqueado())
        c.fecha_bloqueo = hoy.AddDays(1)
        Assert.False(c.EstaBloqueado())
        Assert.True(c.EstaProximoASerBloqueado())
        c.fecha_bloqueo = hoy.AddDays(6)
        ' Six days ahead is past the 5-day window, so there is no warning.
        Assert.False(c.EstaProximoASerBloqueado())

        parametro.SetValor("DIAS ADVERTENCIA BLOQUEO CLIENTE", "0")
        c.fecha_bloqueo = hoy.AddDays(1)
        ' With 0 warning days there is no warning, even one day before the block.
        Assert.False(c.EstaProximoASerBloqueado())
    End Sub

    <Fact>
    Public Sub UnClientePerteneceASusCategoriasYSeListaPorEllas()
        Sesion.Conn()
        Dim cat = Azar.Next(100000, 999999)
        Dim c = NuevoCliente("Categoria" & cat)
        ' The random category id is linked directly. This client is the only member of that
        ' category.
        Escalar("INSERT INTO cliente_cliente_cat (entidad_id, cliente_categoria_id) VALUES (?p0, ?p1)", c.id, cat)

        Dim leido As New cliente
        leido.FillBycliente(c.id, Sesion.Conn())
        Assert.True(leido.perteneceALaCategoria(New cliente_categoria With {.id = cat}))
        Assert.False(leido.perteneceALaCategoria(New cliente_categoria With {.id = cat + 1}))
        ' The list form is true when any category in the list matches the client's.
        Assert.True(leido.perteneceALaCategoria(New List(Of cliente_categoria) From {New cliente_categoria With {.id = cat + 1}, New cliente_categoria With {.id = cat}}))

        Dim lst = cliente.FillListByCategoria(Sesion.Conn(), cat)
        Assert.Equal(c.id, lst.Single().id)
        ' The quota is stored in the client's extra values under vNombreAdicCuota.
        ' FillListByCategoriaCuota keeps only an exact match: 150 finds the client and 151 does
        ' not.
        Escalar("UPDATE cliente SET adicionales=?p1 WHERE entidad_id=?p0", c.id, cliente.vNombreAdicCuota & "=150")
        Assert.Single(cliente.FillListByCategoriaCuota(Sesion.Conn(), cat, 150D))
        Assert.Empty(cliente.FillListByCategoriaCuota(Sesion.Conn(), cat, 151D))
        ' With no quota argument, every member of the category is listed, and each result still
        ' carries its categories.
        Assert.True(cliente.FillListByCategoriaCuota(Sesion.Conn(), cat).Single().perteneceALaCategoria(New cliente_categoria With {.id = cat}))
        ' In two categories, the customer goes once to the mobile database.
        Escalar("INSERT INTO cliente_cliente_cat (entidad_id, cliente_categoria_id) VALUES (?p0, ?p1)", c.id, cat + 1)
        ' The update time is set to now, so the client is picked up for today's mobile database.
        Escalar("UPDATE cliente SET fecha_actualizacion=NOW() WHERE entidad_id=?p0", c.id)
        Assert.Single(cliente.GetClientesParaBdMovil(Date.Today), Function(x) x.id = c.id)
    End Sub

    <Fact>
    Public Sub LaListaParaCampaniasFiltraPorCumpleaniosYSexoYCuentaLoMismo()
        Sesion.Conn()
        ' The birthday falls from 1 to 27 February, so it never lands on 29 February.
        Dim dia = New Date(2000, 2, 1).AddDays(Azar.Next(0, 27))
        Dim c As New cliente With {.apellido = "Campania" & Azar.Next(), .nombre = "Eva", .sexo = "F", .fecha_nacimiento = dia}
        c.Insert(Sesion.Conn())

        Dim lst = cliente.FillListParaCampanias(Sesion.Conn(), cumpleanios_desde:=dia, cumpleanios_hasta:=dia, sexo:="F")
        Assert.Contains(lst, Function(x) x.id = c.id)
        ' The filter compares month and day only, so every result shares the test date's MMdd
        ' whatever its year.
        Assert.All(lst, Sub(x) Assert.Equal(dia.ToString("MMdd"), x.fecha_nacimiento.ToString("MMdd")))
        ' The count query applies the same filters as the list.
        Assert.Equal(lst.Count, cliente.getCantParaCampanias(Sesion.Conn(), cumpleanios_desde:=dia, cumpleanios_hasta:=dia, sexo:="F"))
        Assert.DoesNotContain(cliente.FillListParaCampanias(Sesion.Conn(), cumpleanios_desde:=dia, cumpleanios_hasta:=dia, sexo:="M"), Function(x) x.id = c.id)
        ' A limit of 1 on page 0 returns a single row.
        Assert.Single(cliente.FillListParaCampanias(Sesion.Conn(), cantLimite:=1, nroPag:=0, cumpleanios_desde:=dia, cumpleanios_hasta:=dia))
    End Sub

    <Fact>
    Public Sub LosCumpleaniosYAniversariosDeTelemarketingSeListanPorSucursal()
        Sesion.Conn()
        Dim suc = Azar.Next(100000, 999999)
        Dim hoy = ClsMain.FechaHoy
        ' The birth date and the wedding date fall on today's month and day but in different
        ' years. Each list must match on month and day.
        Dim c As New cliente With {.apellido = "Tele" & suc, .nombre = "Luz", .sucursal_id = suc,
            .fecha_nacimiento = New Date(1980, hoy.Month, hoy.Day), .fecha_casamiento = New Date(2005, hoy.Month, hoy.Day)}
        c.Insert(Sesion.Conn())
        Dim sucursales As New List(Of sucursal) From {New sucursal With {.id = suc}}

        Assert.Equal(c.id, cliente.FillListByCompleanosTelemarketing(hoy, hoy, hoy, hoy, 0, sucursales, Sesion.Conn()).Single().id)
        ' The anniversary range runs from 10:00 to 12:00 today and still finds the client, so only
        ' the date part takes part in the match.
        Assert.Equal(c.id, cliente.FillListByAniversarioTelemarketing(hoy.AddHours(10), hoy.AddHours(12), hoy, hoy, 0, sucursales, Sesion.Conn()).Single().id)
        Assert.Empty(cliente.FillListByCompleanosTelemarketing(hoy.AddDays(1), hoy.AddDays(1), hoy, hoy, 0, sucursales, Sesion.Conn()))
        Dim enero As New cliente With {.apellido = "Enero" & suc, .nombre = "Ada", .sucursal_id = suc, .fecha_nacimiento = New Date(1980, 1, 2)}
        enero.Insert(Sesion.Conn())
        ' A range from 20 December to 10 January finds a birthday on 2 January, so the range
        ' crosses into the new year.
        Assert.Contains(cliente.FillListByCompleanosTelemarketing(New Date(2024, 12, 20), New Date(2025, 1, 10), hoy, hoy, 0, sucursales, Sesion.Conn()), Function(x) x.id = enero.id)
    End Sub

    <Fact>
    Public Sub LosCumpleaniosYAniversariosSeListanPorElUsuarioQueAtiendeAlClienteEnLasSucursalesDeLaEmpresa()
        Dim cn = Sesion.Conn()
        Dim suc = Azar.Next(100000, 999999)
        Dim hoy = ClsMain.FechaHoy
        Dim c As New cliente With {.apellido = "Relacion" & suc, .nombre = "Sol",
            .fecha_nacimiento = New Date(1985, hoy.Month, hoy.Day), .fecha_casamiento = New Date(2010, hoy.Month, hoy.Day)}
        c.Insert(cn)
        Dim vendedor = suc + 1
        Dim cus As New cliente_usuario_sucursal With {.cliente_id = c.id, .usuario_id = vendedor, .sucursal_id = suc}
        cus.Insert(cn)

        ' The company object in the session is shared. Its branch list decides which branches the
        ' query below covers.
        Dim empresa = ClsVariablesSesion.Instancia.Empresa
        empresa.lstSucursal = New List(Of sucursal) From {New sucursal With {.id = suc}}
        Try
            Dim cumple = cliente.FillListByCompleanos(hoy, hoy, hoy, vendedor, cn).Single()
            Assert.Equal(c.id, cumple.id)
            ' The returned client carries the usuario_id from its cliente_usuario_sucursal row.
            Assert.Equal(vendedor, cumple.usuario_id)
            Assert.Equal(c.id, cliente.FillListByAniversario(hoy, hoy, hoy, vendedor, cn).Single().id)
            Assert.Empty(cliente.FillListByCompleanos(hoy, hoy, hoy, vendedor + 1, cn))
            Assert.Empty(cliente.FillListByAniversario(hoy.AddDays(1), hoy.AddDays(1), hoy, vendedor, cn))
            empresa.lstSucursal = New List(Of sucursal) From {New sucursal With {.id = suc + 1}}
            ' When the company's branches no longer include the link's branch, the client drops
            ' out, even for the same user.
            Assert.Empty(cliente.FillListByCompleanos(hoy, hoy, hoy, vendedor, cn))
        Finally
            ' The branch list is cleared even if an assert fails, so no other test sees this
            ' test's branches.
            empresa.lstSucursal = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub LosSaludosDeCumpleaniosOmitenAQuienYaTieneSuTareaYAQuienSeMudo()
        Dim cn = Sesion.Conn()
        ' A day of the year that no other test uses for birthdays.
        Dim dia As New Date(1990, 12, 31)
        ' A new task category is made for this test. Its id is also used as the surname suffix.
        Dim cat = CInt(Escalar("INSERT INTO tarea_categoria (descripcion) VALUES ('Saludo'); SELECT LAST_INSERT_ID()"))
        Dim conTarea As New cliente With {.apellido = "Saludado" & cat, .nombre = "Ana", .fecha_nacimiento = dia, .domicilio = "Belgrano 10"}
        conTarea.Insert(cn)
        Dim sinTarea As New cliente With {.apellido = "Pendiente" & cat, .nombre = "Eva", .fecha_nacimiento = dia, .domicilio = "Mitre 20"}
        sinTarea.Insert(cn)
        ' A client whose address is "SE MUDO" is left out of the greetings.
        Dim mudado As New cliente With {.apellido = "Mudado" & cat, .nombre = "Ema", .fecha_nacimiento = dia, .domicilio = "SE MUDO"}
        mudado.Insert(cn)
        Dim t As New tarea With {.descripcion = "Saludar", .entidad_id = conTarea.id, .tarea_categoria_id = cat, .fecha_hora = Now, .fecha_hora_tarea = New Date(2024, 12, 31), .estado = "PENDIENTE"}
        t.Insert(cn)
        Dim saludadoHaceAnios As New cliente With {.apellido = "Antiguo" & cat, .nombre = "Isa", .fecha_nacimiento = dia, .domicilio = "Salta 30"}
        saludadoHaceAnios.Insert(cn)
        ' This client's greeting task is dated 2020. A task outside the range does not count as
        ' already greeted.
        Call New tarea With {.descripcion = "Saludar", .entidad_id = saludadoHaceAnios.id, .tarea_categoria_id = cat, .fecha_hora = Now, .fecha_hora_tarea = New Date(2020, 12, 31), .estado = "PENDIENTE"}.Insert(cn)

        Dim lst = cliente.FillListBySalutacionTareas(cn, New Date(2024, 12, 30), New Date(2024, 12, 31), cat, "CUMPLEAÑOS")
        Assert.Contains(lst, Function(x) x.id = sinTarea.id)
        Assert.Contains(lst, Function(x) x.id = saludadoHaceAnios.id)
        Assert.DoesNotContain(lst, Function(x) x.id = conTarea.id)
        Assert.DoesNotContain(lst, Function(x) x.id = mudado.id)
        ' A range that crosses New Year keeps the days of its first year.
        Assert.Contains(cliente.FillListBySalutacionTareas(cn, New Date(2024, 12, 30), New Date(2025, 1, 2), cat, "CUMPLEAÑOS"), Function(x) x.id = sinTarea.id)
    End Sub

    <Fact>
    Public Sub LosVehiculosEquiposHobbiesIntoleranciasAsociadosYUsuariosDelClienteSeGuardanYLeen()
        Dim cn = Sesion.Conn()
        Dim c = NuevoCliente("Datos" & Azar.Next())
        Dim alta As New Date(2024, 1, 2)

        ' The vehicle id is not a real row. The link table stores and returns it as given.
        Dim veh As New cliente_vehiculo With {.cliente_id = c.id, .vehiculo_id = 7, .alta = alta}
        veh.Insert(cn)
        Assert.Equal(7, cliente_vehiculo.FillListByCliente(c.id, cn).Single().vehiculo_id)

        Dim eq As New cliente_equipo With {.cliente_id = c.id, .equipo_id = 8, .alta = alta}
        eq.Insert(cn)
        Dim eqLeido = cliente_equipo.FillListByCliente(c.id, cn).Single()
        Assert.Equal(8, eqLeido.equipo_id)
        Assert.False(eqLeido.vDadoDeBaja)
        ' A client-equipment link counts as ended once it has a baja date, and Update saves that
        ' date.
        eqLeido.baja = alta.AddDays(3)
        eqLeido.Update(cn)
        Assert.True(cliente_equipo.FillListByCliente(c.id, cn).Single().vDadoDeBaja)

        Dim hob As New cliente_hobbie With {.entidad_id = c.id, .hobbie_id = 9}
        hob.Insert(cn)
        Assert.Equal(9, cliente_hobbie.FillListByCliente(c.id, cn).Single().hobbie_id)
        hob.Update(cn)

        Dim intol As New cliente_intolerancias With {.entidad_id = c.id, .cliente_intolerancia_rubro_id = 11}
        intol.Insert(cn)
        Dim intolLeida = cliente_intolerancias.FillListByCliente(c.id, cn).Single()
        Assert.Equal(11, intolLeida.cliente_intolerancia_rubro_id)
        ' A producto id that was never set comes back as 0.
        Assert.Equal(0, intolLeida.cliente_intolerancia_producto_id)

        ' The associate row is keyed by asociado_id, so FillBycliente_asociado loads it with the
        ' client's id.
        Dim aso As New cliente_asociado With {.asociado_id = c.id, .jurisdiccion = "CBA"}
        aso.Insert(cn)
        Assert.Equal(c.id, aso.asociado_id)
        Dim asoLeido As New cliente_asociado
        asoLeido.FillBycliente_asociado(c.id, cn)
        Assert.Equal("CBA", asoLeido.jurisdiccion)

        Dim cus As New cliente_usuario_sucursal With {.cliente_id = c.id, .usuario_id = 3, .sucursal_id = 4}
        ' setPermisoRol stores a role. The default indexer then answers whether the link has a
        ' given role.
        cus.setPermisoRol("VENDEDOR")
        cus.Insert(cn)
        Dim cusLeido = cliente_usuario_sucursal.FillListByCliente(c.id, cn).Single()
        Assert.True(cusLeido("VENDEDOR"))
        Assert.False(cusLeido("COBRADOR"))
        cusLeido.setPermisoRol("COBRADOR")
        cusLeido.Update(cn)
        ' Setting COBRADOR replaces VENDEDOR instead of adding to it, so vPermisoRol holds only
        ' the new role.
        Assert.Equal("COBRADOR", cliente_usuario_sucursal.FillListByCliente(c.id, cn).Single().vPermisoRol)

        veh.Delete(cn)
        hob.Delete(cn)
        Assert.Empty(cliente_vehiculo.FillListByCliente(c.id, cn))
        Assert.Empty(cliente_hobbie.FillListByCliente(c.id, cn))
    End Sub

    <Fact>
    Public Sub LaNutricionDelClienteDaSuIMCYSuDiagnostico()
        ' BMI is weight over height squared, rounded to two places: 70 / 1.75² = 70 / 3.0625 ≈
        ' 22.857, which gives 22.86. A height of 0 gives 0 instead of a division error.
        Assert.Equal(22.86D, cliente_nutricional.getIMC(70D, 1.75D))
        Assert.Equal(0D, cliente_nutricional.getIMC(70D, 0D))
        Assert.Equal("PESO NORMAL", cliente_nutricional.getDiagnosticoNutricional(cliente_nutricional.getIMC(70D, 1.75D)))

        Dim cn = Sesion.Conn()
        Dim c = NuevoCliente("Nutricion" & Azar.Next())
        ' The row's key is the client's id. 95 / 1.7² = 95 / 2.89 ≈ 32.87, which falls in the 30
        ' to 35 band.
        Dim nut As New cliente_nutricional With {.cliente_nutricional_id = c.id, .peso = 95D, .estatura = 1.7D}
        nut.Insert(cn)
        Dim leido As New cliente_nutricional
        leido.FillBycliente_nutricional(c.id, cn)
        Assert.Equal("OBESIDAD NIVEL I", cliente_nutricional.getDiagnosticoNutricional(cliente_nutricional.getIMC(leido.peso, leido.estatura)))
    End Sub

    <Theory>
    <InlineData(0, "")>
    <InlineData(19.99, "BAJO PESO")>
    <InlineData(20, "PESO NORMAL")>
    <InlineData(25, "SOBRE PESO")>
    <InlineData(30, "OBESIDAD NIVEL I")>
    <InlineData(35, "OBESIDAD NIVEL II")>
    <InlineData(40, "OBESIDAD MÓRBIDA")>
    Public Sub ElDiagnosticoNutricionalCambiaEnCadaLimiteDelIMC(imc As Double, diagnostico As String)
        ' Each band includes its lower limit: 19.99 is still underweight and 20 is already normal,
        ' and the same holds at 25, 30, 35 and 40. A BMI of 0 gives an empty text. The values
        ' arrive as Double and are changed to Decimal before the call.
        Assert.Equal(diagnostico, cliente_nutricional.getDiagnosticoNutricional(CDec(imc)))
    End Sub
End Class
