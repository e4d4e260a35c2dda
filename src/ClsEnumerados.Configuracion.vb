' Keeps lookup and configuration lists for the session in memory. Nearly every property loads its
' list through the entity's FillList with ClsVariablesSesion.Instancia.getConn on first read and
' keeps it in a private field. Later reads reuse it until a setter swaps it; setting Nothing makes
' the next read query again. A few read-only or derived properties build filtered views from
' another cached list instead of storing one. The parameter properties share one field, so
' whichever getter runs first decides what is cached for both. tienePropiedadFormulario reads a
' per-form flag from the form configuration list.
Imports System.ComponentModel

Partial Public Class ClsEnumerados


    ''' <summary>
    ''' Returns False when no configuration matches nombreForm or the additional value is Nothing or
    ''' empty. Otherwise the text goes through CInt and then to Boolean, so "0" gives False and "1"
    ''' or "5" gives True. Text that CInt cannot convert throws InvalidCastException instead of
    ''' returning False.
    ''' </summary>
    Public Function tienePropiedadFormulario(nombreForm As String, nombrePropiedad As String) As Boolean
		Dim r As Boolean = False
		Dim formConfig As formulario_configuracion = Nothing
		' Exists and Find each scan the list. When several entries share the form name, Find
		' returns the first.
		If lstFormularioConfiguracion.Exists(Function(x) x.formulario = nombreForm) Then
			formConfig = lstFormularioConfiguracion.Find(Function(x) x.formulario = nombreForm)
			If Not String.IsNullOrEmpty(formConfig.getAdicional(nombrePropiedad)) Then
				' getAdicional is called a second time here rather than reusing the checked value.
				' The Integer result is widened to Boolean on assignment, so only zero maps to
				' False.
				r = CInt(formConfig.getAdicional(nombrePropiedad))
			End If
		End If
		Return r
    End Function

    ''' <summary>
    ''' Nothing means not loaded yet. Every lazily filled field below follows the same rule.
    ''' </summary>
    Private _Formularios_Roles As List(Of formulario_rol)


    Public Property Formularios_Roles As List(Of formulario_rol)
        Get
            ' The first read runs the query. Every later read returns the same List instance, so
            ' items a caller adds or removes are seen by all other readers until the setter
            ' replaces the list.
            If _Formularios_Roles Is Nothing Then
                _Formularios_Roles = formulario_rol.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Formularios_Roles
        End Get
        Set(ByVal value As List(Of formulario_rol))
            ' Assigning Nothing here is how a caller forces a reload from the database on the next
            ' read.
            _Formularios_Roles = value
        End Set
    End Property

	Private _lst_RolRestriccion As List(Of rol_restriccion)
	Public Property lst_RolRestriccion As List(Of rol_restriccion)
		Get
			' Restriction headers, lines and sections use three separate fields. Replacing one
			' leaves the other two cached as they were.
			If _lst_RolRestriccion Is Nothing Then
				_lst_RolRestriccion = rol_restriccion.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lst_RolRestriccion

		End Get
		Set(ByVal value As List(Of rol_restriccion))
			_lst_RolRestriccion = value

		End Set
	End Property


	Private _lst_RolRestriccionLinea As List(Of rol_restriccion_linea)
	Public Property lst_RolRestriccionLinea As List(Of rol_restriccion_linea)
		Get
			If _lst_RolRestriccionLinea Is Nothing Then
				_lst_RolRestriccionLinea = rol_restriccion_linea.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lst_RolRestriccionLinea

		End Get
		Set(ByVal value As List(Of rol_restriccion_linea))
			_lst_RolRestriccionLinea = value

		End Set
	End Property

	Private _lst_RolRestriccionSeccion As List(Of rol_restriccion_seccion)
	Public Property lst_RolRestriccionSeccion As List(Of rol_restriccion_seccion)
		Get
			If _lst_RolRestriccionSeccion Is Nothing Then
				_lst_RolRestriccionSeccion = rol_restriccion_seccion.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lst_RolRestriccionSeccion

		End Get
		Set(ByVal value As List(Of rol_restriccion_seccion))
			_lst_RolRestriccionSeccion = value

		End Set
	End Property


	Private _lst_formulario_argumento As List(Of formulario_argumento)
	Public Property lst_formulario_argumento As List(Of formulario_argumento)
		Get
			If _lst_formulario_argumento Is Nothing Then
				' Loaded in full with no filter by form. Callers pick the entries they need from
				' this shared list.
				_lst_formulario_argumento = formulario_argumento.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lst_formulario_argumento

		End Get
		Set(ByVal value As List(Of formulario_argumento))
			_lst_formulario_argumento = value

		End Set
	End Property

	Private _lstProyecto As List(Of proyecto)
	Public Property lstProyecto As List(Of proyecto)
		Get
			If _lstProyecto Is Nothing Then
				_lstProyecto = proyecto.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lstProyecto

		End Get
		Set(ByVal value As List(Of proyecto))
			_lstProyecto = value

		End Set
	End Property

	Private _lstFormularioGrupo As List(Of formulario_grupo)
	Public Property lstFormularioGrupo As List(Of formulario_grupo)
		Get
			If _lstFormularioGrupo Is Nothing Then
				_lstFormularioGrupo = formulario_grupo.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lstFormularioGrupo

		End Get
		Set(ByVal value As List(Of formulario_grupo))
			_lstFormularioGrupo = value

		End Set
	End Property


	Private _lst_estilo_control As List(Of estilo_control)
	Public Property lst_estilo_control As List(Of estilo_control)
		Get
			If _lst_estilo_control Is Nothing Then
				_lst_estilo_control = estilo_control.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lst_estilo_control

		End Get
		Set(ByVal value As List(Of estilo_control))
			_lst_estilo_control = value

		End Set
	End Property

	Private _lst_estilo_propiedad As List(Of estilo_propiedad)
	Public Property lst_estilo_propiedad As List(Of estilo_propiedad)
		Get
			If _lst_estilo_propiedad Is Nothing Then
				_lst_estilo_propiedad = estilo_propiedad.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lst_estilo_propiedad

		End Get
		Set(ByVal value As List(Of estilo_propiedad))
			_lst_estilo_propiedad = value

		End Set
	End Property

	Private _lst_caja_pto_vta As List(Of caja_pto_vta)
	Public Property lst_caja_pto_vta As List(Of caja_pto_vta)
		Get
			If _lst_caja_pto_vta Is Nothing Then
				_lst_caja_pto_vta = caja_pto_vta.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lst_caja_pto_vta

		End Get
		Set(ByVal value As List(Of caja_pto_vta))
			_lst_caja_pto_vta = value

		End Set
	End Property
	Private _lstCaja As List(Of caja)
	Public Property lstCaja As List(Of caja)
		Get
			If _lstCaja Is Nothing Then
				_lstCaja = caja.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lstCaja

		End Get
		Set(ByVal value As List(Of caja))
			_lstCaja = value

		End Set
	End Property
#Region "Hobbies"
	Private _Hobbies As List(Of hobbie)
	''' <summary>
	''' The EnumRefresh argument is read by code outside this class. The False or True passed on
	''' each property is the only difference the attribute makes here.
	''' </summary>
	<EnumRefresh(False)> _
	Public Property Hobbies() As List(Of hobbie)
		Get
			If _Hobbies Is Nothing Then
				_Hobbies = hobbie.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _Hobbies

		End Get
		Set(ByVal value As List(Of hobbie))
			_Hobbies = value
		End Set
	End Property
#End Region
#Region "Material"
	Private _lstMaterial As List(Of material)
	Public Property lstMaterial() As List(Of material)
		Get
			If _lstMaterial Is Nothing Then
				_lstMaterial = material.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lstMaterial

		End Get
		Set(ByVal value As List(Of material))
			_lstMaterial = value

		End Set
	End Property
#End Region
#Region "REGION RUBRO"
	Private _lst_Rubro As List(Of rubro)
	Public Property lst_Rubro() As List(Of rubro)
		Get
			If _lst_Rubro Is Nothing Then
				' ClearNiveles runs after the list is loaded so that any level data kept by rubro
				' is reset against the fresh list. The setter below does the same, including when
				' Nothing is assigned.
				_lst_Rubro = rubro.FillList(ClsVariablesSesion.Instancia.getConn)
				rubro.ClearNiveles()
			End If
			Return _lst_Rubro

		End Get
		Set(ByVal value As List(Of rubro))
			_lst_Rubro = value
			rubro.ClearNiveles()
		End Set
	End Property

	Private _lst_CarritoCategoria As List(Of carrito_categoria)
	Public Property lst_CarritoCategoria() As List(Of carrito_categoria)
		Get
			If _lst_CarritoCategoria Is Nothing Then
				' Same load-then-reset order as lst_Rubro. The setter also resets
				' carrito_categoria levels whenever the list is replaced or cleared.
				_lst_CarritoCategoria = carrito_categoria.FillList(ClsVariablesSesion.Instancia.getConn)
				carrito_categoria.ClearNiveles()
			End If
			Return _lst_CarritoCategoria

		End Get
		Set(ByVal value As List(Of carrito_categoria))
			_lst_CarritoCategoria = value
			carrito_categoria.ClearNiveles()
		End Set
	End Property

	Private _lst_carritoEstadoTipo As List(Of carrito_estado_tipo)
	Public Property lst_CarritoEstadoTipo() As List(Of carrito_estado_tipo)
		Get
			If _lst_carritoEstadoTipo Is Nothing Then
				_lst_carritoEstadoTipo = carrito_estado_tipo.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lst_carritoEstadoTipo

		End Get
		Set(ByVal value As List(Of carrito_estado_tipo))
			_lst_carritoEstadoTipo = value

		End Set
	End Property

	Private _lst_RubroCategoria As List(Of rubro_carrito_categoria)
	Public Property lst_RubroCategoria() As List(Of rubro_carrito_categoria)
		Get
			If _lst_RubroCategoria Is Nothing Then
				' Cached apart from lst_Rubro and lst_CarritoCategoria. Reloading either of those
				' does not reload this link list.
				_lst_RubroCategoria = rubro_carrito_categoria.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lst_RubroCategoria

		End Get
		Set(ByVal value As List(Of rubro_carrito_categoria))
			_lst_RubroCategoria = value

		End Set
	End Property

	Private _lstRubroCodigo As List(Of rubro_codigo)
	Public Property lstRubroCodigo() As List(Of rubro_codigo)
		Get
			If _lstRubroCodigo Is Nothing Then
				_lstRubroCodigo = rubro_codigo.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lstRubroCodigo

		End Get
		Set(ByVal value As List(Of rubro_codigo))
			_lstRubroCodigo = value

		End Set
	End Property
#End Region
#Region "REGION PLAN DE CUENTAS"

	Private _Cuentas As List(Of cuenta)
	Public Property Cuentas() As List(Of cuenta)
		Get
			If _Cuentas Is Nothing Then
				_Cuentas = cuenta.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _Cuentas
		End Get
		Set(ByVal value As List(Of cuenta))
			_Cuentas = value
		End Set
	End Property

    Private _lstAsientos As List(Of asiento)
	Public Property lstAsientos() As List(Of asiento)
		Get
			If _lstAsientos Is Nothing Then
				' Loads every asiento the query returns, not a filtered page. Assigning Nothing is
				' the way to see rows written after the first read.
				_lstAsientos = asiento.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lstAsientos
		End Get
		Set(ByVal value As List(Of asiento))
			_lstAsientos = value
		End Set
	End Property

	Private _lstAsientoLinea As List(Of asiento_linea)
	Public Property lstAsientoLinea() As List(Of asiento_linea)
		Get
			If _lstAsientoLinea Is Nothing Then
				_lstAsientoLinea = asiento_linea.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lstAsientoLinea
		End Get
		Set(ByVal value As List(Of asiento_linea))
			_lstAsientoLinea = value
		End Set
	End Property

#End Region

#Region "REGION MOTIVOS"
	Private _Motivos As List(Of motivo)
	Public Property Motivos() As List(Of motivo)
		Get
			If _Motivos Is Nothing Then
				_Motivos = motivo.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _Motivos
		End Get
		Set(ByVal value As List(Of motivo))
			_Motivos = value
		End Set
	End Property
#End Region

	Private _lst_Moneda As List(Of moneda)
	Public Property lst_Moneda() As List(Of moneda)
		Get
			If _lst_Moneda Is Nothing Then
				_lst_Moneda = moneda.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lst_Moneda

		End Get
		Set(ByVal value As List(Of moneda))
			_lst_Moneda = value

		End Set
	End Property

#Region "REGION FORMA DE PAGO"
	Private _Formas_Pago As List(Of forma_pago)
	Public Property Formas_Pago() As List(Of forma_pago)
		Get
			If _Formas_Pago Is Nothing Then
				_Formas_Pago = forma_pago.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _Formas_Pago
		End Get
		Set(ByVal value As List(Of forma_pago))
			_Formas_Pago = value
		End Set
	End Property

	Private _lstFormasPagoSucursal As List(Of forma_pago_sucursal)
	Public Property lstFormasPagoSucursal() As List(Of forma_pago_sucursal)
		Get
			If _lstFormasPagoSucursal Is Nothing Then
				' Holds rows for all branches. lstFormasPagoSesion narrows them to the session
				' branch.
				_lstFormasPagoSucursal = forma_pago_sucursal.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lstFormasPagoSucursal
		End Get
		Set(ByVal value As List(Of forma_pago_sucursal))
			_lstFormasPagoSucursal = value
		End Set
	End Property

	Private _lstFormasPagoSesion As List(Of forma_pago)
	Public Property lstFormasPagoSesion() As List(Of forma_pago)
		Get
			If _lstFormasPagoSesion Is Nothing Then
				' Goes through Instancia.lstFormasPagoSucursal, so it loads that list first when
				' needed. It keeps rows whose sucursal_id equals the session branch id and maps
				' each to its Forma_pago. Distinct then drops repeats, so a form linked twice to
				' branch 4 appears once. The result is cached, so a later change of
				' ClsVariablesSesion.Instancia.Sucursal is not reflected until this property is
				' set to Nothing.
				_lstFormasPagoSesion = Instancia.lstFormasPagoSucursal.Where(Function(fps) fps.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id).Select(Function(fps) fps.Forma_pago).Distinct().ToList()
			End If
			Return _lstFormasPagoSesion
		End Get
		Set(ByVal value As List(Of forma_pago))
			_lstFormasPagoSesion = value
		End Set
	End Property

#End Region


#Region "REGION CLIENTE CATEGORIA FORMA PAGO"


	Private _lst_ClienteCatFormaPago As List(Of cliente_categoria_forma_pago)
	Public Property lst_ClienteCatFormaPago() As List(Of cliente_categoria_forma_pago)
		Get
			If _lst_ClienteCatFormaPago Is Nothing Then
				_lst_ClienteCatFormaPago = cliente_categoria_forma_pago.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lst_ClienteCatFormaPago

		End Get
		Set(ByVal value As List(Of cliente_categoria_forma_pago))
			_lst_ClienteCatFormaPago = value

		End Set
	End Property


#End Region


#Region " REGION TRABAJO "
	Private _lstTrabajoGrupos As List(Of String)
	<EnumRefresh(False)> _
	Public Property lstTrabajoGrupos() As List(Of String)
		Get
			If _lstTrabajoGrupos Is Nothing Then
				' Holds plain strings from FillListStringGrupos rather than entity rows.
				_lstTrabajoGrupos = trabajo.FillListStringGrupos(ClsVariablesSesion.Instancia.getConn)

			End If
			Return _lstTrabajoGrupos

		End Get
		Set(ByVal value As List(Of String))
			_lstTrabajoGrupos = value

		End Set
	End Property

	Private _lstTrabajoVariacion As List(Of String)
	<EnumRefresh(False)> _
	Public Property lstTrabajoVariacion() As List(Of String)
		Get
			If _lstTrabajoVariacion Is Nothing Then
				' The variation strings come from trabajo_precio, not from trabajo, and are cached
				' in their own field.
				_lstTrabajoVariacion = trabajo_precio.FillListStringVariacion(ClsVariablesSesion.Instancia.getConn)

			End If
			Return _lstTrabajoVariacion

		End Get
		Set(ByVal value As List(Of String))
			_lstTrabajoVariacion = value

		End Set
	End Property

	Private _lstTrabajoFornitura As List(Of trabajo_fornitura)
	<EnumRefresh(False)> _
	Public Property lstTrabajoFornitura() As List(Of trabajo_fornitura)
		Get
			If _lstTrabajoFornitura Is Nothing Then
				_lstTrabajoFornitura = trabajo_fornitura.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lstTrabajoFornitura

		End Get
		Set(ByVal value As List(Of trabajo_fornitura))
			_lstTrabajoFornitura = value

		End Set
	End Property
#End Region

#Region "REGION TAREA TIPO FINALIZACION"


	Private _Tarea_Finalizaciones As List(Of tarea_finalizacion)
	Public Property Tarea_Finalizaciones() As List(Of tarea_finalizacion)
		Get
			If _Tarea_Finalizaciones Is Nothing Then
				_Tarea_Finalizaciones = tarea_finalizacion.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _Tarea_Finalizaciones
		End Get
		Set(ByVal value As List(Of tarea_finalizacion))
			_Tarea_Finalizaciones = value
		End Set
	End Property

#End Region

	''' <summary>
	''' Despite its name, this field backs lst_Gasto_tipoTodos. lst_Gasto_tipo itself stores
	''' nothing.
	''' </summary>
	Private _lst_Gasto_tipo As List(Of gasto_tipo)
	Public ReadOnly Property lst_Gasto_tipo() As List(Of gasto_tipo)
		Get
			' Builds a new list on every read from the full cached list, keeping entries whose
			' baja is False. Adding to or removing from the returned list does not change the
			' cache.
			Return lst_Gasto_tipoTodos.FindAll(Function(x) Not x.baja).ToList
		End Get
	
	End Property

	''' <summary>
	''' The full list, including entries with baja set. Replacing it also changes what
	''' lst_Gasto_tipo returns on its next read.
	''' </summary>
	Public Property lst_Gasto_tipoTodos() As List(Of gasto_tipo)
		Get
			If _lst_Gasto_tipo Is Nothing Then
				_lst_Gasto_tipo = gasto_tipo.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lst_Gasto_tipo

		End Get
		Set(ByVal value As List(Of gasto_tipo))
			_lst_Gasto_tipo = value

		End Set
	End Property

#Region "REGION MÓDULO MARKETING"
	Private _lst_marketing As List(Of marketing)
	Public Property lst_marketing As List(Of marketing)
		Get
			If _lst_marketing Is Nothing Then
				_lst_marketing = marketing.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lst_marketing
		End Get
		Set(ByVal value As List(Of marketing))
			_lst_marketing = value
		End Set
	End Property


#End Region

#Region "REGION GASTOS"
	Private _lst_tarjeta As List(Of tarjeta)
	Public Property lst_tarjeta() As List(Of tarjeta)
		Get
			If _lst_tarjeta Is Nothing Then
				_lst_tarjeta = tarjeta.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lst_tarjeta

		End Get
		Set(ByVal value As List(Of tarjeta))
			_lst_tarjeta = value

		End Set
	End Property

	Private _lstTarjetaPlastico As List(Of tarjeta_plastico)
	Public Property lstTarjetaPlastico() As List(Of tarjeta_plastico)
		Get
			If _lstTarjetaPlastico Is Nothing Then
				_lstTarjetaPlastico = tarjeta_plastico.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lstTarjetaPlastico

		End Get
		Set(ByVal value As List(Of tarjeta_plastico))
			_lstTarjetaPlastico = value

		End Set
	End Property

	Public ReadOnly Property lstTarjetaPlasticoActivos As List(Of tarjeta_plastico)
		Get
			' A fresh list on every read holding the cached plastics whose vVigente is True. It
			' loads lstTarjetaPlastico first if needed.
			Return lstTarjetaPlastico.FindAll(Function(x) x.vVigente)
		End Get
	End Property

	Private _lst_gasto_tipo_tarjeta As List(Of gasto_tipo)
	Public Property lst_gasto_tipo_tarjeta() As List(Of gasto_tipo)
		Get
			If _lst_gasto_tipo_tarjeta Is Nothing Then
				' A separate query and a separate cache from lst_Gasto_tipoTodos. Setting one of
				' the two to Nothing does not reload the other.
				_lst_gasto_tipo_tarjeta = gasto_tipo.FillListByFilter("GASTOS TARJETA", ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lst_gasto_tipo_tarjeta
		End Get
		Set(ByVal value As List(Of gasto_tipo))
			_lst_gasto_tipo_tarjeta = value

		End Set
	End Property

#End Region

#Region "REGION Parametro"

	''' <summary>
	''' Shared by lst_Parametros, lstParametros and the lstParametrosSucursal setter.
	''' </summary>
	Private _lst_Parametros As List(Of parametro)

	''' <summary>
	''' The Obsolete attribute makes the compiler warn at each use of this property.
	''' </summary>
	<EnumRefresh(True), Obsolete("Esta lista esta filtrando por sucursal para eso utilizar lstParametrosSucursal o lstParametros para todas")> _
	Public Property lst_Parametros() As List(Of parametro)
		Get
			If _lst_Parametros Is Nothing Then
				' Keeps rows with sucursal_id 0 or the session branch. With branch 3, rows for 0
				' and 3 stay and a row for 5 is dropped. If this getter fills the shared field
				' first, lstParametros then returns the same filtered list instead of all rows.
				_lst_Parametros = parametro.FillList(ClsVariablesSesion.Instancia.getConn).Where(Function(p) p.sucursal_id = 0 Or p.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id).ToList()
			End If
			Return _lst_Parametros

		End Get
		Set(ByVal value As List(Of parametro))
			_lst_Parametros = value

		End Set
	End Property

	''' <summary>
	''' Filters lstParametros again on each read and stores nothing. lst_Parametros and lstParametros
	''' share the _lst_Parametros field, which this setter writes too, so whichever of those two
	''' getters runs first decides what both return.
	''' </summary>
	Public Property lstParametrosSucursal As List(Of parametro)
		Get
			Return lstParametros.Where(Function(p) p.sucursal_id = 0 Or p.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id).ToList()

		End Get
		Set(ByVal value As List(Of parametro))
			' Stores the value in the shared field, so lstParametros returns it as given. This
			' getter then filters it on each read.
			_lst_Parametros = value

		End Set
	End Property

	<EnumRefresh(False)> _
	Public Property lstParametros() As List(Of parametro)
		Get
			' If this getter fills the shared field first, lst_Parametros returns every branch's
			' rows, because its own filter only runs when the field is Nothing.
			If _lst_Parametros Is Nothing Then
				_lst_Parametros = parametro.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lst_Parametros

		End Get
		Set(ByVal value As List(Of parametro))
			_lst_Parametros = value

		End Set
	End Property

#End Region

#Region "REGION FERIADO"

	Private _lst_Feriado As List(Of feriado)
	Public Property lst_Feriado() As List(Of feriado)
		Get
			If _lst_Feriado Is Nothing Then
				' Loaded once per session and reused for every lookup until replaced.
				_lst_Feriado = feriado.FillList(ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lst_Feriado

		End Get
		Set(ByVal value As List(Of feriado))
			_lst_Feriado = value

		End Set
	End Property

#End Region

End Class
