Imports modFunciones
Imports System.Data
Imports MySql.Data.MySqlClient
Partial Public Class ClsEnumerados

    ''' <summary>
    ''' Every list property in this class loads its table on the first read and keeps it in the
    ''' backing field; later reads return that same list without querying again. There is no expiry,
    ''' so database changes made after the first read are not seen until the field is replaced or
    ''' cleared through the setter.
    ''' </summary>
    Private _lst_Movimiento_Estado As List(Of movimiento_estado)
    ''' <summary>
    ''' Each property below keeps its list in an instance field of its own. The getter and setter
    ''' share only that field, so replacing or clearing one list leaves every other cached list in
    ''' this class as it was.
    ''' </summary>
    Public Property lst_Movimiento_Estado() As List(Of movimiento_estado)
        Get
            ' The test is on Nothing, not on Count. An empty list from FillList is cached like any
            ' other and the table is not queried again. Only a Nothing result leaves the field
            ' unset, so the next read queries once more.
            If _lst_Movimiento_Estado Is Nothing Then
                ' If FillList throws, the field stays Nothing and the next read tries the load
                ' again. Every cached list below works the same way.
                _lst_Movimiento_Estado = movimiento_estado.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            ' The caller receives the cached list itself, not a copy. Adding, removing or
            ' reordering items through this reference changes what every later reader of
            ' lst_Movimiento_Estado sees, while the database stays untouched.
            Return _lst_Movimiento_Estado
        End Get
        Set(value As List(Of movimiento_estado))
            ' Assigning Nothing makes the next read go back to the database. Any other value is
            ' returned as is from then on. All setters in this class behave this way.
            _lst_Movimiento_Estado = value
        End Set
    End Property


    Private _lst_Posnet As List(Of posnet)
    ''' <summary>
    ''' Holds every posnet the query returns, across all branches. The branch and company views
    ''' filter it on each read. Example: with posnets whose sucursal_id is 1, 1 and 2 and a
    ''' Sucursal.id of 1, lst_PosnetSucursal returns two items without a new query.
    ''' </summary>
    Public Property lst_Posnet() As List(Of posnet)
        Get
            ' The session's getConn value is read only here, at the first load. If the session's
            ' connection changes later, this list keeps the rows loaded through the first one
            ' until the property is set to Nothing.
            If _lst_Posnet Is Nothing Then
                _lst_Posnet = posnet.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_Posnet
        End Get
        Set(value As List(Of posnet))
            ' lst_PosnetSucursal and lst_PosnetEmpresa store no result of their own and filter
            ' lst_Posnet as reached through Instancia. A list assigned here therefore shows up in
            ' both on their next read, when Instancia is this object.
            _lst_Posnet = value
        End Set
    End Property
    ''' <summary>
    ''' Computed on every read from the cached lst_Posnet, so it follows the current Sucursal
    ''' without a reload. The result is a new list: adding to or removing from it does not change
    ''' the cache.
    ''' </summary>
    Public ReadOnly Property lst_PosnetSucursal As List(Of posnet)
        Get
            ' A branch must already be selected. If ClsVariablesSesion.Instancia.Sucursal is
            ' Nothing, reading .id throws.
            Return Instancia.lst_Posnet.Where(Function(p) p.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id).ToList()
        End Get
    End Property
    ''' <summary>
    ''' Company filter, computed on every read. A posnet counts for the company only through its
    ''' branch, so posnets whose sucursal_id matches no entry in lst_Sucursal are left out.
    ''' </summary>
    Public ReadOnly Property lst_PosnetEmpresa As List(Of posnet)
        Get
            ' This is an inner join. If lst_Sucursal held two entries with the same id, each
            ' matching posnet would appear twice. Empresa must be set before this is read.
            Return (From p In Instancia.lst_Posnet Join s In Instancia.lst_Sucursal On p.sucursal_id Equals s.id
                    Where s.empresa_id = ClsVariablesSesion.Instancia.Empresa.id
                    Select p).ToList()
        End Get
    End Property


    Private _lst_Banco As List(Of banco)
    ''' <summary>
    ''' Example: if FillList returns banks A with orden 3, B with orden 1 and C with orden 3, the
    ''' cache holds B, A, C. A stays ahead of C because it came first.
    ''' </summary>
    Public Property lst_Banco() As List(Of banco)
        Get
            If _lst_Banco Is Nothing Then
                ' Sorted by orden only when loaded. OrderBy is stable, so banks with equal orden
                ' keep the order FillList returned.
                _lst_Banco = banco.FillList(ClsVariablesSesion.Instancia.getConn).OrderBy(Function(b) b.orden).ToList()
            End If
            ' The list returned is the sorted copy made by ToList, not the list FillList produced.
            ' Items a caller appends to it go at the end, whatever their orden.
            Return _lst_Banco
        End Get
        Set(value As List(Of banco))
            ' A list assigned here is stored as given and is not re-sorted by orden.
            _lst_Banco = value
        End Set
    End Property
    Private _lst_Fiscal As List(Of fiscal)
    ''' <summary>
    ''' Plain cache of fiscal rows with no filter or sort. FillList runs on the first read, and its
    ''' list is returned unchanged from then on.
    ''' </summary>
    Public Property lst_Fiscal() As List(Of fiscal)
        Get
            If _lst_Fiscal Is Nothing Then
                _lst_Fiscal = fiscal.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_Fiscal
        End Get
        Set(value As List(Of fiscal))
            _lst_Fiscal = value
        End Set
    End Property
    ''' <summary>
    ''' Loads the same banco_sucursal_cuenta rows as lst_banco_sucursal_cuenta, but into its own
    ''' cache. Replacing or clearing one of the two leaves the other unchanged.
    ''' </summary>
    Private _lst_CuentasBancarias As List(Of banco_sucursal_cuenta)
    ''' <summary>
    ''' Because this cache and lst_banco_sucursal_cuenta are separate objects, an account added here
    ''' does not appear in lstBancoSucursalCuentaActivas. Setting this property to Nothing also
    ''' leaves the active-account view on the rows it already holds.
    ''' </summary>
    Public Property lst_CuentasBancarias() As List(Of banco_sucursal_cuenta)
        Get
            If _lst_CuentasBancarias Is Nothing Then
                _lst_CuentasBancarias = banco_sucursal_cuenta.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_CuentasBancarias
        End Get
        Set(value As List(Of banco_sucursal_cuenta))
            _lst_CuentasBancarias = value
        End Set
    End Property

    Private _lst_banco_sucursal As List(Of banco_sucursal)
    ''' <summary>
    ''' Plain cache of banco_sucursal rows. Neither lst_Banco nor the two banco_sucursal_cuenta
    ''' caches are tied to it, so each of them reloads only when it is itself set to Nothing.
    ''' </summary>
    Public Property lst_banco_sucursal() As List(Of banco_sucursal)
        Get
            If _lst_banco_sucursal Is Nothing Then
                _lst_banco_sucursal = banco_sucursal.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_banco_sucursal
        End Get
        Set(value As List(Of banco_sucursal))
            _lst_banco_sucursal = value
        End Set
    End Property

    Private _lst_tarjeta_cobro As List(Of tarjeta_cobro)
    ''' <summary>
    ''' The tarjeta_* lists from here down to lstTarjetaBanco are loaded independently. A first read
    ''' queries only its own table, and clearing one does not refresh any of the others.
    ''' </summary>
    Public Property lst_tarjeta_cobro() As List(Of tarjeta_cobro)
        Get
            If _lst_tarjeta_cobro Is Nothing Then
                _lst_tarjeta_cobro = tarjeta_cobro.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_tarjeta_cobro
        End Get
        Set(value As List(Of tarjeta_cobro))
            _lst_tarjeta_cobro = value
        End Set
    End Property

    Private _lst_tarjeta_cuenta As List(Of tarjeta_cuenta)
    ''' <summary>
    ''' Plain cache of tarjeta_cuenta rows, loaded once through FillList with the session connection
    ''' and returned as the same list on every later read.
    ''' </summary>
    Public Property lst_tarjeta_cuenta() As List(Of tarjeta_cuenta)
        Get
            If _lst_tarjeta_cuenta Is Nothing Then
                _lst_tarjeta_cuenta = tarjeta_cuenta.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_tarjeta_cuenta
        End Get
        Set(value As List(Of tarjeta_cuenta))
            _lst_tarjeta_cuenta = value
        End Set
    End Property

    Private _lst_tarjetas_promociones As List(Of tarjeta_promocion)
    ''' <summary>
    ''' The field is _lst_tarjetas_promociones but the element type is tarjeta_promocion. The list
    ''' holds whatever tarjeta_promocion.FillList returns, without any filter.
    ''' </summary>
    Public Property lst_tarjetas_promociones() As List(Of tarjeta_promocion)
        Get
            If _lst_tarjetas_promociones Is Nothing Then
                _lst_tarjetas_promociones = tarjeta_promocion.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_tarjetas_promociones
        End Get
        Set(value As List(Of tarjeta_promocion))
            _lst_tarjetas_promociones = value
        End Set
    End Property


    Private _lst_tarjeta_empresa_banco As List(Of tarjeta_empresa_banco)
    ''' <summary>
    ''' Plain cache of tarjeta_empresa_banco rows. No company filter is applied here, although the
    ''' session's Empresa is used elsewhere in this class.
    ''' </summary>
    Public Property lst_tarjeta_empresa_banco() As List(Of tarjeta_empresa_banco)
        Get
            If _lst_tarjeta_empresa_banco Is Nothing Then
                _lst_tarjeta_empresa_banco = tarjeta_empresa_banco.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_tarjeta_empresa_banco
        End Get
        Set(value As List(Of tarjeta_empresa_banco))
            _lst_tarjeta_empresa_banco = value
        End Set
    End Property
    ''' <summary>
    ''' The backing field is spelled _lst_targeta_banco while the property is lstTarjetaBanco. Code
    ''' in this class that clears the cache through the field must use the field's spelling as
    ''' written here.
    ''' </summary>
    Private _lst_targeta_banco As List(Of tarjeta_banco)
    Public Property lstTarjetaBanco() As List(Of tarjeta_banco)
        Get
            If _lst_targeta_banco Is Nothing Then
                _lst_targeta_banco = tarjeta_banco.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_targeta_banco
        End Get
        Set(value As List(Of tarjeta_banco))
            _lst_targeta_banco = value
        End Set
    End Property
    ''' <summary>
    ''' Second, independent cache of banco_sucursal_cuenta. lstBancoSucursalCuentaActivas reads from
    ''' this one, not from lst_CuentasBancarias.
    ''' </summary>
    Private _lst_banco_sucursal_cuenta As List(Of banco_sucursal_cuenta)
    ''' <summary>
    ''' Runs the same FillList call as lst_CuentasBancarias but stores the result in a second list
    ''' object. The two can hold different rows once either has been reloaded or replaced.
    ''' </summary>
    Public Property lst_banco_sucursal_cuenta() As List(Of banco_sucursal_cuenta)
        Get
            ' Example for lstBancoSucursalCuentaActivas with Empresa.id 5: an account with
            ' empresa_id 5 and the exact baja text of the filter is returned. One with empresa_id
            ' 5 and any other baja, or with empresa_id 6, is left out.
            If _lst_banco_sucursal_cuenta Is Nothing Then
                _lst_banco_sucursal_cuenta = banco_sucursal_cuenta.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_banco_sucursal_cuenta
        End Get
        Set(value As List(Of banco_sucursal_cuenta))
            ' Whatever is assigned here is what lstBancoSucursalCuentaActivas filters on its next
            ' read. Setting Nothing makes that property trigger a fresh FillList through this
            ' getter.
            _lst_banco_sucursal_cuenta = value
        End Set
    End Property
    ''' <summary>
    ''' Computed on every read, so it follows the current Empresa. Only accounts whose baja equals
    ''' the exact value in the filter count as active. Any other baja value excludes the account.
    ''' </summary>
    Public ReadOnly Property lstBancoSucursalCuentaActivas As List(Of banco_sucursal_cuenta)
        Get
            ' FindAll returns a new list, so changes to the result do not reach the cache. Empresa
            ' must be set, or reading .id throws.
            Return lst_banco_sucursal_cuenta.FindAll(Function(x) x.empresa_id = ClsVariablesSesion.Instancia.Empresa.id And x.baja = "1900-01-01 00:00:00")
        End Get
    End Property

    Private _lstFornituras As List(Of fornitura)
    ''' <summary>
    ''' Plain cache of fornitura rows. FillList is called on the first read only, and its list is
    ''' kept as returned, with no sort or filter.
    ''' </summary>
    Public Property lstFornituras() As List(Of fornitura)
        Get
            If _lstFornituras Is Nothing Then
                _lstFornituras = fornitura.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstFornituras
        End Get
        Set(value As List(Of fornitura))
            _lstFornituras = value
        End Set
    End Property

    Private _lstIngresoTipo As List(Of ingreso_tipo)
    ''' <summary>
    ''' lstIngresoTipo and lstGastoTipo below are separate caches of different types. Each follows
    ''' the load-once rule, with no filter.
    ''' </summary>
    Public Property lstIngresoTipo() As List(Of ingreso_tipo)
        Get
            If _lstIngresoTipo Is Nothing Then
                _lstIngresoTipo = ingreso_tipo.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstIngresoTipo
        End Get
        Set(value As List(Of ingreso_tipo))
            _lstIngresoTipo = value
        End Set
    End Property

    Private _lstGastoTipo As List(Of gasto_tipo)
    Public Property lstGastoTipo() As List(Of gasto_tipo)
        Get
            If _lstGastoTipo Is Nothing Then
                _lstGastoTipo = gasto_tipo.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstGastoTipo
        End Get
        Set(value As List(Of gasto_tipo))
            _lstGastoTipo = value
        End Set
    End Property

    Private _lst_error_stock As List(Of error_stock)
    ''' <summary>
    ''' Plain cache of error_stock rows. Like the others, it does not see rows written to the table
    ''' after the first read until it is set to Nothing.
    ''' </summary>
    Public Property lst_error_stock() As List(Of error_stock)
        Get
            If _lst_error_stock Is Nothing Then
                _lst_error_stock = error_stock.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_error_stock
        End Get
        Set(value As List(Of error_stock))
            _lst_error_stock = value
        End Set
    End Property

    Private _lst_tarjeta_percepcion As List(Of tarjeta_percepcion)
    ''' <summary>
    ''' Plain cache of tarjeta_percepcion rows. It is loaded independently of the other tarjeta_*
    ''' lists above.
    ''' </summary>
    Public Property lst_tarjeta_percepcion() As List(Of tarjeta_percepcion)
        Get
            If _lst_tarjeta_percepcion Is Nothing Then
                _lst_tarjeta_percepcion = tarjeta_percepcion.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_tarjeta_percepcion
        End Get
        Set(value As List(Of tarjeta_percepcion))
            _lst_tarjeta_percepcion = value
        End Set
    End Property

    Private _lstMonedaHistorico As List(Of moneda_historico)
    ''' <summary>
    ''' The history is read once and never refreshed by this class. Entries added to the table after
    ''' the first read are missing from this list until the property is assigned Nothing.
    ''' </summary>
    Public Property lstMonedaHistorico() As List(Of moneda_historico)
        Get
            If _lstMonedaHistorico Is Nothing Then
                _lstMonedaHistorico = moneda_historico.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstMonedaHistorico
        End Get
        Set(value As List(Of moneda_historico))
            _lstMonedaHistorico = value
        End Set
    End Property

    Private _lst_autorizacion As List(Of autorizacion)
    ''' <summary>
    ''' Plain cache of autorizacion rows, loaded with FillList on the first read and returned as the
    ''' same list afterwards.
    ''' </summary>
    Public Property lst_autorizacion() As List(Of autorizacion)
        Get
            If _lst_autorizacion Is Nothing Then
                _lst_autorizacion = autorizacion.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_autorizacion
        End Get
        Set(value As List(Of autorizacion))
            _lst_autorizacion = value
        End Set
    End Property

    Private _lstMenuPlato As List(Of menu_plato)
    ''' <summary>
    ''' lstMenuPlato and lstMenu are separate caches. Reading one does not load the other, so code
    ''' that uses both causes two queries on first use.
    ''' </summary>
    Public Property lstMenuPlato() As List(Of menu_plato)
        Get
            If _lstMenuPlato Is Nothing Then
                _lstMenuPlato = menu_plato.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstMenuPlato
        End Get
        Set(value As List(Of menu_plato))
            _lstMenuPlato = value
        End Set
    End Property
    Private _lstMenu As List(Of menu)
    ''' <summary>
    ''' Plain cache of menu rows. It is unrelated to lstPlato further down, which loads plato rows
    ''' into its own list.
    ''' </summary>
    Public Property lstMenu() As List(Of menu)
        Get
            If _lstMenu Is Nothing Then
                _lstMenu = menu.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstMenu
        End Get
        Set(value As List(Of menu))
            _lstMenu = value
        End Set
    End Property


    Private _lst_planes_financiacion As List(Of planes_financiacion)
    ''' <summary>
    ''' The field is _lst_planes_financiacion and the property lst_PlanesFinanciacion. Search for
    ''' both names when tracing where this cache is cleared or replaced.
    ''' </summary>
    Public Property lst_PlanesFinanciacion() As List(Of planes_financiacion)
        Get
            If _lst_planes_financiacion Is Nothing Then
                _lst_planes_financiacion = planes_financiacion.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_planes_financiacion
        End Get
        Set(value As List(Of planes_financiacion))
            _lst_planes_financiacion = value
        End Set
    End Property


    Private _lst_tarjeta_comercio As List(Of tarjeta_comercio)
    ''' <summary>
    ''' Plain cache of tarjeta_comercio rows. It is separate from lst_tarjeta_comercio_posnet below
    ''' and from lst_Posnet, and none of them loads the others.
    ''' </summary>
    Public Property lst_tarjeta_comercio() As List(Of tarjeta_comercio)
        Get
            If _lst_tarjeta_comercio Is Nothing Then
                _lst_tarjeta_comercio = tarjeta_comercio.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_tarjeta_comercio
        End Get
        Set(value As List(Of tarjeta_comercio))
            _lst_tarjeta_comercio = value
        End Set
    End Property

    Private _lst_tarjeta_comercio_posnet As List(Of tarjeta_comercio_posnet)
    ''' <summary>
    ''' Plain cache of tarjeta_comercio_posnet rows. Unlike lst_PosnetSucursal, it applies no branch
    ''' filter, so it holds entries for every branch.
    ''' </summary>
    Public Property lst_tarjeta_comercio_posnet() As List(Of tarjeta_comercio_posnet)
        Get
            If _lst_tarjeta_comercio_posnet Is Nothing Then
                _lst_tarjeta_comercio_posnet = tarjeta_comercio_posnet.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_tarjeta_comercio_posnet
        End Get
        Set(value As List(Of tarjeta_comercio_posnet))
            _lst_tarjeta_comercio_posnet = value
        End Set
    End Property

    Private _lstCombo As List(Of combo)
    ''' <summary>
    ''' Plain cache of combo rows, loaded once with FillList and returned unchanged.
    ''' </summary>
    Public Property lstCombo() As List(Of combo)
        Get
            If _lstCombo Is Nothing Then
                _lstCombo = combo.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstCombo
        End Get
        Set(value As List(Of combo))
            _lstCombo = value
        End Set
    End Property

    Private _lstRetencion As List(Of retencion)
    ''' <summary>
    ''' Plain cache of retencion rows. No company or branch filter is applied at load or on read.
    ''' </summary>
    Public Property lstRetencion() As List(Of retencion)
        Get
            If _lstRetencion Is Nothing Then
                _lstRetencion = retencion.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstRetencion
        End Get
        Set(value As List(Of retencion))
            _lstRetencion = value
        End Set
    End Property

    Private _lst_credDebTipo As List(Of cred_deb_tipo)
    ''' <summary>
    ''' Plain cache of cred_deb_tipo rows, loaded on the first read and kept until the property is
    ''' assigned Nothing.
    ''' </summary>
    Public Property lst_credDebTipo() As List(Of cred_deb_tipo)
        Get
            If _lst_credDebTipo Is Nothing Then
                _lst_credDebTipo = cred_deb_tipo.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_credDebTipo
        End Get
        Set(value As List(Of cred_deb_tipo))
            _lst_credDebTipo = value
        End Set
    End Property


    ''' <summary>
    ''' The cache holds the active points of sale of every branch. The branch filter runs on each
    ''' read, so switching Sucursal needs no reload.
    ''' </summary>
    Private _lstPtoVtaSucursal As List(Of pto_vta)
    ''' <summary>
    ''' Example: the cache holds active points of sale for branches 1 and 2. With Sucursal.id 2,
    ''' only branch 2's are returned. After switching to branch 1, branch 1's are returned from the
    ''' same cache. Assigning the result of this getter back to the property replaces the all-branch
    ''' cache with one branch's items.
    ''' </summary>
    Public Property lstPtoVtaSucursal() As List(Of pto_vta)
        Get
            ' Sucursal is read on every call of this getter, not only at load time. Reading with
            ' no branch selected throws even after the cache has been filled.
            If _lstPtoVtaSucursal Is Nothing Then
                ' FillActivos, not FillList. Points of sale that FillActivos leaves out never
                ' reach this list. lstPtoVta loads them separately with FillList.
                _lstPtoVtaSucursal = pto_vta.FillActivos(ClsVariablesSesion.Instancia.getConn)
            End If
            ' The caller gets a new filtered list. Items added to it are not stored in the cache.
            Return _lstPtoVtaSucursal.FindAll(Function(x) x.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id)
        End Get
        Set(value As List(Of pto_vta))
            ' Expects the unfiltered, all-branch list. The getter applies the current branch
            ' filter to whatever is assigned here.
            _lstPtoVtaSucursal = value
        End Set
    End Property

    Private _lstPtoVta As List(Of pto_vta)
    ''' <summary>
    ''' Separate cache loaded with FillList, so it can include points of sale that lstPtoVtaSucursal
    ''' never holds. Clearing lstPtoVtaSucursal does not reload this list, and the reverse is also
    ''' true.
    ''' </summary>
    Public Property lstPtoVta() As List(Of pto_vta)
        Get
            If _lstPtoVta Is Nothing Then
                _lstPtoVta = pto_vta.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstPtoVta
        End Get
        Set(value As List(Of pto_vta))
            _lstPtoVta = value
        End Set
    End Property

    Private _lstZonaTodas As List(Of zona)
    ''' <summary>
    ''' Keeps every zone FillList returns, including those with vEsBaja True. It is never filtered
    ''' by this class.
    ''' </summary>
    Public Property lstZonaTodas() As List(Of zona)
        Get
            If _lstZonaTodas Is Nothing Then
                _lstZonaTodas = zona.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstZonaTodas
        End Get
        Set(value As List(Of zona))
            _lstZonaTodas = value
        End Set
    End Property
    ''' <summary>
    ''' Separate cache from lstZonaTodas, loaded by its own query. Clearing one does not refresh the
    ''' other.
    ''' </summary>
    Private _lstZona As List(Of zona)
    Public Property lstZona() As List(Of zona)
        Get
            ' Example: if the load returns zones A with vEsBaja False, B with vEsBaja True and C
            ' with vEsBaja False, the cache holds A and C. Marking A as baja later does not remove
            ' it until this property is set to Nothing.
            If _lstZona Is Nothing Then
                ' Zones with vEsBaja = True are dropped once, at load time. A list assigned
                ' through the setter is not filtered again.
                _lstZona = zona.FillList(ClsVariablesSesion.Instancia.getConn).FindAll(Function(x) x.vEsBaja = False)
            End If
            Return _lstZona
        End Get
        Set(value As List(Of zona))
            _lstZona = value
        End Set
    End Property

    Private _lstServicio As List(Of servicio)
    ''' <summary>
    ''' Plain cache of servicio rows. It is separate from lstHabitacionServicio below and from
    ''' lstComisionServicio, and none of them loads the others.
    ''' </summary>
    Public Property lstServicio() As List(Of servicio)
        Get
            If _lstServicio Is Nothing Then
                _lstServicio = servicio.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstServicio
        End Get
        Set(value As List(Of servicio))
            _lstServicio = value
        End Set
    End Property
    Private _lstHabitacionServicio As List(Of habitacion_servicio)
    ''' <summary>
    ''' Plain cache of habitacion_servicio rows, loaded for all branches. Unlike
    ''' lstHabitacionesSucursal, no branch filter is applied.
    ''' </summary>
    Public Property lstHabitacionServicio() As List(Of habitacion_servicio)
        Get
            If _lstHabitacionServicio Is Nothing Then
                _lstHabitacionServicio = habitacion_servicio.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstHabitacionServicio
        End Get
        Set(value As List(Of habitacion_servicio))
            _lstHabitacionServicio = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike lstPtoVtaSucursal, the branch filter is applied at load time. After the first read,
    ''' switching Sucursal still returns the rooms of the branch that was current then, until this
    ''' property is set to Nothing.
    ''' </summary>
    Private _lstHabitacionSucursal As List(Of habitacion)
    Public Property lstHabitacionesSucursal() As List(Of habitacion)
        Get
            ' Example: on a first read with Sucursal.id 3, branch 3's rooms are cached. Later
            ' reads with Sucursal.id 4 still return branch 3's rooms. Assigning Nothing makes the
            ' next read query with the branch current at that moment.
            If _lstHabitacionSucursal Is Nothing Then
                ' Sucursal must be set before the first read, or reading .id throws.
                _lstHabitacionSucursal = habitacion.FillListBySucursal(ClsVariablesSesion.Instancia.Sucursal.id, ClsVariablesSesion.Instancia.getConn, False)
            End If
            ' Returns the cached list itself. Unlike lstPtoVtaSucursal, changes a caller makes to
            ' the result reach the cache.
            Return _lstHabitacionSucursal
        End Get
        Set(value As List(Of habitacion))
            _lstHabitacionSucursal = value
        End Set
    End Property

    Private _lstAyudaEconomicaTipo As List(Of ayuda_economica_tipo)
    ''' <summary>
    ''' Plain cache of ayuda_economica_tipo rows, loaded once and returned as the same list on later
    ''' reads.
    ''' </summary>
    Public Property lstAyudaEconomicaTipo() As List(Of ayuda_economica_tipo)
        Get
            If _lstAyudaEconomicaTipo Is Nothing Then
                _lstAyudaEconomicaTipo = ayuda_economica_tipo.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstAyudaEconomicaTipo
        End Get
        Set(value As List(Of ayuda_economica_tipo))
            _lstAyudaEconomicaTipo = value
        End Set
    End Property

    Private _lstVehiculo As List(Of vehiculo)
    ''' <summary>
    ''' Full vehicle list from FillList, with no pertenece filter. It does not reuse, or get
    ''' refreshed by, the two filtered vehicle caches below.
    ''' </summary>
    Public Property lstVehiculo() As List(Of vehiculo)
        Get
            If _lstVehiculo Is Nothing Then
                _lstVehiculo = vehiculo.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstVehiculo
        End Get
        Set(value As List(Of vehiculo))
            _lstVehiculo = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded by its own query and held apart from lstVehiculo and lstVehiculoPertenecePropio.
    ''' Clearing lstVehiculo does not refresh this list.
    ''' </summary>
    Private _lstVehiculoPerteneceCliente As List(Of vehiculo)
    Public Property lstVehiculoPerteneceCliente() As List(Of vehiculo)
        Get
            If _lstVehiculoPerteneceCliente Is Nothing Then
                ' The "CLIENTE" value must match what FillListByPertenece filters on. Changing the
                ' text changes which vehicles are returned.
                _lstVehiculoPerteneceCliente = vehiculo.FillListByPertenece(ClsVariablesSesion.Instancia.getConn, "CLIENTE")
            End If
            Return _lstVehiculoPerteneceCliente
        End Get
        Set(value As List(Of vehiculo))
            _lstVehiculoPerteneceCliente = value
        End Set
    End Property

    ''' <summary>
    ''' Own cache, filtered by "PROPIO" at load time. It is independent of lstVehiculo and
    ''' lstVehiculoPerteneceCliente in the same way.
    ''' </summary>
    Private _lstVehiculoPertenecePropio As List(Of vehiculo)
    Public Property lstVehiculoPertenecePropio() As List(Of vehiculo)
        Get
            If _lstVehiculoPertenecePropio Is Nothing Then
                ' Setting lstVehiculoPerteneceCliente to Nothing does not clear this list. Each of
                ' the three vehicle caches must be cleared on its own to pick up changes.
                _lstVehiculoPertenecePropio = vehiculo.FillListByPertenece(ClsVariablesSesion.Instancia.getConn, "PROPIO")
            End If
            Return _lstVehiculoPertenecePropio
        End Get
        Set(value As List(Of vehiculo))
            _lstVehiculoPertenecePropio = value
        End Set
    End Property

    Private _lstCondicionIva As List(Of condicion_iva)
    Public Property lstCondicionIva() As List(Of condicion_iva)
        Get
            ' The single-line If from here on behaves the same as the block form used above: the
            ' load runs only while the field is Nothing.
            If _lstCondicionIva Is Nothing Then _lstCondicionIva = condicion_iva.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstCondicionIva
        End Get
        Set(value As List(Of condicion_iva))
            _lstCondicionIva = value
        End Set
    End Property

    Private _lstCentroCostos As List(Of centro_costo)
    ''' <summary>
    ''' Plain cache of centro_costo rows, loaded once through FillList with no filter.
    ''' </summary>
    Public Property lstCentroCostos() As List(Of centro_costo)
        Get
            If _lstCentroCostos Is Nothing Then _lstCentroCostos = centro_costo.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstCentroCostos
        End Get
        Set(value As List(Of centro_costo))
            _lstCentroCostos = value
        End Set
    End Property

    Private _lstConvenios As List(Of convenio)
    ''' <summary>
    ''' Plain cache of convenio rows, kept until the property is assigned Nothing.
    ''' </summary>
    Public Property lstConvenios() As List(Of convenio)
        Get
            If _lstConvenios Is Nothing Then _lstConvenios = convenio.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstConvenios
        End Get
        Set(value As List(Of convenio))
            _lstConvenios = value
        End Set
    End Property

    Private _lstComision As List(Of comision)
    ''' <summary>
    ''' Each comision_* list from here to lstUsuarioComision is loaded and cached on its own.
    ''' Reading one does not load the others, and clearing one leaves the rest holding their earlier
    ''' rows.
    ''' </summary>
    Public Property lstComision() As List(Of comision)
        Get
            If _lstComision Is Nothing Then _lstComision = comision.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstComision
        End Get
        Set(value As List(Of comision))
            _lstComision = value
        End Set
    End Property

    Private _lstCondicion As List(Of comision_condicion)
    ''' <summary>
    ''' The property is named lstCondicion but holds comision_condicion rows. It is unrelated to
    ''' lstListadoCondicion near the end of the class, which has its own type and cache.
    ''' </summary>
    Public Property lstCondicion() As List(Of comision_condicion)
        Get
            If _lstCondicion Is Nothing Then _lstCondicion = comision_condicion.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstCondicion
        End Get
        Set(value As List(Of comision_condicion))
            _lstCondicion = value
        End Set
    End Property

    Private _lstComisionComisionCondicion As List(Of comision_comision_condicion)
    Public Property lstComisionComisionCondicion() As List(Of comision_comision_condicion)
        Get
            If _lstComisionComisionCondicion Is Nothing Then _lstComisionComisionCondicion = comision_comision_condicion.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstComisionComisionCondicion
        End Get
        Set(value As List(Of comision_comision_condicion))
            _lstComisionComisionCondicion = value
        End Set
    End Property

    Private _lstComisionFormaPago As List(Of comision_forma_pago)
    Public Property lstComisionFormaPago() As List(Of comision_forma_pago)
        Get
            If _lstComisionFormaPago Is Nothing Then _lstComisionFormaPago = comision_forma_pago.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstComisionFormaPago
        End Get
        Set(value As List(Of comision_forma_pago))
            _lstComisionFormaPago = value
        End Set
    End Property

    Private _lstComisionListaPrecio As List(Of comision_lista_precio)
    Public Property lstComisionListaPrecio() As List(Of comision_lista_precio)
        Get
            If _lstComisionListaPrecio Is Nothing Then _lstComisionListaPrecio = comision_lista_precio.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstComisionListaPrecio
        End Get
        Set(value As List(Of comision_lista_precio))
            _lstComisionListaPrecio = value
        End Set
    End Property

    Private _lstComisionMarca As List(Of comision_marca)
    Public Property lstComisionMarca() As List(Of comision_marca)
        Get
            If _lstComisionMarca Is Nothing Then _lstComisionMarca = comision_marca.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstComisionMarca
        End Get
        Set(value As List(Of comision_marca))
            _lstComisionMarca = value
        End Set
    End Property

    Private _lstComisionRubro As List(Of comision_rubro)
    Public Property lstComisionRubro() As List(Of comision_rubro)
        Get
            If _lstComisionRubro Is Nothing Then _lstComisionRubro = comision_rubro.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstComisionRubro
        End Get
        Set(value As List(Of comision_rubro))
            _lstComisionRubro = value
        End Set
    End Property

    Private _lstComisionServicio As List(Of comision_servicio)
    Public Property lstComisionServicio() As List(Of comision_servicio)
        Get
            If _lstComisionServicio Is Nothing Then _lstComisionServicio = comision_servicio.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstComisionServicio
        End Get
        Set(value As List(Of comision_servicio))
            _lstComisionServicio = value
        End Set
    End Property

    Private _lstComisionSucursal As List(Of comision_sucursal)
    ''' <summary>
    ''' No branch filter is applied here. This list holds comision_sucursal rows for every branch,
    ''' whichever Sucursal is selected.
    ''' </summary>
    Public Property lstComisionSucursal() As List(Of comision_sucursal)
        Get
            If _lstComisionSucursal Is Nothing Then _lstComisionSucursal = comision_sucursal.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstComisionSucursal
        End Get
        Set(value As List(Of comision_sucursal))
            _lstComisionSucursal = value
        End Set
    End Property

    Private _lstUsuarioComision As List(Of usuario_comision)
    ''' <summary>
    ''' Plain cache of usuario_comision rows, loaded independently of lstComision and the other
    ''' comision lists.
    ''' </summary>
    Public Property lstUsuarioComision() As List(Of usuario_comision)
        Get
            If _lstUsuarioComision Is Nothing Then _lstUsuarioComision = usuario_comision.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstUsuarioComision
        End Get
        Set(value As List(Of usuario_comision))
            _lstUsuarioComision = value
        End Set
    End Property

    Private _lstListaPrecio As List(Of lista_precio)
    ''' <summary>
    ''' Source list for lstListaPrecioActivas below. Assigning Nothing here makes the next read of
    ''' either property reload from the database.
    ''' </summary>
    Public Property lstListaPrecio() As List(Of lista_precio)
        Get
            If _lstListaPrecio Is Nothing Then _lstListaPrecio = lista_precio.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstListaPrecio
        End Get
        Set(value As List(Of lista_precio))
            _lstListaPrecio = value
        End Set
    End Property

    ''' <summary>
    ''' Computed on every read from lstListaPrecio and returned as a new list. Unlike
    ''' lstBancoSucursalCuentaActivas, it has no company filter and tests baja as a flag instead of
    ''' comparing it with a fixed text.
    ''' </summary>
    Public ReadOnly Property lstListaPrecioActivas As List(Of lista_precio)
        Get
            ' Example: price lists P1 with baja False and P2 with baja True give a result of P1
            ' only. Removing P1 from this result does not remove it from lstListaPrecio.
            Return lstListaPrecio.FindAll(Function(x) Not x.baja)
        End Get
    End Property

    Private _lstMarca As List(Of marca)
    ''' <summary>
    ''' lstMarca and lstModelo below are separate caches. Reading lstModelo does not load lstMarca,
    ''' and clearing one leaves the other as it was.
    ''' </summary>
    Public Property lstMarca() As List(Of marca)
        Get
            If _lstMarca Is Nothing Then _lstMarca = marca.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstMarca
        End Get
        Set(value As List(Of marca))
            _lstMarca = value
        End Set
    End Property

    Private _lstModelo As List(Of modelo)
    Public Property lstModelo() As List(Of modelo)
        Get
            If _lstModelo Is Nothing Then _lstModelo = modelo.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstModelo
        End Get
        Set(value As List(Of modelo))
            _lstModelo = value
        End Set
    End Property

    Private _lstPlato As List(Of plato)
    ''' <summary>
    ''' Plain cache of plato rows. It is separate from lstMenuPlato, so a reload of one does not
    ''' refresh the other.
    ''' </summary>
    Public Property lstPlato() As List(Of plato)
        Get
            If _lstPlato Is Nothing Then _lstPlato = plato.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstPlato
        End Get
        Set(value As List(Of plato))
            _lstPlato = value
        End Set
    End Property

    Private _lstPromocionLinea As List(Of promocion_linea)
    ''' <summary>
    ''' Plain cache of promocion_linea rows, loaded once with FillList and returned unchanged.
    ''' </summary>
    Public Property lstPromocionLinea() As List(Of promocion_linea)
        Get
            If _lstPromocionLinea Is Nothing Then _lstPromocionLinea = promocion_linea.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstPromocionLinea
        End Get
        Set(value As List(Of promocion_linea))
            _lstPromocionLinea = value
        End Set
    End Property

    Private _lstTipoProductoCalculo As List(Of tipo_producto_calculo)
    ''' <summary>
    ''' Plain cache of tipo_producto_calculo rows, with no filter or sort applied.
    ''' </summary>
    Public Property lstTipoProductoCalculo() As List(Of tipo_producto_calculo)
        Get
            If _lstTipoProductoCalculo Is Nothing Then _lstTipoProductoCalculo = tipo_producto_calculo.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstTipoProductoCalculo
        End Get
        Set(value As List(Of tipo_producto_calculo))
            _lstTipoProductoCalculo = value
        End Set
    End Property

    Private _lstListado As List(Of listado)
    ''' <summary>
    ''' lstListado and the three listado_* lists below are four independent caches. Clearing
    ''' lstListado does not reload its parametro, columna or condicion lists, so each must be set to
    ''' Nothing on its own to pick up changes.
    ''' </summary>
    Public Property lstListado() As List(Of listado)
        Get
            If _lstListado Is Nothing Then _lstListado = listado.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstListado
        End Get
        Set(value As List(Of listado))
            _lstListado = value
        End Set
    End Property

    Private _lstListadoParametro As List(Of listado_parametro)
    Public Property lstListadoParametro() As List(Of listado_parametro)
        Get
            If _lstListadoParametro Is Nothing Then _lstListadoParametro = listado_parametro.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstListadoParametro
        End Get
        Set(value As List(Of listado_parametro))
            _lstListadoParametro = value
        End Set
    End Property

    Private _lstListadoColumna As List(Of listado_columna)
    Public Property lstListadoColumna() As List(Of listado_columna)
        Get
            If _lstListadoColumna Is Nothing Then _lstListadoColumna = listado_columna.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstListadoColumna
        End Get
        Set(value As List(Of listado_columna))
            _lstListadoColumna = value
        End Set
    End Property

    Private _lstListadoCondicion As List(Of listado_condicion)
    ''' <summary>
    ''' Last of the listado caches. Like the others, it is loaded in full on its first read with no
    ''' filter.
    ''' </summary>
    Public Property lstListadoCondicion() As List(Of listado_condicion)
        Get
            If _lstListadoCondicion Is Nothing Then _lstListadoCondicion = listado_condicion.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstListadoCondicion
        End Get
        Set(value As List(Of listado_condicion))
            _lstListadoCondicion = value
        End Set
    End Property

End Class
