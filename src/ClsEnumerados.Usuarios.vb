' Keeps, in one shared instance, lazily loaded lists of users, branches, deposits, sectors, roles,
' forms and schema details read through the session's MySQL connection. Each base list is filled
' on its first read by its type's FillList or a query, and then kept until a caller assigns a new
' list or Nothing, which makes the next read query again. Branch-scoped lists are built from those
' base lists and the session's current branch. Some of them cache their result and some are
' recomputed on every read, so clearing a base list refreshes only the recomputed ones. Every load
' needs ClsVariablesSesion.Instancia to supply a connection, and the branch lists also need its
' Sucursal.
Imports modFunciones
Imports modRecursos
Imports MySql.Data.MySqlClient

Partial Public Class ClsEnumerados

    ''' <summary>
    ''' Backing caches for the lazy properties below. Nothing means the list is not loaded yet or
    ''' was cleared by a setter, and the next read of the property fills it again.
    ''' </summary>
    Private _lst_Usuario As List(Of usuario)
    Private _lst_Usuario_Sucursal As List(Of usuario_sucursal)
    Private _Formularios As List(Of formulario)
    Private _RolesTodos As List(Of rol)
    Private _lst_RolWeb As List(Of rol)
    Private _usuario_roles As List(Of usuario_rol)
    Private _lst_Sector As List(Of sector)
    Private _lst_SectorSucursal As List(Of sector)
    Private _lst_Deposito As List(Of deposito)
    Private _lst_DepositoSucursal As List(Of deposito)
    Private _lst_GruposDepSucursal As List(Of grupo_dep)
    Private _lst_DepositoEntidadSucursal As List(Of deposito)
    Private _lst_usuarioAutorizado As List(Of usuario_autorizado)
    Private _lst_GrupoDepDeposito As List(Of grupo_dep_deposito)

    ''' <summary>
    ''' Shared by the whole program, so every list held here keeps the branch and company that were
    ''' in the session when that list was first read.
    ''' </summary>
    Private Shared _Instancia As ClsEnumerados
    Private _lstTables As List(Of Tabla)
    Private _lstCaracteristica As List(Of caracteristica)

    ''' <summary>
    ''' The one set of lists of the program, made on the first read.
    ''' </summary>
    Public Shared ReadOnly Property Instancia As ClsEnumerados
        Get
            If _Instancia Is Nothing Then _Instancia = New ClsEnumerados
            Return _Instancia
        End Get
    End Property

    ''' <summary>
    ''' Access level that a parameter asks of the user who may change it.
    ''' </summary>
    Public Enum Acceso
        ''' <summary>
        ''' The members take the numbers 0, 1 and 2 in declaration order, so reordering them changes
        ''' their numeric values.
        ''' </summary>
        MEDIO
        ALTO
        TOTAL
    End Enum

    ''' <summary>
    ''' The values that an ENUM (or SET) column of the session's database allows, in their order;
    ''' empty when the column is not there.
    ''' </summary>
    Public Function BuscarEnumeradoEnBD(tabla As String, campo As String) As List(Of String)
        Dim lst As New List(Of String)
        ' The column name is matched without regard to case. When no column matches, c is Nothing
        ' and the empty list is returned.
        Dim c = dbTABLAS.lstColumnas(tabla).FirstOrDefault(Function(x) String.Equals(x.COLUMN_NAME, campo, StringComparison.OrdinalIgnoreCase))
        If c IsNot Nothing Then
            ' Each quoted value in COLUMN_TYPE is captured with its doubled quotes kept. For
            ' example, enum('A','it''s') gives A and it''s, and the replace below turns the second
            ' into it's.
            For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(c.COLUMN_TYPE, "'((?:[^']|'')*)'")
                lst.Add(m.Groups(1).Value.Replace("''", "'"))
            Next
        End If
        Return lst
    End Function

    ''' <summary>
    ''' A table of the session's database, as lstTables lists it.
    ''' </summary>
    Public Class Tabla
        Public Property name As String
    End Class

    ''' <summary>
    ''' The tables of the session's database, read once: lists of tables that not every database
    ''' has look here first.
    ''' </summary>
    Public ReadOnly Property lstTables As List(Of Tabla)
        Get
            ' The list is cached with no setter, so tables created after the first read do not
            ' appear for the life of this instance.
            If _lstTables Is Nothing Then
                Dim lst As New List(Of Tabla)
                ' DATABASE() restricts the query to the schema the connection is using.
                ' ExecuteReader needs the connection returned by getConn to be open.
                Using cmd As New MySqlCommand("SELECT TABLE_NAME FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE()", ClsVariablesSesion.Instancia.getConn)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read()
                            lst.Add(New Tabla With {.name = dr.GetString(0)})
                        End While
                    End Using
                End Using
                _lstTables = lst
            End If
            Return _lstTables
        End Get
    End Property

    Public Property lstCaracteristica As List(Of caracteristica)
        Get
            ' Loaded once like the other lists. Assigning Nothing through the setter forces a
            ' reload on the next read.
            If _lstCaracteristica Is Nothing Then _lstCaracteristica = caracteristica.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstCaracteristica
        End Get
        Set(value As List(Of caracteristica))
            _lstCaracteristica = value
        End Set
    End Property

#Region "Listas"

    ''' <summary>
    ''' 20170413
    ''' OJO: LAS SUCURSALES SE PUEDEN RECUPERAR DE DOS MANERAS DIFERENTES: UNA ORDENADA POR NOMBRE DE SUCURSAL Y LA OTRA ORDENADA POR NOMBRE DE EMPRESA
    ''' </summary>
    ''' <param name="excluirSesion">Aplica un Where a la sucursal que está </param>
    ''' <param name="incluirTodas">Agrega al inicio la opción (TODAS)</param>
    ''' <param name="mostrarDeTodasLasEmpresas">Varía el orden de las sucursales ordenadas por SUCURSAL o por EMPRESA - SUCURSAL</param>
    Public ReadOnly Property lst_SucursalesSesionTodas(Optional excluirSesion As Boolean = False, Optional incluirTodas As Boolean = True, Optional mostrarDeTodasLasEmpresas As Boolean = False) As List(Of sucursal)
        Get
            ' A new list is built on every call and nothing is cached, so the result always
            ' follows the current session branch and company.
            Dim result As New List(Of sucursal)
            ''#Agrega opcion TODAS
            If incluirTodas Then
                ' The pseudo entry with id 0 goes first, so a caller can treat id 0 as "every
                ' branch".
                Dim todas_ As New sucursal
                todas_.nombre = "(TODAS)"
                todas_.id = 0
                result.Add(todas_)
            End If
            ' The two sources differ. One takes the active branches of all companies, sorted by
            ' nombre. The other takes only the session company's Sucursales, sorted by
            ' v_EmpresaSucursal. For example, take session branch 5, company branches 3, 5 and 7,
            ' and excluirSesion and incluirTodas both True: the result is (TODAS) with id 0, then
            ' 3 and 7 in v_EmpresaSucursal order.
            If mostrarDeTodasLasEmpresas Then
                ''#Se debe mostrar las sucursales de todas las empresas
                If excluirSesion Then

                    ''#AGREGA DETALLE DE LAS SUCURSALES - SIN LA SUCURSAL SESION - ORDENADAS POR NOMBRE DE LA SUCURSAL (NO POR NOMBRE DE LA EMPRESA A LA QUE PERTENECE LA SUCURSAL)
                    result.AddRange(Instancia.lst_SucursalActivas.Where(Function(suc) suc.id <> ClsVariablesSesion.Instancia.Sucursal.id).OrderBy(Function(suc) suc.nombre).ToList())
                Else
                    ''#AGREGA DETALLE DE LAS SUCURSALES. ORDENADAS POR NOMBRE DE LA SUCURSAL
                    result.AddRange(Instancia.lst_SucursalActivas.OrderBy(Function(suc) suc.nombre).ToList())

                End If
            Else
                ''# DETALLE DE LAS SUCURSALES DE LA EMPRESA, ORDENADAS POR NOMBRE
                If excluirSesion Then
                        ''#AGREGA DETALLE DE LAS SUCURSALES - SIN LA SUCURSAL SESION
                    result.AddRange(ClsVariablesSesion.Instancia.Empresa.Sucursales.Where(Function(suc) suc.id <> ClsVariablesSesion.Instancia.Sucursal.id).OrderBy(Function(suc) suc.v_EmpresaSucursal).ToList())
                    Else
                        ''#AGREGA DETALLE DE LAS SUCURSALES
                    result.AddRange(ClsVariablesSesion.Instancia.Empresa.Sucursales.OrderBy(Function(suc) suc.v_EmpresaSucursal).ToList())
                    End If
            End If

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Devuelve listado depósitos de TODAS LAS SUCURSALES sesión actual
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property lst_Deposito As List(Of deposito)
        Get
            ' Holds the deposits of every branch, with no branch filter. The branch lists below
            ' derive from it.
            If _lst_Deposito Is Nothing Then
                _lst_Deposito = deposito.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_Deposito
        End Get
        Set(value As List(Of deposito))
            _lst_Deposito = value
        End Set
    End Property
    Public Property lst_DepositoSucursal As List(Of deposito)
        Get
            ' Each deposit is joined to its sector, and only deposits whose sector has the
            ' session's sucursal_id are kept. For example, a deposit with sector_id 4 is kept when
            ' sector 4 has sucursal_id 2 and the session branch is 2. A deposit whose sector is
            ' not in lst_Sector is dropped by the inner join. The result is cached, so it does not
            ' follow a later change of branch, lst_Deposito or lst_Sector until it is set to
            ' Nothing.
            If _lst_DepositoSucursal Is Nothing Then
                _lst_DepositoSucursal = (From d As deposito In Instancia.lst_Deposito
                                         Join s As sector In Instancia.lst_Sector On d.sector_id Equals s.id).Where(Function(b) b.s.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id).Select(Function(b) b.d).OrderBy(Function(d) d.nombre).ToList
            End If
            Return _lst_DepositoSucursal
        End Get
        Set(value As List(Of deposito))
            _lst_DepositoSucursal = value
        End Set
    End Property
    Public Property lst_GruposDepSucursal As List(Of grupo_dep)
        Get
            If _lst_GruposDepSucursal Is Nothing Then
                _lst_GruposDepSucursal = New List(Of grupo_dep)

                ' The branch filter is applied in the load itself, using the session branch id at
                ' the time of the first read.
                _lst_GruposDepSucursal = grupo_dep.FillListBySucursal(ClsVariablesSesion.Instancia.getConn, ClsVariablesSesion.Instancia.Sucursal.id)
            End If
            Return _lst_GruposDepSucursal
        End Get
        Set(value As List(Of grupo_dep))
            _lst_GruposDepSucursal = value
        End Set
    End Property
    ''' <summary>
    ''' Solo los grupos de depositos activos. Al acceder da por hecho que hay libertad de borrar localmente
    ''' Grupos de deposito referenciados a los depositos activos.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property lst_DepositosGrupoSucursal As List(Of grupo_dep_deposito)
        Get
            ' Recomputed on every read. The inner join keeps only group-deposit rows whose group
            ' belongs to the branch's groups and whose activo is True, ordered by grupo_dep_id.
            Return (From d As grupo_dep_deposito In lst_GrupoDepDeposito
                    Join g As grupo_dep In lst_GruposDepSucursal On d.grupo_dep_id Equals g.id
                    Where d.activo = True
                    Select d).OrderBy(Function(d) d.grupo_dep_id).ToList
        End Get
        Set(value As List(Of grupo_dep_deposito))
            _lst_GrupoDepDeposito = value
        End Set
    End Property
    Public Property lst_GrupoDepDeposito As List(Of grupo_dep_deposito)
        Get
            If _lst_GrupoDepDeposito Is Nothing Then
                ' Holds every group-deposit row with no filter. lst_DepositosGrupoSucursal narrows
                ' it on each read.
                _lst_GrupoDepDeposito = grupo_dep_deposito.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_GrupoDepDeposito
        End Get
        Set(value As List(Of grupo_dep_deposito))
            _lst_GrupoDepDeposito = value
        End Set
    End Property
    Public Property lst_DepositoEntidadSucursal As List(Of deposito)
        Get
            If _lst_DepositoEntidadSucursal Is Nothing Then
                ' Keeps the branch deposits that have at least one entry in lst_DepositoEntidad.
                ' The result is cached, so clearing lst_DepositoSucursal does not clear it.
                _lst_DepositoEntidadSucursal = Instancia.lst_DepositoSucursal.Where(Function(d) d.lst_DepositoEntidad.Count > 0).ToList
            End If
            Return _lst_DepositoEntidadSucursal
        End Get
        Set(value As List(Of deposito))
            _lst_DepositoEntidadSucursal = value
        End Set
    End Property
    Public Property lst_Sector As List(Of sector)
        Get
            If _lst_Sector Is Nothing Then
                ' Holds the sectors of every branch. lst_SectorSucursal and lst_DepositoSucursal
                ' filter it by branch.
                _lst_Sector = sector.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_Sector
        End Get
        Set(value As List(Of sector))
            _lst_Sector = value
        End Set
    End Property
    Public Property lst_SectorSucursal As List(Of sector)
        Get
            If _lst_SectorSucursal Is Nothing Then
                ' Filtered to the session branch and sorted by nombre, then cached with the branch
                ' id that was current at the first read.
                _lst_SectorSucursal = (From s As sector In Instancia.lst_Sector Where s.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id Select s).OrderBy(Function(d) d.nombre).ToList
            End If
            Return _lst_SectorSucursal
        End Get
        Set(value As List(Of sector))
            _lst_SectorSucursal = value
        End Set
    End Property

    Public Property lst_Usuario As List(Of usuario)
        Get
            If _lst_Usuario Is Nothing Then
                _lst_Usuario = New List(Of usuario)

                _lst_Usuario = usuario.FillList(ClsVariablesSesion.Instancia.getConn, "")
            End If
            Return _lst_Usuario
        End Get
        Set(value As List(Of usuario))
            _lst_Usuario = value
        End Set
    End Property
    Public Property lst_usuarioAutorizado As List(Of usuario_autorizado)
        Get
            If _lst_usuarioAutorizado Is Nothing Then
                _lst_usuarioAutorizado = New List(Of usuario_autorizado)

                _lst_usuarioAutorizado = usuario_autorizado.FillList(ClsVariablesSesion.Instancia.getConn)

            End If
            Return _lst_usuarioAutorizado
        End Get
        Set(value As List(Of usuario_autorizado))
            _lst_usuarioAutorizado = value
        End Set
    End Property
    Public Property lst_Usuario_Sucursal As List(Of usuario_sucursal)
        Get
            If _lst_Usuario_Sucursal Is Nothing Then
                _lst_Usuario_Sucursal = New List(Of usuario_sucursal)

                ' Holds the user-to-branch links for all branches. The branch user lists below
                ' filter it on each read.
                _lst_Usuario_Sucursal = usuario_sucursal.FillList(ClsVariablesSesion.Instancia.getConn)

            End If
            Return _lst_Usuario_Sucursal
        End Get
        Set(value As List(Of usuario_sucursal))
            _lst_Usuario_Sucursal = value
        End Set
    End Property

    ''' <summary>
    ''' Recupera todos los usuarios que existan en lst_Usuario_sucursal para la sucursal de la sesión
    ''' Ver setter obsoleto
    ''' 20210310
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property lst_UsuariosSucursal As List(Of usuario)
        Get
            ' Recomputed on every read. A user linked to the session branch by two rows appears
            ' twice, since nothing removes duplicates.
            Return (From us As usuario_sucursal In lst_Usuario_Sucursal
                    Where us.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id
                    Select us.Usuario).ToList
        End Get
        <Obsolete("Esta propiedad debe ser de solo lectura. Las asignaciones se deben hacer sobre las listas base lst_Usuario y/o lst_Usuario_Sucursal.  Este SET ahora setea NOTHING a ambas listas.")>
        Set(value As List(Of usuario))
            ''#Se setean ambas obsoletas
            lst_Usuario = Nothing
            ' After this, the next read of either base list queries the database again. Cached
            ' lists built from them, such as lstVendedor and lstChofer, keep their old content
            ' until they are set to Nothing.
            lst_Usuario_Sucursal = Nothing
        End Set
    End Property


     ''' <summary>
    ''' Recupera todos los usuarios ACTIVOS que existan en lst_Usuario_sucursal para la sucursal de la sesión
    ''' Ver setter obsoleto
    ''' 20210310
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property lst_UsuariosSucursalActivos As List(Of usuario)
        Get
            ' Same as lst_UsuariosSucursal, but a link is kept only when its user is also active.
            Return (From us As usuario_sucursal In lst_Usuario_Sucursal
                    Where us.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id And us.Usuario.activo
                    Select us.Usuario).ToList
        End Get
        <Obsolete("Esta propiedad debe ser de solo lectura. Las asignaciones se deben hacer sobre las listas base lst_Usuario y/o lst_Usuario_Sucursal.  Este SET ahora setea NOTHING a ambas listas.")>
        Set(value As List(Of usuario))
            lst_Usuario = Nothing
            lst_Usuario_Sucursal = Nothing
        End Set
    End Property
    Public Property lst_UsuariosActivos As List(Of usuario)
        Get
            ' Holds the active users of every branch, recomputed from lst_Usuario on each read.
            Return (From u As usuario In Me.lst_Usuario
                    Where u.activo
                    Select u).ToList
        End Get
        <Obsolete("Esta propiedad debe ser de solo lectura. Las asignaciones se deben hacer sobre la lista base lst_Usuario. Este SET ahora setea NOTHING a dicha lista.")>
        Set(value As List(Of usuario))
            lst_Usuario = Nothing
        End Set
    End Property
    Public Property Usuario_Roles As List(Of usuario_rol)
        Get
            If _usuario_roles Is Nothing Then
                ' Holds the user-role links loaded on the first read. The setter replaces them or
                ' clears them for reload.
                _usuario_roles = usuario_rol.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _usuario_roles
        End Get
        Set(value As List(Of usuario_rol))
            _usuario_roles = value
        End Set
    End Property
    Public Property RolesTodos As List(Of rol)
        Get
            If _RolesTodos Is Nothing Then
                _RolesTodos = New List(Of rol)

                _RolesTodos = rol.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _RolesTodos
        End Get
        Set(value As List(Of rol))
            _RolesTodos = value
        End Set
    End Property
    Public Property Roles As List(Of rol)
        Get
            ' Roles and RolesTodos share the single _RolesTodos cache, so assigning through either
            ' one changes both.
            Return RolesTodos
        End Get
        Set(value As List(Of rol))
            RolesTodos = value
        End Set
    End Property
    Public Property lst_RolWeb As List(Of rol)
        Get
            If _lst_RolWeb Is Nothing Then
                ' FindAll returns a separate list holding the roles with v_esWeb set. Reassigning
                ' Roles does not refresh it while this cache is not Nothing.
                _lst_RolWeb = Instancia.Roles.FindAll(Function(x) x.v_esWeb)
            End If
            Return _lst_RolWeb
        End Get
        Set(value As List(Of rol))
            _lst_RolWeb = value
        End Set
    End Property

    ''' <summary>
    ''' Dependiendo de la configuración "TRABAJA CON RELACION VENDEDOR/ZONA" ; valida con o sin zona
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property lstVendedor As List(Of usuario)
        Get
            If _lstVendedor Is Nothing Then
                _lstVendedor = New List(Of usuario)
                Dim config_ As String
                ' The parameter is read with "1" and a description passed alongside its name.
                config_ = parametro.GetValor("TRABAJA CON RELACION VENDEDOR/ZONA", "1", "1=Significa que el vendedor tiene que tener asignada una zona, 0=No tiene en cuenta las zonas, lista todos los vendedores.")
                ' Only the exact text "1" enables the zone rule. "0", an empty value or
                ' non-numeric text lists every seller, and so does "1.0", which passes IsNumeric
                ' but is not equal to "1".
                If IsNumeric(config_) AndAlso config_ = "1" Then

                    ' Sellers are found by a case-insensitive substring test on vRoles. A user
                    ' whose vRoles is "Vendedor" matches, but is still left out when lst_Zona is
                    ' empty.
                    _lstVendedor = Instancia.lst_UsuariosSucursalActivos.Where(Function(u) u.lst_Zona.Count > 0 AndAlso u.vRoles.ToUpper.Contains("VENDEDOR")).ToList

                Else
                    _lstVendedor = (From u As usuario In Instancia.lst_UsuariosSucursalActivos
                                    Where u.vRoles.ToUpper.Contains("VENDEDOR")).ToList
                End If


            End If
            Return _lstVendedor
        End Get
        Set(value As List(Of usuario))
            _lstVendedor = value
        End Set
    End Property
    ''' <summary>
    ''' The backing field is declared after its property, which Visual Basic allows. Nothing here
    ''' also triggers a rebuild on the next read.
    ''' </summary>
    Private _lstVendedor As List(Of usuario)
    Public Property lstChofer As List(Of usuario)
        Get
            If _lstChofer Is Nothing Then
                ' Built the same way as the seller list without the zone rule: active users of the
                ' session branch whose vRoles contains CHOFER in any case.
                _lstChofer = (From u As usuario In Instancia.lst_UsuariosSucursalActivos
                                Where u.vRoles.ToUpper.Contains("CHOFER")).ToList

               
            End If
            Return _lstChofer
        End Get
        Set(value As List(Of usuario))
            _lstChofer = value
        End Set
    End Property
    Private _lstChofer As List(Of usuario)

    Public Property Formularios As List(Of formulario)
        Get
            If _Formularios Is Nothing Then
                _Formularios = New List(Of formulario)

                ' Holds every form, loaded once.
                _Formularios = formulario.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Formularios
        End Get
        Set(value As List(Of formulario))
            _Formularios = value
        End Set
    End Property

    ''' <summary>
    ''' A private auto-property serves as the backing store and behaves like the fields above.
    ''' Nothing means the list has not been loaded.
    ''' </summary>
    Private Property _lstFormularioConfiguracion As List(Of formulario_configuracion)
    Public Property lstFormularioConfiguracion As List(Of formulario_configuracion)
        Get
            If _lstFormularioConfiguracion Is Nothing Then
                _lstFormularioConfiguracion = New List(Of formulario_configuracion)

                _lstFormularioConfiguracion = formulario_configuracion.FillList(ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstFormularioConfiguracion
        End Get
        Set(value As List(Of formulario_configuracion))
            _lstFormularioConfiguracion = value
        End Set
    End Property

#End Region

End Class
