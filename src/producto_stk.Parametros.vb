' Builds and runs MySQL queries that list stock units (producto_stk rows) with their product,
' latest movement, warehouse, sector and branch, then turns the result table into producto_stk
' objects through CargarLista. A unit's current state is read from its most recent movimiento,
' reached through producto_stk_ultimo_mov or through a correlated subquery ordered by fechahora,
' depending on cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK. FillListByParameters adds one
' WHERE clause per supplied filter and can collapse units into per-product counts.
' FillListDepositosCantidad is a narrower variant that counts INGRESO units per product inside
' given warehouses. Both take the connection and company data from ClsVariablesSesion.Instancia.
Imports MySql.Data.MySqlClient

Partial Public Class producto_stk
    Inherits producto

    ''' <summary>
    ''' Assembles one SELECT by appending text in a fixed order: columns, FROM and joins, optional
    ''' extra joins, WHERE filters, then optional GROUP BY and HAVING. Every filter is ANDed, so
    ''' each supplied argument narrows the result. Zero, empty or Nothing arguments add no clause,
    ''' except propio, which always adds one, and externo, whose default of False filters unless
    ''' Nothing is passed explicitly.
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
                                                    Optional lstDepositosIds As List(Of Integer) = Nothing) As List(Of producto_stk)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of producto_stk)
            With cmd
                ' When grouped, cantidad counts the rows whose latest movement has effect INGRESO.
                ' For example, a product with three units whose last movements are INGRESO,
                ' INGRESO and some other effect, queried with IncluirSinStock True, gives cantidad
                ' 2. Ungrouped rows each carry cantidad 1.
                If GroupByProducto Then
                    .CommandText = " SELECT SUM(IF(me.efecto ='INGRESO',1,0)) as cantidad,"
                Else
                    .CommandText = " SELECT 1 as cantidad,"
                End If
                Dim camposSelect As String = ""
                If MostrarSoloAlarmados Then

                    ' vHorasExcedidasAlarma is the number of hours elapsed since fechahora plus
                    ' horas_alarma. vDias_alarma renders the threshold in the unit stored under
                    ' unit_tiempo_alarma: horas_alarma 48 with unit DIA gives ROUND(48/24) = 2 and
                    ' the text "2 Días", while exactly 24 gives "1 Día". A unit outside the four
                    ' listed values leaves the CASE without a match, so the column is NULL.
                    Dim HorasExcedidas_alarma_y_unidadMedidaTiempoAlarma As String = "TIMESTAMPDIFF(HOUR,DATE_ADD(m.fechahora,INTERVAL gd.horas_alarma HOUR),now()) AS vHorasExcedidasAlarma, gd.horas_alarma, case sfGetAdicional (gd.adicionales, 'unidad_tiempo_alarma' ) "
                    HorasExcedidas_alarma_y_unidadMedidaTiempoAlarma &= "when 'HORA' then IF(gd.horas_alarma=1,CONCAT(gd.horas_alarma,' Hora'),CONCAT(gd.horas_alarma,' Horas')) "
                    HorasExcedidas_alarma_y_unidadMedidaTiempoAlarma &= "when 'DIA' then IF(gd.horas_alarma=24,CONCAT(ROUND(gd.horas_alarma/24),' Día'),CONCAT(ROUND(gd.horas_alarma/24),' Días')) "
                    HorasExcedidas_alarma_y_unidadMedidaTiempoAlarma &= "when 'MES' then IF(gd.horas_alarma=720 ,CONCAT(ROUND(gd.horas_alarma/720),' Mes'),CONCAT(ROUND(gd.horas_alarma/720),' Meses')) "
                    HorasExcedidas_alarma_y_unidadMedidaTiempoAlarma &= "when 'ANIO' then IF(gd.horas_alarma=8760,CONCAT(ROUND(gd.horas_alarma/8760),' Año'),CONCAT(ROUND(gd.horas_alarma/8760),' Años'))  end as vDias_alarma, "

                    ' These columns use the gd alias, which only exists because of the joins added
                    ' under the same flag further down. The column list, those joins and the alarm
                    ' WHERE clause must stay guarded by the same condition.
                    camposSelect = HorasExcedidas_alarma_y_unidadMedidaTiempoAlarma & CAMPOS

                Else
                    camposSelect = CAMPOS
                End If

                .CommandText &= " " & camposSelect
                ' STRAIGHT_JOIN makes MySQL join tables in the written order, so each branch
                ' chooses which table drives the query. A product filter starts from producto, a
                ' warehouse filter starts from the movement chain, and otherwise the query starts
                ' from producto_stk. All three branches produce the same aliases, so later clauses
                ' work with any of them.
                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                    ' These flags only choose the join order. The actual product and warehouse
                    ' restrictions are still added as WHERE clauses below.
                    Dim flagProdStkJoin = (lstProdId IsNot Nothing AndAlso lstProdId.Count > 0) OrElse ProductoID > 0
                    Dim flagDepJoin = idDeposito > 0 OrElse (lstDepositosIds IsNot Nothing AndAlso lstDepositosIds.Any())
                    If flagProdStkJoin Then
                        .CommandText &= " FROM producto p" & vbCrLf
                        .CommandText &= " STRAIGHT_JOIN producto_stk ps ON ps.producto_id = p.id" & vbCrLf
                        .CommandText &= " STRAIGHT_JOIN producto_stk_ultimo_mov um ON um.producto_stk_id = ps.id" & vbCrLf
                        .CommandText &= " STRAIGHT_JOIN movimiento m ON m.id = um.movimiento_id" & vbCrLf
                        .CommandText &= " STRAIGHT_JOIN movimiento_estado me ON me.id = m.movimiento_estado_id" & vbCrLf
                        .CommandText &= " STRAIGHT_JOIN deposito d ON d.id = m.deposito_id" & vbCrLf
                        .CommandText &= " STRAIGHT_JOIN sector se ON se.id = d.sector_id" & vbCrLf
                        .CommandText &= " STRAIGHT_JOIN sucursal su ON su.id = se.sucursal_id" & vbCrLf
                    ElseIf flagDepJoin Then
                        .CommandText &= " FROM movimiento_estado me" & vbCrLf
                        .CommandText &= " JOIN movimiento m ON m.movimiento_estado_id = me.id" & vbCrLf
                        .CommandText &= " JOIN deposito d ON d.id = m.deposito_id" & vbCrLf
                        .CommandText &= " JOIN sector se ON se.id = d.sector_id" & vbCrLf
                        .CommandText &= " JOIN sucursal su ON su.id = se.sucursal_id" & vbCrLf
                        .CommandText &= " JOIN producto_stk_ultimo_mov um ON um.movimiento_id = m.id" & vbCrLf
                        .CommandText &= " JOIN producto_stk ps ON ps.id = um.producto_stk_id" & vbCrLf
                        .CommandText &= " JOIN producto p ON p.id = ps.producto_id" & vbCrLf
                    Else
                        .CommandText &= " FROM producto_stk ps" & vbCrLf
                        .CommandText &= " JOIN producto p ON p.id = ps.producto_id" & vbCrLf
                        .CommandText &= " STRAIGHT_JOIN producto_stk_ultimo_mov um ON um.producto_stk_id = ps.id" & vbCrLf
                        .CommandText &= " JOIN movimiento m ON m.id = um.movimiento_id" & vbCrLf
                        .CommandText &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id" & vbCrLf
                        .CommandText &= " JOIN deposito d ON d.id = m.deposito_id" & vbCrLf
                        .CommandText &= " JOIN sector se ON se.id = d.sector_id" & vbCrLf
                        .CommandText &= " JOIN sucursal su ON su.id = se.sucursal_id" & vbCrLf
                    End If
                Else
                    ' Without the flag, each unit's latest movement comes from a correlated
                    ' subquery, run per producto_stk row, that takes the newest movimiento by
                    ' fechahora.
                    .CommandText &= " FROM producto_stk ps" & vbCrLf
                    .CommandText &= " JOIN producto p ON p.id=ps.producto_id" & vbCrLf
                    .CommandText &= " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)" & vbCrLf
                    .CommandText &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id" & vbCrLf
                    .CommandText &= " JOIN deposito d ON m.deposito_id = d.id" & vbCrLf
                    .CommandText &= " JOIN sector se ON d.sector_id = se.id" & vbCrLf
                    .CommandText &= " JOIN sucursal su ON se.sucursal_id = su.id" & vbCrLf
                End If

                If MostrarSoloAlarmados Then
                    .CommandText &= "JOIN grupo_dep_deposito gdd ON gdd.deposito_id = m.deposito_id" & vbCrLf _
                    & "JOIN grupo_dep gd ON gd.id = gdd.grupo_dep_id" & vbCrLf
                End If

                ' An unset Date parameter equals Nothing, the default DateTime value, so this join
                ' is added only when a date bound was supplied. It picks, for each product, the
                ' newest producto_calculo of the session company with no proveedor_id. The join
                ' has to be written before WHERE, because the date filters below refer to pcult.
                If actualizadosAntesDe <> Nothing Or actualizadosDespuesDe <> Nothing Then
                    .CommandText &= " LEFT JOIN producto_calculo pcult ON pcult.producto_id=p.id AND pcult.id = (SELECT c.id FROM producto_calculo c JOIN tipo_producto_calculo tpc ON tpc.id=c.tipo_producto_calculo_id " & vbCrLf &
                    " WHERE c.producto_id=p.id AND c.empresa_id=?empresa_id AND ISNULL(proveedor_id) ORDER BY c.fechahora DESC LIMIT 1)" & vbCrLf
                    .Parameters.AddWithValue("?empresa_id", ClsVariablesSesion.Instancia.Empresa.id)
                End If

                ' Discontinued products (baja not null) are always excluded, and every later
                ' condition is appended after this WHERE with AND.
                .CommandText &= " WHERE ISNULL(p.baja) "
                ' By default only units whose latest movement is an INGRESO are listed. Setting
                ' IncluirSinStock keeps units that have left stock as well.
                If IncluirSinStock = False Then
                    .CommandText &= " AND me.efecto ='INGRESO'"
                End If
                ' This list and ProductoID can both be given. Both clauses then apply, so only an
                ' id that is in the list and equals ProductoID survives.
                If (Not lstProdId Is Nothing AndAlso lstProdId.Count > 0) Then
                    .CommandText &= " AND p.id IN (" & String.Join(",", lstProdId.Select(Function(x) x)) & ")"
                End If
                If ProductoID > 0 Then
                    .CommandText &= " AND p.id=?ProductoID"
                    .Parameters.AddWithValue("ProductoID", ProductoID)
                End If
                If marca_id > 0 Then
                    .CommandText &= " AND p.marca_id=?marca_id"
                    .Parameters.AddWithValue("?marca_id", marca_id)
                End If
                ' The branch filter always applies: an explicit branch, else the session company's
                ' reconciled branches, else all of its branches.
                If idSuc <> 0 Then
                    .CommandText &= " AND su.id = ?idSuc "
                    .Parameters.AddWithValue("idSuc", idSuc)
                ElseIf soloSucursalConciliadas Then
                    .CommandText &= " AND su.id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursalesConciliadas & ")"
                Else
                    .CommandText &= " AND su.id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                End If
                ' There is no way to include both own and non-own movements: propio True keeps
                ' only m.propio rows, and False keeps only the rest.
                If propio Then
                    .CommandText &= " AND m.propio"
                Else
                    .CommandText &= " AND NOT m.propio"
                End If
                ' A single sector id takes precedence, and lstSectorIds is then ignored. The same
                ' precedence holds for idDeposito over lstDepositosIds below.
                If idSector <> 0 Then
                    .CommandText &= " AND se.id = ?idSector "
                    .Parameters.AddWithValue("idSector", idSector)
                ElseIf Not lstSectorIds Is Nothing AndAlso lstSectorIds.Any Then
                    Dim strSectorIds = String.Join(",", lstSectorIds)
                    .CommandText &= $" AND se.id IN ({strSectorIds})"
                End If
                If idDeposito <> 0 Then
                    .CommandText &= " AND d.id = ?idDeposito "
                    .Parameters.AddWithValue("idDeposito", idDeposito)
                ElseIf Not lstDepositosIds Is Nothing AndAlso lstDepositosIds.Any Then
                    Dim strDepIds = String.Join(",", lstDepositosIds)
                    .CommandText &= $" AND d.id IN ({strDepIds})"
                End If
                ' list_id_not_in is a comma-separated string of producto_stk ids. Pieces are
                ' trimmed and blank ones skipped, and parameter names keep the original index: "5,
                ' ,7" binds ?list_id_not_in0 = "5" and ?list_id_not_in2 = "7". If every piece is
                ' blank, no clause is added.
                If Not list_id_not_in.Length = 0 Then
                    Dim idsNotIn = list_id_not_in.Split(","c)
                    Dim paramsNotIn As New List(Of String)
                    For k As Integer = 0 To idsNotIn.Length - 1
                        Dim valorId = idsNotIn(k).Trim()
                        If valorId.Length = 0 Then Continue For
                        paramsNotIn.Add("?list_id_not_in" & k)
                        .Parameters.AddWithValue("?list_id_not_in" & k, valorId)
                    Next
                    If paramsNotIn.Count > 0 Then
                        .CommandText &= " AND ps.id NOT IN (" & String.Join(",", paramsNotIn) & ")"
                    End If
                End If
                ' The ids are joined with trailing commas and the last comma is then removed, so
                ' [3, 8] becomes "3,8". Because Count > 0 is checked first, the string is never
                ' empty here.
                If list_idProd_NOT_IN IsNot Nothing AndAlso list_idProd_NOT_IN.Count > 0 Then
                    Dim listprod As String = ""
                    For Each prodId As Integer In list_idProd_NOT_IN
                        listprod &= prodId & ","
                    Next
                    If listprod.Length > 0 Then
                        listprod = listprod.Remove(listprod.Length - 1)
                    End If
                    .CommandText &= " AND ps.producto_id NOT IN (" & listprod & ")"
                End If
                ' Built the same way as the exclusion list above, but restricting ps.producto_id
                ' to the given products.
                If list_idProd_IN IsNot Nothing AndAlso list_idProd_IN.Count > 0 Then
                    Dim listprod As String = ""
                    For Each prodId As Integer In list_idProd_IN
                        listprod &= prodId & ","
                    Next
                    If listprod.Length > 0 Then
                        listprod = listprod.Remove(listprod.Length - 1)
                    End If
                    .CommandText &= " AND ps.producto_id IN (" & listprod & ")"
                End If
                If ProveedorID > 0 Then
                    .CommandText &= " AND ps.proveedor_id = ?proveedor_id "
                    .Parameters.AddWithValue("proveedor_id", ProveedorID)
                End If
                ' The same ?detalle parameter, wrapped in % for a contains match, is tested
                ' against brand, description, both barcodes and any property value. The
                ' parenthesis opened after AND is closed only after the optional detalles test, so
                ' that OR stays inside the group.
                If detalle <> "" Then
                    .CommandText &= " AND (p.marca LIKE ?detalle OR p.descripcion LIKE ?detalle OR p.cod_bar LIKE ?detalle OR p.cod_bar_proveedor LIKE ?detalle OR p.id IN (SELECT pr.id FROM producto " & vbCrLf &
                    " pr JOIN propiedad_producto prpr on prpr.producto_id = pr.id " & vbCrLf &
                    " WHERE  prpr.valor like ?detalle)"
                    If cfg_Configuracion.Param_ACTIVA_BUSQUEDA_POR_DETALLE_PROD Then
                        .CommandText &= " OR (p.detalles LIKE ?detalle) "
                    End If
                    .CommandText &= " )"
                    .Parameters.AddWithValue("detalle", "%" + detalle + "%")
                End If
                ' Each comma-separated sector type becomes its own positional parameter. For
                ' "A,B", the clause is se.tipo IN (?tipoSector0,?tipoSector1).
                If tipoSector <> "" Then
                    Dim tipos = tipoSector.Split(","c)
                    Dim paramsTipo As New List(Of String)
                    For j As Integer = 0 To tipos.Length - 1
                        paramsTipo.Add("?tipoSector" & j)
                        .Parameters.AddWithValue("?tipoSector" & j, tipos(j))
                    Next
                    tipoSector = String.Join(",", paramsTipo)
                    .CommandText &= " AND se.tipo IN (" + tipoSector + ") "
                End If
                ' externo defaults to False, so only non-external products are listed unless the
                ' caller explicitly passes Nothing.
                If externo IsNot Nothing Then
                    .CommandText &= " AND p.externo=?externo"
                    .Parameters.AddWithValue("?externo", externo)
                End If
                .CommandText &= " AND p.es_producto_stk"
                ' Each property/value pair adds its own IN subquery, so a product must match every
                ' pair. The counter i starts at 1 and keeps parameter names unique. Both sides are
                ' trimmed and compared with LIKE, so % inside a value acts as a wildcard.
                If lst_FiltroPropiedadValor IsNot Nothing AndAlso lst_FiltroPropiedadValor.Count > 0 Then
                    Dim i As Integer = 0
                    For Each pv As propiedad_valor In lst_FiltroPropiedadValor
                        i += 1
                        .CommandText += vbCrLf
                        .CommandText &= " AND p.id IN (SELECT pp.producto_id FROM propiedad_producto pp" & vbCrLf &
                        " JOIN propiedad pr ON pr.id=pp.propiedad_id " & vbCrLf &
                        " WHERE TRIM(pr.nombre) LIKE ?propiedad_nombre" & i & " AND TRIM(pp.valor) LIKE ?propiedad_valor" & i & ")"
                        .Parameters.AddWithValue("?propiedad_nombre" & i, pv.Propiedad.nombre.Trim())
                        .Parameters.AddWithValue("?propiedad_valor" & i, pv.nombre.Trim())
                        .CommandText += vbCrLf
                    Next
                End If
                ' These compare only the date part of the newest calculation. Because pcult is a
                ' LEFT JOIN, a product with no matching calculation has a NULL fechahora, fails
                ' the comparison and is dropped.
                If actualizadosDespuesDe <> Nothing Then
                    .CommandText &= " AND DATE(pcult.fechahora)>=?actualizadosDespuesDe"
                    .Parameters.AddWithValue("?actualizadosDespuesDe", actualizadosDespuesDe.Date)
                End If
                If actualizadosAntesDe <> Nothing Then
                    .CommandText &= " AND DATE(pcult.fechahora)<=?actualizadosAntesDe"
                    .Parameters.AddWithValue("?actualizadosAntesDe", actualizadosAntesDe.Date)
                End If
                ' Keeps only active alarm groups with a threshold whose deadline, the last
                ' movement time plus horas_alarma hours, has already passed. grupoDeposito narrows
                ' the result to one group.
                If MostrarSoloAlarmados Then
                    .CommandText &= " AND gdd.activo = 1 AND gd.baja=0 AND gd.pertenece = 'ALARMA' AND gd.horas_alarma IS NOT NULL AND now()> m.fechahora + INTERVAL gd.horas_alarma HOUR"
                    If grupoDeposito > 0 Then
                        .CommandText &= " AND gd.id=?grupoDeposito"
                        .Parameters.AddWithValue("?grupoDeposito", grupoDeposito)
                    End If
                End If

                ' Units are folded into one row per product, or per product and warehouse when
                ' agruparPorDeposito is set. HAVING filters on the cantidad alias, so stockMin 3
                ' drops products with fewer than 3 INGRESO units. stockMin has no effect on
                ' ungrouped queries.
                If GroupByProducto Then
                    .CommandText += vbCrLf
                    .CommandText += " GROUP BY ps.producto_id "
                    If agruparPorDeposito Then
                        .CommandText += ", m.deposito_id"
                    End If
                    If stockMin > 0 Then
                        .CommandText += " HAVING cantidad >=?StockMin"
                        .Parameters.AddWithValue("?StockMin", stockMin)
                    End If
                End If

                ' The connection comes from the session singleton, and the Using block disposes
                ' only the command.
                .Connection = ClsVariablesSesion.Instancia.getConn
            End With
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            ' A DataAdapter opens a closed connection for Fill and closes it again afterwards, so
            ' the caller does not need to open it.
            da.Fill(dt)
            ' Both branches pass a value equal to MostrarSoloAlarmados. The flag is True exactly
            ' when the alarm columns were selected.
            If MostrarSoloAlarmados Then
                CargarLista(dt, lst, MostrarSoloAlarmados)
            Else
                CargarLista(dt, lst, False)
            End If
            Return lst
        End Using
    End Function


    ''' <summary>
    ''' Returns products having at least cantidadMinima INGRESO units across all listed warehouses
    ''' combined. For example, 2 units in one warehouse and 3 in another meet a minimum of 4 with
    ''' cantidad 5. An empty list gives no rows.
    ''' </summary>
    Public Shared Function FillListDepositosCantidad(lstProductoIds As List(Of Integer),
                                                     lstDepositoIds As List(Of Integer),
                                                     cantidadMinima As Integer) As List(Of producto_stk)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of producto_stk)
            ' Returning inside Using still disposes the command. No SQL is built or sent when
            ' either list is empty.
            If lstProductoIds.Count = 0 OrElse lstDepositoIds.Count = 0 Then Return lst
            With cmd
                .CommandText = " SELECT SUM(IF(me.efecto ='INGRESO',1,0)) as cantidad,"
                Dim camposSelect As String = CAMPOS
                .CommandText &= camposSelect & " FROM producto_stk ps" & vbCrLf &
                    "JOIN producto p ON p.id=ps.producto_id" & vbCrLf
                ' Only the path to the latest movement depends on the flag. Joins here always
                ' start from producto_stk, unlike the reordered branches in FillListByParameters.
                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                    .CommandText &= " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id" & vbCrLf
                    .CommandText &= " JOIN movimiento m ON um.movimiento_id=m.id" & vbCrLf
                Else
                    .CommandText &= " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)" & vbCrLf
                End If
                .CommandText &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id" & vbCrLf _
                    & " JOIN deposito d ON m.deposito_id = d.id" & vbCrLf _
                    & " JOIN sector se ON d.sector_id = se.id" & vbCrLf _
                    & " JOIN sucursal su ON se.sucursal_id = su.id" & vbCrLf
                .CommandText &= " WHERE ISNULL(p.baja) "
                ' Only INGRESO rows pass this filter, so the SUM in the SELECT equals the number
                ' of matching units.
                .CommandText &= " AND me.efecto ='INGRESO'"

                .CommandText &= " AND p.id IN (" & String.Join(",", lstProductoIds.Select(Function(x) x)) & ")"
                .CommandText &= " AND d.id IN (" & String.Join(",", lstDepositoIds.Select(Function(x) x)) & ")"

                .CommandText += vbCrLf
                .CommandText += " GROUP BY ps.producto_id "
                .CommandText += vbCrLf
                ' Grouping is by product only, so units are added across all listed warehouses
                ' before being compared with cantidadMinima.
                .CommandText += " HAVING cantidad >=?cantidadMinima"
                .Parameters.AddWithValue("?cantidadMinima", cantidadMinima)

                .Connection = ClsVariablesSesion.Instancia.getConn
            End With

            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            ' No alarm columns are selected here, so CargarLista is given False.
            CargarLista(dt, lst, False)
            Return lst
        End Using
    End Function

End Class
