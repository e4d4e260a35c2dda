''' <summary>
''' Customers, CRM: communications, notifications, surveys, marketing points, promotions,
''' recommendations and greetings.
''' </summary>
Public Class CustomersCrmTests

    Private Shared Function Escalar(sql As String, ParamArray valores() As Object) As Object
        Return CustomersTests.Escalar(sql, valores)
    End Function

    ''' <summary>
    ''' Inserts a complaint category, an open state that does not close, and a reason flagged with
    ''' emerge_dialogo=1, reading each new id back with LAST_INSERT_ID in the same statement.
    ''' </summary>
    <Fact>
    Public Sub UnaComunicacionConSusLineasSeListaPorCategoriaYLasQueEmergenSeMuestranEnDialogo()
        Dim cn = Sesion.Conn()
        Dim c = CustomersTests.NuevoCliente("Comunica" & CustomersTests.Azar.Next())
        Dim cat = CInt(Escalar("INSERT INTO comunicacion_cat (descripcion, pertenece) VALUES ('Reclamo', 'CLIENTE'); SELECT LAST_INSERT_ID()"))
        Dim abierto = CInt(Escalar("INSERT INTO comunicacion_estado (nombre, cerrar) VALUES ('Abierto', 0); SELECT LAST_INSERT_ID()"))
        Dim emerge = CInt(Escalar("INSERT INTO motivo (descripcion, adicionales) VALUES ('Aviso', 'emerge_dialogo=1'); SELECT LAST_INSERT_ID()"))

        Dim com As New comunicacion With {.entidad_id = c.id, .comunicacion_cat_id = cat, .comunicacion_estado_id = abierto, .fecha_hora = Now}
        com.Insert(cn)
        Assert.True(com.id > 0)
        Dim lin As New comunicacion_linea With {.comunicacion_id = com.id, .entidad_id = c.id, .motivo_id = emerge, .observaciones = "Llamó", .fechahora = Now}
        lin.Insert(cn)

        ' The line is read back through its parent communication id, and the communication through
        ' its category.
        Assert.Equal("Llamó", comunicacion_linea.FillListByComunicacion(com.id, cn).Single().observaciones)
        Assert.Contains(comunicacion.FillListByComunicacion_cat(cat, cn), Function(x) x.id = com.id)
        ' The communication counts as emergent only through its line's reason; clearing that
        ' reason's adicionales below takes it out of this list.
        Assert.Equal(com.id, comunicacion.FillListByEmergentes(cn, c.id).Single().id)
        Dim ninguno As New List(Of Integer)
        ' The filter takes today as both date ranges and empty id lists; the category was saved
        ' with pertenece 'CLIENTE', so the 'CLIENTE' filter finds the communication and
        ' 'PROVEEDOR' does not.
        Assert.Contains(comunicacion.FillListByFilterInterna(cn, Today, Today, 0, ninguno, ninguno, "CLIENTE", c.id, Today, Today, False), Function(x) x.id = com.id)
        Assert.Empty(comunicacion.FillListByFilterInterna(cn, Today, Today, 0, ninguno, ninguno, "PROVEEDOR", c.id, Today, Today, False).FindAll(Function(x) x.id = com.id))
        Escalar("UPDATE motivo SET adicionales='' WHERE id=?p0", emerge)
        Assert.Empty(comunicacion.FillListByEmergentes(cn, c.id))
    End Sub

    <Fact>
    Public Sub UnaNotificacionVigenteLlegaASusReceptores()
        Dim cn = Sesion.Conn()
        ' Valid from today to two days ahead, so it is among the current notifications and not
        ' among the others.
        Dim n As New notificacion With {.mensaje = "Cierre a las 18", .fecha_inicio = Today, .fecha_fin = Today.AddDays(2)}
        n.Insert(cn)
        ' Addressed to user 5, who is not the session user, so it stays out of the session user's
        ' received list below.
        Dim r As New notificacion_receptor With {.notificacion_id = n.id, .usuario_id = 5}
        r.Insert(cn)

        Dim leida As New notificacion
        leida.FillBynotificacion(n.id, cn)
        Assert.Equal(5, leida.lstNotificacionReceptor.Single().usuario_id)
        Assert.Contains(notificacion.FillListByEstado(True), Function(x) x.id = n.id)
        Assert.DoesNotContain(notificacion.FillListByEstado(False), Function(x) x.id = n.id)

        ' The session's user, in a role, receives what is sent to that role and not what is sent to others.
        Dim rol = CustomersTests.Azar.Next(100000, 999999)
        Dim usuario = ClsVariablesSesion.Instancia.Usuario
        ' Gives the session user a random role id, so no notification from another test is
        ' addressed to it.
        Dim ur = CInt(Escalar("INSERT INTO usuario_rol (usuario_id, rol_id) VALUES (?p0, ?p1); SELECT LAST_INSERT_ID()", usuario.id, rol))
        ' Cleared after the insert and again after the delete, so the user's role list no longer
        ' holds what it held before each change.
        usuario.lst_UsuarioRol = Nothing
        Dim alRol As New notificacion With {.mensaje = "Inventario", .fecha_inicio = Today}
        alRol.Insert(cn)
        Dim r2 As New notificacion_receptor With {.notificacion_id = alRol.id, .rol_id = rol}
        r2.Insert(cn)
        ' Updating a receptor addressed only by role must keep usuario_id NULL, which the next
        ' query checks as 1.
        r2.Update(cn)
        Assert.Equal(1, CInt(Escalar("SELECT usuario_id IS NULL FROM notificacion_receptor WHERE id=?p0", r2.id)))
        Dim recibidas = notificacion.FillListByCondicionReceptor()
        Assert.Contains(recibidas, Function(x) x.id = alRol.id)
        Assert.DoesNotContain(recibidas, Function(x) x.id = n.id)
        ' Removes the test role again so later tests see the session user without it.
        Escalar("DELETE FROM usuario_rol WHERE id=?p0", ur)
        usuario.lst_UsuarioRol = Nothing
    End Sub

    <Fact>
    Public Sub UnaEncuestaTienePreguntasLineasYRespuestasYSoloLasPreguntasActivasSeOfrecen()
        Dim cn = Sesion.Conn()
        Dim c = CustomersTests.NuevoCliente("Encuesta" & CustomersTests.Azar.Next())
        Dim e As New encuesta With {.nombre = "Satisfacción", .inicio = Today, .fin = Today.AddDays(10)}
        e.Insert(cn)
        Dim activa As New pregunta With {.pregunta = "¿Volvería?", .tipo = "SI/NO"}
        activa.Insert(cn)
        Dim deBaja As New pregunta With {.pregunta = "¿Vieja?", .tipo = "SI/NO", .baja = True}
        deBaja.Insert(cn)
        Dim ep As New encuesta_pregunta With {.encuesta_id = e.id, .pregunta_id = activa.id}
        ep.Insert(cn)
        Dim el As New encuesta_linea With {.encuesta_id = e.id, .nro_pregunta = 1, .pregunta = "¿Volvería?", .tipo = "SI/NO"}
        el.Insert(cn)
        Dim resp As New encuesta_respuesta With {.encuesta_id = e.id, .pregunta_id = activa.id, .entidad_id = c.id, .valor = "SI", .fechahora = Now}
        resp.Insert(cn)

        ' Only the question without baja is offered; the one saved with baja = True is left out.
        Dim activas = pregunta.FillPreguntasActivas(cn)
        Assert.Contains(activas, Function(p) p.id = activa.id)
        Assert.DoesNotContain(activas, Function(p) p.id = deBaja.id)
        Dim leida As New encuesta
        leida.FillByencuesta(e.id, cn)
        Assert.Equal("¿Volvería?", leida.lstEncuestaPregunta.Single().Pregunta.pregunta)
        Assert.Equal("SI", leida.lstEncuestaRespuesta.Single().valor)
        Assert.Single(encuesta_linea.FillListByEncuesta(e.id, cn))
        Assert.Contains(encuesta.FillListByActivas(cn), Function(x) x.id = e.id)
        ' Saved where no one can close a box, the question returns and keeps its change.
        activa.baja = True
        ' Update returns True on success, and the question then drops out of the active list.
        Assert.True(activa.Update(cn))
        Assert.DoesNotContain(pregunta.FillPreguntasActivas(cn), Function(p) p.id = activa.id)
    End Sub

    <Fact>
    Public Sub LosPuntosDeMarketingPromocionesYRecomendacionesSeGuardanYLeen()
        Dim cn = Sesion.Conn()
        Dim c = CustomersTests.NuevoCliente("Marketing" & CustomersTests.Azar.Next())
        Dim p As New puntoMarketing With {.entidad_id = c.id, .descripcion = "Compra", .lst_Punto = 10, .fechahora = Now}
        p.Insert(cn)
        Assert.Equal(10, puntoMarketing.FillListByCliente(c.id, cn).Single().lst_Punto)
        ' Leer returns a table; Select with the client id filter finds the one point row.
        Assert.Single(p.Leer(cn).Select("entidad_id=" & c.id))

        Dim promo As New promocion_cliente With {.cliente_id = c.id, .promocion_id = 3, .descuento = 12.5D, .fecha_inicio = Today, .fecha_fin = Today.AddDays(30)}
        promo.Insert(cn)
        Assert.Equal(12.5D, promocion_cliente.FillList(cn).Single(Function(x) x.cliente_id = c.id).descuento)
        ' Insert returns the new id, which builds the object that FillBypromocion_cliente then
        ' loads; promocion_id 4 tells this row apart from the first promotion.
        Dim leida As New promocion_cliente With {.id = (New promocion_cliente With {.cliente_id = c.id, .promocion_id = 4, .descuento = 5D, .fecha_inicio = Today, .fecha_fin = Today}).Insert(cn)}
        leida.FillBypromocion_cliente(cn)
        Assert.Equal(4, leida.promocion_id)

        Dim cat As New caso_categoria With {.descripcion = "Garantía"}
        cat.Insert(cn)
        Dim rec As New recomendacion With {.caso_categoria_id = cat.id, .descripcion = "Pedir la factura"}
        rec.Insert(cn)
        ' The recommendation is found through the category it was saved under.
        Assert.Equal("Pedir la factura", recomendacion.FillListByCaso_categoria(cat.id, cn).Single().descripcion)
    End Sub

    <Fact>
    Public Sub UnSaludoLlenaSusVariablesConLosDatosDelCliente()
        Sesion.Conn()
        Dim c As New cliente With {.apellido = "Pérez", .nombre = "Juan", .nro_documento = 30123456}
        c.Insert(Sesion.Conn())
        Dim linea As New salutacion_linea With {.cliente_id = c.id}
        ' Each bracketed variable is replaced with the client's data: [nombre] gives Juan,
        ' [apellido] gives Pérez and [dni] gives the document number 30123456.
        linea.Salutacion = New salutacion With {.asunto = "Hola [nombre]", .mensaje = "[apellido], [nombre] (DNI [dni])"}
        Assert.Equal("Hola Juan", linea.vAsuntoSinVariables)
        Assert.Equal("Pérez, Juan (DNI 30123456)", linea.vMensajeSinVariables)
    End Sub

    ''' <summary>Answers the choice dialog that opens next as a user does: picks the address and presses Aceptar.</summary>
    Private Shared Sub ElegirDestinatario(direccion As String)
        ' Registers the answer before the code that opens the dialog runs, so it must be called
        ' just before that call.
        Sesion.ResponderDialogo(
            Sub(dialogo)
                ' Selects the address in the dialog's only combo box, then clicks the Aceptar
                ' button.
                dialogo.Controls.OfType(Of ComboBox)().Single().SelectedValue = direccion
                dialogo.Controls.OfType(Of Button)().First(Function(b) b.Text = "Aceptar").PerformClick()
            End Sub)
    End Sub

    <Fact>
    Public Sub UnSaludoSeEnviaAlPrimerMailValidoDelCliente()
        Dim c = CustomersTests.NuevoCliente("Mail" & CustomersTests.Azar.Next())
        For Each m In {"segundo@x.com|orden=2", "no-es-mail|orden=0", "primero@x.com|orden=1"}
            CustomersTests.Escalar("INSERT INTO mail (entidad_id,direccion,adicionales) VALUES (?p0,?p1,?p2)", c.id, m.Split("|"c)(0), m.Split("|"c)(1))
        Next
        Dim linea As New salutacion_linea With {.cliente_id = c.id, .Salutacion = New salutacion}
        Assert.Equal("primero@x.com", linea.vMailEnviar())
        ' Offered the choice, the user picks the recipient among the valid addresses.
        ElegirDestinatario("segundo@x.com")
        ' Passing True offers the choice dialog, so the result is the address picked there and not
        ' the first by order.
        Assert.Equal({"segundo@x.com"}, linea.vLstMailEnviar(True))
        Dim mje = ""
        Dim sinMail As New salutacion_linea With {.cliente_id = CustomersTests.NuevoCliente("SinMail").id, .Salutacion = New salutacion}
        ' With no mail at all the result is empty and the reason comes back through the
        ' by-reference message argument.
        Assert.Equal("", sinMail.vMailEnviar(False, mje))
        Assert.Equal("El destinatario no tiene configurado un mail al cual enviar.", mje)
    End Sub
End Class
