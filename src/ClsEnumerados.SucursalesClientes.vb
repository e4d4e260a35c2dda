' Holds lazily loaded reference lists for the partial ClsEnumerados class: taxes, properties,
' customer and supplier categories, branches, companies, places, statuses and similar lookups.
' Most list properties read a private field and, while it is Nothing, fill it once from the
' database through ClsVariablesSesion.Instancia.getConn. The cached list is reused until a setter
' or a _Refresh method puts Nothing back, and the next read queries again. Derived properties such
' as active branches, login branches, VAT rates and the province id string read those cached
' lists, so the first read of one can trigger the underlying load. Some derived lists keep their
' own cache, so clearing the source list does not clear them.
Imports modEntities.ModEnumerados
Imports modEntities.ClsSistemaGestion
Imports MySql.Data.MySqlClient
Partial Public Class ClsEnumerados
    ''' <summary>
    ''' Backing cache for lst_impuesto. Nothing means not loaded, so the next read of the property
    ''' queries the database.
    ''' </summary>
    Private _lst_impuesto As List(Of impuesto)
    ''' <summary>
    ''' Tax rows that lst_iva, lst_iva_credito and lst_suntuario filter. Assigning Nothing through
    ''' the setter forces a reload on the next access.
    ''' </summary>
    Public Property lst_impuesto As List(Of impuesto)
        Get
            If _lst_impuesto Is Nothing Then
                _lst_impuesto = impuesto.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_impuesto
        End Get
        Set(value As List(Of impuesto))
            _lst_impuesto = value
        End Set
    End Property
    Private _lst_Propiedad As List(Of propiedad)
    ''' <summary>
    ''' Holds every property, including those flagged vDadaDeBaja. lst_PropiedadActivas filters them
    ''' out.
    ''' </summary>
    Public Property lst_Propiedad As List(Of propiedad)
        Get
            If _lst_Propiedad Is Nothing Then
                _lst_Propiedad = propiedad.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_Propiedad
        End Get
        Set(ByVal value As List(Of propiedad))
            _lst_Propiedad = value
        End Set
    End Property

    ''' <summary>
    ''' Filters the cached lst_Propiedad again on every read, so a replaced list shows up at once.
    ''' Each read returns a new List, and edits to it do not reach the cache.
    ''' </summary>
    Public ReadOnly Property lst_PropiedadActivas As List(Of propiedad)
        Get
            Return Me.lst_Propiedad.FindAll(Function(x) Not x.vDadaDeBaja)
        End Get
    End Property


    Private _lstClienteCategoria As List(Of cliente_categoria)
    Public Property lstClienteCategoria As List(Of cliente_categoria)
        Get
            If _lstClienteCategoria Is Nothing Then
                ' The list is created before FillList runs, so the field is no longer Nothing even
                ' if FillList adds no rows. The empty result is then cached and no new query runs.
                _lstClienteCategoria = New List(Of cliente_categoria)
                ' FillList receives the list and fills it in place. Most other loaders in this
                ' class instead return a new list.
                cliente_categoria.FillList(_lstClienteCategoria, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstClienteCategoria
        End Get
        Set(ByVal value As List(Of cliente_categoria))
            _lstClienteCategoria = value
        End Set
    End Property

    Private _lst_ComunicacionCat As List(Of comunicacion_cat)
    ''' <summary>
    ''' Clears only this cache, so the next read of lst_ComunicacionCat reloads it.
    ''' lst_ComunicacionCatActivas keeps its own cache and is not reset here.
    ''' </summary>
    Public Sub lstComunicacionCat_Refresh()
        _lst_ComunicacionCat = Nothing
    End Sub
    Public Property lst_ComunicacionCat As List(Of comunicacion_cat)
        Get
            If _lst_ComunicacionCat Is Nothing Then
                _lst_ComunicacionCat = comunicacion_cat.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_ComunicacionCat
        End Get
        Set(ByVal value As List(Of comunicacion_cat))
            _lst_ComunicacionCat = value
        End Set
    End Property

    Private _lst_ComunicacionCatActivas As List(Of comunicacion_cat)
    ''' <summary>
    ''' Loaded by its own query rather than filtered from lst_ComunicacionCat, so the two caches can
    ''' disagree until both are cleared.
    ''' </summary>
    Public Property lst_ComunicacionCatActivas As List(Of comunicacion_cat)
        Get
            If _lst_ComunicacionCatActivas Is Nothing Then
                _lst_ComunicacionCatActivas = comunicacion_cat.FillListComCatActivas(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_ComunicacionCatActivas
        End Get
        Set(ByVal value As List(Of comunicacion_cat))
            _lst_ComunicacionCatActivas = value
        End Set
    End Property

    Private _lst_ComunicacionEstado As List(Of comunicacion_estado)
    Public Property lst_ComunicacionEstado As List(Of comunicacion_estado)
        Get
            If _lst_ComunicacionEstado Is Nothing Then
                _lst_ComunicacionEstado = comunicacion_estado.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_ComunicacionEstado
        End Get
        Set(ByVal value As List(Of comunicacion_estado))
            _lst_ComunicacionEstado = value
        End Set
    End Property

    Private _Personal_Categorias As List(Of personal_categoria)
    Public Property Personal_Categorias As List(Of personal_categoria)
        Get
            If _Personal_Categorias Is Nothing Then
                _Personal_Categorias = New List(Of personal_categoria)
                ' Uses the same fill-in-place pattern as lstClienteCategoria, including caching an
                ' empty result.
                personal_categoria.FillList(_Personal_Categorias, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Personal_Categorias
        End Get
        Set(ByVal value As List(Of personal_categoria))
            _Personal_Categorias = value
        End Set
    End Property

    Private _Proveedor_Categorias As List(Of proveedor_categoria)
    Public Property Proveedor_Categorias As List(Of proveedor_categoria)
        Get
            If _Proveedor_Categorias Is Nothing Then
                _Proveedor_Categorias = proveedor_categoria.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Proveedor_Categorias
        End Get
        Set(ByVal value As List(Of proveedor_categoria))
            _Proveedor_Categorias = value
        End Set
    End Property

    Private _lst_Sucursal As List(Of sucursal)
    <EnumRefresh(False)>
    Public Property lst_Sucursal As List(Of sucursal)
        Get
            If _lst_Sucursal Is Nothing Then
                _lst_Sucursal = sucursal.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_Sucursal
        End Get
        Set(ByVal value As List(Of sucursal))
            _lst_Sucursal = value
        End Set
    End Property
    ''' <summary>
    ''' Searches only active branches. An inactive or unknown id returns Nothing, the default
    ''' List.Find gives for a missing reference-type item, so callers must check the result.
    ''' </summary>
    Public Function GetSucursal(idSucursal As Integer) As sucursal
        Return Me.lst_SucursalActivas.Find(Function(x) x.id = idSucursal)
    End Function

    Private _lst_SucursalActivas As List(Of sucursal)
    Public Property lst_SucursalActivas As List(Of sucursal)
        Get
            ' Filtered once from lst_Sucursal and cached. Replacing or clearing lst_Sucursal later
            ' leaves this list stale until it is also set to Nothing.
            If _lst_SucursalActivas Is Nothing Then
                _lst_SucursalActivas = Me.lst_Sucursal.FindAll(Function(x) x.activa = True)
            End If
            Return _lst_SucursalActivas
        End Get
        Set(ByVal value As List(Of sucursal))
            _lst_SucursalActivas = value
        End Set
    End Property


    ''' <summary>
    ''' Builds a fresh list on each read, so callers may change it freely. Branches whose adicional
    ''' "permiso" is "SIN_LOGIN" are left out. With mostrarDeTodasLasEmpresas the source is every
    ''' active branch; otherwise it is the session company's lstSucursal.
    ''' </summary>
    Public ReadOnly Property lst_SucursalConLogin(Optional incluirTodas As Boolean = False, Optional excluirSesion As Boolean = False, Optional mostrarDeTodasLasEmpresas As Boolean = False) As List(Of sucursal)
        Get
            Dim result As List(Of sucursal)
            If mostrarDeTodasLasEmpresas Then
                result = Instancia.lst_SucursalActivas.FindAll(Function(s) Not s.hasAdicional("permiso", "SIN_LOGIN")).ToList
            Else
                result = ClsVariablesSesion.Instancia.Empresa.lstSucursal.FindAll(Function(s) Not s.hasAdicional("permiso", "SIN_LOGIN")).ToList
            End If
            ' The "(TODAS)" placeholder has id 0 and goes in first, so it heads the list.
            If incluirTodas Then
                Dim objTodas As New sucursal
                objTodas.nombre = "(TODAS)"
                objTodas.id = 0
                result.Insert(0, objTodas)
            End If
            ' This filter runs after the placeholder is inserted, so the placeholder stays unless
            ' the session branch id is 0. Example: branches 1, 2 and 3, session branch 2, and both
            ' flags True give (TODAS) with id 0, then 1, then 3. FindAll keeps the original order.
            If excluirSesion Then
                result = result.FindAll(Function(s) s.id <> ClsVariablesSesion.Instancia.Sucursal.id).ToList
            End If
            Return result
        End Get
    End Property

    Private _lst_sucursal_grupo As List(Of sucursal_grupo)
    <EnumRefresh(False)>
    Public ReadOnly Property lst_sucursal_grupo As List(Of sucursal_grupo)
        Get
            If _lst_sucursal_grupo Is Nothing Then
                _lst_sucursal_grupo = sucursal_grupo.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_sucursal_grupo
        End Get
    End Property

    ''' <summary>
    ''' Returns another object's list itself, not a copy. If the session branch has
    ''' sucursal_grupo_id &gt; 0, the result is that group's lstSucursal; otherwise it is the
    ''' session company's SucursalesConLogin.
    ''' </summary>
    Public ReadOnly Property lstSucursalesEnMiGrupo As List(Of sucursal)
        Get
            If ClsVariablesSesion.Instancia.Sucursal.sucursal_grupo_id > 0 Then
                Return ClsVariablesSesion.Instancia.Sucursal.Sucursal_Grupo.lstSucursal
            Else
                Return ClsVariablesSesion.Instancia.Empresa.SucursalesConLogin
            End If
        End Get
    End Property

    Private _Empresas As List(Of empresa)
    <EnumRefresh(False)>
    Public Property Empresas As List(Of empresa)
        Get
            ' An empty cached list also counts as not loaded here, unlike the other loaders. If
            ' the query returns no companies, every read queries again.
            If _Empresas Is Nothing OrElse _Empresas.Count = 0 Then
                _Empresas = empresa.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Empresas
        End Get
        Set(ByVal value As List(Of empresa))
            _Empresas = value
        End Set
    End Property

    Private _Localidades As List(Of localidad)
    <EnumRefresh(False)>
    Public Property Localidades As List(Of localidad)
        Get
            If _Localidades Is Nothing Then
                _Localidades = localidad.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Localidades
        End Get
        Set(ByVal value As List(Of localidad))
            _Localidades = value
        End Set
    End Property

    Private _Provincias As List(Of provincia)
    <EnumRefresh(False)>
    Public Property Provincias As List(Of provincia)
        Get
            If _Provincias Is Nothing Then
                _Provincias = provincia.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Provincias
        End Get
        Set(ByVal value As List(Of provincia))
            _Provincias = value
        End Set
    End Property
    ''' <summary>
    ''' Recomputed on every read from the cached Provincias. The ids are joined with a comma after
    ''' each one, and then the final comma is removed. Example: ids 1, 4 and 7 build "1,4,7," and
    ''' return "1,4,7". With no provinces the property returns "" without building anything.
    ''' </summary>
    Public ReadOnly Property StringIdsProvincias As String
        Get
            If Provincias.Count > 0 Then
                Dim listr As String = ""
                For Each prov In Provincias
                    listr &= prov.id & ","
                Next
                listr = listr.Remove(listr.Length - 1, 1)
                Return listr 'ids de provincias
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Backing store for ProvinciasEnClientes. Because it is a public auto-property, outside code
    ''' can read or replace the cache directly.
    ''' </summary>
    Public Property _ProvinciasEnClientes As List(Of provincia)

    <EnumRefresh(False)>
    Public Property ProvinciasEnClientes As List(Of provincia)
        Get
            If _ProvinciasEnClientes Is Nothing Then
                ' Loaded by its own query, so it is independent of the Provincias cache.
                _ProvinciasEnClientes = provincia.FillListProvClientes(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _ProvinciasEnClientes
        End Get
        Set(ByVal value As List(Of provincia))
            _ProvinciasEnClientes = value
        End Set
    End Property

    Private _Paises As List(Of pais)
    <EnumRefresh(False)>
    Public Property Paises As List(Of pais)
        Get
            If _Paises Is Nothing Then
                _Paises = pais.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Paises
        End Get
        Set(ByVal value As List(Of pais))
            _Paises = value
        End Set
    End Property

    Private _Profesiones As List(Of profesion)
    <EnumRefresh(False)>
    Public Property Profesiones As List(Of profesion)
        Get
            If _Profesiones Is Nothing Then
                _Profesiones = profesion.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Profesiones
        End Get
        Set(ByVal value As List(Of profesion))
            _Profesiones = value
        End Set
    End Property

    Private _Ocupaciones As List(Of ocupacion)
    Public Property Ocupaciones As List(Of ocupacion)
        Get
            If _Ocupaciones Is Nothing Then
                _Ocupaciones = ocupacion.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Ocupaciones
        End Get
        Set(ByVal value As List(Of ocupacion))
            _Ocupaciones = value
        End Set
    End Property

    Private _Estados As List(Of estado)
    Public Property Estados As List(Of estado)
        Get
            If _Estados Is Nothing Then
                _Estados = estado.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Estados
        End Get
        Set(ByVal value As List(Of estado))
            _Estados = value
        End Set
    End Property

    Private _lst_TareaCategoria As List(Of tarea_categoria)
    Public Property lst_TareaCategoria As List(Of tarea_categoria)
        Get
            If _lst_TareaCategoria Is Nothing Then
                _lst_TareaCategoria = tarea_categoria.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TareaCategoria
        End Get
        Set(ByVal value As List(Of tarea_categoria))
            _lst_TareaCategoria = value
        End Set
    End Property

    Private _lst_Proveedor As List(Of proveedor)
    <Obsolete("No usar enumerados para esta lista, puede crecer mucho.")>
    Public Property lst_Proveedor As List(Of proveedor)
        Get
            If _lst_Proveedor Is Nothing Then
                _lst_Proveedor = proveedor.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_Proveedor
        End Get
        Set(ByVal value As List(Of proveedor))
            _lst_Proveedor = value
        End Set
    End Property

    Private _lst_PropiedadValor As List(Of propiedad_valor)
    <Obsolete("En garsania tenemos mas de 30000 valores, no deberiamos usar mas esto")>
    Public Property lst_PropiedadValor As List(Of propiedad_valor)
        Get
            If _lst_PropiedadValor Is Nothing Then
                _lst_PropiedadValor = propiedad_valor.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_PropiedadValor
        End Get
        Set(ByVal value As List(Of propiedad_valor))
            _lst_PropiedadValor = value
        End Set
    End Property

    Private _lst_Salutacion_categoria As List(Of salutacion_categoria)
    Public Property lst_Salutacion_categoria As List(Of salutacion_categoria)
        Get
            If _lst_Salutacion_categoria Is Nothing Then
                _lst_Salutacion_categoria = salutacion_categoria.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_Salutacion_categoria
        End Get
        Set(ByVal value As List(Of salutacion_categoria))
            _lst_Salutacion_categoria = value
        End Set
    End Property

    Private _lstTrabajoCategoria As List(Of trabajo_categoria)
    Public Property lstTrabajoCategoria As List(Of trabajo_categoria)
        Get
            If _lstTrabajoCategoria Is Nothing Then
                _lstTrabajoCategoria = trabajo_categoria.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstTrabajoCategoria
        End Get
        Set(ByVal value As List(Of trabajo_categoria))
            _lstTrabajoCategoria = value
        End Set
    End Property
    Public ReadOnly Property lstTrabajoCategoriaActivas As List(Of trabajo_categoria)
        Get
            Return Me.lstTrabajoCategoria.FindAll(Function(x) x.baja = False)
        End Get
    End Property

    Private _lstLocalidadUsada As List(Of localidad)
    <EnumRefresh(False)>
    Public Property lstLocalidadUsada As List(Of localidad)
        Get
            If _lstLocalidadUsada Is Nothing Then
                ' Loaded by its own query and cached apart from Localidades. Clearing one does not
                ' affect the other.
                _lstLocalidadUsada = localidad.FillListLocUsadas(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstLocalidadUsada
        End Get
        Set(ByVal value As List(Of localidad))
            _lstLocalidadUsada = value
        End Set
    End Property

    Private _lstProvinciaUsada As List(Of provincia)
    <EnumRefresh(False)>
    Public Property lstProvinciaUsada As List(Of provincia)
        Get
            If _lstProvinciaUsada Is Nothing Then
                ' Cached apart from Provincias and ProvinciasEnClientes. Each of these lists has
                ' to be reset on its own.
                _lstProvinciaUsada = provincia.FillListLocUsadas(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstProvinciaUsada
        End Get
        Set(ByVal value As List(Of provincia))
            _lstProvinciaUsada = value
        End Set
    End Property

    Private _lstProcesoCat As List(Of proceso_cat)
    Public Property lstProcesoCat As List(Of proceso_cat)
        Get
            If _lstProcesoCat Is Nothing Then
                _lstProcesoCat = proceso_cat.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstProcesoCat
        End Get
        Set(ByVal value As List(Of proceso_cat))
            _lstProcesoCat = value
        End Set
    End Property

    Private _lst_cuenta_digital As List(Of cuenta_digital)
    Public Property lst_cuenta_digital As List(Of cuenta_digital)
        Get
            If _lst_cuenta_digital Is Nothing Then
                ' An empty list is cached first, so reads do not fail when the table is absent.
                _lst_cuenta_digital = New List(Of cuenta_digital)
                ' Queries only when lstTables has an entry named "cuenta_digital". Otherwise the
                ' empty list stays cached and is returned. The field is then not Nothing, so the
                ' table check is not repeated until the setter clears it.
                If lstTables.Find(Function(x) x.name = "cuenta_digital") IsNot Nothing Then
                    _lst_cuenta_digital = cuenta_digital.FillList(ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_cuenta_digital
        End Get
        Set(ByVal value As List(Of cuenta_digital))
            _lst_cuenta_digital = value
        End Set
    End Property

    Private _lstTipoMaterial As List(Of String)
    Public ReadOnly Property lstTipoMaterial As List(Of String)
        Get
            ' Built in memory on the first read, with no database access. The property has no
            ' setter, but callers can still edit the returned list, and those edits stay in the
            ' cache.
            If _lstTipoMaterial Is Nothing Then
                _lstTipoMaterial = New List(Of String)
                _lstTipoMaterial.Add("MONEDA")
                _lstTipoMaterial.Add("METAL")
            End If
            Return _lstTipoMaterial
        End Get
    End Property

    ''' <summary>
    ''' Builds a new list on each read. grupo and tipo are upper-cased before comparing, so "iva"
    ''' and "debito" also match. Example: debit IVA rows with valor 21 and 10.5 and IncluirCero True
    ''' give 0, 21, 10.5, in lst_impuesto order.
    ''' </summary>
    Public ReadOnly Property lst_iva(Optional IncluirCero As Boolean = False) As List(Of Decimal)
        Get
            Dim result As New List(Of Decimal)
            If IncluirCero Then
                result.Add(0)
            End If
            For Each imp In Me.lst_impuesto.Where(Function(x) x.grupo.ToUpper = "IVA" And x.tipo.ToUpper = "DEBITO").ToList
                result.Add(imp.valor)
            Next
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Same as lst_iva but keeps rows whose tipo is "CREDITO". A single tax row can appear in only
    ''' one of the two lists.
    ''' </summary>
    Public ReadOnly Property lst_iva_credito(Optional IncluirCero As Boolean = False) As List(Of Decimal)
        Get
            Dim result As New List(Of Decimal)
            If IncluirCero Then
                result.Add(0)
            End If
            For Each imp In Me.lst_impuesto.Where(Function(x) x.grupo.ToUpper = "IVA" And x.tipo.ToUpper = "CREDITO").ToList
                result.Add(imp.valor)
            Next
            Return result
        End Get
    End Property

    Public ReadOnly Property lst_suntuario As List(Of Decimal)
        Get
            Dim result As New List(Of Decimal)
            ' Zero always comes first here, with no option to leave it out. The valores of debit
            ' SUNTUARIO taxes follow it.
            result.Add(0)
            For Each imp In Me.lst_impuesto.Where(Function(x) x.grupo.ToUpper = "SUNTUARIO" And x.tipo.ToUpper = "DEBITO").ToList
                result.Add(imp.valor)
            Next
            Return result
        End Get
    End Property

    Private _lst_Certificado As List(Of certificado)
    Public Property lst_Certificado As List(Of certificado)
        Get
            If _lst_Certificado Is Nothing Then
                _lst_Certificado = certificado.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_Certificado
        End Get
        Set(ByVal value As List(Of certificado))
            _lst_Certificado = value
        End Set
    End Property

    Private _lstSalutacionPlantillaActiva As List(Of salutacion)
    Public Property lstSalutacionPlantillaActiva As List(Of salutacion)
        Get
            If _lstSalutacionPlantillaActiva Is Nothing Then
                ' Loaded once through FillListByFilter over the full Date.MinValue to
                ' Date.MaxValue range, with the other positional arguments as written. After that
                ' the setter is the only way to reload it.
                _lstSalutacionPlantillaActiva = salutacion.FillListByFilter(ClsVariablesSesion.Instancia.getConn, Date.MinValue, Date.MaxValue, 0, Nothing, "", False, True, True, 0, True)
            End If
            Return _lstSalutacionPlantillaActiva
        End Get
        Set(ByVal value As List(Of salutacion))
            _lstSalutacionPlantillaActiva = value
        End Set
    End Property

    Private _lstDepositoUsuario As List(Of deposito_entidad)
    <Obsolete("Son muchos depósitos. Es mejor cargar lo que se necesite según el lugar.")>
    Public ReadOnly Property lstDepositoUsuario As List(Of deposito_entidad)
        Get
            ' The property has no setter, so lstDepositoUsuario_Refresh is the only way to force a
            ' new FillListUsuarios query.
            If _lstDepositoUsuario Is Nothing Then
                _lstDepositoUsuario = deposito_entidad.FillListUsuarios(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstDepositoUsuario
        End Get
    End Property
    ''' <summary>
    ''' Sets the cache to Nothing so the next read of lstDepositoUsuario reloads from the database.
    ''' </summary>
    Public Sub lstDepositoUsuario_Refresh()
        _lstDepositoUsuario = Nothing
    End Sub

End Class
