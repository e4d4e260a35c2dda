' Extends the client class, whose rows sit in the cliente table joined to entidad through
' entidad_id, with search, numbering, blocking and save routines. Query methods build SQL text
' step by step, fill a DataTable and turn its rows into clients through CargarLista or CargarFila
' using the shared CAMPOS column list. A client counts as active only when e.baja is 0 and
' c.baja_cliente is NULL, and most filters repeat that pair. Saving writes the base entidad row
' first, so its id is known, and then the cliente row through dbTABLAS, passing along any caller
' transaction.
Imports MySql.Data.MySqlClient

Partial Public Class cliente
    Inherits entidad

#Region "Propiedades"

    Public ReadOnly Property vTieneEntregasDisponibles(menu As menu, ByVal cant As Integer) As Boolean
        Get
            Return True
        End Get
    End Property

#End Region



    ''' <summary>
    ''' Filtra y retorna un listado de clientes según nroDocumento, ApellidoNombre
    ''' </summary>
    ''' <param name="lstZonaIds">Flitro te Tipo Filtro para Compaginar con PalabraClave </param>
    ''' <param name="flagIncluirBajas">Indica si se incluye o no los clientes dados de baja</param>
    Public Function FillListByClienteOClienteSucursal(ByRef _Conexion As MySqlConnection, palabraClave As String, ByVal lstZonaIds As List(Of Integer), flagIncluirBajas As Boolean) As List(Of cliente)

        ' The SQL is built in fixed order: base joins, then the active or inactive condition
        ' ending in AND, then the keyword condition, then an optional zone list. Changing one
        ' piece means keeping the joining AND and newlines in place.
        Using cmd As New MySqlCommand()
            Dim lstClientes As New List(Of cliente)
            With cmd
                ' DISTINCT is needed because the join to cliente_sucursal gives one row per
                ' branch, so a client with three matching branches would otherwise appear three
                ' times.
                .CommandText = vbNewLine & _
                "SELECT DISTINCT " & CAMPOS & vbNewLine & _
                "FROM cliente c INNER JOIN entidad e ON c.entidad_id = e.id " & vbNewLine & _
                "               INNER JOIN cliente_sucursal cs ON cs.cliente_id = c.entidad_id " & vbNewLine

                If flagIncluirBajas = False Then
                    .CommandText &= "WHERE (e.baja = 0 AND ISNULL(c.baja_cliente)) AND " & vbNewLine
                Else
                    .CommandText &= "WHERE 1 = 1 AND "
                End If


                ' A numeric keyword is bound without wildcards, so LIKE works as an exact match on
                ' document number or legajo: "123" finds "123" but not "41234". Any other text is
                ' wrapped in % and matched anywhere in both name orders or in a branch's name or
                ' address.
                If IsNumeric(palabraClave) Then
                    .Parameters.AddWithValue("?palabraClave", palabraClave.Trim)
                    .CommandText &= "(e.nro_documento LIKE ?palabraClave OR c.legajo LIKE ?palabraClave) "
                Else
                    .Parameters.AddWithValue("?palabraClave", "%" + palabraClave.Trim + "%")
                    .CommandText &= "((CONCAT(e.apellido, ' ', e.nombre)) LIKE ?palabraClave " & vbNewLine & _
                        "               OR ((CONCAT(e.nombre, ' ', e.apellido)) LIKE ?palabraClave) " & vbNewLine & _
                        "               OR (cs.nombre LIKE ?palabraClave OR cs.direccion LIKE ?palabraClave)) " & vbNewLine
                End If

                ' An empty zone list adds no zone condition. Otherwise the ids are joined with
                ' commas and the trailing comma is dropped, so [3, 7] becomes "3,7" and the clause
                ' reads cs.zona_id IN (3,7). The ids are Integers, so the inlined text holds only
                ' digits and commas.
                If lstZonaIds.Count > 0 Then
                    Dim cadenaZonas As String
                    For Each zona_id As Integer In lstZonaIds
                        cadenaZonas &= CStr(zona_id) & ","
                    Next
                    cadenaZonas = cadenaZonas.Remove(cadenaZonas.Length - 1)

                    .CommandText &= "           AND (cs.zona_id IN (" & cadenaZonas & ")) " & vbNewLine
                End If

                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(cmd)
                Dim _Tabla As New DataTable()
                _Adapter.Fill(_Tabla)
                Me.CargarLista(_Tabla, lstClientes)
            End With

            Return lstClientes
        End Using
    End Function

    ''' <summary>
    ''' Copies, by matching property name, every writable non-indexed String, DateTime, Integer or
    ''' UInteger property of the given entity onto this client. Properties of any other type, such
    ''' as Boolean or Decimal, are left untouched. Each pair of lists is compared in full, so the
    ''' cost grows with the product of both property counts.
    ''' </summary>
    Public Sub cargarPropiedadesEntidad(ByVal e As entidad)

        For Each fpropentidades As Reflection.PropertyInfo In e.GetType.GetProperties() _
                                               .Where(Function(pt) pt.CanWrite _
                                               And (pt.PropertyType = GetType(String) _
                                                    Or pt.PropertyType = GetType(DateTime) _
                                                    Or pt.PropertyType = GetType(Integer) _
                                                    Or pt.PropertyType = GetType(UInteger)) _
                                               And pt.GetIndexParameters().Count() = 0).ToList

            For Each fpropcliente As Reflection.PropertyInfo In Me.GetType.GetProperties() _
                                               .Where(Function(pt) pt.CanWrite _
                                               And (pt.PropertyType = GetType(String) _
                                                    Or pt.PropertyType = GetType(DateTime) _
                                                    Or pt.PropertyType = GetType(Integer) _
                                                    Or pt.PropertyType = GetType(UInteger)) _
                                               And pt.GetIndexParameters().Count() = 0).ToList

                If fpropcliente.Name = fpropentidades.Name Then
                    fpropcliente.SetValue(Me, fpropentidades.GetValue(e, Nothing), Nothing)
                End If

            Next
        Next
    End Sub


    ''' <summary>
    ''' Reads the configured id of the walk-in client from the parametro store, passing 0 as the
    ''' default along with a description, access level and group for that setting.
    ''' </summary>
    Private Shared Function GetIdCONSUMIDORFINAL() As Integer
        Return parametro.GetValor("ID_CLIENTE_CONSUMIDOR_FINAL",
                                           0,
                                           "ID identificador del cliente CONSUMIDOR FINAL. Consúltelo al proveedor del servicio",
                                           False,
                                           ClsEnumerados.Acceso.ALTO,
                                           "CONFIGURACION_INICIAL")
    End Function
    ''' <summary>
    ''' When the configured id does not load a client (id stays 0), a fresh empty client is returned
    ''' instead of the one that was filled, so callers get no partial data. They should test id &gt;
    ''' 0 before using the result.
    ''' </summary>
    Public Shared Function GetClienteCONSUMIDORFINAL() As cliente
        Dim idClienteCF As Integer = 0
        idClienteCF = GetIdCONSUMIDORFINAL()

        Dim cliente_cf As New cliente
        cliente_cf.FillBycliente(idClienteCF, ClsVariablesSesion.Instancia.getConn)

        If cliente_cf.id > 0 Then
            Return cliente_cf
        Else
            Return New cliente
        End If
    End Function


    Public Shared Sub ReordenarNumerosDeLegajos(ByRef _Conexion As MySqlConnection, ByRef _tran As MySqlTransaction)
        Using cmd As New MySqlCommand()
            With cmd
                If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
                ' If the caller passes no transaction, a local one is opened and committed here.
                ' If a transaction is passed, committing it stays the caller's job, so the
                ' renumbering can be rolled back together with the caller's other work.
                Dim tranLocal As MySqlTransaction = If(_tran, _Conexion.BeginTransaction())

                .CommandText =
                "-- Re enumero los legajos, poniendo a cero los clientes que esten dados de baja " & vbNewLine &
                "SET @Var = 0;" & vbNewLine &
                "UPDATE cliente c INNER JOIN entidad e ON e.id = c.entidad_id" & vbNewLine &
                "SET c.legajo = IF((ISNULL(c.baja_cliente) AND e.baja = 0), (@Var := @Var + 1), 0);" & vbNewLine

                .Connection = _Conexion
                .Transaction = tranLocal

                .ExecuteNonQuery()
                If _tran Is Nothing Then tranLocal.Commit()
            End With
        End Using
    End Sub


    ''' <summary>
    ''' Devuelve Clientes filtrados por categoria, importe de cuota
    ''' </summary>
    Public Shared Function FillListByCategoriaCuota(ByRef _Conexion As MySqlConnection,
                                                    Optional categoria_id As Integer = 0,
                                                    Optional ByVal importe_cuota? As Decimal = Nothing,
                                                    Optional ByVal dadosDeBaja? As Boolean = False,
                                                    Optional ByVal estadoActivos? As Boolean = Nothing) As List(Of cliente)
        Using cmd As New MySqlCommand
            Dim lstClientes As New List(Of cliente)
            With cmd
                ' The extra column reads the cuota amount out of the adicionales field through
                ' sfGetAdicional. The key is bound as a parameter named after vNombreAdicCuota and
                ' given its value.
                Dim CAMPOS_ADICIONAL = "sfGetAdicional(c.adicionales, ?" & NameOf(vNombreAdicCuota) & ") as importe_cuota,"

                Dim CampoString = CAMPOS_ADICIONAL & CAMPOS

                .Parameters.AddWithValue("?" & NameOf(vNombreAdicCuota), vNombreAdicCuota)

                .CommandText = "SELECT " & CampoString & " FROM cliente c" & vbNewLine &
                    " JOIN entidad e ON c.entidad_id=e.id" & vbNewLine

                ' The estado and category joins are added only when their filters need them, so
                ' the plain query does not multiply or drop rows.
                If estadoActivos.HasValue Then
                    .CommandText &= " JOIN estado est ON est.id=c.estado_id" & vbNewLine
                End If
                If categoria_id <> 0 Then
                    .CommandText &= " JOIN cliente_cliente_cat ccc ON ccc.entidad_id=c.entidad_id"
                End If

                .CommandText &= " WHERE 1=1  "
                If categoria_id > 0 Then
                    .CommandText &= " AND ccc.cliente_categoria_id=?categoria_id"
                    .Parameters.AddWithValue("categoria_id", categoria_id)
                End If

                ' dadosDeBaja is a nullable Boolean. True keeps only inactive clients, False keeps
                ' only active ones, and Nothing adds neither condition because both tests come out
                ' false.
                If dadosDeBaja Then .CommandText &= " AND (e.baja <> 0 OR NOT ISNULL(c.baja_cliente))"
                If dadosDeBaja = False Then .CommandText &= " AND e.baja = 0 AND ISNULL(c.baja_cliente)"

                ' With estadoActivos Nothing, neither branch runs, since a Nothing test is false
                ' in If and Nothing = False gives Nothing. True keeps states whose negativo flag
                ' is off, and False keeps those with it on.
                If estadoActivos Then
                    .CommandText &= " AND NOT est.negativo"
                ElseIf estadoActivos = False Then
                    .CommandText &= " AND est.negativo"
                End If


                ' HAVING is used, not WHERE, because importe_cuota is a select-list alias, which
                ' MySQL lets HAVING reference even with no GROUP BY.
                If importe_cuota IsNot Nothing Then
                    .CommandText &= vbNewLine & " HAVING importe_cuota=?importe_cuota"
                    .Parameters.AddWithValue("importe_cuota", importe_cuota)
                End If
                .CommandText &= vbNewLine & " ORDER BY apellido ASC, nombre ASC"
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(cmd)
                Dim _Tabla As New DataTable()
                _Adapter.Fill(_Tabla)

                cliente.CargarLista(_Tabla, lstClientes)

                ' Categories for all returned clients are loaded in one query and grouped by
                ' entidad_id, rather than queried client by client. Each client then gets its
                ' list, or an empty list if it has none, so lst_ClienteClienteCat is never Nothing
                ' afterwards and perteneceALaCategoria can be called on these clients.
                If lstClientes.Count > 0 Then
                    Dim dic = cliente_cliente_cat.FillListByClientes(lstClientes.Select(Function(c) c.id).ToList(), _Conexion).
                        GroupBy(Function(x) x.entidad_id).ToDictionary(Function(g) g.Key, Function(g) g.ToList())

                    For Each c In lstClientes
                        Dim lst As List(Of cliente_cliente_cat) = Nothing
                        Dim exist = dic.TryGetValue(c.id, lst)

                        If Not exist Then lst = New List(Of cliente_cliente_cat)
                        c.lst_ClienteClienteCat = lst

                    Next
                End If
            End With

            Return lstClientes

        End Using
    End Function

    ''' <summary>
    ''' Devuelve clientes que tienen un Link con la bdmovil
    ''' </summary>
    Public Shared Function GetClientesParaBdMovil(ByVal fechaUltimaActualizacion As DateTime) As List(Of cliente)
        Using cmd As New MySqlCommand()
            Dim _cliente As New List(Of cliente)
            With cmd
                ' The inner join to cliente_cliente_cat limits results to clients with at least
                ' one category link. The active and date conditions sit in that join's ON clause
                ' rather than in a WHERE. DATE() on both sides drops the time, so a client changed
                ' at 08:00 on the same day as a last sync at 18:00 is still included.
                .CommandText =
                    "SELECT " & CAMPOS & " FROM cliente c" & vbNewLine &
                    " JOIN entidad e ON c.entidad_id=e.id" & vbNewLine &
                    " JOIN cliente_cliente_cat cat ON cat.entidad_id = c.entidad_id" & vbNewLine &
                    " AND e.baja = 0 AND ISNULL(c.baja_cliente)" & vbNewLine &
                    " AND DATE(c.fecha_actualizacion) >= DATE(?fechaUltimaActualizacion)" & vbNewLine

                With .Parameters
                    .AddWithValue("?fechaUltimaActualizacion", fechaUltimaActualizacion)
                End With
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim _Adapter As New MySqlDataAdapter(cmd)
                Dim _Tabla As New DataTable()
                _Adapter.Fill(_Tabla)
                CargarLista(_Tabla, _cliente)
                Return _cliente

            End With
        End Using
    End Function

    ''' <summary>
    ''' Looks up the client whose adicionales field holds the given migracion_id and loads the first
    ''' match into this instance. If nothing matches, the object is left as it was.
    ''' </summary>
    Public Sub FillByMigracionId(ByVal IdAdicional As String)
        Using cmd As New MySqlCommand()
            Dim _Cliente As New List(Of cliente)
            With cmd
                .CommandText = "SELECT * " & vbNewLine &
                              " FROM cliente c  WHERE" & vbNewLine &
                                                        "                                    sfGetAdicional ( adicionales, 'migracion_id' ) = ?IdAdicional"

                With .Parameters
                    .AddWithValue("IdAdicional", IdAdicional)
                End With
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim _Adapter As New MySqlDataAdapter(cmd)
                Dim _Tabla As New DataTable()
                _Adapter.Fill(_Tabla)
                If (_Tabla.Rows.Count > 0) Then
                    CargarFila(_Tabla.Rows(0), Me)
                End If


            End With
        End Using


    End Sub


    ''' <summary>
    ''' These checks read only lst_ClienteClienteCat, so the list must already be loaded. The list
    ''' overload is true if any one of the given categories matches.
    ''' </summary>
    Public Function perteneceALaCategoria(Categoria As cliente_categoria) As Boolean
        Return Me.lst_ClienteClienteCat.Exists(Function(x) x.cliente_categoria_id = Categoria.id)
    End Function
    Public Function perteneceALaCategoria(lstCategoria As List(Of cliente_categoria)) As Boolean
        Return Me.lst_ClienteClienteCat.Exists(Function(x) lstCategoria.Exists(Function(c) (c.id = x.cliente_categoria_id)))
    End Function
    ''' <summary>
    ''' Returns the next free legajo as the highest numeric legajo plus one, or 1 when none exists.
    ''' With a prefix length, only legajos whose first longPrefijo characters equal nroPrefijo
    ''' count, and the prefix is cut off before converting: with length 2, prefix "12" and legajos
    ''' 12005 and 12017, the numbers are 5 and 17, so 18 is returned.
    ''' </summary>
    Public Function ReturnLastNroLegajo(Optional longPrefijo As Integer = 0, Optional nroPrefijo As String = "0") As Integer
        Dim psNewNumber As New MySqlParameter
        Using cmd As MySqlCommand = New MySqlCommand
            With cmd
                .Connection = ClsVariablesSesion.Instancia.getConn
                If longPrefijo > 0 Then
                    .CommandText = String.Format("SELECT IFNULL(MAX(CONVERT(RIGHT(legajo, LENGTH(legajo) - {0}),UNSIGNED INTEGER))+1,1) AS nuevo FROM cliente ", longPrefijo) & vbNewLine
                    .CommandText &= String.Format(" WHERE LEFT(legajo, {0}) = (?nroPrefijo + 0)", longPrefijo)
                    .Parameters.AddWithValue("?nroPrefijo", nroPrefijo)
                Else
                    'con toda la cadena numerica
                    .CommandText = "SELECT IFNULL(MAX(CONVERT(legajo,UNSIGNED INTEGER))+1,1) AS nuevo " & vbNewLine &
                                   " FROM cliente"
                End If

                Return .ExecuteScalar
            End With
        End Using
    End Function
    ''' <summary>
    ''' Returns True when another client already holds nroLegajo. BlackID is the id of the client
    ''' being edited, so that client's own current legajo is not counted. Comparison binds tighter
    ''' than Not, so the test reads Not ((BlackID = cli.id) = True): editing client 7 and finding 7
    ''' gives False, while finding 9 gives True.
    ''' </summary>
    Public Shared Function NroLegajoRepetido(ByVal nroLegajo As Object, ByVal BlackID As Object) As Boolean
        Dim cli As New cliente()
        Call cli.FillByLegajoCliente(nroLegajo, ClsVariablesSesion.Instancia.getConn)

        If cli.id > 0 AndAlso Not BlackID = cli.id = True Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' A client counts as blocked only when it has a blocking date and that date is today or
    ''' earlier.
    ''' </summary>
    Public Function EstaBloqueado() As Boolean
        If Me.vTieneFechaBloqueo Then
            If Me.fecha_bloqueo <= ClsMain.FechaHoy Then
                Return True
            End If
            Return False
        End If
        Return False
    End Function
    ''' <summary>
    ''' The warning starts the configured number of days before the blocking date. With a block on
    ''' the 20th and 5 days set, the result is True from the 15th on, and it stays True after the
    ''' block begins. A setting of zero or less never warns.
    ''' </summary>
    Public Function EstaProximoASerBloqueado()
        Dim cantD As Integer = cfg_Configuracion.Param_DIAS_ADVERTENCIA_BLOQUEO_CLIENTE

        If Me.vTieneFechaBloqueo Then
            If cantD > 0 Then
                cantD = cantD * (-1)
                If Me.fecha_bloqueo.AddDays(cantD) <= ClsMain.FechaHoy Then
                    Return True
                End If
            End If
            Return False
        End If

        Return False
    End Function

    ''' <summary>
    ''' Devuelve Clientes filtrados por categoria
    ''' </summary>
    ''' <remarks>
    ''' NO Puede ser Migrado a IEntidad,local
    ''' </remarks>
    Public Shared Function FillListByCategoria(ByRef _Conexion As MySqlConnection,
                                               Optional categoria_id As Integer = 0,
                                               Optional ByVal dadosDeBaja? As Boolean = False,
                                               Optional ByVal estadoActivos? As Boolean = Nothing) As List(Of cliente)
        ' Uses the same filter rules as FillListByCategoriaCuota, without the cuota column and
        ' HAVING, and does not load the clients' category lists.
        Using cmd As New MySqlCommand
            Dim lstClientes = New List(Of cliente)

            With cmd

                .CommandText = "SELECT " & CAMPOS & " FROM cliente c" & vbNewLine &
                               " JOIN entidad e ON c.entidad_id=e.id" & vbNewLine

                If estadoActivos.HasValue Then
                    .CommandText &= " JOIN estado est ON est.id=c.estado_id" & vbNewLine
                End If
                If categoria_id <> 0 Then
                    .CommandText &= " JOIN cliente_cliente_cat ccc ON ccc.entidad_id=c.entidad_id"
                End If
                .CommandText &= " WHERE 1=1  "
                If categoria_id > 0 Then
                    .CommandText &= " AND ccc.cliente_categoria_id=?categoria_id"
                    .Parameters.AddWithValue("categoria_id", categoria_id)
                End If

                If dadosDeBaja Then .CommandText &= " AND (e.baja <> 0 OR NOT ISNULL(c.baja_cliente))"
                If dadosDeBaja = False Then .CommandText &= " AND e.baja = 0 AND ISNULL(c.baja_cliente)"

                If estadoActivos Then
                    .CommandText &= " AND NOT est.negativo"
                ElseIf estadoActivos = False Then
                    .CommandText &= " AND est.negativo"
                End If

                .CommandText &= vbNewLine & " ORDER BY apellido ASC, nombre ASC"
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(cmd)
                Dim _Tabla As New DataTable()
                _Adapter.Fill(_Tabla)
                CargarLista(_Tabla, lstClientes)
            End With

            Return lstClientes

        End Using
    End Function


    ''' <summary> 
    ''' Insertar o actualiza una entidad
    '''</summary>
    ''' <param name="_tran">si _tran = Nothing se crea una variable en el metodo</param>
    ''' <returns>devuelve el lastID</returns>
    ''' <remarks>
    ''' [NO SE DEBE LLAMAR A UNA TRANSACCION DE LA CAPA DE DAO DESDE LA CAPA DE ENTITY] 
    ''' </remarks>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The base entidad row is written first because the cliente row is keyed by its id. A new
        ' client, with entidad_id at 0 or Nothing, takes the id returned by the insert for both id
        ' and entidad_id. An existing one has its base row updated and then gets a new cliente row
        ' inserted.
        Dim entidadIEntity = DirectCast(Me, IEntidad)

        If entidad_id = Nothing Then
            entidad_id = entidadIEntity.Insert(_Conexion, _tran)
            id = entidad_id
        Else
            entidadIEntity.Update(_Conexion, _tran)
        End If
        ' fecha_alta is stamped with the current date and time just before the cliente row is
        ' written, so any value set earlier is replaced.
        fecha_alta = ClsMain.FechaHora
        dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return entidad_id
    End Function

    ''' <summary>
    ''' Same flow as Insert, except fecha_alta takes the given date, which lets a caller keep an
    ''' existing registration date.
    ''' </summary>
    Public Function InsertWithFechaAlta(ByRef fechaAlta As Date, ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim entidadIEntity = DirectCast(Me, IEntidad)
        If entidad_id = Nothing Then
            entidad_id = entidadIEntity.Insert(_Conexion, _tran)
            id = entidad_id
        Else
            entidadIEntity.Update(_Conexion, _tran)
        End If
        fecha_alta = fechaAlta
        dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return entidad_id
    End Function


    ''' <summary> 
    ''' Actualiza una entidad
    '''</summary>
    ''' <param name="_tran">si _tran = Nothing se crea una variable en el metodo</param>
    Public Overloads Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        ' The base row is updated first. id and entidad_id are then made equal before the cliente
        ' row is written, so dbTABLAS targets the same key as the base entity. The Boolean result
        ' comes only from the cliente table update.
        DirectCast(Me, IEntidad).Update(_Conexion, _tran)
        id = entidad_id
        Me.entidad_id = Me.id
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Writes only the cliente row through dbTABLAS and leaves the base entidad row and the ids as
    ''' they are.
    ''' </summary>
    Public Function UpdateDimanico(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

End Class
