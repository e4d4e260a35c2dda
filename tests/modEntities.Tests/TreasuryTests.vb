Imports System.Reflection

''' <summary>
''' Treasury: banks, cheques, bank notes, cards and their settlements and promotions, the
''' payments of each kind, gift cards, suppliers and expenses, on the session's connection.
''' </summary>
Public Class TreasuryTests

    Private Shared ReadOnly Azar As New Random()
    Private Shared ReadOnly Fecha As New Date(2024, 5, 6)

    ''' <summary>
    ''' Runs one SQL text with positional values bound as ?p0, ?p1 and so on, in argument order. It
    ''' returns the first column of the first row the command yields, or Nothing when there is none.
    ''' Several callers send more than one statement separated by semicolons, and ExecuteScalar
    ''' reads only the first result set that comes back.
    ''' </summary>
    Private Shared Function Escalar(cn As MySqlConnection, sql As String, ParamArray valores() As Object) As Object
        Using cmd As New MySqlCommand(sql, cn)
            ' With zero values the command gets no parameters, which suits statements that refer
            ' to none.
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("?p" & i, valores(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Inserts a row (columns separated by commas) and hands back its generated id.</summary>
    Private Shared Function Fila(cn As MySqlConnection, tabla As String, columnas As String, ParamArray valores() As Object) As Integer
        ' Builds one placeholder per value, matching the names Escalar binds. For example, three
        ' values give "?p0,?p1,?p2".
        Dim marcas = String.Join(",", Enumerable.Range(0, valores.Length).Select(Function(i) "?p" & i))
        ' The INSERT returns no result set, so the scalar read is the SELECT LAST_INSERT_ID() that
        ' follows it. That is the id generated on this same connection. Table and column names are
        ' pasted into the text and only the values are bound. With an empty column list and no
        ' values this sends "INSERT INTO t () VALUES ()", which MySQL accepts as a row of
        ' defaults; the prepayment test relies on that.
        Return CInt(Escalar(cn, "INSERT INTO " & tabla & " (" & columnas & ") VALUES (" & marcas & "); SELECT LAST_INSERT_ID()", valores))
    End Function

#Region "Ida y vuelta de las tablas con id"
    ''' <summary>The member of the most derived class, where a class hides its base's.</summary>
    Private Shared Function Metodo(tipo As Type, nombre As String, parametros As Integer) As MethodInfo
        ' Matches by name ignoring case and by exact parameter count. It then prefers the
        ' candidate declared deepest in the inheritance chain, so a member a derived class
        ' redeclares wins over the base one. When no public method matches it returns Nothing, and
        ' IdaYVuelta takes that to mean the type has no Update or FillList and skips that step.
        Return tipo.GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static).
            Where(Function(m) String.Equals(m.Name, nombre, StringComparison.OrdinalIgnoreCase) AndAlso m.GetParameters().Length = parametros).
            OrderByDescending(Function(m) Profundidad(m.DeclaringType)).FirstOrDefault()
    End Function
    ''' <summary>
    ''' Same lookup for properties, skipping indexers. Unlike Metodo it uses First, so a missing
    ''' property throws and fails the calling test.
    ''' </summary>
    Private Shared Function Propiedad(tipo As Type, nombre As String) As PropertyInfo
        Return tipo.GetProperties(BindingFlags.Public Or BindingFlags.Instance).
            Where(Function(p) String.Equals(p.Name, nombre, StringComparison.OrdinalIgnoreCase) AndAlso p.GetIndexParameters().Length = 0).
            OrderByDescending(Function(p) Profundidad(p.DeclaringType)).First()
    End Function
    ''' <summary>
    ''' Counts the types from t up to and including Object. Object gives 1 and a class deriving
    ''' directly from it gives 2, so a larger number means a more derived declaring type.
    ''' </summary>
    Private Shared Function Profundidad(t As Type) As Integer
        Dim n = 0
        While t IsNot Nothing
            n += 1
            t = t.BaseType
        End While
        Return n
    End Function

    ''' <summary>
    ''' Inserts a row with one column set, loads it by its id, changes the column and saves it,
    ''' finds it in the full list, deletes it and sees that it is gone.
    ''' </summary>
    Private Shared Sub IdaYVuelta(cn As MySqlConnection, tipo As Type, columna As String, Optional cargar As String = Nothing)
        ' Random base value. The column gets valor(n) on insert and valor(n + 1) on update, so the
        ' two saves can be told apart when read back.
        Dim n = Azar.Next(1000, 999999)
        ' Both properties must exist on the type, or Propiedad throws before anything is inserted.
        Dim pCol = Propiedad(tipo, columna), pId = Propiedad(tipo, "id")
        ' Gives "v" plus the number for String properties and the bare Integer otherwise, boxed
        ' either way. For n = 4711 the insert uses "v4711" or 4711, and the update uses "v4712" or
        ' 4712.
        Dim valor = Function(k As Integer) If(pCol.PropertyType Is GetType(String), CObj("v" & k), CObj(k))
        ' The loader defaults to FillBy plus the type name, found case-insensitively among
        ' two-parameter methods (id, connection). cargar overrides the name for types whose loader
        ' is named otherwise.
        Dim fill = Metodo(tipo, If(cargar, "FillBy" & tipo.Name), 2)
        ' Each call builds a fresh instance and loads it. What is compared therefore comes from
        ' the database, not from the object that was saved.
        Dim leer = Function(id As Integer)
                       Dim o = Activator.CreateInstance(tipo)
                       fill.Invoke(o, New Object() {id, cn})
                       Return o
                   End Function

        ' The type needs a public parameterless constructor for Activator.CreateInstance to build
        ' it.
        Dim fila = Activator.CreateInstance(tipo)
        pCol.SetValue(fila, valor(n), Nothing)
        ' Insert is called with the connection and Nothing as its second argument. Its return
        ' value is taken as the new id, which must be positive.
        Dim nuevoId = CInt(Metodo(tipo, "Insert", 2).Invoke(fila, New Object() {cn, Nothing}))
        Assert.True(nuevoId > 0, tipo.Name)
        ' Round trip: the column read from a freshly loaded row must equal the value set before
        ' the insert.
        Assert.Equal(valor(n), pCol.GetValue(leer(nuevoId), Nothing))

        ' A type without a two-argument Update skips this step instead of failing.
        Dim actualizar = Metodo(tipo, "Update", 2)
        If actualizar IsNot Nothing Then
            ' The same instance, still holding the new id, is changed and saved. It is then
            ' reloaded to see the new value.
            pCol.SetValue(fila, valor(n + 1), Nothing)
            actualizar.Invoke(fila, New Object() {cn, Nothing})
            Assert.Equal(valor(n + 1), pCol.GetValue(leer(nuevoId), Nothing))
        End If

        ' FillList is looked up with one parameter and invoked with Nothing as its target, so it
        ' has to be Shared. When it is absent, the list check is skipped.
        Dim listar = Metodo(tipo, "FillList", 1)
        If listar IsNot Nothing Then
            Dim lista = CType(listar.Invoke(Nothing, New Object() {cn}), IEnumerable)
            ' Every listed element's id is read through the same id property, and the new id must
            ' be among them.
            Assert.Contains(nuevoId, lista.Cast(Of Object).Select(Function(o) CInt(pId.GetValue(o, Nothing))))
        End If

        ' Delete is not optional. If Metodo found none, this Invoke would fail on Nothing.
        Metodo(tipo, "Delete", 2).Invoke(fila, New Object() {cn, Nothing})
        ' After deletion, loading the old id leaves the id property at 0, which the test reads as
        ' the row being gone.
        Assert.Equal(0, CInt(pId.GetValue(leer(nuevoId), Nothing)))
    End Sub

    <Fact>
    Public Sub CadaTablaDeTesoreriaConIdInsertaCargaActualizaListaYBorra()
        Dim cn = Sesion.Conn()
        ' Each entry pairs an entity type with one column it can set. Numeric columns receive the
        ' random Integer and text columns the "v" string.
        For Each t In {
            ({GetType(banco_operacion), "cuenta_id"}),
            ({GetType(billete), "denominacion"}), ({GetType(billete_movimiento), "proceso_id"}), ({GetType(cheque_movimiento), "cheque_id"}),
            ({GetType(precheque), "pago_id"}), ({GetType(mesa_entrada_moneda), "moneda_id"}), ({GetType(moneda_historico), "moneda_id"}),
            ({GetType(operacion_moneda_linea), "pago_id"}),
            ({GetType(tarjeta_banco), "codigo"}), ({GetType(tarjeta_cuenta), "tarjeta_id"}),
            ({GetType(tarjeta_restriccion), "tarjeta_cuenta_id"}), ({GetType(tarjeta_comercio), "tarjeta_id"}),
            ({GetType(tarjeta_percepcion), "cuenta_id"}), ({GetType(tarjeta_cupon_gastos), "pago_tarjeta_id"}), ({GetType(tarjeta_liquidacion), "tarjeta_id"}),
            ({GetType(tarjeta_liquidacion_linea), "pago_tarjeta_id"}), ({GetType(tarjeta_liquidacion_gastos), "tarjeta_liquidacion_id"}),
            ({GetType(tarjeta_liquidacion_gastos_extra), "gasto_tipo_id"}), ({GetType(tarjeta_liquidacion_acreditacion), "ingreso_tipo_id"}),
            ({GetType(ingreso_tipo), "cuenta_id"}), ({GetType(pago_tarjeta), "cuotas"}), ({GetType(pago_tarjeta_movimiento), "movimiento_estado_id"}),
            ({GetType(cuenta_digital), "entidad_id"}), ({GetType(pago_vale), "entidad_id"}), ({GetType(pago_vale_linea), "pago_vale_id"}),
            ({GetType(gift_card), "factura_linea_id"}), ({GetType(gift_card_movimiento), "pago_id"}), ({GetType(pago_gift_card), "gift_card_id"}),
            ({GetType(pago_cuenta), "orden_pago_id"}), ({GetType(pago_retencion), "retencion_id"}), ({GetType(pago_detalle), "forma_pago_id"}),
            ({GetType(cupon), "contrato_id"}), ({GetType(cupon_pago), "factura_id"}), ({GetType(cred_deb_tipo), "cuenta_id"}),
            ({GetType(prepago_ctacte), "pago_id"}), ({GetType(prepago_cuenta), "banco_sucursal_cuenta_id"}),
            ({GetType(prepago_retencion), "retencion_id"}), ({GetType(prepago_tarjeta), "cuotas"}), ({GetType(prepago_vale), "entidad_id"}),
            ({GetType(prepago_vale_linea), "prepago_vale_id"}), ({GetType(proveedor_categoria), "categoria"}), ({GetType(proveedor_cuenta), "proveedor_id"}),
            ({GetType(pago_prov), "forma_pago_id"}), ({GetType(pago_prov_cuenta), "usuario_id"}), ({GetType(percepcion), "rubro_id"})}
            ' Each entry is an Object array, so both parts are cast back before the round trip.
            IdaYVuelta(cn, CType(t(0), Type), CStr(t(1)))
        Next
        ' This type's loader is not named after the type, so its name is passed explicitly.
        IdaYVuelta(cn, GetType(entidad_retencion_percepcion), "entidad_id", "FillByentidad_retencion")

        ' tables keyed otherwise
        Dim n = Azar.Next(100000, 999999)
        ' These link rows have no single generated id. They are found again by card through
        ' FillListByTarjeta, using the random n as both card and company.
        Dim teb As New tarjeta_empresa_banco With {.tarjeta_id = n, .empresa_id = n, .banco_sucursal_cuenta_id = 1}
        teb.Insert(cn)
        ' Only the account changes. Update has to rewrite the existing row rather than add one,
        ' since Single() below requires exactly one row for card n.
        teb.banco_sucursal_cuenta_id = 2
        teb.Update(cn)
        ' The list by card must hold the one row, now carrying account 2.
        Assert.Equal(2, tarjeta_empresa_banco.FillListByTarjeta(n, cn).Single().banco_sucursal_cuenta_id)
        Dim tpc As New tarjeta_promocion_comercio With {.tarjeta_comercio_id = n, .tarjeta_promocion_id = n}
        tpc.Insert(cn)
        ' The lookup by promotion n must return this single link with its shop id n.
        Assert.Equal(n, tarjeta_promocion_comercio.FillListByTarjeta_promocion(n, cn).Single().tarjeta_comercio_id)
        ' A coupon saved again unchanged keeps its id, and a payment is listed on its day whatever
        ' the hour the range starts at.
        Dim cu As New cupon With {.codigo = "C" & n, .fecha_alta = Today}
        cu.Insert(cn)
        ' The id from Insert is kept to compare after InsertUpdate. Saving an unchanged coupon
        ' again must not give it a new id.
        Dim cuId = cu.id
        cu.InsertUpdate(cn)
        Assert.Equal(cuId, cu.id)
        ' fecha_pago is today at midnight, while the filter below starts and ends at noon.
        Dim cp As New cupon_pago With {.cupon_id = cu.id, .fecha_pago = Today, .fechahora = Now, .importe = 1D}
        cp.Insert(cn)
        ' Both range ends are today at 12:00, later than the midnight fecha_pago, yet the payment
        ' must still be listed. The filter is therefore expected to compare by day.
        Assert.Contains(cp.id, cp.FillListByFilter(cn, Today.AddHours(12), Today.AddHours(12), "PENDIENTES").Select(Function(x) x.id))
        ' Link rows and the payment are deleted before the coupon they point to.
        For Each borrar As Action In {Sub() teb.Delete(cn), Sub() tpc.Delete(cn), Sub() cp.Delete(cn), Sub() cu.Delete(cn)}
            borrar()
        Next
        ' Two counts added in one query must come to 0. This shows each link's Delete removed its
        ' row, even without a single id.
        Assert.Equal(0L, CLng(Escalar(cn, "SELECT (SELECT COUNT(*) FROM tarjeta_empresa_banco WHERE tarjeta_id=?p0) + (SELECT COUNT(*) FROM tarjeta_promocion_comercio WHERE tarjeta_comercio_id=?p0)", n)))
    End Sub
#End Region

    <Fact>
    Public Sub UnaOperacionBancariaGuardaChequesComprobantesYConciliacionYPasaSuImporteAPesos()
        Dim cn = Sesion.Conn()
        Dim n = Azar.Next(100000, 999999)
        ' Currency with exchange rate 900. The operation of 10 in it later converts to 10 × 900 =
        ' 9000 in pesos.
        Dim dolar As New moneda With {.nombre = "Dolar " & n, .simbolo = "U$S", .cotizacion = 900D}
        dolar.Insert(cn)
        ' The bank number is n Mod 1000; for example, 123456 gives 456.
        Dim bco = Fila(cn, "banco", "nombre,nro_banco", "Banco " & n, n Mod 1000)
        Dim ent As New entidad With {.nombre = "Centro " & n}
        ent.Insert(cn)
        ' The branch's key is set to the id of the entity inserted just before, so branch and
        ' entity share an id.
        Dim suc As New banco_sucursal With {.banco_sucursal_id = ent.id, .numero = 12, .banco_id = bco}
        suc.Insert(cn)
        ' The account ties the branch (the entity id) to the dollar currency. The operation's peso
        ' amount is reached through this account.
        Dim cuenta = Fila(cn, "banco_sucursal_cuenta", "numero,banco_sucursal_id,moneda_id", "C" & n, ent.id, dolar.id)
        ' These cached lists are cleared so that reads through them include the currency, bank and
        ' account just inserted.
        ClsEnumerados.Instancia.lst_Moneda = Nothing
        ClsEnumerados.Instancia.lst_Banco = Nothing
        ClsEnumerados.Instancia.lst_banco_sucursal_cuenta = Nothing

        ' The deposit draws on the dollar account; its amount of 10 is in that account's currency.
        Dim op As New banco_operacion With {.tipo = "DEPOSITO", .importe = 10D, .fechahora = Fecha, .banco_sucursal_cuenta_origen_id = cuenta}
        op.Insert(cn)
        Dim ch As New cheque With {.nro_cheque = "N" & n, .importe = 10D, .pertenece = "TERCERO"}
        ch.Insert(cn)
        Dim opCheque As New banco_operacion_cheque With {.banco_operacion_id = op.id, .cheque_id = ch.id}
        opCheque.Insert(cn)
        ' pago_cuenta_id is the bare random n. No such payment row is created; the value is only
        ' read back.
        Dim comprobante As New banco_operacion_comprobante With {.banco_operacion_id = op.id, .pago_cuenta_id = n}
        comprobante.Insert(cn)
        Dim mov As New cheque_movimiento With {.cheque_id = ch.id, .banco_operacion_id = op.id}
        mov.Insert(cn)
        ' pago_id n is likewise a bare number, later used as the key to list pre-cheques.
        Dim pre As New precheque With {.nro_cheque = "P" & n, .importe = 5D, .pago_id = n}
        pre.Insert(cn)
        ' The reconciliation is keyed by libro_diario_id n rather than by a generated id.
        Dim conc As New banco_conciliacion With {.libro_diario_id = n, .banco_conciliado = Fecha, .observaciones = "conciliada", .usuario_id = 1}
        conc.Insert(cn)

        Dim leida As New banco_operacion
        leida.FillBybanco_operacion(op.id, cn)
        ' 10 × 900 = 9000: the amount times the rate of the origin account's currency.
        Assert.Equal(9000D, leida.v_importePeso)
        ' The loaded operation brings its cheque links with it, and the only one points at ch.
        Assert.Equal(ch.id, leida.lst_BancoOperacionCheque.Single().cheque_id)
        Assert.Equal(n, banco_operacion_comprobante.FillListByBanco_operacion(op.id, cn).Single().pago_cuenta_id)
        ' The cheque's movement list must hold just the movement tied to this operation.
        Assert.Equal(op.id, cheque_movimiento.FillListByCheque(ch.id, cn).Single().banco_operacion_id)
        Assert.Equal("P" & n, precheque.FillListByPrefactura_pago(n, cn).Single().nro_cheque)
        ' the bank's branches and their accounts
        Dim sucLeida = banco_sucursal.FillListByBanco(bco, cn).Single()
        Assert.Equal(12, sucLeida.numero)
        Assert.Equal("Banco " & n, sucLeida.vBanco)
        Assert.Equal(cuenta, sucLeida.lst_BancoSucursalCuenta.Single().id)
        ' The origin account label joins the bank's name and the account number with a space, e.g.
        ' "Banco 123456 C123456".
        Assert.Equal("Banco " & n & " C" & n, leida.vBancoSucursalCuentaOrigen)
        ' The reconciliation's key is its journal line, which the insert keeps.
        Assert.Equal(n, conc.libro_diario_id)
        Dim conc2 As New banco_conciliacion
        ' Loaded by the journal line id n, the same key the insert used.
        conc2.FillBybanco_conciliacion(n, cn)
        Assert.Equal("conciliada", conc2.observaciones)

        ' Deletion runs in array order. The reconciliation, pre-cheque, movement and links go
        ' first, then the cheque, the operation, the branch, the entity and the currency.
        For Each borrar As Action In {Sub() conc.Delete(cn), Sub() pre.Delete(cn), Sub() mov.Delete(cn), Sub() comprobante.Delete(cn),
                                      Sub() opCheque.Delete(cn), Sub() ch.Delete(cn), Sub() op.Delete(cn), Sub() suc.Delete(cn), Sub() ent.Delete(cn), Sub() dolar.Delete(cn)}
            borrar()
        Next
        ' The account and the bank were inserted with raw SQL, so they are removed the same way
        ' after the rows that point at them.
        Escalar(cn, "DELETE FROM banco_sucursal_cuenta WHERE id=?p0; DELETE FROM banco WHERE id=?p1", cuenta, bco)
        ' Both counts must be zero once everything is deleted.
        Assert.Equal(0L, CLng(Escalar(cn, "SELECT (SELECT COUNT(*) FROM banco_conciliacion WHERE libro_diario_id=?p0) + (SELECT COUNT(*) FROM banco_operacion_cheque WHERE banco_operacion_id=?p1)", n, op.id)))
    End Sub

    ''' <summary>
    ''' The adjustment of a reconciled entry adds debe minus haber of the lines on its account in the
    ''' processes that hang from the entry's process; other accounts and the entry's own process
    ''' do not count.
    ''' </summary>
    <Fact>
    Public Sub LaConciliacionDeUnAsientoSumaElAjusteDeLosProcesosQueCuelganDelSuyo()
        Dim cn = Sesion.Conn()
        Dim n = Azar.Next(100000, 999999)
        ' One parent process, and two child processes that point at it through proceso_id.
        Dim proc = Fila(cn, "proceso", "fechahora", Fecha)
        Dim hijos = {Fila(cn, "proceso", "fechahora,proceso_id", Fecha, proc), Fila(cn, "proceso", "fechahora,proceso_id", Fecha, proc)}
        Const columnas = "cuenta_id,proceso_id,debe,haber"
        ' The reconciled entry sits on account n in the parent process with debe 500. Neither it
        ' nor the parent's other line (haber 8) may count.
        Dim asiento = Fila(cn, "libro_diario", columnas, n, proc, 500D, 0D)
        Fila(cn, "libro_diario", columnas, n, proc, 0D, 8D)
        ' The counted lines are child 0 at 100 − 30 = 70 and child 1 at 0 − 20 = −20, for a total
        ' of 50. The 999 line is on account n + 1 and is left out.
        Fila(cn, "libro_diario", columnas, n, hijos(0), 100D, 0D)
        Fila(cn, "libro_diario", columnas, n, hijos(0), 0D, 30D)
        Fila(cn, "libro_diario", columnas, n + 1, hijos(0), 999D, 0D)
        Fila(cn, "libro_diario", columnas, n, hijos(1), 0D, 20D)
        ' Reconciles the parent's entry, whose id becomes the reconciliation's key.
        Dim conc As New banco_conciliacion With {.libro_diario_id = asiento, .banco_conciliado = Fecha, .usuario_id = 1}
        conc.Insert(cn)

        Dim leida As New banco_conciliacion
        leida.FillBybanco_conciliacion(asiento, cn)
        ' 70 + (−20) = 50; a sum that included the parent's own lines or the other account would
        ' differ.
        Assert.Equal(50D, leida.v_ajuste)

        conc.Delete(cn)
        ' Lines and process rows of all three processes are removed by id.
        Escalar(cn, "DELETE FROM libro_diario WHERE proceso_id IN (?p0,?p1,?p2); DELETE FROM proceso WHERE id IN (?p0,?p1,?p2)", proc, hijos(0), hijos(1))
    End Sub

    <Fact>
    Public Sub UnBilleteEstaDisponibleMientrasSuUltimoMovimientoEsUnIngresoEnLaSucursal()
        Dim cn = Sesion.Conn()
        Dim n = Azar.Next(100000, 999999)
        ' The session branch is set to n so availability is judged at that branch. It is reset to
        ' Nothing at the end of the test.
        ClsVariablesSesion.Instancia.Sucursal = New sucursal With {.id = n}
        Dim moneda_id = n
        ' Both notes share one currency key, the random n, which filters the lists below.
        Dim b As New billete With {.nro_serie = "S" & n, .denominacion = 500, .moneda_id = moneda_id}
        b.Insert(cn)
        Dim otro As New billete With {.nro_serie = "T" & n, .denominacion = 1000, .moneda_id = moneda_id}
        otro.Insert(cn)
        ' Only b gets a movement, an INGRESO at branch n; otro has none.
        Dim entra As New billete_movimiento With {.tipo = "INGRESO", .billete_id = b.id, .proceso_id = n, .sucursal_id = n}
        entra.Insert(cn)

        ' Only b is available: its last movement is an INGRESO at the session's branch. otro, with
        ' no movement at all, is not.
        Assert.Equal(b.id, billete.FillListDisponibles(cn, moneda_id).Single().id)
        ' Denominations come from both notes whatever their movements. They are sorted here so the
        ' order of the list does not matter.
        Assert.Equal({500, 1000}, billete.FillListDenominaciones(cn, moneda_id).Select(Function(x) x.denominacion).OrderBy(Function(d) d))
        ' The note is listed by the process its movement belongs to.
        Assert.Equal(b.id, billete.FillListByProceso(n, cn).Single().id)

        ' An EGRESO saved after the INGRESO becomes the last movement, so b stops being available.
        Dim sale As New billete_movimiento With {.tipo = "EGRESO", .billete_id = b.id, .proceso_id = n, .sucursal_id = n}
        sale.Insert(cn)
        Assert.Empty(billete.FillListDisponibles(cn, moneda_id))

        ' Movements are deleted before the notes they refer to.
        For Each borrar As Action In {Sub() sale.Delete(cn), Sub() entra.Delete(cn), Sub() otro.Delete(cn), Sub() b.Delete(cn)}
            borrar()
        Next
        ClsVariablesSesion.Instancia.Sucursal = Nothing
    End Sub

    ''' <summary>A card payment of the amount, with the shop's discount and coupon expenses, saved under a new payment.</summary>
    Private Shared Function Cupon(cn As MySqlConnection, importe As Decimal, porcentaje As Decimal, ParamArray gastos() As tarjeta_cupon_gastos) As pago_tarjeta
        ' Each coupon gets its own payment, whose importe is the coupon's gross amount.
        Dim p As New pago With {.importe = importe}
        p.Insert(cn)
        ' The coupon number is fixed at 1, and porcentaje_comercio is the shop's discount
        ' percentage on the gross amount.
        Dim pt As New pago_tarjeta With {.pago_id = p.id, .cupon = 1, .fecha = Fecha, .porcentaje_comercio = porcentaje}
        pt.Insert(cn)
        ' Each expense is tied to the card payment only once that has an id, and then saved.
        For Each g In gastos
            g.pago_tarjeta_id = pt.id
            g.Insert(cn)
        Next
        Return pt
    End Function

    <Fact>
    Public Sub UnaLiquidacionDeTarjetaSumaBrutoGastosPercepcionesExtrasAcreditacionesYNeto()
        Dim cn = Sesion.Conn()
        Dim n = Azar.Next(100000, 999999)
        Dim liq As New tarjeta_liquidacion With {.nro_liquidacion = "L" & n, .fecha = Fecha, .fechapago = Fecha.AddDays(2)}
        liq.Insert(cn)
        ' Coupon 1: 1000 at 3%, with an expense of 20 marked with perception n.
        Dim c1 = Cupon(cn, 1000D, 3D, New tarjeta_cupon_gastos With {.importe = 20D, .tarjeta_percepcion_id = n})
        ' Coupon 2: 500 at 2%, with an expense of 7.5 and no perception.
        Dim c2 = Cupon(cn, 500D, 2D, New tarjeta_cupon_gastos With {.importe = 7.5D})
        For Each c In {c1, c2}
            Dim l As New tarjeta_liquidacion_linea With {.tarjeta_liquidacion_id = liq.id, .pago_tarjeta_id = c.id}
            l.Insert(cn)
        Next
        Dim gasto As New tarjeta_liquidacion_gastos With {.importe = 10D, .tarjeta_liquidacion_id = liq.id, .tarjeta_percepcion_id = n}
        gasto.Insert(cn)
        ' The extra expense has type n, which v_TotalGastoExtra filters by below.
        Dim extra As New tarjeta_liquidacion_gastos_extra With {.importe = 5D, .tarjeta_liquidacion_id = liq.id, .gasto_tipo_id = n}
        extra.Insert(cn)
        Dim acred As New tarjeta_liquidacion_acreditacion With {.importe = 2.5D, .tarjeta_liquidacion_id = liq.id}
        acred.Insert(cn)

        Dim leida As New tarjeta_liquidacion
        leida.FillBytarjeta_liquidacion(liq.id, cn)
        ' Gross: 1000 + 500 = 1500.
        Assert.Equal(1500D, leida.v_Total)
        ' Discounts of 3% of 1000 = 30 and 2% of 500 = 10 leave 1500 − 40 = 1460.
        Assert.Equal(1460D, leida.v_TotalDesc)
        ' Expenses: 20 + 7.5 from the coupons, 10 on the settlement and 5 extra, 42.5 in all.
        Assert.Equal(42.5D, leida.v_TotalGastos)
        ' For perception n: the 20 coupon expense plus the 10 settlement expense. The 7.5 has no
        ' perception and is not counted.
        Assert.Equal(30D, leida.v_TotalPercepcion(n))
        ' For expense type n, only the extra of 5.
        Assert.Equal(5D, leida.v_TotalGastoExtra(n))
        Assert.Equal(2.5D, leida.v_TotalAcreditaciones)
        ' The expected net is 1460, the same figure as the discounted total here.
        Assert.Equal(1460D, leida.v_TotalNeto)

        ' Settlement lines are deleted through the loaded settlement's list, before the coupons
        ' they point to.
        For Each l In leida.lst_TarjetaLiquidacionLinea
            l.Delete(cn)
        Next
        For Each c In {c1, c2}
            For Each g In c.lst_TarjetaCuponGastos
                g.Delete(cn)
            Next
            c.Delete(cn)
            ' Each coupon's payment, created by the Cupon helper, is reached through its Pago
            ' property.
            c.Pago.Delete(cn)
        Next
        For Each borrar As Action In {Sub() gasto.Delete(cn), Sub() extra.Delete(cn), Sub() acred.Delete(cn), Sub() liq.Delete(cn)}
            borrar()
        Next
    End Sub

    ''' <summary>
    ''' A card discount: below the customer's cap the percentage applies and is rounded, above it
    ''' the cap is taken off; the coupon's net takes off its expenses.
    ''' </summary>
    <Fact>
    Public Sub ElDescuentoDeUnCuponRespetaElTopeDelClienteYSuNetoDescuentaSusGastos()
        ' Called only for its side effect: this test works on objects in memory and never uses the
        ' connection.
        Sesion.Conn()
        Dim cupon As New pago_tarjeta With {.porcentaje_comercio = 3D}
        cupon.Pago = New pago With {.importe = 1000D}
        ' Two expenses of 12.5 and 7.5, 20 in total.
        cupon.lst_TarjetaCuponGastos = New List(Of tarjeta_cupon_gastos) From {New tarjeta_cupon_gastos With {.importe = 12.5D}, New tarjeta_cupon_gastos With {.importe = 7.5D}}
        ' With no cap, 3% of 1000 is 30, leaving 970.
        Assert.Equal(970D, cupon.v_importe_descontado)
        cupon.tope_cliente = 50D
        ' A cap of 50 is above the 30 discount, so the percentage still applies.
        Assert.Equal(970D, cupon.v_importe_descontado)
        cupon.tope_cliente = 20D
        ' A cap of 20 is below the 30 discount, so only 20 is taken off: 1000 − 20 = 980.
        Assert.Equal(980D, cupon.v_importe_descontado)
        ' 1000 minus the 20 of expenses gives the expected net of 980.
        Assert.Equal(980D, cupon.v_importe_neto)
    End Sub

    <Fact>
    Public Sub UnaPromocionAplicaHoyPorBancoPlanYSucursalConSuPorcentajeTotal()
        Dim cn = Sesion.Conn()
        Dim n = Azar.Next(100000, 999999)
        ' The application's own notion of today, against which v_aplica_hoy is judged.
        Dim hoy = ClsMain.FechaHoy
        ' Indexed by DayOfWeek, where Sunday is 0, so dias(hoy.DayOfWeek) is today's name in this
        ' list.
        Dim dias = {"DOMINGO", "LUNES", "MARTES", "MIERCOLES", "JUEVES", "VIERNES", "SABADO"}
        Dim tarj As New tarjeta With {.nombre = "Tarjeta " & n, .tipo = "CREDITO"}
        tarj.Insert(cn)
        ' A plan row for the card, inserted by SQL: 3 installments, paid after 18 days.
        Dim plan = Fila(cn, "tarjeta_cobro", "tarjeta_id,plan,cuota,tipo,pago_dias", tarj.id, "3 cuotas", 3, "DIAS", 18)
        Dim bco As New tarjeta_banco With {.banco_id = n, .tarjeta_id = tarj.id}
        bco.Insert(cn)
        ' Valid from yesterday to tomorrow, on today's weekday only, with percentages 10 + 5 + 5.
        Dim promo As New tarjeta_promocion With {.nombre = "Promo " & n, .desde = hoy.AddDays(-1), .hasta = hoy.AddDays(1),
            .dias = dias(hoy.DayOfWeek), .porcentaje_banco = 10D, .porcentaje_tarjeta = 5D, .porcentaje_comercio = 5D}
        promo.Insert(cn)
        Dim porBanco As New tarjeta_banco_promocion With {.tarjeta_banco_id = bco.id, .tarjeta_promocion_id = promo.id}
        porBanco.Insert(cn)
        Dim porPlan As New tarjeta_promocion_plan With {.tarjeta_promocion_id = promo.id, .tarjeta_cobro_id = plan, .predeterminada = True}
        porPlan.Insert(cn)
        Dim porSucursal As New tarjeta_promocion_sucursal With {.sucursal_id = n, .tarjeta_promocion_id = promo.id}
        porSucursal.Insert(cn)

        ' The card's list of current promotions must hold exactly this one.
        Dim vigente = tarjeta_promocion.FillListByTarjeta(cn, tarj.id).Single()
        Assert.Equal(promo.id, vigente.id)
        Assert.True(vigente.v_aplica_hoy)
        Assert.True(vigente.vVigente(hoy))
        ' Two days on is past hasta, so the promotion is no longer valid.
        Assert.False(vigente.vVigente(hoy.AddDays(2)))
        ' Tomorrow is within the dates, but its weekday name is not in dias.
        Assert.False(vigente.v_aplicaDia(hoy.AddDays(1)))
        ' 10 + 5 + 5 = 20, the bank's, the card's and the shop's shares.
        Assert.Equal(20D, vigente.v_porcentaje_total)
        Assert.Equal(bco.id, vigente.lst_TarjetaBancoPromocion.Single().tarjeta_banco_id)
        Assert.Equal(plan, vigente.lst_TarjetaPromocionPlan.Single().tarjeta_cobro_id)
        Assert.Equal(promo.id, tarjeta_promocion_sucursal.FillListBySucursal(n, cn).Single().tarjeta_promocion_id)
        Assert.Equal(promo.id, tarjeta_banco_promocion.FillListByTarjeta_banco(bco.id, cn).Single().tarjeta_promocion_id)

        ' Link rows go first, then the promotion, the card's bank and the card. The plan was
        ' inserted by SQL and is deleted by SQL.
        For Each borrar As Action In {Sub() porSucursal.Delete(cn), Sub() porPlan.Delete(cn), Sub() porBanco.Delete(cn), Sub() promo.Delete(cn),
                                      Sub() bco.Delete(cn), Sub() tarj.Delete(cn)}
            borrar()
        Next
        Escalar(cn, "DELETE FROM tarjeta_cobro WHERE id=?p0", plan)
        ' None of the three link tables may have rows left for the promotion.
        Assert.Equal(0L, CLng(Escalar(cn, "SELECT (SELECT COUNT(*) FROM tarjeta_banco_promocion WHERE tarjeta_promocion_id=?p0)" &
            " + (SELECT COUNT(*) FROM tarjeta_promocion_plan WHERE tarjeta_promocion_id=?p0) + (SELECT COUNT(*) FROM tarjeta_promocion_sucursal WHERE tarjeta_promocion_id=?p0)", promo.id)))
    End Sub

    ''' <summary>
    ''' Deleting one link (of a promotion to a plan, a bank, a shop or a perception, of a card to a
    ''' company's account, of a bank operation to a cheque) leaves the other links of either side.
    ''' </summary>
    <Fact>
    Public Sub BorrarUnVinculoDejaLosDemasDeAmbosLados()
        Dim cn = Sesion.Conn()
        Dim n = Azar.Next(100000, 999999)
        ' Each pair shares one side (n) and differs on the other (1 and 2). Deleting the first row
        ' must therefore match on both keys, not just the shared one.
        Dim planes = {New tarjeta_promocion_plan With {.tarjeta_promocion_id = n, .tarjeta_cobro_id = 1},
                      New tarjeta_promocion_plan With {.tarjeta_promocion_id = n, .tarjeta_cobro_id = 2}}
        Dim bancos = {New tarjeta_banco_promocion With {.tarjeta_banco_id = n, .tarjeta_promocion_id = 1},
                      New tarjeta_banco_promocion With {.tarjeta_banco_id = n, .tarjeta_promocion_id = 2}}
        Dim comercios = {New tarjeta_promocion_comercio With {.tarjeta_comercio_id = n, .tarjeta_promocion_id = 1},
                         New tarjeta_promocion_comercio With {.tarjeta_comercio_id = n, .tarjeta_promocion_id = 2}}
        Dim percepciones = {New tarjeta_promocion_percepcion With {.tarjeta_promocion_id = n, .tarjeta_percepcion_id = 1},
                            New tarjeta_promocion_percepcion With {.tarjeta_promocion_id = n, .tarjeta_percepcion_id = 2}}
        Dim empresas = {New tarjeta_empresa_banco With {.tarjeta_id = n, .empresa_id = 1, .banco_sucursal_cuenta_id = 5},
                        New tarjeta_empresa_banco With {.tarjeta_id = n, .empresa_id = 2, .banco_sucursal_cuenta_id = 5}}
        Dim cheques = {New banco_operacion_cheque With {.banco_operacion_id = n, .cheque_id = 1},
                       New banco_operacion_cheque With {.banco_operacion_id = n, .cheque_id = 2}}
        ' Both rows of every pair are inserted before any deletion.
        For i = 0 To 1
            planes(i).Insert(cn) : bancos(i).Insert(cn) : comercios(i).Insert(cn)
            percepciones(i).Insert(cn) : empresas(i).Insert(cn) : cheques(i).Insert(cn)
        Next
        ' Insert keeps the given tarjeta_banco_id instead of replacing it with a generated key.
        Assert.Equal(n, bancos(0).tarjeta_banco_id)

        ' Deletes only the first row of each pair.
        planes(0).Delete(cn) : bancos(0).Delete(cn) : comercios(0).Delete(cn)
        percepciones(0).Delete(cn) : empresas(0).Delete(cn) : cheques(0).Delete(cn)
        ' Each list on the shared side n must now hold only the second row, the one with 2 on the
        ' other side.
        Assert.Equal(2, tarjeta_promocion_plan.FillListByTarjeta_promocion(n, cn).Single().tarjeta_cobro_id)
        Assert.Equal(2, tarjeta_banco_promocion.FillListByTarjeta_banco(n, cn).Single().tarjeta_promocion_id)
        Assert.Equal(2, tarjeta_promocion_comercio.FillListByTarjeta_comercio(n, cn).Single().tarjeta_promocion_id)
        Assert.Equal(2, tarjeta_promocion_percepcion.FillListByTarjeta_promocion(n, cn).Single().tarjeta_percepcion_id)
        Assert.Equal(2, tarjeta_empresa_banco.FillListByTarjeta(n, cn).Single().empresa_id)
        Assert.Equal(2, banco_operacion_cheque.FillListByBanco_operacion(n, cn).Single().cheque_id)
        ' Removes the remaining rows.
        planes(1).Delete(cn) : bancos(1).Delete(cn) : comercios(1).Delete(cn)
        percepciones(1).Delete(cn) : empresas(1).Delete(cn) : cheques(1).Delete(cn)
    End Sub

    ''' <summary>
    ''' The movements that hang from a cheque movement are listed by it (cheque_movimiento_id, which no
    ''' class writes); a date range that ends on a movement's day lists it; the link of a cheque to a
    ''' bank operation, saved twice with InsertUpdate, is one row and can be updated.
    ''' </summary>
    <Fact>
    Public Sub UnMovimientoDeChequeListaLosQueCuelganDeElYUnChequeSeVinculaUnaVezALaOperacion()
        Dim cn = Sesion.Conn()
        Dim n = Azar.Next(100000, 999999)
        ' The parent has branch n; the child has no branch.
        Dim padre As New cheque_movimiento With {.cheque_id = n, .sucursal_id = n}
        padre.Insert(cn)
        Dim hijo As New cheque_movimiento With {.cheque_id = n}
        hijo.Insert(cn)
        ' The child's link to its parent is written by SQL, because no entity sets this column.
        Escalar(cn, "UPDATE cheque_movimiento SET cheque_movimiento_id=?p0 WHERE id=?p1", padre.id, hijo.id)
        Assert.Equal(hijo.id, cheque_movimiento.FillListByChequeMovimiento(padre.id, cn).Single().id)
        ' The session company's only branch is n. The filter is expected to list the parent, which
        ' has that branch, and not the child.
        ClsVariablesSesion.Instancia.Empresa = New empresa With {.lstSucursal = New List(Of sucursal) From {New sucursal With {.id = n}}}
        ' Both range ends are the parent's fechahora as the object holds it after Insert.
        Dim delDia = cheque_movimiento.FillListByFilter(cn, padre.fechahora, padre.fechahora)
        ' Reset before the assertion, so that a failing assertion does not leave the company in
        ' the session.
        ClsVariablesSesion.Instancia.Empresa = Nothing
        Assert.Equal(padre.id, delDia.Single().id)

        Dim par As New banco_operacion_cheque With {.banco_operacion_id = n, .cheque_id = n}
        par.InsertUpdate(cn)
        ' The second InsertUpdate of the same pair must not add a row, since Single() below needs
        ' exactly one.
        par.InsertUpdate(cn)
        Assert.Equal(n, banco_operacion_cheque.FillListByBanco_operacion(n, cn).Single().cheque_id)
        ' Update of the existing pair must report True.
        Assert.True(par.Update(cn))
        ' The link goes first, then the child before the parent it hangs from.
        par.Delete(cn) : hijo.Delete(cn) : padre.Delete(cn)
    End Sub

    <Fact>
    Public Sub UnaCuentaDeTarjetaLlevaSuFormulaRestriccionesComerciosYPosnets()
        Dim cn = Sesion.Conn()
        Dim n = Azar.Next(100000, 999999)
        ' A formula with the @importe marker, valid from Fecha with no end date.
        Dim cta As New tarjeta_cuenta With {.orden = 1, .desde = Fecha, .formula = "@importe*0.02", .tarjeta_id = n}
        cta.Insert(cn)
        ' Cleared so the restrictions below find this account through the session list.
        ClsEnumerados.Instancia.lst_tarjeta_cuenta = Nothing
        Dim padre As New tarjeta_restriccion With {.nombre = "Monto", .condicion = ">", .valor = 100D, .logico = "Y", .tarjeta_cuenta_id = cta.id}
        padre.Insert(cn)
        ' The child hangs from the parent through tarjeta_restriccion_padre_id.
        Dim hija As New tarjeta_restriccion With {.nombre = "Cuotas", .condicion = "<", .valor = 6D, .tarjeta_cuenta_id = cta.id, .tarjeta_restriccion_padre_id = padre.id}
        hija.Insert(cn)
        Dim comercio As New tarjeta_comercio With {.nro_comercio = "CO" & n, .tarjeta_id = n}
        comercio.Insert(cn)
        Dim posnet As New tarjeta_comercio_posnet With {.posnet_id = n, .tarjeta_comercio_id = comercio.id}
        posnet.Insert(cn)

        Dim leida As New tarjeta_restriccion
        leida.FillBytarjeta_restriccion(hija.id, cn)
        ' The restriction shows its account's formula as stored, with the @ marker.
        Assert.Equal("@importe*0.02", leida.v_formula)
        ' For the child, the recursive logic text is expected to be the parent's name, "Monto".
        Assert.Equal("Monto", leida.v_logico_recursivo)
        ' an account missing from the session's list gives the empty account
        Assert.Equal(0, (New tarjeta_restriccion With {.tarjeta_cuenta_id = n}).Tarjeta_cuenta.id)
        ' Both restrictions of the account, sorted by id so that list order does not matter.
        Assert.Equal({padre.id, hija.id}, tarjeta_restriccion.FillListByTarjeta_cuenta(cta.id, cn).Select(Function(x) x.id).OrderBy(Function(i) i))
        ' The account's own view of the formula shows @ replaced by Σ.
        Assert.Equal("Σimporte*0.02", cta.v_formula)
        ' Valid 30 days after desde, and not the day before it.
        Assert.True(cta.v_valido(0, Fecha.AddDays(30)))
        Assert.False(cta.v_valido(0, Fecha.AddDays(-1)))
        ' an account with no end date is not listed as expiring by a given date
        Assert.DoesNotContain(cta.id, tarjeta_cuenta.FillListByVencimiento(cn, Date.MinValue, Fecha).Select(Function(x) x.id))
        Assert.Equal(comercio.id, tarjeta_comercio.FillListByTarjeta(n, cn).Single().id)
        ' Insert keeps the given posnet_id.
        Assert.Equal(n, posnet.posnet_id)
        Assert.Equal(comercio.id, tarjeta_comercio_posnet.FillListByPosnet(n, cn).Single().tarjeta_comercio_id)

        For Each borrar As Action In {Sub() posnet.Delete(cn), Sub() comercio.Delete(cn), Sub() hija.Delete(cn), Sub() padre.Delete(cn), Sub() cta.Delete(cn)}
            borrar()
        Next
        ' Once the posnet link is deleted, nothing is listed for posnet n.
        Assert.Empty(tarjeta_comercio_posnet.FillListByPosnet(n, cn))
    End Sub

    <Fact>
    Public Sub CadaClaseDePagoSeLeePorSuPago()
        Dim cn = Sesion.Conn()
        Dim n = Azar.Next(100000, 999999)
        ' One payment of 300 that every payment kind below hangs from.
        Dim p As New pago With {.importe = 300D}
        p.Insert(cn)

        Dim vale As New pago_vale With {.cuotas = 2, .entidad_id = n, .pago_id = p.id}
        vale.Insert(cn)
        ' Two installments of 150 whose sum matches the payment's 300.
        Dim cuotas = {New pago_vale_linea With {.nro_comprobante = "V1", .cuota = 1, .importe = 150D, .pago_vale_id = vale.id},
                      New pago_vale_linea With {.nro_comprobante = "V2", .cuota = 2, .importe = 150D, .pago_vale_id = vale.id}}
        For Each c In cuotas : c.Insert(cn) : Next
        Dim cuentaDig As New cuenta_digital With {.usuario = "u" & n, .numero_cuenta = "CD" & n, .entidad_id = n}
        cuentaDig.Insert(cn)
        ' Gross 1000 with a commission of 35.
        Dim digital As New pago_digital With {.pago_id = p.id, .cuenta_digital_id = cuentaDig.id, .nro_cupon = "K" & n, .fecha_pago = Fecha,
            .importe_bruto = 1000D, .importe_comision = 35D}
        digital.Insert(cn)
        Dim cta As New pago_cuenta With {.nro_referencia = "R" & n, .fechahora = Fecha, .pago_id = p.id}
        cta.Insert(cn)
        Dim ret As New pago_retencion With {.nro_retencion = "RT" & n, .importe_retenido = 12D, .pago_id = p.id, .fecha = Fecha}
        ret.Insert(cn)
        ' Lot 7 and coupon number n.
        Dim tarj As New pago_tarjeta With {.pago_id = p.id, .lote = 7, .cupon = n, .fecha = Fecha}
        tarj.Insert(cn)
        Dim cup As New cupon With {.codigo = "CU" & n, .fecha_alta = Fecha, .contrato_id = n}
        cup.Insert(cn)
        Dim cupPago As New cupon_pago With {.importe = 80D, .fecha_pago = Fecha, .fechahora = Fecha, .cupon_id = cup.id}
        cupPago.Insert(cn)
        ' Issues a gift card of 50, with zeros for the next two arguments. Issuing also records
        ' its emission movement, which is deleted below through lstGiftCardMovimiento.
        Dim gc = gift_card.Emitir(50D, 0, 0, Fecha, cn)
        Dim conGc As New pago_gift_card With {.pago_id = p.id, .gift_card_id = gc.id}
        conGc.Insert(cn)

        Dim v As New pago_vale
        ' The voucher payment is found through its parent payment's id.
        v.FillByPago(p.id, cn)
        Assert.Equal(vale.id, v.id)
        ' 150 + 150 = 300.
        Assert.Equal(300D, v.lstPagoValeLinea.Sum(Function(x) x.importe))
        Dim d = pago_digital.FillListByNroCupon("K" & n, cn).Single()
        ' 1000 − 35 = 965.
        Assert.Equal(965D, d.vTotal)
        Assert.Equal(cuentaDig.id, cuenta_digital.FillListByEntidad(n, cn).Single().id)
        Dim c2 As New pago_cuenta
        c2.FillBypago(p.id, cn)
        Assert.Equal("R" & n, c2.nro_referencia)
        Dim r2 As New pago_retencion
        r2.FillByPago(p.id, cn)
        Assert.Equal(12D, r2.importe_retenido)
        Dim t2 As New pago_tarjeta
        t2.FillByPago(p.id, cn)
        Assert.Equal(n, t2.cupon)
        ' The card payment's importe reads as the 300 of the payment it hangs from.
        Assert.Equal(300D, t2.importe)
        ' Lot and coupon joined by a slash; for n = 123456 it gives "7/123456".
        Assert.Equal("7/" & n, t2.v_cuponLote)
        ' The coupon's payments are read through the coupon object's list.
        Assert.Equal(80D, cup.lstCuponPago.Single().importe)
        Dim gc2 As New pago_gift_card
        gc2.FillByPago(p.id, cn)
        ' The gift card is reached from the payment link, and its code must match the issued one.
        Assert.Equal(gc.codigo, gc2.GiftCard.codigo)

        ' Deletions run in array order: dependants before payment p, and the gift card's emission
        ' movement before the card itself.
        For Each borrar As Action In {Sub() cupPago.Delete(cn), Sub() cup.Delete(cn), Sub() tarj.Delete(cn), Sub() ret.Delete(cn), Sub() cta.Delete(cn),
                                      Sub() digital.Delete(cn), Sub() cuentaDig.Delete(cn), Sub() cuotas(0).Delete(cn), Sub() cuotas(1).Delete(cn),
                                      Sub() vale.Delete(cn), Sub() conGc.Delete(cn), Sub() gc.lstGiftCardMovimiento.Single().Delete(cn), Sub() gc.Delete(cn), Sub() p.Delete(cn)}
            borrar()
        Next
        ' With the digital payment deleted, nothing is listed for its coupon code.
        Assert.Empty(pago_digital.FillListByNroCupon("K" & n, cn))
    End Sub

    <Fact>
    Public Sub CadaClaseDePrepagoSeLeePorElPagoDeLaPrefactura()
        Dim cn = Sesion.Conn()
        Dim n = Azar.Next(100000, 999999)
        ' A prefactura payment row with every column at its default; its id links every prepayment
        ' below.
        Dim pp = Fila(cn, "prefactura_pago", "")
        Dim cta As New prepago_cuenta With {.nro_referencia = "R" & n, .fechahora = Fecha, .prefactura_pago_id = pp, .banco_sucursal_cuenta_id = n}
        cta.Insert(cn)
        Dim ret As New prepago_retencion With {.nro_retencion = "RT" & n, .importe_retenido = 4D, .prefactura_pago_id = pp, .fecha = Fecha}
        ret.Insert(cn)
        Dim vale As New prepago_vale With {.cuotas = 1, .entidad_id = n, .prefactura_pago_id = pp}
        vale.Insert(cn)
        Dim linea As New prepago_vale_linea With {.nro_comprobante = "V" & n, .cuota = 1, .importe = 96D, .prepago_vale_id = vale.id}
        linea.Insert(cn)
        Dim ctacte As New prepago_ctacte With {.cuotas = 3, .interes = 1.5D, .pago_id = pp}
        ctacte.Insert(cn)
        Dim tarj As New prepago_tarjeta With {.pago_id = pp, .cuotas = 6}
        tarj.Insert(cn)
        Dim ch As New precheque With {.nro_cheque = "P" & n, .importe = 10D, .pago_id = pp}
        ch.Insert(cn)

        Dim c2 As New prepago_cuenta
        c2.FillByPrefactura_Pago(pp, cn)
        Assert.Equal("R" & n, c2.nro_referencia)
        Dim r2 As New prepago_retencion
        r2.FillByPrefactura_Pago(pp, cn)
        Assert.Equal(4D, r2.importe_retenido)
        Dim v2 As New prepago_vale
        v2.FillByPrefactura_Pago(pp, cn)
        Assert.Equal(96D, v2.lstPrepagoValeLinea.Single().importe)
        ' The current-account prepayment is listed under the same prefactura payment, with its 3
        ' installments.
        Assert.Equal(3, prepago_ctacte.FillListByPrefactura_pago(pp, cn).Single().cuotas)
        Assert.Equal("P" & n, precheque.FillListByPrefactura_pago(pp, cn).Single().nro_cheque)
        Dim t2 As New prepago_tarjeta
        ' Loaded by its own id; its prefactura payment is then reached through Prefactura_pago.
        t2.FillByprepago_tarjeta(tarj.id, cn)
        Assert.Equal(pp, t2.Prefactura_pago.id)

        For Each borrar As Action In {Sub() ch.Delete(cn), Sub() tarj.Delete(cn), Sub() ctacte.Delete(cn), Sub() linea.Delete(cn), Sub() vale.Delete(cn),
                                      Sub() ret.Delete(cn), Sub() cta.Delete(cn)}
            borrar()
        Next
        ' The prefactura payment row, inserted by SQL, is removed by SQL after everything that
        ' points at it.
        Escalar(cn, "DELETE FROM prefactura_pago WHERE id=?p0", pp)
    End Sub

    <Fact>
    Public Sub UnaNotaDeCreditoODebitoGuardaSusLineasYSuTipo()
        Dim cn = Sesion.Conn()
        Dim n = Azar.Next(100000, 999999)
        ' tiene_gastos True must survive the round trip.
        Dim tipo As New cred_deb_tipo With {.descripcion = "Devolucion " & n, .aplicable = "CLIENTE", .tipo_nota = "CREDITO", .tipo = "DEVOLUCION", .tiene_gastos = True}
        tipo.Insert(cn)
        ' cred_deb_linea_id n and factura_linea_id n + 1 are the two keys the lists below filter
        ' by.
        Dim nota As New cred_deb With {.cred_deb_linea_id = n, .factura_linea_id = n + 1, .observaciones = "parcial"}
        nota.Insert(cn)
        Assert.Equal("parcial", cred_deb.FillListByFactura_linea(n + 1, cn).Single().observaciones)
        Assert.Equal(n + 1, cred_deb.FillListByNotaCreditoLinea(n, cn).Single().factura_linea_id)
        Dim t2 As New cred_deb_tipo
        t2.FillBycred_deb_tipo(tipo.id, cn)
        Assert.True(t2.tiene_gastos)
        nota.Delete(cn)
        tipo.Delete(cn)
        ' After deletion, nothing is listed for the invoice line.
        Assert.Empty(cred_deb.FillListByFactura_linea(n + 1, cn))
    End Sub

#Region "Gift cards"
    ''' <summary>
    ''' Puts branch 3 and user 7 in the shared session, where the gift card operations run. Nothing
    ''' here resets them.
    ''' </summary>
    Private Shared Sub SesionDePrueba()
        ClsVariablesSesion.Instancia.Sucursal = New sucursal With {.id = 3}
        ClsVariablesSesion.Instancia.Usuario = New usuario With {.id = 7}
    End Sub

    <Fact>
    Public Sub UnaGiftCardSeEmiteConCodigoSeConsumeRevierteYAnulaConSusMovimientos()
        Dim cn = Sesion.Conn()
        SesionDePrueba()
        Dim linea = Azar.Next(100000, 999999)
        ' Issues 100 for the random sale line.
        Dim gc = gift_card.Emitir(100D, linea, 1, Fecha, cn)
        ' The code has the fixed length LARGO_CODIGO.
        Assert.Equal(gift_card.LARGO_CODIGO, gc.codigo.Length)
        ' Exactly one card is counted for this line.
        Assert.Equal(1, gift_card.CantidadEmitidasPorLinea(linea, cn))

        Dim leida As New gift_card
        ' The code is looked up in lower case and must still find the card.
        leida.FillByCodigo(gc.codigo.ToLower, cn)
        Assert.Equal(gc.id, leida.id)
        Assert.True(leida.vPuedeUsarse)
        ' A consumption of 30 for payment 9: 100 − 30 = 70.
        Assert.True(leida.Consumir(30D, 2, 9, Fecha, cn))
        ' A reversal of 10: 70 + 10 = 80.
        leida.Revertir(10D, 3, "devolucion", Fecha, cn)
        Dim recargada As New gift_card
        ' Reloaded into a new instance to read the stored balance.
        recargada.FillBygift_card(gc.id, cn)
        Assert.Equal(80D, recargada.saldo)

        ' Annulling sets the annulled state and a balance of 0, recording the 80 taken off as its
        ' movement.
        recargada.Anular("vencida", Fecha, cn)
        recargada.FillBygift_card(gc.id, cn)
        Assert.Equal(gift_card.ESTADO_ANULADA, recargada.estado)
        Assert.Equal(0D, recargada.saldo)
        Assert.Equal("La gift card está anulada.", recargada.vMotivoNoUsable)

        ' Movements sorted by id, which is the order in which they were made.
        Dim movs = gift_card_movimiento.FillListByGiftCard(gc.id, cn).OrderBy(Function(m) m.id).ToList()
        ' One movement per operation, in the same order: emission, consumption, reversal,
        ' annulment.
        Assert.Equal({gift_card.MOV_EMISION, gift_card.MOV_CONSUMO, gift_card.MOV_REVERSA, gift_card.MOV_ANULACION}, movs.Select(Function(m) m.tipo))
        ' Signed amounts: what each operation added to or took from the balance.
        Assert.Equal({100D, -30D, 10D, -80D}, movs.Select(Function(m) m.importe))
        ' The balance after each movement: 100, 100 − 30 = 70, 70 + 10 = 80, 80 − 80 = 0.
        Assert.Equal({100D, 70D, 80D, 0D}, movs.Select(Function(m) m.saldo))
        ' The consumption movement keeps the payment id 9 that was passed to Consumir.
        Assert.Equal(9, movs(1).pago_id)

        For Each m In movs : m.Delete(cn) : Next
        recargada.Delete(cn)
    End Sub

    ''' <summary>
    ''' A consumption over the balance, or of a card that is not active, changes nothing and leaves
    ''' no movement; consuming the whole balance marks the card used up, and a reversal revives it;
    ''' consuming more than half of the balance, but not all of it, leaves the card active.
    ''' </summary>
    <Fact>
    Public Sub UnConsumoMayorQueElSaldoSeRechazaYElSaldoCeroConsumeLaTarjeta()
        Dim cn = Sesion.Conn()
        SesionDePrueba()
        ' A card issued for 50.
        Dim gc = gift_card.Emitir(50D, 0, 1, Fecha, cn)
        ' 50.01 exceeds the balance of 50, so Consumir returns False and the balance stays at 50.
        Assert.False(gc.Consumir(50.01D, 1, 0, Fecha, cn))
        Assert.Equal(50D, gc.saldo)
        ' Consuming exactly the balance succeeds and leaves 0.
        Assert.True(gc.Consumir(50D, 1, 0, Fecha, cn))
        Dim leida As New gift_card
        leida.FillBygift_card(gc.id, cn)
        Assert.Equal(gift_card.ESTADO_CONSUMIDA, leida.estado)
        Assert.False(leida.vPuedeUsarse)
        ' A used-up card rejects even 1.
        Assert.False(leida.Consumir(1D, 1, 0, Fecha, cn))
        ' A reversal of 5 makes the card active again with a balance of 5.
        leida.Revertir(5D, 1, "", Fecha, cn)
        leida.FillBygift_card(gc.id, cn)
        Assert.Equal(gift_card.ESTADO_ACTIVA, leida.estado)
        Assert.Equal(5D, leida.saldo)
        ' Only the emission, the consumption of 50 and the reversal are recorded. The two rejected
        ' consumptions left no movement.
        Assert.Equal(3, gift_card_movimiento.FillListByGiftCard(gc.id, cn).Count)
        ' An amount of 0 throws instead of returning False. It is called on gc, the instance from
        ' before the card was used up.
        Assert.Throws(Of Exception)(Function() gc.Consumir(0D, 1, 0, Fecha, cn))
        ' 3 of the 5 is more than half but not all; the card stays active with 2 left.
        Assert.True(leida.Consumir(3D, 1, 0, Fecha, cn))
        leida.FillBygift_card(gc.id, cn)
        Assert.Equal(gift_card.ESTADO_ACTIVA, leida.estado)

        For Each m In gift_card_movimiento.FillListByGiftCard(gc.id, cn) : m.Delete(cn) : Next
        gc.Delete(cn)
    End Sub
#End Region

#Region "Proveedores"
    <Fact>
    Public Sub UnProveedorLlevaSusMonedasCategoriasRetencionesGastosYPagos()
        Dim cn = Sesion.Conn()
        Dim n = Azar.Next(100000, 999999)
        Dim prov As New proveedor With {.razon_social = "Proveedor " & n, .legajo = n}
        prov.Insert(cn)
        Dim leido As New proveedor
        leido.FillByproveedor(prov.id, cn)
        Assert.Equal("Proveedor " & n, leido.razon_social)
        ' a search by text or file number keeps to the asked drop state for either match
        Assert.Contains(prov.id, prov.FillListByVarios(cn, "Proveedor " & n, CStr(n), False, True).Select(Function(x) x.id))
        ' With True as the fourth argument, the active supplier must not be listed, even though
        ' both the text and the file number match.
        Assert.DoesNotContain(prov.id, prov.FillListByVarios(cn, "Proveedor " & n, CStr(n), True, True).Select(Function(x) x.id))
        ' saving a bank account again keeps every edited field
        Dim cuenta As New proveedor_cuenta With {.descripcion = "Caja " & n, .tipo = "CA", .banco = "Banco", .cuit = "20", .proveedor_id = prov.id}
        cuenta.Insert(cn)
        ' Three fields are changed before InsertUpdate saves the row again.
        cuenta.descripcion = "Corriente " & n : cuenta.tipo = "CC" : cuenta.cuit = "30"
        cuenta.InsertUpdate(cn)
        Dim cuentaLeida As New proveedor_cuenta
        cuentaLeida.FillByproveedor_cuenta(cuenta.id, cn)
        ' All three edited fields must read back as changed.
        Assert.Equal({"Corriente " & n, "CC", "30"}, {cuentaLeida.descripcion, cuentaLeida.tipo, cuentaLeida.cuit})
        cuenta.Delete(cn)

        ' Currency link inserted by SQL with currency 2.
        Dim mon = Fila(cn, "proveedor_moneda", "proveedor_id,moneda_id", prov.id, 2)
        ' leido was loaded before this insert. Its currency list is read only here and must
        ' include the new row.
        Assert.Equal(2, leido.lstProveedorMoneda.Single().moneda_id)
        Dim cat As New proveedor_categoria With {.categoria = "Servicios " & n}
        cat.Insert(cn)
        Dim enCat As New proveedor_proveedor_categoria With {.proveedor_id = prov.id, .proveedor_categoria_id = cat.id}
        enCat.Insert(cn)
        Assert.Equal(cat.id, proveedor_proveedor_categoria.FillListByProveedor(prov.id, cn).Single().proveedor_categoria_id)

        ' withholdings assigned: active links to REALIZADA ones of every company or the session's, once each
        Const columnas = "nombre,tipo,empresa_id"
        ' Four withholdings: REALIZADA for every company (0), a SUFRIDA one, a REALIZADA one of
        ' another company (n), and a REALIZADA one whose link below is dropped.
        Dim rets = {Fila(cn, "retencion", columnas, "Ganancias " & n, "REALIZADA", 0), Fila(cn, "retencion", columnas, "IIBB " & n, "SUFRIDA", 0),
                    Fila(cn, "retencion", columnas, "Otra empresa " & n, "REALIZADA", n), Fila(cn, "retencion", columnas, "Dada de baja " & n, "REALIZADA", 0)}
        ' The first withholding is linked twice, yet it must be returned once, and as the only
        ' one.
        Dim asignadas = {New entidad_retencion_percepcion With {.entidad_id = prov.entidad_id, .retencion_id = rets(0)},
                         New entidad_retencion_percepcion With {.entidad_id = prov.entidad_id, .retencion_id = rets(0)},
                         New entidad_retencion_percepcion With {.entidad_id = prov.entidad_id, .retencion_id = rets(1)},
                         New entidad_retencion_percepcion With {.entidad_id = prov.entidad_id, .retencion_id = rets(2)},
                         New entidad_retencion_percepcion With {.entidad_id = prov.entidad_id, .retencion_id = rets(3), .baja = Fecha}}
        For Each a In asignadas : a.Insert(cn) : Next
        Assert.Equal(rets(0), leido.RetencionesAsignadas().Single().id)
        ' an update of a link whose alta was never loaded keeps alta empty (NULL)
        asignadas(2).Update(cn)
        ' The column is read by SQL and must still be NULL after the Update.
        Assert.Equal(DBNull.Value, Escalar(cn, "SELECT alta FROM entidad_retencion_percepcion WHERE id=?p0", asignadas(2).id))

        ' expenses: one header with lines at two branches; grouped, one line per branch
        Dim g = Fila(cn, "gasto", "fecha,tipo,comprobante,descripcion,proveedor_id", Fecha, "FACTURA", "0003-00000125", "Luz", prov.id)
        ' Subtotals are 4 × 12.5 = 50, 1 × 10 = 10 and 1 × 121 = 121; the last line carries 21%
        ' VAT.
        Dim lineas = {New gasto_linea With {.gasto_id = g, .cantidad = 4, .descripcion = "Energia", .importe = 12.5D, .sucursal_id = 1},
                      New gasto_linea With {.gasto_id = g, .cantidad = 1, .descripcion = "Cargo fijo", .importe = 10D, .sucursal_id = 1},
                      New gasto_linea With {.gasto_id = g, .cantidad = 1, .descripcion = "Energia", .importe = 121D, .iva = 21D, .sucursal_id = 2}}
        ' gasto_linea.Insert hands back the new key without keeping it
        For Each l In lineas : l.id = l.Insert(cn) : Next
        ' The expense header is loaded with its lines.
        Dim g2 As New gasto
        g2.FillBygasto(g, cn)
        ' Subtotals sorted: 10, 50, 121.
        Assert.Equal({10D, 50D, 121D}, g2.lst_GastoLinea.Select(Function(l) l.vSubtotal).OrderBy(Function(x) x))
        ' 121 without its 21% VAT is 121 / 1.21 = 100.
        Assert.Equal(100D, g2.lst_GastoLinea.Single(Function(l) l.iva > 0).vImporteSinIva)
        ' Lines show the header's voucher number.
        Assert.Equal("0003-00000125", g2.lst_GastoLinea.First().comprobante)
        ' With 10 as the second argument, grouping gives one row per branch, 1 and 2.
        Assert.Equal({1, 2}, gasto_linea.FillListAgrupadoBySucursal(prov.id, 10, cn).Select(Function(l) l.sucursal_id).OrderBy(Function(s) s))
        ' With 1 as the second argument, a single row is returned.
        Assert.Single(gasto_linea.FillListAgrupadoBySucursal(prov.id, 1, cn))
        ' Expected 126, one past the 125 in the saved number 0003-00000125, for the argument 3
        ' that matches its 0003 prefix.
        Assert.Equal(126, prov.getLastNroGasto(3))

        ' a supplier payment: what is assigned and what is left of it
        Dim pp As New pago_prov With {.importe = 1000D, .fecha = Fecha}
        ' Three processes of 300 (reconciled and real), 200 (reconciled) and 100 (real), against a
        ' payment of 1000.
        pp.lst_PagoProvProceso = New List(Of pago_prov_proceso) From {
            New pago_prov_proceso With {.importe = 300D, .conciliado = True, .reg_real = True},
            New pago_prov_proceso With {.importe = 200D, .conciliado = True},
            New pago_prov_proceso With {.importe = 100D, .reg_real = True}}
        ' Reconciled: 300 + 200 = 500 assigned, leaving 1000 − 500 = 500.
        Assert.Equal(500D, pp.v_AsignadoC)
        Assert.Equal(500D, pp.v_DisponibleC)
        ' Real: 300 + 100 = 400 assigned, leaving 1000 − 400 = 600.
        Assert.Equal(400D, pp.v_AsignadoR)
        Assert.Equal(600D, pp.v_DisponibleR)

        For Each l In lineas : l.Delete(cn) : Next
        For Each a In asignadas : a.Delete(cn) : Next
        ' The supplier's entity, created by its Insert, is deleted through the loaded supplier's
        ' Entidad.
        For Each borrar As Action In {Sub() enCat.Delete(cn), Sub() cat.Delete(cn), Sub() prov.Delete(cn), Sub() leido.Entidad.Delete(cn)}
            borrar()
        Next
        ' Rows inserted by SQL are removed by SQL once the links that point at them are gone.
        Escalar(cn, "DELETE FROM retencion WHERE id IN (?p0,?p1,?p2,?p3); DELETE FROM gasto WHERE id=?p4; DELETE FROM proveedor_moneda WHERE id=?p5",
                rets(0), rets(1), rets(2), rets(3), g, mon)
    End Sub

    ''' <summary>
    ''' The balance of a supplier is haber minus debe of its real entries in the payables account
    ''' (the setting CTA_CUENTAS_A_PAGAR) and its child accounts, at every branch of the company,
    ''' each account's sums rounded to cents; at a date (CuentaCte) only its entries due before it count;
    ''' a supplier with entries can no longer be deleted.
    ''' </summary>
    <Fact>
    Public Sub ElSaldoDeUnProveedorSaleDeSusAsientosEnCuentasAPagarYLoHaceImborrable()
        Dim cn = Sesion.Conn()
        Dim n = Azar.Next(100000, 999999)
        ' Currency, parent, child and an unrelated account are all inserted by SQL so their ids
        ' can be named in the entries.
        Dim moneda_id = Fila(cn, "moneda", "nombre", "Pesos " & n)
        Dim madre = Fila(cn, "cuenta", "descripcion,moneda_id", "Proveedores " & n, moneda_id)
        Dim hija = Fila(cn, "cuenta", "descripcion,madre_id,moneda_id", "Proveedores varios " & n, madre, moneda_id)
        Dim otra = Fila(cn, "cuenta", "descripcion,moneda_id", "Caja " & n, moneda_id)
        ' Points the payables setting at the parent account; the child account counts through its
        ' madre_id.
        parametro.SetValor("CTA_CUENTAS_A_PAGAR", CStr(madre))
        ' Company n with branches 1 and 2; branch 3 is outside it.
        ClsVariablesSesion.Instancia.Empresa = New empresa With {.id = n, .lstSucursal = New List(Of sucursal) From {New sucursal With {.id = 1}, New sucursal With {.id = 2}}}
        Dim prov As New proveedor With {.razon_social = "Proveedor " & n}
        prov.Insert(cn)
        Dim sinAsientos As New proveedor With {.razon_social = "Otro " & n}
        sinAsientos.Insert(cn)

        ' entries: account, entity, branch, debe, haber, real
        Const columnas = "cuenta_id,entidad_id,sucursal_id,debe,haber,reg_real,moneda_id,vencimiento"
        Dim e = prov.entidad_id
        ' Only the first two rows count: real entries of this supplier on madre or its child, at
        ' branches 1 or 2. Left out are the non-real 50, the 70 at branch 3, the 80 on an
        ' unrelated account and the 90 of another entity.
        For Each v In {({madre, e, 1, 0D, 100.005D, True}), ({hija, e, 2, 40.125D, 0D, True}), ({madre, e, 1, 0D, 50D, False}),
                       ({madre, e, 3, 0D, 70D, True}), ({otra, e, 1, 0D, 80D, True}), ({madre, e + 1000000, 1, 0D, 90D, True})}
            Fila(cn, "libro_diario", columnas, v(0), v(1), v(2), v(3), v(4), v(5), moneda_id, Fecha)
        Next

        ' Haber minus debe: 100.005 − 40.125 = 59.88.
        Assert.Equal(59.88D, prov.Saldo())
        ' A supplier with no entries has a balance of 0.
        Assert.Equal(0D, sinAsientos.Saldo())
        ' Every entry is due on Fecha, so a cut-off a day later counts them all.
        Assert.Equal(59.88D, prov.CuentaCte(Fecha.AddDays(1)))
        ' A cut-off on Fecha itself counts none of them.
        Assert.Equal(0D, prov.CuentaCte(Fecha))
#Disable Warning BC40008
        ' The obsolete-member warning is silenced around these calls. The supplier with entries
        ' cannot be deleted, while the one without can.
        Assert.False(prov.isCanDelete)
        Assert.True(sinAsientos.isCanDelete)
#Enable Warning BC40008

        ' The company is taken out of the session before cleanup.
        ClsVariablesSesion.Instancia.Empresa = Nothing
        Escalar(cn, "DELETE FROM libro_diario WHERE cuenta_id IN (?p0,?p1,?p2); DELETE FROM cuenta WHERE id IN (?p0,?p1,?p2); DELETE FROM moneda WHERE id=?p3",
                madre, hija, otra, moneda_id)
        ' Each supplier, then the entity its Insert created.
        For Each p In {prov, sinAsientos}
            p.Delete(cn)
            p.Entidad.Delete(cn)
        Next
    End Sub

    ''' <summary>CopiarDe hands on the payment's fields and its related objects, its account transfer among them.</summary>
    <Fact>
    Public Sub CopiarDeUnPagoAProveedorLlevaSusDatosYSuTransferencia()
        ' Called only for its side effect; no row is read or written.
        Sesion.Conn()
        Dim origen As New pago_prov With {.id = 5, .importe = 10D, .apagar = 12D, .cotizacion = 1.2D, .forma_pago_id = 3, .anulado = True}
        origen.Pago_prov_cuenta = New pago_prov_cuenta With {.nro_referencia = "TRF-1"}
        origen.Cheque = New cheque With {.nro_cheque = "123"}
        Dim copia As New pago_prov
        copia.CopiarDe(origen)
        ' Ids are widened to Decimal so that all five values compare in one array.
        Assert.Equal({5D, 10D, 12D, 1.2D, 3D}, {CDec(copia.id), copia.importe, copia.apagar, copia.cotizacion, CDec(copia.forma_pago_id)})
        Assert.True(copia.anulado)
        ' Same reference, not a copy, for both related objects.
        Assert.Same(origen.Pago_prov_cuenta, copia.Pago_prov_cuenta)
        Assert.Same(origen.Cheque, copia.Cheque)
    End Sub

    ''' <summary>A category cannot hang from itself nor from one of its descendants.</summary>
    <Fact>
    Public Sub UnaCategoriaDeProveedorNoPuedeColgarDeSiMismaNiDeUnaDescendiente()
        Dim cn = Sesion.Conn()
        Dim n = Azar.Next(100000, 999999)
        Dim raiz As New proveedor_categoria With {.categoria = "Metales " & n}
        raiz.Insert(cn)
        Dim hija As New proveedor_categoria With {.categoria = "Tornillos " & n, .padre_id = raiz.id}
        hija.Insert(cn)
        Dim nieta As New proveedor_categoria With {.categoria = "Tuercas " & n, .padre_id = hija.id}
        nieta.Insert(cn)
        ' Cleared so that the hierarchy below is built from a list that includes the three new
        ' categories.
        ClsEnumerados.Instancia.Proveedor_Categorias = Nothing

        ' From the root down to the category itself.
        Assert.Equal({raiz.id, hija.id, nieta.id}, nieta.vLstPadres.Select(Function(c) c.id))
        Assert.Equal(raiz.id, nieta.vRaiz.id)
        raiz.padre_id = raiz.id
        ' Hanging from itself is refused by ValidarJerarquia.
        Assert.Throws(Of Exception)(Sub() raiz.ValidarJerarquia())
        raiz.padre_id = nieta.id
        ' Hanging from its own grandchild is refused when Update is called.
        Assert.Throws(Of Exception)(Sub() raiz.Update(cn))
        ' Reset before cleanup so that no invalid parent remains on the object.
        raiz.padre_id = 0

        ' Deleted leaf first, then upward to the root.
        For Each c In {nieta, hija, raiz} : c.Delete(cn) : Next
    End Sub
#End Region

    <Fact>
    Public Sub LosTiposDeIngresoYGastoYLaHistoriaDeUnaMonedaSeLeenPorSusClaves()
        Dim cn = Sesion.Conn()
        Dim n = Azar.Next(100000, 999999)
        Dim ing As New ingreso_tipo With {.descripcion = "Intereses " & n, .pertenece = "TARJETA", .cuenta_id = n}
        ing.Insert(cn)
        Dim gt = Fila(cn, "gasto_tipo", "descripcion,tipo,cuenta_id", "Arancel " & n, "GASTOS TARJETA", n)
        ' Cleared so that the next read through the list includes gt, as the check below expects.
        ClsEnumerados.Instancia.lst_gasto_tipo_tarjeta = Nothing
        Dim h1 As New moneda_historico With {.fechahora = Fecha, .cotizacion = 900D, .moneda_id = n}
        h1.Insert(cn)
        Dim h2 As New moneda_historico With {.fechahora = Fecha.AddDays(1), .cotizacion = 950D, .moneda_id = n}
        ' A second rate, a day later, for the same currency.
        h2.Insert(cn)

        Assert.Equal(ing.id, ingreso_tipo.FillListByCuenta(n, cn).Single().id)
        Assert.Contains(gt, ClsEnumerados.Instancia.lst_gasto_tipo_tarjeta.Select(Function(x) x.id))
        Assert.Equal({900D, 950D}, moneda_historico.FillListByMoneda(n, cn).Select(Function(h) h.cotizacion).OrderBy(Function(c) c))
        ' The latest update date is at least h2's date.
        Assert.True(moneda_historico.UltimaFechaActualizacion(cn) >= Fecha.AddDays(1))

        For Each borrar As Action In {Sub() h2.Delete(cn), Sub() h1.Delete(cn), Sub() ing.Delete(cn)}
            borrar()
        Next
        Escalar(cn, "DELETE FROM gasto_tipo WHERE id=?p0", gt)
    End Sub

    ''' <summary>
    ''' The collection date of a coupon, by its plan's rule, counted from the batch's closing or,
    ''' with the batch open, from the coupon's own date.
    ''' </summary>
    <Fact>
    Public Sub LaFechaDeCobroDeUnCuponSigueLaReglaDeSuPlan()
        Dim cn = Sesion.Conn()
        Dim n = Azar.Next(100000, 999999)
        ' Plan: 10 days, closing day 25, collection day 5, with type "FECHA CIERRE".
        Dim plan = Fila(cn, "tarjeta_cobro", "tarjeta_id,plan,cuota,tipo,pago_dias,dia_cierre,dia_cobro", n, "1 pago", 1, "FECHA CIERRE", 10, 25, 5)
        ClsEnumerados.Instancia.lst_tarjeta_cobro = Nothing
        ' The plan as held in the session list. Changing its tipo below changes the rule the
        ' coupon applies, without touching the database.
        Dim enLista = ClsEnumerados.Instancia.lst_tarjeta_cobro.Single(Function(x) x.id = plan)
        ' No lot is set yet, so the coupon's own date of 20 May is the starting point.
        Dim cup As New pago_tarjeta With {.fecha = New Date(2024, 5, 20), .tarjeta_cobro_id = plan}
        ' Expected 5 June: collection day 5 of the month after the 25 May closing, which the 20
        ' May coupon precedes.
        Assert.Equal(New Date(2024, 6, 5), cup.FechadeCobro)
        enLista.tipo = "DIAS"
        ' 20 May + 10 days = 30 May.
        Assert.Equal(New Date(2024, 5, 30), cup.FechadeCobro)
        ' With the lot closed on 28 May, counting starts there: 28 May + 10 = 7 June.
        cup.Lote_ = New lote With {.fecha_cierre = New Date(2024, 5, 28)}
        Assert.Equal(New Date(2024, 6, 7), cup.FechadeCobro)
        enLista.tipo = "DIAS Y FECHA CIERRE"
        ' With days and closing combined, the test expects 5 July, later than both the 7 June day
        ' count and the 5 June closing date.
        Assert.Equal(New Date(2024, 7, 5), cup.FechadeCobro)
        enLista.tipo = "DIAS HABILES Y FECHA CIERRE"
        ' Counting only business days checks just a lower bound of 5 July.
        Assert.True(cup.FechadeCobro >= New Date(2024, 7, 5))
        ' The plan row, inserted by SQL, is removed by SQL.
        Escalar(cn, "DELETE FROM tarjeta_cobro WHERE id=?p0", plan)
    End Sub
End Class
