' Builds and runs MySQL queries that list product stock items (producto_stk) by the movement each
' item is joined to, along with that movement's state, deposit, sector and branch. Both functions
' build the SQL text piece by piece in one MySqlCommand and bind values as parameters or inline
' integer lists. They fill a DataTable through a MySqlDataAdapter on the session connection and
' pass it to CargarLista, which fills the returned list. Shared state comes from
' ClsVariablesSesion.Instancia (connection, company id, branch id strings), and cfg_Configuracion
' flags choose between join orderings and extra search columns.
Option Strict Off
Imports modFunciones
Imports MySql.Data.MySqlClient

Partial Public Class producto_stk
    Inherits producto

    ''' <summary>
    ''' Optional arguments at 0, "", False or Nothing add no clause, except propio, externo and
    ''' IncluirSinStock, which always shape the WHERE. GroupByProducto switches between one row per
    ''' stock item and one aggregated row per product.
    ''' </summary>
    Public Shared Function FillListByParameters(GroupByProducto As Boolean,
                                                lstProdId As List(Of Integer),
                                                Optional list_id_not_in As String = "",
                                                Optional idSuc As Integer = 0,
                                                Optional idSector As Integer = 0,
                                                Optional idDeposito As Integer = 0,
                                                Optional propio As Boolean = True,
                                                Optional ProveedorID As Integer = 0,
                                                Optional detalle As String = "",
                                                Optional IncluirSinStock As Boolean = False,
                                                Optional soloSucursalConciliadas As Boolean = False,
                                                Optional list_idProd_NOT_IN As List(Of Integer) = Nothing,
                                                Optional tipoSector As String = "",
                                                Optional ProductoID As Integer = 0,
                                                Optional marca_id As Integer = 0,
                                                Optional list_idProd_IN As List(Of Integer) = Nothing,
                                                Optional externo As Boolean? = False,
                                                Optional Modelo As modelo = Nothing,
                                                Optional agruparPorDeposito As Boolean = False,
                                                Optional lst_FiltroPropiedadValor As List(Of propiedad_valor) = Nothing,
                                                Optional actualizadosAntesDe As Date = Nothing,
                                                Optional actualizadosDespuesDe As Date = Nothing,
                                                Optional MostrarSoloAlarmados As Boolean = False,
                                                Optional grupoDeposito As Integer = 0,
                                                Optional stockMin As Decimal = 0,
                                                Optional lstSectorIds As List(Of Integer) = Nothing,
                                                Optional lstDepositosIds As List(Of Integer) = Nothing
                                            ) As List(Of producto_stk)

        Using cmd As New MySqlCommand

            ' The list is created before the query runs, so a query with no matching rows returns
            ' an empty list, not Nothing.
            Dim lst As New List(Of producto_stk)

            With cmd

                'one box
                If GroupByProducto Then
                    ' In grouped mode each row of a group adds 1 only if its state has efecto
                    ' INGRESO. For example, a product with three items, two of them in INGRESO
                    ' states and one in another state (possible with IncluirSinStock), gives
                    ' cantidad 2.
                    .CommandText = " SELECT SUM(IF(me.efecto ='INGRESO',1,0)) as cantidad,"
                Else
                    ' Ungrouped rows are single stock items, so cantidad is the constant 1 and
                    ' keeps the column present for CargarLista in both modes.
                    .CommandText = " SELECT 1 as cantidad,"
                End If


                Dim strCampos As String

                ' These alarm columns use the gd alias, which exists only because the same flag
                ' adds the grupo_dep join further down; the two blocks must stay paired.
                If MostrarSoloAlarmados Then
                    ' vHorasExcedidasAlarma is the number of hours from the moment the alarm
                    ' becomes due (movement time plus horas_alarma) until now.
                    strCampos = "TIMESTAMPDIFF(HOUR,DATE_ADD(m.fechahora,INTERVAL gd.horas_alarma HOUR),now()) AS vHorasExcedidasAlarma, gd.horas_alarma, case sfGetAdicional (gd.adicionales, 'unidad_tiempo_alarma' ) "
                    strCampos += "when 'HORA' then IF(gd.horas_alarma=1,CONCAT(gd.horas_alarma,' Hora'),CONCAT(gd.horas_alarma,' Horas')) "
                    ' vDias_alarma turns hours into the unit named in gd.adicionales. With unit
                    ' DIA, 48 hours gives ROUND(48/24)=2, so '2 Días', while exactly 24 gives '1
                    ' Día'. An unknown unit matches no WHEN and yields NULL.
                    strCampos += "when 'DIA' then IF(gd.horas_alarma=24,CONCAT(ROUND(gd.horas_alarma/24),' Día'),CONCAT(ROUND(gd.horas_alarma/24),' Días')) "
                    strCampos += "when 'MES' then IF(gd.horas_alarma=720 ,CONCAT(ROUND(gd.horas_alarma/720),' Mes'),CONCAT(ROUND(gd.horas_alarma/720),' Meses')) "
                    strCampos += "when 'ANIO' then IF(gd.horas_alarma=8760,CONCAT(ROUND(gd.horas_alarma/8760),' Año'),CONCAT(ROUND(gd.horas_alarma/8760),' Años'))  end as vDias_alarma, "
                    ' The trailing comma of the CASE expression means CAMPOS must begin directly
                    ' with a column.
                    strCampos += CAMPOS
                Else
                    strCampos = CAMPOS

                End If

                .CommandText += " " + strCampos

                ' Only the FROM and JOIN ordering differs between branches. Every branch uses the
                ' aliases p, ps, m, me, d, se and su, which the later filters depend on.
                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then

                    'Si tiene muchos id o filtra por detalle, el driver de mysql se complica y tomar el plan de ejecucion con
                    'nested loop muy costoso por el join producto_stk_ultimo_mov y producto_stk. Se aplica straight join perfecto

                    '                   QUERIES (Detalle)                  Exeution time
                    '                  mysql.producto_stk_ultimo_mov       0.26 segundos
                    '                  producto_stk                        0.01 segundos
                    '                                                      0.27 segundos

                    If ((lstProdId IsNot Nothing AndAlso lstProdId.Count > 0) OrElse (ProductoID > 0)) Then
                        ' STRAIGHT_JOIN forces MySQL to read tables in the written order, starting
                        ' from producto so the product id filter cuts rows first.
                        .CommandText += " FROM producto p" & vbCrLf &
                                        " STRAIGHT_JOIN producto_stk ps ON ps.producto_id = p.id" & vbCrLf &
                                        " STRAIGHT_JOIN producto_stk_ultimo_mov um ON um.producto_stk_id = ps.id" & vbCrLf &
                                        " STRAIGHT_JOIN movimiento m ON m.id = um.movimiento_id" & vbCrLf &
                                        " STRAIGHT_JOIN movimiento_estado me ON me.id = m.movimiento_estado_id" & vbCrLf &
                                        " STRAIGHT_JOIN deposito d ON d.id = m.deposito_id" & vbCrLf &
                                        " STRAIGHT_JOIN sector se ON se.id = d.sector_id" & vbCrLf &
                                        " STRAIGHT_JOIN sucursal su ON su.id = se.sucursal_id" & vbCrLf

                        'En cambio, si filtra por deposito, sector o sucursal, me conviene partir del movimiento_estado, que tiene indice multiple con esos campos.
                        '                   QUERIES (Detalle)   Exeution time
                        '                  mysql.movimiento_estado      0.04 segundos
                        '                  movimiento                   0.02 segundos
                        '                  deposito                     0.01 segundos
                        '                  sector                       0.01 segundos
                        '                  sucursal                     0.01 segundos
                        '                  producto_stk_ultimo_mov      0.08 segundos
                        '                  producto_stk                 0.02 segundos
                        '                                               0.19 segundos

                    ElseIf ((idDeposito > 0) OrElse (lstDepositosIds IsNot Nothing AndAlso lstDepositosIds.Any)) Then
                        ' Chosen only when no product filter applies, because the product branch
                        ' above is tested first.
                        .CommandText += " FROM movimiento_estado me" & vbCrLf &
                                        " JOIN movimiento m ON m.movimiento_estado_id = me.id" & vbCrLf &
                                        " JOIN deposito d ON d.id = m.deposito_id" & vbCrLf &
                                        " JOIN sector se ON se.id = d.sector_id" & vbCrLf &
                                        " JOIN sucursal su ON su.id = se.sucursal_id" & vbCrLf &
                                        " JOIN producto_stk_ultimo_mov um ON um.movimiento_id = m.id" & vbCrLf &
                                        " JOIN producto_stk ps ON ps.id = um.producto_stk_id" & vbCrLf &
                                        " JOIN producto p ON p.id = ps.producto_id" & vbCrLf
                    Else
                        'Si no filtra es mejor partir del producto_stk (por item)
                        '                   QUERIES (Detalle)   Exeution time
                        '                  mysql.producto_stk_ultimo_mov      0.12 segundos
                        '                  movimiento_estado_id               0.00 segundos
                        '                  producto_stk                       0.09 segundos
                        '                  producto                           0.00 segundos
                        '                  deposito                           0.02 segundos
                        '                  sector                             0.00 segundos
                        '                  sucursal                           0.00 segundos
                        '                                                     0.23 segundos
                        .CommandText += " FROM producto_stk ps" & vbCrLf &
                                        " JOIN producto p ON p.id = ps.producto_id" & vbCrLf &
                                        " STRAIGHT_JOIN producto_stk_ultimo_mov um ON um.producto_stk_id = ps.id" & vbCrLf &
                                        " JOIN movimiento m ON m.id = um.movimiento_id" & vbCrLf &
                                        " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id" & vbCrLf &
                                        " JOIN deposito d ON d.id = m.deposito_id" & vbCrLf &
                                        " JOIN sector se ON se.id = d.sector_id" & vbCrLf &
                                        " JOIN sucursal su ON su.id = se.sucursal_id" & vbCrLf
                    End If

                Else
                    ' Without the flag, each item's latest movement is found by a correlated
                    ' subquery that sorts that item's movements by fechahora and keeps the first,
                    ' run once per stock item.
                    .CommandText += " FROM producto_stk ps" & vbCrLf &
                                    " JOIN producto p ON p.id=ps.producto_id" & vbCrLf &
                                    " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)" & vbCrLf &
                                    " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id" & vbCrLf &
                                    " JOIN deposito d ON m.deposito_id = d.id" & vbCrLf &
                                    " JOIN sector se ON d.sector_id = se.id" & vbCrLf &
                                    " JOIN sucursal su ON se.sucursal_id = su.id" & vbCrLf
                End If

                ' Every FROM block above ends with vbCrLf, which is what separates this JOIN,
                ' lacking a leading space, from the previous text.
                If MostrarSoloAlarmados Then

                    ' Inner joins, so items in deposits that belong to no grupo_dep are dropped,
                    ' and a deposit in several groups produces one row per group.
                    .CommandText += "JOIN grupo_dep_deposito gdd ON gdd.deposito_id = m.deposito_id" & vbCrLf &
                                    "JOIN grupo_dep gd ON gd.id = gdd.grupo_dep_id" & vbCrLf

                End If

                ' An unset Date equals Nothing (Date.MinValue), so leaving both dates at their
                ' default skips this join and the later date filters.
                If actualizadosAntesDe <> Nothing Or actualizadosDespuesDe <> Nothing Then
                    ' The LEFT JOIN keeps only the newest calculation of this company that has no
                    ' proveedor_id. A product without one gets NULL in pcult, and the date filters
                    ' below then exclude it.
                    .CommandText += " LEFT JOIN producto_calculo pcult ON pcult.producto_id=p.id AND " &
                                    "pcult.id = (SELECT c.id FROM producto_calculo c JOIN tipo_producto_calculo tpc ON tpc.id=c.tipo_producto_calculo_id " & vbCrLf &
                                    " WHERE c.producto_id=p.id AND c.empresa_id=?empresa_id AND ISNULL(proveedor_id) ORDER BY c.fechahora DESC LIMIT 1)" & vbCrLf
                    ' This parameter is bound here because ?empresa_id appears only inside this
                    ' subquery.
                    .Parameters.AddWithValue("?empresa_id", ClsVariablesSesion.Instancia.Empresa.id)

                End If

                ' The WHERE is always present, so every later filter can start with AND.
                .CommandText += " WHERE ISNULL(p.baja) "

                ' With IncluirSinStock the state effect is not filtered, so items whose latest
                ' state is not INGRESO are also returned.
                If IncluirSinStock Then
                Else
                    .CommandText += " AND me.efecto ='INGRESO'"
                End If

                'el IN disminuye el tiempo de respuesta del server una barbaridad
                If lstProdId IsNot Nothing AndAlso lstProdId.Count > 0 Then
                    ' The ids are Integers, so the joined text holds only numbers and commas, for
                    ' example {4,9} gives "p.id IN (4,9)".
                    .CommandText += " AND p.id IN (" & String.Join(",", lstProdId.Select(Function(x) x)) & ")"
                End If

                If ProductoID > 0 Then
                    .CommandText += " AND p.id=?ProductoID"
                    .Parameters.AddWithValue("ProductoID", ProductoID)
                End If

                If marca_id > 0 Then
                    .CommandText += " AND p.marca_id=?marca_id"
                    .Parameters.AddWithValue("?marca_id", marca_id)
                End If

                ' A specific branch wins. Otherwise the query is limited to the session company's
                ' branch ids, which are inlined as text.
                If idSuc <> 0 Then
                    .CommandText += " AND su.id = ?idSuc "
                    .Parameters.AddWithValue("idSuc", idSuc)
                Else
                    If soloSucursalConciliadas Then
                        .CommandText += " AND su.id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursalesConciliadas & ")"
                    Else
                        .CommandText += " AND su.id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                    End If
                End If


                ' There is no way to include both own and non-own movements: False selects only
                ' non-own ones.
                If propio Then
                    .CommandText += " AND m.propio"
                Else
                    .CommandText += " AND NOT m.propio"
                End If

                ' A single sector id takes precedence, and lstSectorIds is ignored whenever
                ' idSector is non-zero.
                If idSector <> 0 Then
                    .CommandText += " AND se.id = ?idSector "
                    .Parameters.AddWithValue("idSector", idSector)
                Else
                    If lstSectorIds IsNot Nothing AndAlso lstSectorIds.Any Then
                        Dim StringIdsSectores As String = String.Join(",", lstSectorIds)
                        .CommandText += String.Format(" AND se.id IN ({0})", StringIdsSectores)
                    End If

                End If

                ' Same precedence as sectors: a non-zero idDeposito makes lstDepositosIds ignored.
                ' The join choice above tests either one.
                If idDeposito <> 0 Then
                    .CommandText += " AND d.id = ?idDeposito "
                    .Parameters.AddWithValue("idDeposito", idDeposito)
                Else
                    If lstDepositosIds IsNot Nothing AndAlso lstDepositosIds.Any Then
                        Dim StringIdsDepositos As String = String.Join(",", lstDepositosIds)
                        .CommandText += String.Format(" AND d.id IN ({0})", StringIdsDepositos)
                    End If
                End If

                ' list_id_not_in holds stock item ids (ps.id), not product ids, and must not be
                ' Nothing because .Length is read directly.
                If list_id_not_in.Length > 0 Then
                    Dim lstIdsNotIn As New List(Of Integer)
                    ' Entries that do not parse as integers are skipped, so "4, x,7" yields NOT IN
                    ' (4,7). If none parse, no clause is added, avoiding an empty IN list.
                    For Each strId As String In list_id_not_in.Split(","c)
                        Dim idNotIn As Integer
                        If Integer.TryParse(strId.Trim, idNotIn) Then lstIdsNotIn.Add(idNotIn)
                    Next
                    If lstIdsNotIn.Count > 0 Then
                        .CommandText += " AND ps.id NOT IN (" & String.Join(",", lstIdsNotIn) & ")"
                    End If
                End If

                'LA BD DA UN ERROR CUANDO ENVIS EMPTY ARRAY EN EL IN. ENTOINCES LO FILTRO
                If list_idProd_NOT_IN IsNot Nothing AndAlso list_idProd_NOT_IN.Count > 0 Then
                    Dim ListString As String = ""
                    For Each i In list_idProd_NOT_IN
                        ListString += i & "," 'agarra los id y forma un array string
                    Next
                    'Se le saca la ultima coma
                    If ListString.Length > 0 Then ListString = ListString.Remove(ListString.Length - 1)
                    .CommandText += " AND ps.producto_id NOT IN (" + ListString + ")"
                End If

                ' Built the same way as the exclusion list. It is ANDed with lstProdId and
                ' ProductoID, so giving several of these keeps only their intersection.
                If list_idProd_IN IsNot Nothing AndAlso list_idProd_IN.Count > 0 Then
                    Dim ListString As String = ""
                    For Each i In list_idProd_IN
                        ListString += i & "," 'agarra los id y forma un array string
                    Next
                    'Se le saca la ultima coma
                    If ListString.Length > 0 Then ListString = ListString.Remove(ListString.Length - 1)
                    .CommandText += " AND ps.producto_id IN (" + ListString + ")"
                End If

                If ProveedorID > 0 Then
                    .CommandText += " AND ps.proveedor_id = ?proveedor_id "
                    .Parameters.AddWithValue("proveedor_id", ProveedorID)
                End If


                ' The single parameter is reused in every LIKE and wrapped in % on both sides for
                ' a substring match, so "rojo" becomes "%rojo%" and matches brand, description,
                ' either barcode or any property value.
                If detalle <> "" Then
                    ' The parenthesis opened here is closed further down, so the optional detalles
                    ' condition stays inside the same OR group.
                    .CommandText += " AND (p.marca LIKE ?detalle OR p.descripcion LIKE ?detalle OR p.cod_bar LIKE ?detalle OR p.cod_bar_proveedor LIKE ?detalle OR p.id IN (SELECT pr.id FROM producto " & vbCrLf &
                   " pr JOIN propiedad_producto prpr on prpr.producto_id = pr.id " & vbCrLf &
                   " WHERE  prpr.valor like ?detalle)"

                    If cfg_Configuracion.Param_ACTIVA_BUSQUEDA_POR_DETALLE_PROD Then
                        .CommandText += " OR (p.detalles LIKE ?detalle) "
                    End If


                    .CommandText += " )"
                    .Parameters.AddWithValue("detalle", "%" & detalle & "%")
                End If

                ' Each comma-separated type gets its own numbered parameter. "A,B" becomes
                ' "se.tipo IN (?tipoSector0,?tipoSector1)" bound to "A" and "B". Values are not
                ' trimmed, so "A, B" binds " B".
                If tipoSector <> "" Then
                    Dim tiposSector As String() = tipoSector.Split(","c)
                    Dim lstParamsTipo As New List(Of String)
                    For t As Integer = 0 To tiposSector.Length - 1
                        lstParamsTipo.Add("?tipoSector" & t)
                        .Parameters.AddWithValue("?tipoSector" & t, tiposSector(t))
                    Next
                    ' tipoSector is a ByVal argument, so reusing it for the placeholder list does
                    ' not affect the caller.
                    tipoSector = String.Join(",", lstParamsTipo)
                    .CommandText += " AND se.tipo IN (" + tipoSector + ") "
                End If

                ' externo defaults to False, so non-external products are filtered for unless the
                ' caller passes Nothing explicitly.
                If externo.HasValue Then
                    .CommandText += " AND p.externo=?externo"
                    .Parameters.AddWithValue("?externo", externo)
                End If

                .CommandText += " AND p.es_producto_stk"

                ' Each property/value pair adds its own subquery with parameters numbered from 1,
                ' and all are ANDed, so a product must match every pair. LIKE lets % and _ in the
                ' values act as wildcards.
                If lst_FiltroPropiedadValor IsNot Nothing AndAlso lst_FiltroPropiedadValor.Count > 0 Then
                    Dim i As Integer = 0
                    For Each prop_val As propiedad_valor In lst_FiltroPropiedadValor
                        i += 1
                        cmd.CommandText += vbCrLf
                        cmd.CommandText += " AND p.id IN (SELECT pp.producto_id FROM propiedad_producto pp" & vbCrLf &
                                            " JOIN propiedad pr ON pr.id=pp.propiedad_id " & vbCrLf &
                                            " WHERE TRIM(pr.nombre) LIKE ?propiedad_nombre" & i & " AND TRIM(pp.valor) LIKE ?propiedad_valor" & i & ")"
                        cmd.Parameters.AddWithValue("?propiedad_nombre" & i, prop_val.Propiedad.nombre.Trim)
                        cmd.Parameters.AddWithValue("?propiedad_valor" & i, prop_val.nombre.Trim)
                        cmd.CommandText += vbCrLf
                    Next
                End If

                'Agrego filtro por la fecha de act
                If actualizadosDespuesDe <> Nothing Then
                    ' DATE() drops the time and only the day is bound, so both bounds are
                    ' inclusive whole days.
                    .CommandText += " AND DATE(pcult.fechahora)>=?actualizadosDespuesDe"
                    .Parameters.AddWithValue("?actualizadosDespuesDe", actualizadosDespuesDe.Date)
                End If

                'Agrego filtro por la fecha de act
                If actualizadosAntesDe <> Nothing Then
                    .CommandText += " AND DATE(pcult.fechahora)<=?actualizadosAntesDe"
                    .Parameters.AddWithValue("?actualizadosAntesDe", actualizadosAntesDe.Date)
                End If

                If MostrarSoloAlarmados Then
                    ' Keeps only active group links in non-deleted ALARMA groups whose alarm
                    ' period has already passed since the movement time.
                    .CommandText += " AND gdd.activo = 1 AND gd.baja=0 AND gd.pertenece = 'ALARMA' AND gd.horas_alarma IS NOT NULL AND now()> m.fechahora + INTERVAL gd.horas_alarma HOUR"

                    ' grupoDeposito can only narrow the alarm query; it is ignored when
                    ' MostrarSoloAlarmados is False.
                    If grupoDeposito > 0 Then
                        .CommandText += " AND gd.id=?grupoDeposito"
                        .Parameters.AddWithValue("?grupoDeposito", grupoDeposito)
                    End If

                End If


                'one box
                If GroupByProducto = True Then

                    ' One row per product, or per product and deposit when agruparPorDeposito is
                    ' set. The HAVING uses the cantidad alias from the SELECT.
                    .CommandText += vbCrLf & " GROUP BY ps.producto_id "

                    If agruparPorDeposito Then
                        .CommandText += ", m.deposito_id"
                    End If

                    ' stockMin is applied only in grouped mode, since ungrouped rows have no sum
                    ' to compare.
                    If stockMin > 0 Then
                        .CommandText += " HAVING cantidad >=?StockMin"
                        .Parameters.AddWithValue("?StockMin", stockMin)
                    End If

                End If

            End With
            ' The connection comes from the session. The adapter's Fill opens and closes it itself
            ' when it is not already open.
            cmd.Connection = ClsVariablesSesion.Instancia.getConn

            Dim da As New MySqlDataAdapter(cmd)
            Dim tbl As New DataTable
            da.Fill(tbl)
            'one box
            If MostrarSoloAlarmados Then
                CargarLista(tbl, lst, MostrarSoloAlarmados)
            Else
                CargarLista(tbl, lst, False)
            End If

            Return lst
        End Using

    End Function
    ''' <summary>
    ''' One row per product, counting its in-stock units in the given deposits and keeping those
    ''' with at least cantidadMinima. An empty list gives no rows.
    ''' </summary>
    Public Shared Function FillListDepositosCantidad(lstProductoIds As List(Of Integer), lstDepositoIds As List(Of Integer), cantidadMinima As Integer) As List(Of producto_stk)

        ' The same join path as above, limited to in-stock units in specific deposits and counted
        ' per product.
        Using cmd As New MySqlCommand

            Dim lst As New List(Of producto_stk)
            ' Returning before building SQL avoids an invalid "IN ()" when either list is empty.
            ' Either list being Nothing throws at .Count.
            If lstProductoIds.Count = 0 OrElse lstDepositoIds.Count = 0 Then Return lst

            With cmd
                .CommandText = " SELECT SUM(IF(me.efecto ='INGRESO',1,0)) as cantidad,"
                Dim strCampos As String = CAMPOS
                .CommandText += strCampos + " FROM producto_stk ps" & vbCrLf &
                                "JOIN producto p ON p.id=ps.producto_id" & vbCrLf

                ' Only the join to producto_stk_ultimo_mov is forced here; the remaining tables
                ' use ordinary joins in either mode.
                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then

                    .CommandText += " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id" & vbCrLf &
                                    " JOIN movimiento m ON um.movimiento_id=m.id" & vbCrLf
                Else
                    .CommandText += " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)" & vbCrLf
                End If

                .CommandText += " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id" & vbCrLf &
                                " JOIN deposito d ON m.deposito_id = d.id" & vbCrLf &
                                " JOIN sector se ON d.sector_id = se.id" & vbCrLf &
                                " JOIN sucursal su ON se.sucursal_id = su.id" & vbCrLf

                .CommandText += " WHERE ISNULL(p.baja) "
                ' Because only INGRESO states pass, every grouped row adds 1, and cantidad is
                ' simply the number of the product's items in the listed deposits.
                .CommandText += " AND me.efecto ='INGRESO'"

                ' Both id lists are Integers joined with commas, so the inlined text holds only
                ' numbers and commas.
                .CommandText += " AND p.id IN (" & String.Join(",", lstProductoIds.Select(Function(x) x)) & ")"

                .CommandText += " AND d.id IN (" & String.Join(",", lstDepositoIds.Select(Function(x) x)) & ")"

                ' Grouping is by product only, so units are summed across all listed deposits. For
                ' example, 2 units in deposit 1 and 1 in deposit 2 give cantidad 3.
                .CommandText += vbCrLf & " GROUP BY ps.producto_id "

                ' Every group has at least one row, so a cantidadMinima of 1 or less keeps every
                ' product found.
                .CommandText += vbCrLf & " HAVING cantidad >=?cantidadMinima"
                .Parameters.AddWithValue("?cantidadMinima", cantidadMinima)


            End With
            cmd.Connection = ClsVariablesSesion.Instancia.getConn

            Dim da As New MySqlDataAdapter(cmd)
            Dim tbl As New DataTable
            da.Fill(tbl)

            ' False because this query selects no alarm columns.
            CargarLista(tbl, lst, False)

            Return lst
        End Using
    End Function

End Class
