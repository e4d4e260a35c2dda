''' <summary>
''' Security: users, groups, permissions, remember and forgot-password keys, access records,
''' authorisations, audit rows and role restriction lines, on the session's connection.
''' </summary>
Public Class SecurityTests

    Private Shared ReadOnly Azar As New Random()
    Private Shared ReadOnly Fecha As New Date(2024, 5, 6, 7, 8, 9)

    ''' <summary>
    ''' Binds each value to a parameter named ?p0, ?p1 and so on, by its position in valores, so the
    ''' SQL must use those names. ExecuteScalar returns the first column of the first row. The
    ''' INSERT and DELETE calls below pass through here and ignore the result.
    ''' </summary>
    Private Shared Function Escalar(cn As MySqlConnection, sql As String, ParamArray valores() As Object) As Object
        Using cmd As New MySqlCommand(sql, cn)
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("?p" & i, valores(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub CadaTablaDeSeguridadCargaListaPorSusClavesInsertaActualizaYBorra()
        Dim cn = Sesion.Conn()
        Dim n = Azar.Next(100000, 999999)

        ' users
        Dim u As New sf_guard_user With {.username = "seg" & n, .email_address = "seg@prueba", .algorithm = "md5",
            .password = "x", .is_active = 1, .cliente_id = CStr(n), .created_at = Fecha, .updated_at = Fecha}
        ' Insert fills u.id, which the later loads and the link rows depend on.
        u.Insert(cn)
        Dim u2 As New sf_guard_user
        u2.FillBysf_guard_user(CInt(u.id), cn)
        Assert.Equal("seg" & n, u2.username)
        Dim u3 As New sf_guard_user
        ' cliente_id was stored as the text of n, while FillByCliente is given the number n, and
        ' the test expects the same user back.
        u3.FillByCliente(n, cn)
        Assert.Equal(u.id, u3.id)
        u.first_name = "Nombre"
        u.Update(cn)
        ' FillList loads every user, so Single picks this test's row by id and also proves that
        ' only one row carries that id.
        Assert.Equal("Nombre", sf_guard_user.FillList(cn).Single(Function(x) x.id = u.id).first_name)
        u.last_name = "Apellido"
        ' u already has an id, and the reload below shows that InsertUpdate saved last_name to
        ' that same row.
        u.InsertUpdate(cn)
        u2.FillBysf_guard_user(CInt(u.id), cn)
        Assert.Equal("Apellido", u2.last_name)
        ' an active user loaded and saved stays active, and so listed for activation
        u2.Update(cn)
        Assert.Contains("seg" & n, ClsCredencialBd.ListarUsuarios(ClsVariablesSesion.DbDomain, ClsVariablesSesion.Db))

        ' groups and permissions, keyed by id
        Dim g As New sf_guard_group With {.name = "grupo" & n, .description = "d", .created_at = Fecha, .updated_at = Fecha}
        g.Insert(cn)
        g.description = "d2"
        g.Update(cn)
        Dim g2 As New sf_guard_group
        g2.FillBysf_guard_group(CInt(g.id), cn)
        Assert.Equal("d2", g2.description)
        Assert.Equal(Fecha, g2.created_at)
        Dim p As New sf_guard_permission With {.name = "permiso" & n, .created_at = Fecha, .updated_at = Fecha}
        ' p is new with no id, so InsertUpdate inserts it and assigns the id that the link rows
        ' below use.
        p.InsertUpdate(cn)
        Assert.NotEqual("", p.id)
        p.description = "puede"
        p.Update(cn)
        Assert.Equal("puede", sf_guard_permission.FillList(cn).Single(Function(x) x.id = p.id).description)

        ' the three link tables, keyed by their pair
        Dim gp As New sf_guard_group_permission With {.group_id = g.id, .permission_id = p.id, .created_at = Fecha, .updated_at = Fecha}
        gp.Insert(cn)
        Dim ug As New sf_guard_user_group With {.user_id = u.id, .group_id = g.id, .created_at = Fecha, .updated_at = Fecha}
        ug.Insert(cn)
        Dim up As New sf_guard_user_permission With {.user_id = u.id, .permission_id = p.id, .created_at = Fecha, .updated_at = Fecha}
        up.Insert(cn)
        ' The new dates differ: one day for the first two links and two days for up. A reloaded
        ' value then proves which save reached the row, and up goes through InsertUpdate to test
        ' that path on a pair-keyed row.
        gp.updated_at = Fecha.AddDays(1) : gp.Update(cn)
        ug.updated_at = Fecha.AddDays(1) : ug.Update(cn)
        up.updated_at = Fecha.AddDays(2) : up.InsertUpdate(cn)
        Dim gp2 As New sf_guard_group_permission With {.group_id = g.id, .permission_id = p.id}
        ' The group and permission pair set on gp2 selects the row. The numeric argument is 0, yet
        ' the expected row comes back.
        gp2.FillBysf_guard_group_permission(0, cn)
        Assert.Equal(Fecha.AddDays(1), gp2.updated_at)
        Dim ug2 As New sf_guard_user_group With {.user_id = u.id, .group_id = g.id}
        ug2.FillBysf_guard_user_group(0, cn)
        Assert.Equal(Fecha.AddDays(1), ug2.updated_at)
        Dim up2 As New sf_guard_user_permission With {.user_id = u.id, .permission_id = p.id}
        up2.FillBysf_guard_user_permission(0, cn)
        Assert.Equal(Fecha.AddDays(2), up2.updated_at)
        ' Single shows that InsertUpdate on up changed the existing pair's row instead of adding a
        ' second one.
        Assert.Single(sf_guard_user_permission.FillList(cn), Function(x) x.user_id = u.id)
        Assert.Single(sf_guard_user_group.FillList(cn), Function(x) x.user_id = u.id)
        Assert.Single(sf_guard_group_permission.FillList(cn), Function(x) x.group_id = g.id)

        ' remember and forgot-password keys
        Dim rk As New sf_guard_remember_key With {.user_id = u.id, .remember_key = "k" & n, .ip_address = "127.0.0.1", .created_at = Fecha, .updated_at = Fecha}
        rk.Insert(cn)
        rk.ip_address = "::1" : rk.Update(cn)
        Dim rk2 As New sf_guard_remember_key
        rk2.FillBysf_guard_remember_key(CInt(rk.id), cn)
        Assert.Equal("::1", rk2.ip_address)
        Dim fp As New sf_guard_forgot_password With {.user_id = u.id, .unique_key = "f" & n, .expires_at = Fecha.AddHours(1), .created_at = Fecha, .updated_at = Fecha}
        fp.Insert(cn)
        fp.unique_key = "g" & n : fp.Update(cn)
        Dim fp2 As New sf_guard_forgot_password
        fp2.FillBysf_guard_forgot_password(CInt(fp.id), cn)
        Assert.Equal("g" & n, fp2.unique_key)
        ' expires_at was set an hour after Fecha, and it must come back unchanged after the update
        ' of unique_key.
        Assert.Equal(Fecha.AddHours(1), fp2.expires_at)
        Assert.Single(sf_guard_remember_key.FillList(cn), Function(x) x.id = rk.id)
        Assert.Single(sf_guard_forgot_password.FillList(cn), Function(x) x.id = fp.id)

        ' access records, listed by each of their keys
        Dim a As New acceso With {.usuario = "cliente" & n, .clave = "c", .senal = -60, .ruido = -90, .nodo_id = n, .estado_enlace_id = n + 1,
            .punto_id = n + 2, .producto_id = n + 3, .contrato_servicio_id = n + 4}
        a.Insert(cn)
        For Each l In {acceso.FillListByNodo(n, cn), acceso.FillListByEstado_enlace(n + 1, cn), acceso.FillListByPunto(n + 2, cn),
                       acceso.FillListByProducto(n + 3, cn), acceso.FillListByServicioId(n + 4, cn)}
            Assert.Equal(a.id, l.Single().id)
        Next
        a.transferencia = "10 Mb" : a.Update(cn)
        a.observacion = "ok" : a.InsertUpdate(cn)
        Dim a2 As New acceso
        ' The value passed is n+4, the contrato_servicio_id, not the row id, and this row is still
        ' the one loaded.
        a2.FillByacceso(n + 4, cn)
        ' transferencia was saved by Update and observacion by InsertUpdate, and both must survive
        ' together.
        Assert.Equal({"10 Mb", "ok"}, {a2.transferencia, a2.observacion})
        Assert.Contains(acceso.FillList(cn), Function(x) x.id = a.id)

        ' authorisations and their grants
        Dim au As New autorizacion With {.nombre = "Permiso " & n, .activo = True}
        au.Insert(cn)
        au.descripcion = "para probar" : au.Update(cn)
        Dim au2 As New autorizacion
        au2.FillByautorizacion(au.id, cn)
        Assert.Equal("para probar", au2.descripcion)
        Assert.True(au2.activo)
        Dim ot As New autorizaciones With {.fechahora = Fecha, .usuario_id = n, .autorizado_id = au.id}
        ot.Insert(cn)
        ot.fechahora = Fecha.AddMinutes(5) : ot.Update(cn)
        Dim ot2 As New autorizaciones
        ot2.FillByautorizaciones(ot.id, cn)
        Assert.Equal(Fecha.AddMinutes(5), ot2.fechahora)
        ' The value passed is n, the usuario_id given to ot, not the authorisation's id, and it
        ' still finds ot.
        Assert.Equal(ot.id, autorizaciones.FillListByAutorizado_id(n, cn).Single().id)
        Assert.Contains(autorizacion.FillList(cn), Function(x) x.id = au.id)
        Assert.Contains(autorizaciones.FillList(cn), Function(x) x.id = ot.id)

        ' audit rows
        Dim ad As New auditoria With {.fecha_hora = Fecha, .detalle = "alta", .valoracion = "OK", .entidad_id = n, .usuario_id = n + 1, .comunicacion_id = n + 2}
        ad.Insert(cn)
        ad.detalle = "modificada" : ad.Update(cn)
        ' The id is kept so the two InsertUpdate calls can be shown to reuse the same row instead
        ' of inserting new ones.
        Dim idAd = ad.id
        ad.valoracion = "REVISAR" : ad.InsertUpdate(cn)
        Assert.Equal(idAd, ad.id)
        ad.InsertUpdate(cn)
        Assert.Equal(idAd, ad.id)
        ' Each list by entidad, usuario and comunicacion holds a single row. Its detalle is still
        ' the text from Update, because the later InsertUpdate calls changed only valoracion.
        For Each l In {auditoria.FillListByEntidad(n, cn), auditoria.FillListByUsuario(n + 1, cn), auditoria.FillListByComunicacion(n + 2, cn)}
            Assert.Equal("modificada", l.Single().detalle)
        Next
        Dim ad2 As New auditoria
        ad2.FillByauditoria(ad.id, cn)
        Assert.Equal(Fecha, ad2.fecha_hora)
        Assert.Equal("REVISAR", ad2.valoracion)
        Assert.Contains(auditoria.FillList(cn), Function(x) x.id = ad.id)

        ' role restriction lines
        Dim rr As New rol_restriccion_linea With {.rol_restriccion_id = n, .rol_restriccion_seccion_id = 7, .proveedor_categoria_id = n, .cliente_categoria_id = n + 1}
        rr.Insert(cn)
        For Each l In {rol_restriccion_linea.FillListByRol_restriccion(n, cn), rol_restriccion_linea.FillListByProveedor_categoria(n, cn),
                       rol_restriccion_linea.FillListByCliente_categoria(n + 1, cn)}
            Assert.Equal(rr.id, l.Single().id)
        Next
        rr.rol_restriccion_seccion_id = 8 : rr.Update(cn)
        ' Section ids 7 and 8 are small fixed values that other rows may share, so Contains is
        ' used here rather than Single.
        Assert.Contains(rol_restriccion_linea.FillListByRol_restriccion_seccion(8, cn), Function(x) x.id = rr.id)
        Dim rr2 As New rol_restriccion_linea
        rr2.FillByrol_restriccion_linea(rr.id, cn)
        Assert.Equal(n, rr2.proveedor_categoria_id)
        Assert.Contains(rol_restriccion_linea.FillList(cn), Function(x) x.id = rr.id)

        ' everything is deleted again
        For Each borrar As Action In {Sub() rr.Delete(cn), Sub() ad.Delete(cn), Sub() ot.Delete(cn), Sub() au.Delete(cn), Sub() a.Delete(cn),
                                      Sub() fp.Delete(cn), Sub() rk.Delete(cn), Sub() up.Delete(cn), Sub() ug.Delete(cn), Sub() gp.Delete(cn),
                                      Sub() p.Delete(cn), Sub() g.Delete(cn), Sub() u.Delete(cn)}
            borrar()
        Next
        ' Each subquery counts this test's row in one table by the id kept on the object after
        ' Delete. Any leftover row makes the sum nonzero.
        Assert.Equal(0L, CLng(Escalar(cn, "SELECT (SELECT COUNT(*) FROM rol_restriccion_linea WHERE id=?p0) + (SELECT COUNT(*) FROM auditoria WHERE id=?p1)" &
            " + (SELECT COUNT(*) FROM autorizaciones WHERE id=?p2) + (SELECT COUNT(*) FROM autorizacion WHERE id=?p3) + (SELECT COUNT(*) FROM acceso WHERE id=?p4)",
            rr.id, ad.id, ot.id, au.id, a.id)))
        ' ?p0, the user id, is reused across several subqueries, and the user_id and group_id
        ' checks also catch any link or key row left behind.
        Assert.Equal(0L, CLng(Escalar(cn, "SELECT (SELECT COUNT(*) FROM sf_guard_user WHERE id=?p0) + (SELECT COUNT(*) FROM sf_guard_user_group WHERE user_id=?p0)" &
            " + (SELECT COUNT(*) FROM sf_guard_user_permission WHERE user_id=?p0) + (SELECT COUNT(*) FROM sf_guard_remember_key WHERE user_id=?p0)" &
            " + (SELECT COUNT(*) FROM sf_guard_forgot_password WHERE user_id=?p0) + (SELECT COUNT(*) FROM sf_guard_group WHERE id=?p1)" &
            " + (SELECT COUNT(*) FROM sf_guard_group_permission WHERE group_id=?p1) + (SELECT COUNT(*) FROM sf_guard_permission WHERE id=?p2)", u.id, g.id, p.id)))
    End Sub

    ''' <summary>
    ''' Gives the lower-case hex SHA-1 of the UTF-8 bytes, using two digits per byte from "x2". For
    ''' example, 20 bytes give 40 characters.
    ''' </summary>
    Private Shared Function Sha1Hex(texto As String) As String
        Using sha = System.Security.Cryptography.SHA1.Create()
            Return String.Concat(sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(texto)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function

    <Fact>
    Public Sub LaClaveDeUnUsuarioSeCifraEnElServidorSobreElTextoEnMinusculas()
        Dim cn = Sesion.Conn()
        ' the seeded user's row stores MD5 of the lower-cased password
        Dim prueba = sf_guard_user.FillList(cn).Single(Function(x) x.username = UsuarioPrueba)
        Assert.Equal(prueba.password, prueba.getMd5(ClavePrueba))
        ' The upper-cased password matches too, so getMd5 lower-cases its input before hashing,
        ' while a different word still fails.
        Assert.Equal(prueba.password, prueba.getMd5(ClavePrueba.ToUpper()))
        Assert.NotEqual(prueba.password, prueba.getMd5("otra"))

        ' The stored SHA-1 is computed here from the all-lower-case text, which getSha1 must
        ' reproduce.
        Dim u As New sf_guard_user With {.username = "sha" & Azar.Next(100000, 999999), .email_address = "", .algorithm = "sha1",
            .password = Sha1Hex("clave de prueba"), .created_at = Fecha, .updated_at = Fecha}
        u.Insert(cn)
        Try
            Dim r As New sf_guard_user
            r.FillBysf_guard_user(CInt(u.id), cn)
            ' Mixed case matches but a trailing space does not, so getSha1 folds case without
            ' trimming.
            Assert.Equal(r.password, r.getSha1("Clave de Prueba"))
            Assert.NotEqual(r.password, r.getSha1("clave de prueba "))
        Finally
            u.Delete(cn)
        End Try
    End Sub

    <Fact>
    Public Sub UnAccesoMuestraSuNodoSuEnlaceYLasCoordenadasDeSuPunto()
        Dim cn = Sesion.Conn()
        ' The link state, the node that points to it and the product are created first. The access
        ' row then refers to all three, and they are deleted in reverse order in Finally.
        Dim enlace As New estado_enlace With {.descripcion = "Enlace caído", .estado = "C"}
        enlace.Insert(cn)
        Dim nod As New nodo With {.descripcion = "Torre norte", .estado_enlace_id = enlace.id}
        nod.Insert(cn)
        Dim prod As New producto With {.descripcion = "Enlace 10 Mb"}
        prod.Insert(cn)
        Dim a As New acceso With {.usuario = "abonado", .clave = "c", .nodo_id = nod.id, .estado_enlace_id = enlace.id, .producto_id = prod.id}
        a.Insert(cn)
        Try
            Dim leido = acceso.FillListByNodo(nod.id, cn).Single()
            ' The read row carries descriptions joined from the node, the link state and the
            ' product, so the test does not need to load them separately.
            Assert.Equal("Torre norte", leido.descripcionNodo)
            Assert.Equal("Enlace caído", leido.descripcionEnlace)
            Assert.Equal("Enlace 10 Mb", leido.descripcion)
            ' An access that was never loaded gives an empty descripcion, not Nothing.
            Assert.Equal("", New acceso().descripcion)
            ' Assigning Punto copies its two coordinates into latitud and longitud.
            leido.Punto = New punto(-34.6037D, -58.3816D)
            Assert.Equal({-34.6037D, -58.3816D}, {leido.latitud, leido.longitud})
        Finally
            a.Delete(cn)
            prod.Delete(cn)
            nod.Delete(cn)
            enlace.Delete(cn)
        End Try
    End Sub

    <Fact>
    Public Sub UnaAutorizacionSePideAQuienesLaTienenYSeOtorgaAUnUsuario()
        Dim cn = Sesion.Conn()
        Dim au As New autorizacion With {.nombre = "Anular factura", .descripcion = "Anula una factura emitida", .activo = True}
        au.Insert(cn)
        Dim usuario = Azar.Next(100000, 999999)
        Dim otorgada As New autorizaciones With {.fechahora = Fecha, .usuario_id = usuario, .autorizado_id = au.id}
        ' Two grant rows are written directly. One gives au to usuario+1, and the other gives a
        ' different authorisation, au.id+1, to usuario+2. The second must not appear in au's list.
        Escalar(cn, "INSERT INTO usuario_autorizado (autorizado_id, usuario_id) VALUES (?p0, ?p1), (?p2, ?p3)", au.id, usuario + 1, au.id + 1, usuario + 2)
        Try
            ' who may grant it: the users authorised for it, out of the shared list the session loads
            ClsEnumerados.Instancia.lst_usuarioAutorizado = Nothing
            ' The list for au keeps only its own row, so usuario+2 from the other authorisation is
            ' filtered out.
            Assert.Equal(usuario + 1, au.lst_UsuarioAutorizado.Single().usuario_id)

            otorgada.Insert(cn)
            Dim concedidas = autorizaciones.FillListByAutorizado_id(usuario, cn)
            Assert.Equal(au.id, concedidas.Single().autorizado_id)
            Assert.Equal(Fecha, concedidas.Single().fechahora)
            Assert.Equal("Anular factura", autorizacion.FillList(cn).Single(Function(x) x.id = concedidas.Single().autorizado_id).nombre)
        Finally
            Escalar(cn, "DELETE FROM usuario_autorizado WHERE autorizado_id IN (?p0, ?p1)", au.id, au.id + 1)
            ' The shared list is cleared again so that later code reloads it without the rows
            ' deleted just above.
            ClsEnumerados.Instancia.lst_usuarioAutorizado = Nothing
            otorgada.Delete(cn)
            au.Delete(cn)
        End Try
    End Sub

    <Fact>
    Public Sub UnaFilaDeAuditoriaMuestraLosNombresDeSuUsuarioYDeSuEntidad()
        Dim cn = Sesion.Conn()
        Dim ent As New entidad With {.apellido = "Auditada", .nombre = "Ana"}
        ent.Insert(cn)
        Dim per As New entidad With {.apellido = "Operador", .nombre = "Luis"}
        per.Insert(cn)
        ' The usuario row takes the id of the entidad per. That shared id is how the audit row
        ' reaches the operator's name.
        Dim usr As New usuario With {.id = per.id}
        usr.Insert(cn)
        Dim ad As New auditoria With {.fecha_hora = Fecha, .detalle = "baja de cliente", .entidad_id = ent.id, .usuario_id = usr.id}
        ad.Insert(cn)
        Try
            Dim leida = auditoria.FillListByEntidad(ent.id, cn).Single()
            ' The names are shown as surname, a comma and a space, then the first name.
            Assert.Equal("Auditada, Ana", leida.EntidadAyN)
            Assert.Equal("Operador, Luis", leida.UsuarioAyN)
        Finally
            ad.Delete(cn)
            usr.Delete(cn)
            per.Delete(cn)
            ent.Delete(cn)
        End Try
    End Sub

    ' ---- the rules the jobs rest on

    <Fact>
    Public Sub ElFiltroDeAuditoriaCombinaUsuarioYRangoDeDiasSinMirarElAnio()
        Dim cn = Sesion.Conn()
        Dim n = Azar.Next(100000, 999999)
        ' Row a is 15 March 2001 and row b is 1 July 2002, both for user n. Row c is 16 March
        ' 2003, for user n+1.
        Dim filas = {New auditoria With {.fecha_hora = New Date(2001, 3, 15, 10, 0, 0), .detalle = "a", .usuario_id = n},
                     New auditoria With {.fecha_hora = New Date(2002, 7, 1, 10, 0, 0), .detalle = "b", .usuario_id = n},
                     New auditoria With {.fecha_hora = New Date(2003, 3, 16, 10, 0, 0), .detalle = "c", .usuario_id = n + 1}}
        For Each f In filas : f.Insert(cn) : Next
        Try
            Dim ids = filas.Select(Function(f) f.id).ToList()
            ' Only this test's rows are kept, and their detalle letters are sorted and joined.
            ' "ac" therefore means exactly rows a and c matched, whatever other data exists.
            Dim Detalles = Function(l As List(Of auditoria)) String.Concat(l.Where(Function(x) ids.Contains(x.id)).Select(Function(x) x.detalle).OrderBy(Function(d) d))
            ' The range is 10 to 20 March 2020. Only month and day take part in the filter, so a
            ' (15 March) and c (16 March) fall inside whatever their year, and b (July) does not.
            Dim desde = New Date(2020, 3, 10), hasta = New Date(2020, 3, 20)
            Assert.Equal("ab", Detalles(auditoria.FillListByFilter(cn, usuario_id:=n)))
            Assert.Equal("ac", Detalles(auditoria.FillListByFilter(cn, desde, hasta)))
            Assert.Equal("a", Detalles(auditoria.FillListByFilter(cn, desde, hasta, n)))
            ' A range from 20 December to 16 March crosses the year end. It still takes a and c,
            ' which shows the end day is included and the range wraps past December.
            Assert.Equal("ac", Detalles(auditoria.FillListByFilter(cn, New Date(2020, 12, 20), New Date(2021, 3, 16))))
            ' With no filter at all, no more than 1000 rows are expected.
            Assert.True(auditoria.FillListByFilter(cn).Count <= 1000)
        Finally
            For Each f In filas : f.Delete(cn) : Next
        End Try
    End Sub

    <Fact>
    Public Sub UnAccesoGuardaCeroYVacioComoNuloYLosLeeIgual()
        Dim cn = Sesion.Conn()
        Dim n = Azar.Next(100000, 999999)
        ' usuario and clave are empty, and every other field is left at its default of 0 or empty.
        Dim a As New acceso With {.usuario = "", .clave = "", .contrato_servicio_id = n}
        a.Insert(cn)
        Try
            ' The five IFNULL fields come back as NULL, while the three ids are stored as real 0s.
            ' The trailing "|" shows usuario and clave are empty strings, not NULL, because CONCAT
            ' with a NULL would have yielded NULL.
            Assert.Equal("NULL NULL NULL NULL NULL 0 0 0 |",
                Escalar(cn, "SELECT CONCAT_WS(' ', IFNULL(senal,'NULL'), IFNULL(ruido,'NULL'), IFNULL(transferencia,'NULL'), IFNULL(observacion,'NULL')," &
                            " IFNULL(producto_id,'NULL'), nodo_id, estado_enlace_id, punto_id, CONCAT(usuario, '|', clave)) FROM acceso WHERE id=?p0", a.id))
            ' b starts with a non-zero senal and a non-empty observacion. The checks below then
            ' prove that loading overwrites them with 0 and an empty string read from NULL.
            Dim b As New acceso With {.senal = 5, .observacion = "x"}
            b.FillByacceso(n, cn)
            Assert.Equal(a.id, b.id)
            Assert.Equal(0, b.senal)
            Assert.Equal("", b.observacion)
            Assert.Equal(0, b.producto_id)
        Finally
            a.Delete(cn)
        End Try
    End Sub

    <Fact>
    Public Sub UnaEscrituraFallidaDeshaceSuTransaccionYUnaAjenaQuedaEnManosDeQuienLlama()
        Dim cn = Sesion.Conn()
        Dim n = Azar.Next(100000, 999999)
        ' too long for the column: the insert fails, its own transaction is rolled back, and the
        ' connection can start the next one
        Dim malo As New acceso With {.usuario = New String("x"c, 41), .contrato_servicio_id = n}
        ' Assert.Throws matches the exact type, so Insert must raise a plain Exception whose
        ' message names the column.
        Dim ex = Assert.Throws(Of Exception)(Sub() malo.Insert(cn))
        Assert.Contains("usuario", ex.Message)
        ' A failed insert leaves the id at 0.
        Assert.Equal(0, malo.id)

        ' with the caller's transaction, nothing is committed until the caller does so
        Dim tr = cn.BeginTransaction()
        Dim a As New acceso With {.usuario = "u", .contrato_servicio_id = n}
        ' With the caller's transaction, Insert still assigns the id, but commits nothing. After
        ' the rollback below, the list by service finds no row.
        a.Insert(cn, tr)
        Assert.True(a.id > 0)
        tr.Rollback()
        Assert.Empty(acceso.FillListByServicioId(n, cn))

        ' The rollback left a stale id on a, so it is reset to 0 to make InsertUpdate insert a new
        ' row. The second call then updates that row and keeps the same id.
        a.id = 0
        a.InsertUpdate(cn)
        Dim id = a.id
        a.usuario = "v"
        a.InsertUpdate(cn)
        Assert.Equal(id, a.id)
        Assert.Equal("v", acceso.FillListByServicioId(n, cn).Single().usuario)
        a.Delete(cn)
    End Sub
End Class
