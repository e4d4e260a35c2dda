' Keeps lazily loaded, in-memory copies of reference lists, each read through a property of the
' partial class ClsEnumerados. On the first read, a property's getter calls the entity's FillList
' (or a similar loader) with ClsVariablesSesion.Instancia.getConn and stores the result in a
' backing field. Later reads return that same list instance. Setters replace the cached list, and
' assigning Nothing makes the next read query again. Several read-only or derived properties
' filter a cached list by the current Sucursal.id or by a flag, and they build a new list on every
' read. lst_Parametros, lstParametros and lstParametrosSucursal all share _lst_Parametros, so
' whichever of them loads it first decides what it holds.
Imports modFunciones

Partial Public Class ClsEnumerados


    ''' <summary>
    ''' Callers get the cached instance itself, not a copy, so adding or removing items through this
    ''' property changes what every later reader sees.
    ''' </summary>
    Public Property lst_RolRestriccion As List(Of rol_restriccion)
        Get
            If _lst_RolRestriccion IsNot Nothing Then Return _lst_RolRestriccion

            ' Until the field holds a list, every read goes back to the database through the
            ' session connection; if the load throws, the field stays Nothing and the next read
            ' tries again.
            _lst_RolRestriccion = rol_restriccion.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lst_RolRestriccion
        End Get
        Set(value As List(Of rol_restriccion))
            ' Setting Nothing is the way to force a reload on the next read; setting a list makes
            ' that list the cache without any query.
            _lst_RolRestriccion = value
        End Set
    End Property

    Public Property lst_RolRestriccionLinea As List(Of rol_restriccion_linea)
        Get
            ' If the field holds a list, the Else branch returns it. If not, the field first gets
            ' an empty list, which the next step overwrites. If FillList throws, that empty list
            ' stays in the field, and later reads return it without retrying.
            If _lst_RolRestriccionLinea Is Nothing Then _lst_RolRestriccionLinea = New List(Of rol_restriccion_linea) Else Return _lst_RolRestriccionLinea

            _lst_RolRestriccionLinea = rol_restriccion_linea.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lst_RolRestriccionLinea
        End Get
        Set(value As List(Of rol_restriccion_linea))
            _lst_RolRestriccionLinea = value
        End Set
    End Property

    Public Property lst_RolRestriccionSeccion As List(Of rol_restriccion_seccion)
        Get
            ' Same load-once pattern as lst_RolRestriccionLinea, including the empty list left
            ' behind when the load fails.
            If _lst_RolRestriccionSeccion Is Nothing Then _lst_RolRestriccionSeccion = New List(Of rol_restriccion_seccion) Else Return _lst_RolRestriccionSeccion

            _lst_RolRestriccionSeccion = rol_restriccion_seccion.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lst_RolRestriccionSeccion
        End Get
        Set(value As List(Of rol_restriccion_seccion))
            _lst_RolRestriccionSeccion = value
        End Set
    End Property

    Public Property lst_formulario_argumento As List(Of formulario_argumento)
        Get
            If _lst_formulario_argumento Is Nothing Then _lst_formulario_argumento = New List(Of formulario_argumento) Else Return _lst_formulario_argumento

            _lst_formulario_argumento = formulario_argumento.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lst_formulario_argumento
        End Get
        Set(value As List(Of formulario_argumento))
            _lst_formulario_argumento = value
        End Set
    End Property

    Public Property lstProyecto As List(Of proyecto)
        Get
            ' Same load-once pattern: a cached non-Nothing list, even an empty one, is returned as
            ' is and never requeried until the setter clears it.
            If _lstProyecto Is Nothing Then _lstProyecto = New List(Of proyecto) Else Return _lstProyecto

            _lstProyecto = proyecto.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lstProyecto
        End Get
        Set(value As List(Of proyecto))
            _lstProyecto = value
        End Set
    End Property

    Public Property lstFormularioGrupo As List(Of formulario_grupo)
        Get
            If _lstFormularioGrupo Is Nothing Then _lstFormularioGrupo = New List(Of formulario_grupo) Else Return _lstFormularioGrupo

            _lstFormularioGrupo = formulario_grupo.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lstFormularioGrupo
        End Get
        Set(value As List(Of formulario_grupo))
            _lstFormularioGrupo = value
        End Set
    End Property

    Public Property lst_estilo_control As List(Of estilo_control)
        Get
            If _lst_estilo_control Is Nothing Then _lst_estilo_control = New List(Of estilo_control) Else Return _lst_estilo_control

            _lst_estilo_control = estilo_control.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lst_estilo_control
        End Get
        Set(value As List(Of estilo_control))
            _lst_estilo_control = value
        End Set
    End Property

    Public Property lst_estilo_propiedad As List(Of estilo_propiedad)
        Get
            If _lst_estilo_propiedad Is Nothing Then _lst_estilo_propiedad = New List(Of estilo_propiedad) Else Return _lst_estilo_propiedad

            _lst_estilo_propiedad = estilo_propiedad.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lst_estilo_propiedad
        End Get
        Set(value As List(Of estilo_propiedad))
            _lst_estilo_propiedad = value
        End Set
    End Property

    Public Property lst_caja_pto_vta As List(Of caja_pto_vta)
        Get
            If _lst_caja_pto_vta Is Nothing Then _lst_caja_pto_vta = New List(Of caja_pto_vta) Else Return _lst_caja_pto_vta

            _lst_caja_pto_vta = caja_pto_vta.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lst_caja_pto_vta
        End Get
        Set(value As List(Of caja_pto_vta))
            _lst_caja_pto_vta = value
        End Set
    End Property

    Public Property lstCaja As List(Of caja)
        Get
            ' Single-line load with no placeholder list, so a failed FillList leaves Nothing and
            ' the next read retries, unlike the properties that assign an empty list first.
            If _lstCaja Is Nothing Then _lstCaja = caja.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lstCaja
        End Get
        Set(value As List(Of caja))
            _lstCaja = value
        End Set
    End Property

    <EnumRefresh(False)>
    Public Property Hobbies() As List(Of hobbie)
        Get
            ' Same placeholder-then-load pattern as the other list properties.
            If _Hobbies Is Nothing Then _Hobbies = New List(Of hobbie) Else Return _Hobbies

            _Hobbies = hobbie.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _Hobbies
        End Get
        Set(ByVal value As List(Of hobbie))
            _Hobbies = value
        End Set
    End Property

    Public Property lstMaterial As List(Of material)
        Get
            If _lstMaterial Is Nothing Then _lstMaterial = New List(Of material) Else Return _lstMaterial

            _lstMaterial = material.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lstMaterial
        End Get
        Set(value As List(Of material))
            _lstMaterial = value
        End Set
    End Property

    Public Property lst_Rubro() As List(Of rubro)
        Get
            ' The empty list made inside this block is replaced at once by the FillList result, so
            ' only the loaded list is ever returned.
            If _lst_Rubro Is Nothing Then
                _lst_Rubro = New List(Of rubro)
                _lst_Rubro = rubro.FillList(ClsVariablesSesion.Instancia.getConn)
                ' ClearNiveles runs after each fresh load and also in the setter, so it follows
                ' every change of the cached rubro list.
                rubro.ClearNiveles()
            End If

            Return _lst_Rubro
        End Get
        Set(ByVal value As List(Of rubro))
            _lst_Rubro = value
            ' Runs on every assignment, including Nothing, not only when a list is loaded.
            rubro.ClearNiveles()
        End Set
    End Property

    Public Property lst_CarritoCategoria() As List(Of carrito_categoria)
        Get
            If _lst_CarritoCategoria Is Nothing Then
                _lst_CarritoCategoria = New List(Of carrito_categoria)
                _lst_CarritoCategoria = carrito_categoria.FillList(ClsVariablesSesion.Instancia.getConn)
                ' Same as lst_Rubro: the carrito_categoria list is loaded once, and ClearNiveles
                ' is called after the load.
                carrito_categoria.ClearNiveles()
            End If

            Return _lst_CarritoCategoria
        End Get
        Set(ByVal value As List(Of carrito_categoria))
            _lst_CarritoCategoria = value
            ' Also called when the cache is replaced or cleared through the setter.
            carrito_categoria.ClearNiveles()
        End Set
    End Property

    Public Property lst_CarritoEstadoTipo() As List(Of carrito_estado_tipo)
        Get
            If _lst_carritoEstadoTipo Is Nothing Then _lst_carritoEstadoTipo = New List(Of carrito_estado_tipo) Else Return _lst_carritoEstadoTipo

            _lst_carritoEstadoTipo = carrito_estado_tipo.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lst_carritoEstadoTipo
        End Get
        Set(ByVal value As List(Of carrito_estado_tipo))
            _lst_carritoEstadoTipo = value
        End Set
    End Property

    Public Property lst_RubroCategoria() As List(Of rubro_carrito_categoria)
        Get
            If _lst_RubroCategoria Is Nothing Then _lst_RubroCategoria = New List(Of rubro_carrito_categoria) Else Return _lst_RubroCategoria

            _lst_RubroCategoria = rubro_carrito_categoria.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lst_RubroCategoria
        End Get
        Set(ByVal value As List(Of rubro_carrito_categoria))
            _lst_RubroCategoria = value
        End Set
    End Property

    Public Property lstRubroCodigo() As List(Of rubro_codigo)
        Get
            If _lstRubroCodigo Is Nothing Then
                ' Loaded only while the field is Nothing, with no placeholder list, so a failed
                ' load is retried on the next read.
                _lstRubroCodigo = rubro_codigo.FillList(ClsVariablesSesion.Instancia.getConn)
            End If

            Return _lstRubroCodigo
        End Get
        Set(ByVal value As List(Of rubro_codigo))
            _lstRubroCodigo = value
        End Set
    End Property

    Public Property Cuentas() As List(Of cuenta)
        Get
            ' Same load-once pattern, so a list already cached is returned even if it is empty.
            If _Cuentas Is Nothing Then _Cuentas = New List(Of cuenta) Else Return _Cuentas

            _Cuentas = cuenta.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _Cuentas
        End Get
        Set(ByVal value As List(Of cuenta))
            _Cuentas = value
        End Set
    End Property

    Public Property lstAsientos() As List(Of asiento)
        Get
            If _lstAsientos Is Nothing Then _lstAsientos = New List(Of asiento) Else Return _lstAsientos

            _lstAsientos = asiento.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lstAsientos

        End Get
        Set(ByVal value As List(Of asiento))
            _lstAsientos = value
        End Set
    End Property

    Public Property lstAsientoLinea() As List(Of asiento_linea)
        Get
            If _lstAsientoLinea Is Nothing Then _lstAsientoLinea = New List(Of asiento_linea) Else Return _lstAsientoLinea

            _lstAsientoLinea = asiento_linea.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lstAsientoLinea
        End Get
        Set(ByVal value As List(Of asiento_linea))
            _lstAsientoLinea = value
        End Set
    End Property

    Public Property Motivos() As List(Of motivo)
        Get
            If _Motivos Is Nothing Then _Motivos = New List(Of motivo) Else Return _Motivos

            _Motivos = motivo.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _Motivos
        End Get
        Set(ByVal value As List(Of motivo))
            _Motivos = value
        End Set
    End Property


    Public Property lst_Moneda() As List(Of moneda)
        Get
            If _lst_Moneda Is Nothing Then _lst_Moneda = New List(Of moneda) Else Return _lst_Moneda

            ' Same load-once pattern: rows added to the database after the first read appear only
            ' after the setter resets the field.
            _lst_Moneda = moneda.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lst_Moneda
        End Get
        Set(ByVal value As List(Of moneda))
            _lst_Moneda = value
        End Set
    End Property

    Public Property Formas_Pago() As List(Of forma_pago)
        Get
            If _Formas_Pago Is Nothing Then _Formas_Pago = New List(Of forma_pago) Else Return _Formas_Pago

            _Formas_Pago = forma_pago.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _Formas_Pago
        End Get
        Set(ByVal value As List(Of forma_pago))
            _Formas_Pago = value
        End Set

    End Property

    Public Property lstFormasPagoSucursal() As List(Of forma_pago_sucursal)
        Get
            ' Loads every forma_pago_sucursal row for all branches. Branch filtering happens in
            ' lstFormasPagoSesion.
            If _lstFormasPagoSucursal Is Nothing Then
                _lstFormasPagoSucursal = New List(Of forma_pago_sucursal)
                _lstFormasPagoSucursal = forma_pago_sucursal.FillList(ClsVariablesSesion.Instancia.getConn)
            End If

            Return _lstFormasPagoSucursal
        End Get
        Set(value As List(Of forma_pago_sucursal))
            _lstFormasPagoSucursal = value
        End Set
    End Property

    Public Property lstFormasPagoSesion() As List(Of forma_pago)
        Get
            If _lstFormasPagoSesion Is Nothing Then
                'Solo obtengo las Formas de Pago de las sucursales que estan Asignadas al Punto de venta del usuario.
                _lstFormasPagoSesion = New List(Of forma_pago)
                ' Takes the rows whose sucursal_id equals the current Sucursal.id and maps each
                ' row to its Forma_pago. Distinct then removes repeats using forma_pago's
                ' equality. For example, rows (branch 3, pago A), (branch 3, pago A), (branch 5,
                ' pago B) give [A] for branch 3. The result is cached, so changing the session's
                ' Sucursal has no effect until the setter clears this field. Sucursal must already
                ' be set, or reading .id fails.
                _lstFormasPagoSesion = Instancia.lstFormasPagoSucursal.Where(Function(fps) fps.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id).Select(Function(fps) fps.Forma_pago).Distinct.ToList()

            End If

            Return _lstFormasPagoSesion
        End Get
        Set(value As List(Of forma_pago))
            _lstFormasPagoSesion = value
        End Set
    End Property

    Public Property lst_ClienteCatFormaPago() As List(Of cliente_categoria_forma_pago)
        Get
            ' Same placeholder-then-load pattern as the other lists.
            If _lst_ClienteCatFormaPago Is Nothing Then _lst_ClienteCatFormaPago = New List(Of cliente_categoria_forma_pago) Else Return _lst_ClienteCatFormaPago

            _lst_ClienteCatFormaPago = cliente_categoria_forma_pago.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lst_ClienteCatFormaPago
        End Get
        Set(ByVal value As List(Of cliente_categoria_forma_pago))
            _lst_ClienteCatFormaPago = value
        End Set
    End Property

    <EnumRefresh(False)>
    Public Property lstTrabajoGrupos As List(Of String)
        Get
            If _lstTrabajoGrupos Is Nothing Then
                ' Fills a list of strings rather than entities. The Else branch returns the cached
                ' list early, and the final Return is reached only after a load.
                _lstTrabajoGrupos = trabajo.FillListStringGrupos(ClsVariablesSesion.Instancia.getConn)
            Else
                Return _lstTrabajoGrupos
            End If

            Return _lstTrabajoGrupos

        End Get
        Set(ByVal value As List(Of String))
            _lstTrabajoGrupos = value
        End Set
    End Property

    <EnumRefresh(False)>
    Public Property lstTrabajoVariacion As List(Of String)
        Get
            If _lstTrabajoVariacion Is Nothing Then
                ' Same shape as lstTrabajoGrupos, but the strings come from
                ' trabajo_precio.FillListStringVariacion.
                _lstTrabajoVariacion = trabajo_precio.FillListStringVariacion(ClsVariablesSesion.Instancia.getConn)
            Else
                Return _lstTrabajoVariacion
            End If

            Return _lstTrabajoVariacion

        End Get
        Set(ByVal value As List(Of String))
            _lstTrabajoVariacion = value
        End Set
    End Property

    <EnumRefresh(False)>
    Public Property lstTrabajoFornitura As List(Of trabajo_fornitura)
        Get
            If _lstTrabajoFornitura Is Nothing Then
                _lstTrabajoFornitura = New List(Of trabajo_fornitura)
                ' The empty list is overwritten by the FillList result, which is returned by the
                ' final Return.
                _lstTrabajoFornitura = trabajo_fornitura.FillList(ClsVariablesSesion.Instancia.getConn)
            Else
                Return _lstTrabajoFornitura
            End If

            Return _lstTrabajoFornitura

        End Get
        Set(ByVal value As List(Of trabajo_fornitura))
            _lstTrabajoFornitura = value
        End Set
    End Property

    Public Property Tarea_Finalizaciones() As List(Of tarea_finalizacion)
        Get
            ' Same load-once pattern as the other list properties.
            If _Tarea_Finalizaciones Is Nothing Then _Tarea_Finalizaciones = New List(Of tarea_finalizacion) Else Return _Tarea_Finalizaciones

            _Tarea_Finalizaciones = tarea_finalizacion.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _Tarea_Finalizaciones
        End Get
        Set(ByVal value As List(Of tarea_finalizacion))
            _Tarea_Finalizaciones = value
        End Set
    End Property

    Public ReadOnly Property lst_Gasto_tipo As List(Of gasto_tipo)
        Get
            ' Builds a new filtered list on each read from the full cached gasto_tipo list,
            ' keeping only items whose baja is False. Changes to the returned list do not reach
            ' the cache, while the items themselves are shared. For example, three types with one
            ' marked baja give a two-item list.
            Return Me.lst_Gasto_tipoTodos.FindAll(Function(x) x.baja = False).ToList
        End Get
    End Property
    ''' <summary>
    ''' The field behind this property is _lst_Gasto_tipo. Resetting it here also changes what
    ''' lst_Gasto_tipo returns, because that property filters this list.
    ''' </summary>
    Public Property lst_Gasto_tipoTodos() As List(Of gasto_tipo)
        Get
            If _lst_Gasto_tipo Is Nothing Then _lst_Gasto_tipo = New List(Of gasto_tipo) Else Return _lst_Gasto_tipo

            _lst_Gasto_tipo = gasto_tipo.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lst_Gasto_tipo
        End Get
        Set(ByVal value As List(Of gasto_tipo))
            _lst_Gasto_tipo = value
        End Set
    End Property

    Public Property lst_marketing() As List(Of marketing)
        Get
            If _lst_marketing Is Nothing Then _lst_marketing = New List(Of marketing) Else Return _lst_marketing

            _lst_marketing = marketing.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lst_marketing
        End Get
        Set(ByVal value As List(Of marketing))
            _lst_marketing = value
        End Set
    End Property

    Public Property lst_tarjeta() As List(Of tarjeta)
        Get
            If _lst_tarjeta Is Nothing Then _lst_tarjeta = New List(Of tarjeta) Else Return _lst_tarjeta

            _lst_tarjeta = tarjeta.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lst_tarjeta
        End Get
        Set(ByVal value As List(Of tarjeta))
            _lst_tarjeta = value
        End Set
    End Property

    Public Property lstTarjetaPlastico() As List(Of tarjeta_plastico)
        Get
            ' Loaded once with no placeholder list. lstTarjetaPlasticoActivos reads through this
            ' property, so it triggers the load too.
            If _lstTarjetaPlastico Is Nothing Then _lstTarjetaPlastico = tarjeta_plastico.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lstTarjetaPlastico
        End Get
        Set(ByVal value As List(Of tarjeta_plastico))
            _lstTarjetaPlastico = value
        End Set
    End Property

    Public ReadOnly Property lstTarjetaPlasticoActivos As List(Of tarjeta_plastico)
        Get
            ' FindAll returns a new list on each read, holding only plastics whose vVigente is
            ' True. It is never cached, so it always reflects the current cached list.
            Return lstTarjetaPlastico.FindAll(Function(x) x.vVigente = True)
        End Get
    End Property

    Public Property lst_gasto_tipo_tarjeta() As List(Of gasto_tipo)
        Get
            If _lst_gasto_tipo_tarjeta Is Nothing Then _lst_gasto_tipo_tarjeta = New List(Of gasto_tipo) Else Return _lst_gasto_tipo_tarjeta

            ' Kept in its own field, separate from lst_Gasto_tipoTodos, and loaded through
            ' FillListByFilter with a fixed filter text. Clearing one cache does not reload the
            ' other.
            _lst_gasto_tipo_tarjeta = gasto_tipo.FillListByFilter("GASTOS TARJETA", ClsVariablesSesion.Instancia.getConn)

            Return _lst_gasto_tipo_tarjeta
        End Get
        Set(ByVal value As List(Of gasto_tipo))
            _lst_gasto_tipo_tarjeta = value
        End Set
    End Property

    <System.Obsolete("Esta lista esta filtrando por sucursal para eso utilizar lstParametrosSucursal o lstParametros para todas")>
    <EnumRefresh(True)>
    Public Property lst_Parametros() As List(Of parametro)
        Get
            ' Loads every parametro and then keeps only global rows (sucursal_id 0) and rows for
            ' the current branch. The filtered result is what the shared field holds, which
            ' lstParametros later returns as is.
            If _lst_Parametros Is Nothing Then
                _lst_Parametros = New List(Of parametro)
                _lst_Parametros = parametro.FillList(ClsVariablesSesion.Instancia.getConn)
                'Filtro por Sucursal
                _lst_Parametros = _lst_Parametros.Where(Function(p) p.sucursal_id = 0 Or p.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id).ToList
            End If

            Return _lst_Parametros
        End Get
        Set(ByVal value As List(Of parametro))
            _lst_Parametros = value
        End Set
    End Property

    Public Property lstParametrosSucursal() As List(Of parametro)
        Get
            ' When the field is empty, lstParametros first stores the full list in it. Each read
            ' filters that list again, and the filtered result is not stored in the field.

            'Filtro por Sucursal
            Return (lstParametros.Where(Function(p) p.sucursal_id = 0 Or p.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id)).ToList
        End Get
        Set(ByVal value As List(Of parametro))
            ' Writes the shared _lst_Parametros field, so a list assigned here is what
            ' lstParametros and lst_Parametros return, and it is filtered again on each read of
            ' this property.
            _lst_Parametros = value
        End Set
    End Property

    <EnumRefresh(False)>
    Public Property lstParametros() As List(Of parametro)
        Get
            ' If lst_Parametros filled the field first, this returns only
            ' the rows of that branch, not all of them.
            If _lst_Parametros Is Nothing Then _lst_Parametros = New List(Of parametro) Else Return _lst_Parametros

            ' Stores the unfiltered list in the shared field, which lst_Parametros then returns
            ' without filtering by branch.
            _lst_Parametros = parametro.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lst_Parametros
        End Get
        Set(ByVal value As List(Of parametro))
            _lst_Parametros = value
        End Set
    End Property

    Public Property lst_Feriado() As List(Of feriado)
        Get
            If _lst_Feriado Is Nothing Then _lst_Feriado = New List(Of feriado) Else Return _lst_Feriado

            ' Same load-once pattern as the other list properties.
            _lst_Feriado = feriado.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lst_Feriado
        End Get
        Set(ByVal value As List(Of feriado))
            _lst_Feriado = value
        End Set
    End Property

    Public Property lst_Movimiento_Estado() As List(Of movimiento_estado)
        Get
            If _lst_Movimiento_Estado Is Nothing Then _lst_Movimiento_Estado = New List(Of movimiento_estado) Else Return _lst_Movimiento_Estado

            _lst_Movimiento_Estado = movimiento_estado.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lst_Movimiento_Estado
        End Get
        Set(ByVal value As List(Of movimiento_estado))
            _lst_Movimiento_Estado = value
        End Set
    End Property

    Public Property lst_Posnet() As List(Of posnet)
        Get
            If _lst_Posnet Is Nothing Then _lst_Posnet = New List(Of posnet) Else Return _lst_Posnet

            ' Holds the posnet rows of every branch. lst_PosnetSucursal filters this cache on each
            ' read.
            _lst_Posnet = posnet.FillList(ClsVariablesSesion.Instancia.getConn)

            Return _lst_Posnet
        End Get
        Set(ByVal value As List(Of posnet))
            _lst_Posnet = value
        End Set
    End Property

    Public ReadOnly Property lst_PosnetSucursal As List(Of posnet)
        Get
            ' Returns a new list on each read with only the posnet rows for the current
            ' Sucursal.id, read through Instancia. Nothing is cached, so a branch change shows up
            ' on the next read.
            Return Instancia.lst_Posnet.Where(Function(p) p.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id).ToList
        End Get
    End Property
End Class
