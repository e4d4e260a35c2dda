' Serves the program's lookup lists (tax rates, branches, provinces, categories and so on) from
' one shared object, loading most of them from the database the first time they are read. Each
' cached getter checks its backing field for Nothing, fills it through the entity's own loader
' using the session connection from ClsVariablesSesion.Instancia.getConn, and then returns that
' same list on later reads. A cached list is reloaded only after its setter assigns Nothing or a
' _Refresh method clears the field. Other members, such as the tax-rate lists, the active-item
' views and the branch lists with login, build a new list on each call from cached lists, so
' reading them can trigger the first load of their source.
Imports modFunciones
Imports MySql.Data.MySqlClient
Partial Public Class ClsEnumerados

    ''' <summary>
    ''' Built once with two fixed entries; the same list instance is returned on every read, so an
    ''' item a caller adds stays visible to every later caller.
    ''' </summary>
    Public ReadOnly Property lstTipoMaterial As List(Of String)
        Get
            If _lstTipoMaterial Is Nothing Then
                _lstTipoMaterial = New List(Of String)
                _lstTipoMaterial.Add("MONEDA")
                _lstTipoMaterial.Add("METAL")
            End If
            Return _lstTipoMaterial
        End Get
    End Property

    Public Property lst_cuenta_digital As List(Of cuenta_digital)
        Get
            ' An empty result is also cached here, so once the field holds a list, later reads
            ' never query again, even if the table appears later.
            If _lst_cuenta_digital Is Nothing Then
                _lst_cuenta_digital = New List(Of cuenta_digital)
                ' The query runs only when lstTables lists a table named "cuenta_digital".
                ' Otherwise the getter returns the empty list created just above instead of
                ' querying a table that is not there.
                If lstTables.Find(Function(x) x.name = "cuenta_digital") IsNot Nothing Then
                    _lst_cuenta_digital = cuenta_digital.FillList(ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_cuenta_digital
        End Get
        Set(value As List(Of cuenta_digital))
            _lst_cuenta_digital = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing is cached; each read filters lst_impuesto again and returns a new list. Matching
    ''' uses ToUpper on both fields, so "iva"/"Debito" also match. For example, with debit IVA rates
    ''' 21 and 10.5 and IncluirCero True, the result is [0, 21, 10.5], with the zero always first.
    ''' </summary>
    Public ReadOnly Property lst_iva(Optional IncluirCero As Boolean = False) As List(Of Decimal)
        Get
            Dim lstIva As New List(Of Decimal)
            If IncluirCero Then lstIva.Add(0)
            ' And, not AndAlso, is used, so both the grupo test and the tipo test are evaluated
            ' for every tax.
            For Each impItem In lst_impuesto.Where(Function(imp) imp.grupo.ToUpper() = "IVA" And imp.tipo.ToUpper() = "DEBITO").ToList()
                lstIva.Add(impItem.valor)
            Next
            Return lstIva
        End Get
    End Property

    ''' <summary>
    ''' Mirrors lst_iva but keeps taxes whose tipo is CREDITO. A rate loaded as both debit and
    ''' credit therefore shows up in both lists.
    ''' </summary>
    Public ReadOnly Property lst_iva_credito(Optional IncluirCero As Boolean = False) As List(Of Decimal)
        Get
            Dim lstIvaCredito As New List(Of Decimal)
            If IncluirCero Then lstIvaCredito.Add(0)
            For Each impItem In lst_impuesto.Where(Function(imp) imp.grupo.ToUpper() = "IVA" And imp.tipo.ToUpper() = "CREDITO").ToList()
                lstIvaCredito.Add(impItem.valor)
            Next
            Return lstIvaCredito
        End Get
    End Property

    ''' <summary>
    ''' Unlike the IVA lists, the zero rate is always added first, with no option to leave it out.
    ''' With no luxury taxes loaded, the result is just [0].
    ''' </summary>
    Public ReadOnly Property lst_suntuario As List(Of Decimal)
        Get
            Dim lst_suntuario_res = New List(Of Decimal)
            lst_suntuario_res.Add(0)
            For Each impItem In lst_impuesto.Where(Function(imp) imp.grupo.ToUpper() = "SUNTUARIO" And imp.tipo.ToUpper() = "DEBITO").ToList()
                lst_suntuario_res.Add(impItem.valor)
            Next
            Return lst_suntuario_res
        End Get
    End Property

    Public Property lstProcesoCat As List(Of proceso_cat)
        Get
            ' The empty list created inside this block is replaced at once by the loader's result.
            ' Whatever FillList returns is what gets cached and returned. The other cached
            ' properties below repeat this pattern.
            If _lstProcesoCat Is Nothing Then
                _lstProcesoCat = New List(Of proceso_cat)
                _lstProcesoCat = proceso_cat.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstProcesoCat
        End Get
        Set(value As List(Of proceso_cat))
            _lstProcesoCat = value
        End Set
    End Property

    <EnumRefresh(False)>
    Public Property lstLocalidadUsada As List(Of localidad)
        Get
            If _lstLocalidadUsada Is Nothing Then
                _lstLocalidadUsada = New List(Of localidad)
                ' Uses the localidad-specific loader for places in use, not the full catalog, so
                ' this list is a subset of Localidades and is cached separately from it.
                _lstLocalidadUsada = localidad.FillListLocUsadas(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstLocalidadUsada
        End Get
        Set(value As List(Of localidad))
            _lstLocalidadUsada = value
        End Set
    End Property

    <EnumRefresh(False)>
    Public Property lstProvinciaUsada As List(Of provincia)
        Get
            If _lstProvinciaUsada Is Nothing Then
                _lstProvinciaUsada = New List(Of provincia)
                ' Loads provinces through provincia's own FillListLocUsadas and caches them apart
                ' from Provincias and ProvinciasEnClientes.
                _lstProvinciaUsada = provincia.FillListLocUsadas(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstProvinciaUsada
        End Get
        Set(value As List(Of provincia))
            _lstProvinciaUsada = value
        End Set
    End Property

    Public Property lst_Salutacion_categoria As List(Of salutacion_categoria)
        Get
            If _lst_Salutacion_categoria Is Nothing Then
                _lst_Salutacion_categoria = New List(Of salutacion_categoria)
                _lst_Salutacion_categoria = salutacion_categoria.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_Salutacion_categoria
        End Get
        Set(value As List(Of salutacion_categoria))
            _lst_Salutacion_categoria = value
        End Set
    End Property

    Public Property lstSalutacionPlantillaActiva As List(Of salutacion)
        Get
            ' Loaded with Date.MinValue and Date.MaxValue as the two date arguments and fixed
            ' values for every other argument, so the cached result always reflects that single
            ' filter. A different filter needs its own FillListByFilter call.
            If _lstSalutacionPlantillaActiva Is Nothing Then
                _lstSalutacionPlantillaActiva = salutacion.FillListByFilter(ClsVariablesSesion.Instancia.getConn,
                                                                            Date.MinValue, Date.MaxValue, 0, Nothing, "", False, True, True, 0, True)
            End If
            Return _lstSalutacionPlantillaActiva
        End Get
        Set(value As List(Of salutacion))
            _lstSalutacionPlantillaActiva = value
        End Set
    End Property

    '''<summary>En garsania tenemos mas de 30000 valores, no deberiamos usar mas esto</summary>
    <Obsolete("En garsania tenemos mas de 30000 valores, no deberiamos usar mas esto")>
    Public Property lst_PropiedadValor As List(Of propiedad_valor)
        Get
            ' The first read loads the whole propiedad_valor table into memory, and the list is
            ' kept until the setter replaces it.
            If _lst_PropiedadValor Is Nothing Then
                _lst_PropiedadValor = New List(Of propiedad_valor)
                _lst_PropiedadValor = propiedad_valor.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_PropiedadValor
        End Get
        Set(value As List(Of propiedad_valor))
            _lst_PropiedadValor = value
        End Set
    End Property

    '''<summary>No usar enumerados para esta lista, puede crecer mucho.</summary>
    <Obsolete("No usar enumerados para esta lista, puede crecer mucho.")>
    Public Property lst_Proveedor As List(Of proveedor)
        Get
            ' Same lazy full-table load for suppliers; every row stays cached for the lifetime of
            ' this object.
            If _lst_Proveedor Is Nothing Then
                _lst_Proveedor = New List(Of proveedor)
                _lst_Proveedor = proveedor.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_Proveedor
        End Get
        Set(value As List(Of proveedor))
            _lst_Proveedor = value
        End Set
    End Property

    Public Property lst_Propiedad As List(Of propiedad)
        Get
            If _lst_Propiedad Is Nothing Then
                _lst_Propiedad = New List(Of propiedad)
                _lst_Propiedad = propiedad.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_Propiedad
        End Get
        Set(value As List(Of propiedad))
            _lst_Propiedad = value
        End Set
    End Property

    ''' <summary>
    ''' Computed on every read from the cached lst_Propiedad, so the first access also loads all
    ''' properties. Returns a new list of only those whose vDadaDeBaja is False.
    ''' </summary>
    Public ReadOnly Property lst_PropiedadActivas As List(Of propiedad)
        Get
            Return lst_Propiedad.FindAll(Function(x) x.vDadaDeBaja = False)
        End Get
    End Property

    Public Property Estados As List(Of estado)
        Get
            If _Estados Is Nothing Then
                _Estados = New List(Of estado)
                _Estados = estado.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Estados
        End Get
        Set(value As List(Of estado))
            _Estados = value
        End Set
    End Property

    Public Property Ocupaciones As List(Of ocupacion)
        Get
            If _Ocupaciones Is Nothing Then
                _Ocupaciones = New List(Of ocupacion)
                _Ocupaciones = ocupacion.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Ocupaciones
        End Get
        Set(value As List(Of ocupacion))
            _Ocupaciones = value
        End Set
    End Property

    Public Property lst_Certificado As List(Of certificado)
        Get
            If _lst_Certificado Is Nothing Then
                _lst_Certificado = New List(Of certificado)
                _lst_Certificado = certificado.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_Certificado
        End Get
        Set(value As List(Of certificado))
            _lst_Certificado = value
        End Set
    End Property

    <EnumRefresh(False)>
    Public Property Profesiones As List(Of profesion)
        Get
            If _Profesiones Is Nothing Then
                _Profesiones = New List(Of profesion)
                _Profesiones = profesion.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Profesiones
        End Get
        Set(value As List(Of profesion))
            _Profesiones = value
        End Set
    End Property

    '''<summary>Son muchos depósitos. Es mejor cargar lo que se necesite según el lugar.</summary>
    <Obsolete("Son muchos depósitos. Es mejor cargar lo que se necesite según el lugar.")>
    Public ReadOnly Property lstDepositoUsuario As List(Of deposito_entidad)
        Get
            ' There is no setter; lstDepositoUsuario_Refresh is the way to force this list to load
            ' again.
            If _lstDepositoUsuario Is Nothing Then
                _lstDepositoUsuario = deposito_entidad.FillListUsuarios(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstDepositoUsuario
        End Get
    End Property

    ''' <summary>
    ''' Sets the cache to Nothing without querying. The next read of lstDepositoUsuario runs
    ''' FillListUsuarios again.
    ''' </summary>
    Public Sub lstDepositoUsuario_Refresh()
        _lstDepositoUsuario = Nothing
    End Sub

    <EnumRefresh(False)>
    Public Property Localidades As List(Of localidad)
        Get
            If _Localidades Is Nothing Then
                _Localidades = New List(Of localidad)
                _Localidades = localidad.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Localidades
        End Get
        Set(value As List(Of localidad))
            _Localidades = value
        End Set
    End Property

    <EnumRefresh(False)>
    Public Property Provincias As List(Of provincia)
        Get
            If _Provincias Is Nothing Then
                _Provincias = New List(Of provincia)
                _Provincias = provincia.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Provincias
        End Get
        Set(value As List(Of provincia))
            _Provincias = value
        End Set
    End Property

    ''' <summary>
    ''' Not cached; the string is rebuilt from Provincias on every read, and the first read loads
    ''' Provincias.
    ''' </summary>
    Public ReadOnly Property StringIdsProvincias As String
        Get
            If Provincias.Count > 0 Then
                Dim ids As String = ""
                For Each prov In Provincias
                    ' Every id is followed by a comma. For ids 1, 2 and 5 the loop builds "1,2,5,"
                    ' and the Remove below trims it to "1,2,5".
                    ids &= prov.id & ","
                Next
                ' Safe only because the Count check guarantees at least one trailing comma; with
                ' no provinces, Remove would be handed a negative index, which is why that case
                ' returns "" instead.
                ids = ids.Remove(ids.Length - 1, 1)
                Return ids

            Else
                Return ""
            End If

        End Get
    End Property

    ''' <summary>
    ''' The backing store is itself a public auto-property, so code outside can read or assign it
    ''' directly, skipping the lazy load in ProvinciasEnClientes.
    ''' </summary>
    Public Property _ProvinciasEnClientes As List(Of provincia)
    <EnumRefresh(False)>
    Public Property ProvinciasEnClientes As List(Of provincia)
        Get
            If _ProvinciasEnClientes Is Nothing Then
                _ProvinciasEnClientes = New List(Of provincia)
                ' Loads only provinces that provincia.FillListProvClientes returns, a list kept
                ' apart from the full Provincias catalog.
                _ProvinciasEnClientes = provincia.FillListProvClientes(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _ProvinciasEnClientes
        End Get
        Set(value As List(Of provincia))
            _ProvinciasEnClientes = value
        End Set
    End Property


    <EnumRefresh(False)>
    Public Property Paises As List(Of pais)
        Get
            If _Paises Is Nothing Then
                _Paises = New List(Of pais)
                _Paises = pais.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Paises
        End Get
        Set(value As List(Of pais))
            _Paises = value
        End Set
    End Property

    Public Property lstClienteCategoria As List(Of cliente_categoria)
        Get
            If _lstClienteCategoria Is Nothing Then
                _lstClienteCategoria = New List(Of cliente_categoria)
                ' This loader takes the list as an argument and fills it in place instead of
                ' returning a new one, so the list created on the line above is the one that gets
                ' cached.
                cliente_categoria.FillList(_lstClienteCategoria, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstClienteCategoria
        End Get
        Set(value As List(Of cliente_categoria))
            _lstClienteCategoria = value
        End Set
    End Property

    ''' <summary>
    ''' Clears only the full category list. lst_ComunicacionCatActivas has its own cache and keeps
    ''' its contents until it is set separately.
    ''' </summary>
    Public Sub lstComunicacionCat_Refresh()
        _lst_ComunicacionCat = Nothing
    End Sub

    Public Property lst_ComunicacionCat As List(Of comunicacion_cat)
        Get
            If _lst_ComunicacionCat Is Nothing Then
                _lst_ComunicacionCat = New List(Of comunicacion_cat)
                _lst_ComunicacionCat = comunicacion_cat.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_ComunicacionCat
        End Get
        Set(value As List(Of comunicacion_cat))
            _lst_ComunicacionCat = value
        End Set
    End Property

    Public Property lst_ComunicacionCatActivas As List(Of comunicacion_cat)
        Get
            If _lst_ComunicacionCatActivas Is Nothing Then
                _lst_ComunicacionCatActivas = New List(Of comunicacion_cat)
                ' Loaded by its own query instead of being filtered from lst_ComunicacionCat, so
                ' the two lists can disagree after one of them is refreshed.
                _lst_ComunicacionCatActivas = comunicacion_cat.FillListComCatActivas(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_ComunicacionCatActivas
        End Get
        Set(value As List(Of comunicacion_cat))
            _lst_ComunicacionCatActivas = value
        End Set
    End Property

    Public Property lst_ComunicacionEstado As List(Of comunicacion_estado)
        Get
            If _lst_ComunicacionEstado Is Nothing Then
                _lst_ComunicacionEstado = New List(Of comunicacion_estado)
                _lst_ComunicacionEstado = comunicacion_estado.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_ComunicacionEstado
        End Get
        Set(value As List(Of comunicacion_estado))
            _lst_ComunicacionEstado = value
        End Set
    End Property


    Public Property Personal_Categorias As List(Of personal_categoria)
        Get
            If _Personal_Categorias Is Nothing Then
                _Personal_Categorias = New List(Of personal_categoria)
                ' Like lstClienteCategoria, the loader fills the list passed to it instead of
                ' returning one.
                personal_categoria.FillList(_Personal_Categorias, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Personal_Categorias
        End Get
        Set(value As List(Of personal_categoria))
            _Personal_Categorias = value
        End Set
    End Property

    Public Property Proveedor_Categorias As List(Of proveedor_categoria)
        Get
            If _Proveedor_Categorias Is Nothing Then
                _Proveedor_Categorias = New List(Of proveedor_categoria)
                _Proveedor_Categorias = proveedor_categoria.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Proveedor_Categorias
        End Get
        Set(value As List(Of proveedor_categoria))
            _Proveedor_Categorias = value
        End Set
    End Property

    Public Property lst_TareaCategoria As List(Of tarea_categoria)
        Get
            If _lst_TareaCategoria Is Nothing Then
                _lst_TareaCategoria = New List(Of tarea_categoria)
                _lst_TareaCategoria = tarea_categoria.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TareaCategoria
        End Get
        Set(value As List(Of tarea_categoria))
            _lst_TareaCategoria = value
        End Set
    End Property



    Public Property lstTrabajoCategoria As List(Of trabajo_categoria)
        Get
            If _lstTrabajoCategoria Is Nothing Then
                _lstTrabajoCategoria = New List(Of trabajo_categoria)
                _lstTrabajoCategoria = trabajo_categoria.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstTrabajoCategoria
        End Get
        Set(value As List(Of trabajo_categoria))
            _lstTrabajoCategoria = value
        End Set
    End Property

    Public ReadOnly Property lstTrabajoCategoriaActivas As List(Of trabajo_categoria)
        Get
            ' Rebuilt on each read from the cached lstTrabajoCategoria, keeping only categories
            ' whose baja is False.
            Return lstTrabajoCategoria.FindAll(Function(x)
                                                   Return x.baja = False
                                               End Function)
        End Get
    End Property

    <EnumRefresh(False)>
    Public Property Empresas As List(Of empresa)
        Get
            ' Unlike the other lists, an empty cached result also triggers a reload, so while the
            ' table returns no companies every read queries the database again.
            If _Empresas Is Nothing OrElse _Empresas.Count = 0 Then
                _Empresas = New List(Of empresa)
                _Empresas = empresa.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Empresas
        End Get
        Set(value As List(Of empresa))
            _Empresas = value
        End Set
    End Property


    <EnumRefresh(False)>
    Public Property lst_Sucursal As List(Of sucursal)
        Get
            If _lst_Sucursal Is Nothing Then
                _lst_Sucursal = New List(Of sucursal)
                _lst_Sucursal = sucursal.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_Sucursal
        End Get
        Set(value As List(Of sucursal))
            _lst_Sucursal = value
        End Set
    End Property

    ''' <summary>
    ''' Searches only active branches, so it returns Nothing both for an unknown id and for the id
    ''' of an inactive branch.
    ''' </summary>
    Public Function GetSucursal(idSucursal As Integer) As sucursal
        Dim cSucursal = lst_SucursalActivas.Find(Function(x) x.id = idSucursal)
        Return cSucursal
    End Function

    Public Property lst_SucursalActivas As List(Of sucursal)
        Get
            If _lst_SucursalActivas Is Nothing Then
                _lst_SucursalActivas = New List(Of sucursal)
                ' Filtered once from lst_Sucursal and then cached on its own. Assigning
                ' lst_Sucursal later does not change this list until this property is also set to
                ' Nothing.
                _lst_SucursalActivas = lst_Sucursal.FindAll(Function(x) x.activa)
            End If
            Return _lst_SucursalActivas
        End Get
        Set(value As List(Of sucursal))
            _lst_SucursalActivas = value
        End Set
    End Property

    ''' <summary>
    ''' Puedo recibir una lista de sucursales ya filtrada con el permiso SIN_LOGIN
    ''' </summary>
    ''' <param name="incluirTodas">Si es true, agrega (TODAS) sucursales</param>
    ''' <remarks>
    ''' Por ahora la omisión se hace por permisos a nivel de sucursal.
    ''' </remarks>
    Public ReadOnly Property lst_SucursalConLogin(Optional incluirTodas As Boolean = False, Optional excluirSesion As Boolean = False, Optional mostrarDeTodasLasEmpresas As Boolean = False) As List(Of sucursal)
        Get
            Dim lstConLogin As List(Of sucursal)
            ' With mostrarDeTodasLasEmpresas, the source is every active branch from the shared
            ' Instancia; otherwise it is only the session company's lstSucursal. In both cases
            ' branches carrying the additional value "permiso" = "SIN_LOGIN" are dropped, and
            ' ToList gives the caller its own list to change.
            If mostrarDeTodasLasEmpresas Then
                lstConLogin = Instancia.lst_SucursalActivas.FindAll(Function(s) s.hasAdicional("permiso", "SIN_LOGIN") = False).ToList()
            Else
                lstConLogin = ClsVariablesSesion.Instancia.Empresa.lstSucursal.FindAll(Function(s) s.hasAdicional("permiso", "SIN_LOGIN") = False).ToList()
            End If

            ' The "(TODAS)" entry is not a real branch. It is created on each call with id 0 and
            ' placed at index 0 so it comes first in the list.
            If incluirTodas Then
                Dim objTodas As sucursal = New sucursal()
                objTodas.nombre = "(TODAS)"
                objTodas.id = 0
                lstConLogin.Insert(0, objTodas)
            End If

            ' Runs after the placeholder is inserted, and it drops only the current session branch
            ' by id. For example, with branches 3 and 4, session branch 4, and both flags True,
            ' the result is [(TODAS) id 0, branch 3].
            If excluirSesion Then
                lstConLogin = lstConLogin.FindAll(Function(s) s.id <> ClsVariablesSesion.Instancia.Sucursal.id).ToList()
            End If


            Return lstConLogin
        End Get
    End Property

    <EnumRefresh(False)>
    Public ReadOnly Property lst_sucursal_grupo() As List(Of sucursal_grupo)
        Get
            ' Loaded once and read-only from outside, with no setter or refresh method on this
            ' property.
            If _lst_sucursal_grupo Is Nothing Then _lst_sucursal_grupo = sucursal_grupo.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lst_sucursal_grupo
        End Get
    End Property

    Public ReadOnly Property lstSucursalesEnMiGrupo() As List(Of sucursal)
        Get
            ' A sucursal_grupo_id above zero means the session branch belongs to a group, and that
            ' group's branches are returned. Otherwise, including when the id is 0 or negative,
            ' the result falls back to the session company's SucursalesConLogin. Neither result is
            ' cached here.
            If ClsVariablesSesion.Instancia.Sucursal.sucursal_grupo_id > 0 Then
                Return ClsVariablesSesion.Instancia.Sucursal.Sucursal_Grupo.lstSucursal
            Else
                Return ClsVariablesSesion.Instancia.Empresa.SucursalesConLogin
            End If
        End Get
    End Property


End Class
